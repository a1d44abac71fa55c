Namespace DAL_BRS
    ''' <summary>
    ''' Outward clearing batches: a header per batch (BRS_tOWClrEntryHdr, keyed by BrID and BatchID,
    ''' with Lodgementdate and Type) and its instruments (BRS_tOWClrEntrydtl), each in a sub-batch
    ''' (SubBatchID). AuthStat is "A" once the batch is approved (or written where no approval is
    ''' needed), "U" while a change waits, "R" when rejected. BRS_tOWClrEntryHdr_H keeps the header
    ''' as it was before each change. The screen's grid (TBLCONTROL.DataGrid1, ITEMDET rows) holds
    ''' the instruments.
    ''' </summary>
    Public Class DAL_OWClrEntry
        Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Private objClr As New DAL_ClrCommon
        Public Property ScrXmlSchema As String

        ''' <summary>"-1" where the batch is stored under that lodgement date and type, else "0".</summary>
        Public Function FnCLRCHKBatch(ByVal strUnqID As String, ByVal strBrID As String, ByVal strLodgementDt As String, ByVal strBatchID As String, ByVal strType As String) As String()
            Dim strCount As String = objDA.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM BRS_tOWClrEntryHdr WHERE BrID = @p0 AND Lodgementdate = @p1 AND BatchID = @p2 AND Type = @p3", strBrID, strLodgementDt, strBatchID, strType)
            Return New String() {If(strCount = "0", "0", "-1"), ""}
        End Function

        ''' <summary>
        ''' The batch's instruments as grid rows (Rownum in sub-batch and instrument order): "-1" with
        ''' the rows as XML, or "0" where there are none.
        ''' </summary>
        Public Function FnCLR_sOWCGrdins(ByVal strUnqID As String, ByVal strBrID As String, ByVal strLodgementDt As String, ByVal strBatchID As String, ByVal strType As String) As String()
            Dim dsRtn As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT ROW_NUMBER() OVER (ORDER BY d.SubBatchID, d.InstrNo) AS Rownum, d.InstrType, d.InstrNo, d.IssueDate, d.TxnAmount, d.DrawBankCode, d.DrawBankBranchCode, d.Drawername, d.AcctID, d.DAcctID, d.PrdID, d.SubBatchID, d.BatchTotalAmount " &
                "FROM BRS_tOWClrEntryHdr h JOIN BRS_tOWClrEntrydtl d ON d.BrID = h.BrID AND d.BatchID = h.BatchID WHERE h.BrID = @p0 AND h.Lodgementdate = @p1 AND h.BatchID = @p2 AND h.Type = @p3 ORDER BY d.SubBatchID, d.InstrNo", strBrID, strLodgementDt, strBatchID, strType)
            If dsRtn.Tables(0).Rows.Count = 0 Then Return New String() {"0", ""}
            Return New String() {"-1", objTDll.FnDSToXML(dsRtn)}
        End Function

        ''' <summary>The batches of the branch holding instruments for the account: "-1" with them as XML, or "1" where there are none.</summary>
        Public Function Fngetdata(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Dim dsRtn As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT DISTINCT h.BrID, h.BatchID, h.Lodgementdate, h.Type, d.PrdID, d.AcctID FROM BRS_tOWClrEntryHdr h JOIN BRS_tOWClrEntrydtl d ON d.BrID = h.BrID AND d.BatchID = h.BatchID WHERE h.BrID = @p0 AND d.PrdID = @p1 AND d.AcctID = @p2", strBrID, strPrdID, strAcctID)
            If dsRtn.Tables(0).Rows.Count = 0 Then Return New String() {"1", ""}
            Return New String() {"-1", objTDll.FnDSToXML(dsRtn)}
        End Function

        ''' <summary>
        ''' The instruments received for the branch's BRS account (BRS_tBillsReceivDet) dated up to
        ''' strToChqDt: "-1" with the rows (Table) and their total (Table1.Amount), or "0" where there
        ''' are none.
        ''' </summary>
        Public Function FnBRS_sSelBillsView(ByVal strUnqID As String, ByVal strBrID As String, ByVal strToChqDt As String, ByVal strBRSPrdId As String, ByVal strBRSAcctID As String) As String()
            Dim strWhere As String = " FROM BRS_tBillsReceivDet WHERE BrID = @p0 AND BRSPrdId = @p1 AND BRSAcctID = @p2 AND InstrDt <= @p3"
            Dim dsRtn As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT BRDID, InstrNo, InstrDt, InstrAmt, DrawnBnk, DrawnBr, InstrStat" & strWhere & " ORDER BY InstrDt, BRDID; SELECT COALESCE(SUM(InstrAmt), 0) AS Amount" & strWhere, strBrID, strBRSPrdId, strBRSAcctID, strToChqDt)
            If dsRtn.Tables(0).Rows.Count = 0 Then Return New String() {"0", ""}
            Return New String() {"-1", objTDll.FnDSToXML(dsRtn)}
        End Function

        ''' <summary>The header history row with the ID strPKID: "-1" with it as XML, or "1" where there is none.</summary>
        Public Function FnGetHist(ByVal strUnqID As String, ByVal strPKID As String) As String()
            Dim dsRtn As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT BrID, BatchID, Lodgementdate, Type, AuthStat, CrtdBy, CrtdDt, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt FROM BRS_tOWClrEntryHdr_H WHERE PKID = @p0", strPKID)
            If dsRtn.Tables(0).Rows.Count = 0 Then Return New String() {"1", ""}
            Return New String() {"-1", objTDll.FnDSToXML(dsRtn)}
        End Function

        ''' <summary>
        ''' Writes a new batch: its header (BRS_tOWClrEntryHdr) and the instruments of the grid.
        ''' intAuth 1 writes it approved (by the request's LSTAPPRVDBY); 0 writes it waiting for
        ''' approval. "-1".
        ''' </summary>
        Public Function FnInsertOWCCHKBooking(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strXml As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal strApprvd As String, ByVal strBusnDtFlg As String, ByVal intAuth As Integer, ByVal strMode As String, ByVal strLang As String, ByVal AllowOverride As Boolean) As String()
            Dim xmlDoc As XmlDocument = objClr.FnScreenDoc(strXml)
            Dim strBrID As String = objClr.FnVal(xmlDoc, "BRS_tOWClrEntryHdr", "BrID")
            Dim strBatchID As String = objClr.FnVal(xmlDoc, "BRS_tOWClrEntryHdr", "BatchID")
            Dim blnAuth As Boolean = intAuth = 1
            objDA.FuncExecNonQuery(strUnqID, "INSERT INTO BRS_tOWClrEntryHdr (BrID, BatchID, Lodgementdate, Type, AuthStat, CrtdBy, CrtdDt, LstApprvdBy, LstApprvdDt) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)",
                strBrID, strBatchID, objClr.FnVal(xmlDoc, "BRS_tOWClrEntryHdr", "Lodgementdate"), objClr.FnVal(xmlDoc, "BRS_tOWClrEntryHdr", "Type"), If(blnAuth, "A", "U"), strUsrID, strDtTime,
                If(blnAuth, objClr.FnVal(xmlDoc, "BRS_tOWClrEntryHdr", "LSTAPPRVDBY"), Nothing), If(blnAuth, strDtTime, Nothing))
            FnWriteGrid(strUnqID, xmlDoc, strBrID, strBatchID)
            Return New String() {"-1", ""}
        End Function

        ''' <summary>
        ''' Changes a stored batch after keeping its header in the history. strFlag "Y" writes a
        ''' change (the grid's instruments) that waits for approval; "N" writes and approves it (by
        ''' strUsrID); "R" rejects it. A change or approval answers "0", writing nothing, where an
        ''' instrument's IssueDate is more than six months before the lodgement date. "0" where the
        ''' batch is not stored.
        ''' </summary>
        Public Function FnBRS_sUPDOWCLRCashBooking(ByVal strMnuID As String, ByVal strUnqID As String, ByVal strXml As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal AllowOverride As Boolean, ByVal strFlag As String, ByVal intSol As Integer, ByVal strMode As String, ByVal strLang As String) As String()
            Dim xmlDoc As XmlDocument = objClr.FnScreenDoc(strXml)
            Dim strBrID As String = objClr.FnVal(xmlDoc, "BRS_tOWClrEntryHdr", "BrID")
            Dim strBatchID As String = objClr.FnVal(xmlDoc, "BRS_tOWClrEntryHdr", "BatchID")
            Dim strLodgementDt As String = objClr.FnVal(xmlDoc, "BRS_tOWClrEntryHdr", "Lodgementdate")
            If strFlag <> "R" Then
                For Each drGrd As DataRow In objClr.FnGrid(xmlDoc, "DataGrid1").Rows
                    If objClr.FnStale(strUnqID, objClr.FnCol(drGrd, "IssueDate"), strLodgementDt) Then Return New String() {"0", ""}
                Next
            End If
            objDA.FuncExecNonQuery(strUnqID, "INSERT INTO BRS_tOWClrEntryHdr_H (BrID, BatchID, Lodgementdate, Type, AuthStat, CrtdBy, CrtdDt, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt) SELECT BrID, BatchID, Lodgementdate, Type, AuthStat, CrtdBy, CrtdDt, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt FROM BRS_tOWClrEntryHdr WHERE BrID = @p0 AND BatchID = @p1", strBrID, strBatchID)
            Dim strSet As String
            Select Case strFlag
                Case "R"
                    strSet = "AuthStat = 'R'"
                Case "N"
                    strSet = "AuthStat = 'A', LstApprvdBy = @p2, LstApprvdDt = @p3"
                Case Else
                    strSet = "AuthStat = 'U', LstModBy = @p2, LstModDt = @p3"
            End Select
            Dim intRows As Integer = objDA.FuncExecNonQuery(strUnqID, "UPDATE BRS_tOWClrEntryHdr SET " & strSet & " WHERE BrID = @p0 AND BatchID = @p1", strBrID, strBatchID, strUsrID, strDtTime)
            If intRows = 0 Then Return New String() {"0", ""}
            If strFlag <> "R" Then FnWriteGrid(strUnqID, xmlDoc, strBrID, strBatchID)
            Return New String() {"-1", ""}
        End Function

        ''' <summary>
        ''' Deletes the batch of the key Lodgementdate|Type|BrID|BatchID with its instruments, and
        ''' the screen's entries waiting for approval under the key: "-1", or "0" where the batch is
        ''' not stored.
        ''' </summary>
        Public Function FndeleteAst(ByVal strUnqID As String, ByVal strScrID As String, ByVal strKey As String, ByVal strDelFlg As String, ByVal AllowOverride As Boolean) As String()
            Dim arrKey() As String = Split(strKey, "|")
            Dim intRows As Integer = objDA.FuncExecNonQuery(strUnqID, "DELETE FROM BRS_tOWClrEntryHdr WHERE Lodgementdate = @p0 AND Type = @p1 AND BrID = @p2 AND BatchID = @p3", arrKey(0), arrKey(1), arrKey(2), arrKey(3))
            If intRows = 0 Then Return New String() {"0", ""}
            objDA.FuncExecNonQuery(strUnqID, "DELETE FROM BRS_tOWClrEntrydtl WHERE BrID = @p0 AND BatchID = @p1", arrKey(2), arrKey(3))
            Return objuna.FnDelUnAuthRecs(strUnqID, strScrID, strKey, "")
        End Function

        ''' <summary>Writes each instrument of the grid into the batch, replacing one of the same number.</summary>
        Private Sub FnWriteGrid(ByVal strUnqID As String, ByVal xmlDoc As XmlDocument, ByVal strBrID As String, ByVal strBatchID As String)
            For Each drGrd As DataRow In objClr.FnGrid(xmlDoc, "DataGrid1").Rows
                objDA.FuncExecNonQuery(strUnqID, "INSERT INTO BRS_tOWClrEntrydtl (BrID, BatchID, InstrNo, SubBatchID, InstrType, IssueDate, TxnAmount, DrawBankCode, DrawBankBranchCode, Drawername, PrdID, AcctID, DAcctID, BatchTotalAmount) VALUES (@p0, @p1, @p2, COALESCE(@p3, 1), @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13) " &
                    "ON DUPLICATE KEY UPDATE SubBatchID = COALESCE(@p3, 1), InstrType = @p4, IssueDate = @p5, TxnAmount = @p6, DrawBankCode = @p7, DrawBankBranchCode = @p8, Drawername = @p9, PrdID = @p10, AcctID = @p11, DAcctID = @p12, BatchTotalAmount = @p13",
                    strBrID, strBatchID, objClr.FnCol(drGrd, "InstrNo"), objClr.FnNull(objClr.FnCol(drGrd, "SubBatchID")), objClr.FnCol(drGrd, "InstrType"), objClr.FnCol(drGrd, "IssueDate"), objClr.FnNull(objClr.FnCol(drGrd, "TxnAmount")),
                    objClr.FnCol(drGrd, "DrawBankCode"), objClr.FnCol(drGrd, "DrawBankBranchCode"), objClr.FnCol(drGrd, "Drawername"), objClr.FnCol(drGrd, "PrdID"), objClr.FnCol(drGrd, "AcctID"), objClr.FnCol(drGrd, "DAcctID"), objClr.FnNull(objClr.FnCol(drGrd, "BatchTotalAmount")))
            Next
        End Sub
    End Class
End Namespace
