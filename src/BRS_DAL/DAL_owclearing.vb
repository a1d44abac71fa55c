Namespace BRS_DAL
    ''' <summary>
    ''' Return marking of lodged outward clearing instruments (BRS_tOWClrEntrydtl): the marking
    ''' keeps ReturnDate, ReturnReason, ReturnCharge and its reference GenNum with RetStat "U" until
    ''' it is approved ("A"), when each returned instrument is queued for the automatic ledger posting
    ''' (OUTWARD, the clearing type, RETURN). The view of bills payable is the bills payable entry's.
    ''' </summary>
    Public Class DAL_owclearing
        Inherits DAL_BillsPayEntry
        Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objClr As New DAL_BRS.DAL_ClrCommon
        Public Property ScrXmlSchema As String

        ''' <summary>
        ''' The instruments lodged on the date under the clearing type that are not returned or
        ''' waiting for it, by instrument number, drawee bank and amount (each "" for any). The first
        ''' column (Sel, "N") is the grid's choice.
        ''' </summary>
        Public Function FnBRS_sRetnMarking(ByVal strUnqID As String, ByVal strLodgementDt As String, ByVal strClrType As String, ByVal strInstrNo As String, ByVal strBnkID As String, ByVal strAmt As String) As DataSet
            Return objDA.FuncExecDataset(strUnqID, "SELECT 'N' AS Sel, d.BrID, d.BatchID, d.InstrNo, d.InstrType, d.TxnAmount, d.Drawername, d.DrawBankCode, d.IssueDate FROM BRS_tOWClrEntryHdr h JOIN BRS_tOWClrEntrydtl d ON d.BrID = h.BrID AND d.BatchID = h.BatchID " &
                "WHERE h.Lodgementdate = @p0 AND h.Type = @p1 AND (@p2 = '' OR d.InstrNo = @p2) AND (@p3 = '' OR d.DrawBankCode = @p3) AND (@p4 = '' OR d.TxnAmount = @p4) AND COALESCE(d.RetStat, '') NOT IN ('U', 'A') ORDER BY d.BrID, d.BatchID, d.InstrNo",
                strLodgementDt, strClrType, If(strInstrNo, ""), If(strBnkID, ""), If(strAmt, ""))
        End Function

        ''' <summary>
        ''' strMode "A" approves the marking of the reference TBLCONTROL.GenNum and queues each of its
        ''' instruments for the ledger posting under the lodgement date; any other mode marks the
        ''' instruments chosen in the grid (TBLCONTROL.DataGrid1, Sel "Y") with the screen's return
        ''' date, reason, charge and reference, waiting for approval. "-1", or "0" where no instrument
        ''' was marked or approved.
        ''' </summary>
        Public Function FnBRS_sRetMark_Upd(ByVal strUnqID As String, ByVal strXml As String, ByVal strMode As String) As String()
            Dim xmlDoc As XmlDocument = objClr.FnScreenDoc(strXml)
            Dim strGenNum As String = objClr.FnVal(xmlDoc, "TBLCONTROL", "GenNum")
            Dim intDone As Integer = 0
            If strMode = "A" Then
                Dim dtRet As DataTable = objDA.FuncExecDataset(strUnqID, "SELECT BrID, BatchID, InstrNo, IssueDate, TxnAmount, PrdID, AcctID FROM BRS_tOWClrEntrydtl WHERE GenNum = @p0 AND RetStat = 'U'", strGenNum).Tables(0)
                For Each drRet As DataRow In dtRet.Rows
                    intDone += objDA.FuncExecNonQuery(strUnqID, "UPDATE BRS_tOWClrEntrydtl SET RetStat = 'A' WHERE BrID = @p0 AND BatchID = @p1 AND InstrNo = @p2", drRet("BrID"), drRet("BatchID"), drRet("InstrNo"))
                    objClr.FnQueueAutoLdgr(strUnqID, drRet("BrID"), objClr.FnVal(xmlDoc, "BRS_tOWClrEntryHdr", "Lodgementdate"), "OUTWARD", objClr.FnVal(xmlDoc, "SAM_tGeneral", "Descr"), "RETURN", drRet("InstrNo"), drRet("IssueDate"), drRet("TxnAmount"), drRet("PrdID"), drRet("AcctID"))
                Next
            Else
                For Each drGrd As DataRow In objClr.FnGrid(xmlDoc, "DataGrid1").Rows
                    If objClr.FnCol(drGrd, "Sel") <> "Y" Then Continue For
                    intDone += objDA.FuncExecNonQuery(strUnqID, "UPDATE BRS_tOWClrEntrydtl SET ReturnDate = @p3, ReturnReason = @p4, ReturnCharge = @p5, GenNum = @p6, RetStat = 'U' WHERE BrID = @p0 AND BatchID = @p1 AND InstrNo = @p2 AND COALESCE(RetStat, '') NOT IN ('U', 'A')",
                        objClr.FnCol(drGrd, "BrID"), objClr.FnCol(drGrd, "BatchID"), objClr.FnCol(drGrd, "InstrNo"), objClr.FnVal(xmlDoc, "BRS_tOWClrEntrydtl", "ReturnDate"), objClr.FnVal(xmlDoc, "BRS_tOWClrEntrydtl", "ReturnReason"), objClr.FnNull(objClr.FnVal(xmlDoc, "TBLCONTROL", "ReturnCharge")), strGenNum)
                Next
            End If
            Return New String() {If(intDone > 0, "-1", "0"), ""}
        End Function
    End Class
End Namespace
