Namespace DAL_BRS
    ''' <summary>
    ''' Inward clearing batches as the inward clearing entry screen keeps them in BRS_tIWClrEntry: a
    ''' batch is keyed by BrID (screen table SAM_tBrMst), BusnsDt and BatchID (screen table
    ''' BRS_tIWClrEntry), and its instruments are the ITEMDET rows of SAM_tBrMst.DataGrid1. The
    ''' history, the bills view and the account's instruments are those of DAL_IW_EntryScreen.
    ''' </summary>
    Public Class DAL_InwardClearingEntry
        Inherits DAL_IW_EntryScreen

        ''' <summary>The batch's instruments in their order: "-1" with them, or "0" where there are none.</summary>
        Public Function FnGetBatch(ByVal strUnqID As String, ByVal strBrID As String, ByVal strBusnsDt As String, ByVal strBatchID As String) As String()
            Return FnRows(objDA.FuncExecDataset(strUnqID, "SELECT " & strItemSel & " FROM BRS_tIWClrEntry WHERE BrID = @p0 AND BusnsDt = @p1 AND BatchID = @p2 ORDER BY Rownum", strBrID, strBusnsDt, strBatchID), "0")
        End Function

        ''' <summary>
        ''' Stores the batch's instruments, made by strUsrID at strDtTime: approved (intAppStatus 1,
        ''' with LSTAPPRVDBY and LSTAPPRVDDT of SAM_tBrMst where it carries them) or waiting for
        ''' approval (0).
        ''' </summary>
        Public Function FnInsertPDC(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strXml As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal strApprove As String, ByVal strCnfMode As String, ByVal intAppStatus As Integer, ByVal strMode As String, ByVal strLang As String, ByVal AllowOverride As Boolean) As String()
            Dim xmlBr As Xml.XmlNode = FnRowNode(strXml, "SAM_tBrMst")
            Dim xmlHdr As Xml.XmlNode = FnRowNode(strXml, "BRS_tIWClrEntry")
            FnInsertItems(strUnqID, "BusnsDt", FnCell(xmlBr, "BrID"), FnCell(xmlHdr, "BusnsDt"), FnCell(xmlHdr, "BatchID"), FnGrid(xmlBr), If(intAppStatus = 1, "A", "P"), strUsrID, strDtTime, FnCell(xmlBr, "LSTAPPRVDBY"), FnCell(xmlBr, "LSTAPPRVDDT"))
            Return New String() {"-1", ""}
        End Function

        ''' <summary>Sets the batch's status to strCnfrmFlg ("R" rejects it) after keeping its rows in the history; "0" where it is not stored.</summary>
        Public Function FnUpdPDC(ByVal strMnuID As String, ByVal strUnqID As String, ByVal strXml As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal AllowOverride As Boolean, ByVal strCnfrmFlg As String, ByVal intAppStats As Integer, ByVal strMode As String, ByVal strLang As String) As String()
            Dim xmlHdr As Xml.XmlNode = FnRowNode(strXml, "BRS_tIWClrEntry")
            Return FnSetStatus(strUnqID, "BusnsDt", FnCell(FnRowNode(strXml, "SAM_tBrMst"), "BrID"), FnCell(xmlHdr, "BusnsDt"), FnCell(xmlHdr, "BatchID"), strCnfrmFlg, "", "")
        End Function

        ''' <summary>
        ''' Confirms a change of the batch, keeping its old rows in the history. "A" approves it with
        ''' LSTAPPRVDBY and LSTAPPRVDDT of SAM_tBrMst ("0" where it is not stored). Any other mode
        ''' replaces its instruments with the grid's, waiting for approval after "C" and "MC" and
        ''' approved after the others; "0" without a change where an instrument is dated more than six
        ''' months before the business date.
        ''' </summary>
        Public Function ICE_ModifyConfirm(ByVal strUnqID As String, ByVal strXml As String, ByVal strMode As String) As String()
            Dim xmlBr As Xml.XmlNode = FnRowNode(strXml, "SAM_tBrMst")
            Dim xmlHdr As Xml.XmlNode = FnRowNode(strXml, "BRS_tIWClrEntry")
            If strMode = "A" Then
                Return FnSetStatus(strUnqID, "BusnsDt", FnCell(xmlBr, "BrID"), FnCell(xmlHdr, "BusnsDt"), FnCell(xmlHdr, "BatchID"), "A", FnCell(xmlBr, "LSTAPPRVDBY"), FnCell(xmlBr, "LSTAPPRVDDT"))
            End If
            Return FnReplaceItems(strUnqID, "BusnsDt", FnCell(xmlBr, "BrID"), FnCell(xmlHdr, "BusnsDt"), FnCell(xmlHdr, "BatchID"), FnGrid(xmlBr), If(strMode = "C" OrElse strMode = "MC", "P", "A"), "", "")
        End Function

        ''' <summary>Deletes the batch strScrMVal ("BrID|BusnsDt|BatchID"): "-1", or "0" where it is not stored.</summary>
        Public Overrides Function FndeleteAst(ByVal strUnqID As String, ByVal strScrID As String, ByVal strScrMVal As String, ByVal strRecStatus As String, ByVal strAllowOverride As String) As String()
            Dim arrKey() As String = Split(strScrMVal, "|")
            Return FnDelete(strUnqID, "BusnsDt", arrKey(0), arrKey(1), arrKey(2))
        End Function

        ''' <summary>
        ''' The batches entered on the inward clearing entry screen (by branch, business date and
        ''' batch) with their number of instruments and total amount. It runs on a connection of its
        ''' own, since the caller passes no action's ID.
        ''' </summary>
        Public Function ExecuteDataset() As DataSet
            Dim strID As String = "ICE" & Guid.NewGuid().ToString("N")
            objDA.FuncCreateConnection(strID, New WELNONOFRW.FRW.CBS_Config.CBS_Config().GetCnStr())
            Try
                Return objDA.FuncExecDataset(strID, "SELECT BrID, BusnsDt, BatchID, COUNT(*) AS Items, SUM(TxnAmount) AS Amount FROM BRS_tIWClrEntry WHERE BusnsDt IS NOT NULL GROUP BY BrID, BusnsDt, BatchID ORDER BY BusnsDt, BrID, BatchID")
            Finally
                objDA.FuncCloseConnection(strID)
            End Try
        End Function
    End Class
End Namespace
