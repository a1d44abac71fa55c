Namespace DAL_BRS
    ''' <summary>
    ''' The inward entry enquiry: the inward instruments (BRS_tIWClrEntry) that its filters select,
    ''' and the countries (SAM_tCountryMaster) and other banks' accounts (CUS_tOthBnkAcct) that it
    ''' keeps like OM_Batch_Open_Close.
    ''' </summary>
    Public Class DAL_InwardEntryEnquiry
        Inherits DAL_Batch_Open_Close

        ''' <summary>Stores the posted country whole, as the batch opening screen does; "0" with V003 where its code is stored.</summary>
        Public Function FuncCUS_sInsNGO(ByVal strUnqID As String, ByVal strXml As String, ByVal AllowOverride As String) As String()
            Return New BRS.DAL.DAL_BatchOpening().FuncCUS_sInsNGO(strUnqID, strXml, AllowOverride)
        End Function

        ''' <summary>
        ''' The inward instruments that the filters select, each filter left empty selecting all: the
        ''' branch, instrument type, status, the lodgement (or business) date from and to, the
        ''' account, the cheque number, the clearing type and the amount. "-1" with them, or "0".
        ''' </summary>
        Public Function FnBRS_sSELGridDetail(ByVal strUnqID As String, ByVal strBrID As String, ByVal strInstrType As String, ByVal strStatus As String, ByVal strFrmDate As String, ByVal strToDate As String, ByVal strAcctBrID As String, ByVal strAcctPrID As String, ByVal strAcctID As String, ByVal strChqNo As String, ByVal strClrType As String, ByVal strAmount As String) As String()
            Return FnRows(objDA.FuncExecDataset(strUnqID, "SELECT BrID, COALESCE(LodgementDate, BusnsDt) AS LodgementDate, BatchID, Rownum, AcctBrID, AcctPrID, AcctID, InstrNo, InstrDate, InstrType, ClrType, TxnAmount, Status FROM BRS_tIWClrEntry" &
                " WHERE (@p0 = '' OR BrID = @p0) AND (@p1 = '' OR InstrType = @p1) AND (@p2 = '' OR Status = @p2) AND (@p3 = '' OR COALESCE(LodgementDate, BusnsDt) >= @p3) AND (@p4 = '' OR COALESCE(LodgementDate, BusnsDt) <= @p4)" &
                " AND (@p5 = '' OR AcctBrID = @p5) AND (@p6 = '' OR AcctPrID = @p6) AND (@p7 = '' OR AcctID = @p7) AND (@p8 = '' OR InstrNo = @p8) AND (@p9 = '' OR ClrType = @p9) AND (@p10 = '' OR TxnAmount = @p10)" &
                " ORDER BY LodgementDate, BrID, BatchID, Rownum", strBrID, strInstrType, strStatus, strFrmDate, strToDate, strAcctBrID, strAcctPrID, strAcctID, strChqNo, strClrType, strAmount))
        End Function

        ''' <summary>
        ''' The instruments of one batch (branch, lodgement or business date, batch) drawn on one account
        ''' (branch, product, account), with all their details: "-1" with them, or "0".
        ''' </summary>
        Public Function FnBRS_sSELGrid2Detail(ByVal strUnqID As String, ByVal strBrID As String, ByVal strLodgementDt As String, ByVal strBatchID As String, ByVal strAcctBrID As String, ByVal strAcctPrID As String, ByVal strAcctID As String) As String()
            Return FnRows(objDA.FuncExecDataset(strUnqID, "SELECT * FROM BRS_tIWClrEntry WHERE BrID = @p0 AND COALESCE(LodgementDate, BusnsDt) = @p1 AND BatchID = @p2 AND AcctBrID = @p3 AND AcctPrID = @p4 AND AcctID = @p5 ORDER BY Rownum", strBrID, strLodgementDt, strBatchID, strAcctBrID, strAcctPrID, strAcctID))
        End Function
    End Class
End Namespace
