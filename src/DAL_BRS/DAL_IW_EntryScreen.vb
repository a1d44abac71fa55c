Namespace DAL_BRS
    ''' <summary>
    ''' Inward clearing batches (BRS_tIWClrEntry: one row per instrument, Status A approved, P waiting
    ''' for approval, R rejected) and their history (BRS_tIWClrEntry_H), as the inward entry screen
    ''' keeps them: a batch is keyed by BrID, LodgementDate and BatchID, its header is the screen table
    ''' BRS_tIWClrEntry and its instruments are the ITEMDET rows of TBLCONTROL.DataGrid1.
    ''' DAL_InwardClearingEntry inherits the members that both entry screens share.
    ''' </summary>
    Public Class DAL_IW_EntryScreen
        Protected objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Protected objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Public Property ScrXmlSchema As String

        ''' <summary>The instrument columns that a grid row may carry.</summary>
        Protected Shared ReadOnly arrItemCols() As String = {"Rownum", "AcctBrID", "AcctPrID", "AcctID", "DAcctID", "InstrNo", "InstrDate", "InstrType", "ClrType", "TxnAmount", "Favouring", "DrawBankCode", "DrawBankBranchCode", "FileSNo", "FileBatchNo", "FileSortCode", "FileTC"}
        Protected Const strItemSel As String = "Rownum, AcctBrID, AcctPrID, AcctID, DAcctID, InstrNo, InstrDate, InstrType, ClrType, TxnAmount, Favouring, DrawBankCode, DrawBankBranchCode, FileSNo, FileBatchNo, FileSortCode, FileTC"

        ''' <summary>The batch number that the next inward batch of the lodgement date takes: one past the highest stored.</summary>
        Public Function FnBRS_sSetNextVal(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBusnsDt As String) As String()
            Return New String() {"-1", objDA.FuncExecScalar(strUnqID, "SELECT COALESCE(MAX(CAST(BatchID AS UNSIGNED)), 0) + 1 FROM BRS_tIWClrEntry WHERE LodgementDate = @p0", strBusnsDt)}
        End Function

        ''' <summary>"-1" where the batch is stored, else "0".</summary>
        Public Function FnCLRCHKBatch(ByVal strUnqID As String, ByVal strBrID As String, ByVal strLodgementDt As String, ByVal strBatchID As String) As String()
            Return New String() {If(objDA.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM BRS_tIWClrEntry WHERE BrID = @p0 AND LodgementDate = @p1 AND BatchID = @p2", strBrID, strLodgementDt, strBatchID) = "0", "0", "-1"), ""}
        End Function

        ''' <summary>The batch's instruments in their order: "-1" with them, or "0" where there are none.</summary>
        Public Function FnCLR_sOWCGrdins(ByVal strUnqID As String, ByVal strBrID As String, ByVal strLodgementDt As String, ByVal strBatchID As String) As String()
            Return FnRows(objDA.FuncExecDataset(strUnqID, "SELECT " & strItemSel & " FROM BRS_tIWClrEntry WHERE BrID = @p0 AND LodgementDate = @p1 AND BatchID = @p2 ORDER BY Rownum", strBrID, strLodgementDt, strBatchID), "0")
        End Function

        ''' <summary>
        ''' Stores the batch's instruments, made by strUsrID at strDtTime: approved (intAppStatus 1,
        ''' with LSTAPPRVDBY and LSTAPPRVDDT of the header where it carries them) or waiting for
        ''' approval (0).
        ''' </summary>
        Public Function FnInsertINCHKBooking(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strXml As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal strApprove As String, ByVal strSendToEdit As String, ByVal intAppStatus As Integer, ByVal strMode As String, ByVal strLang As String, ByVal strAllowOverride As String) As String()
            Dim xmlHdr As Xml.XmlNode = FnRowNode(strXml, "BRS_tIWClrEntry")
            FnInsertItems(strUnqID, "LodgementDate", FnCell(xmlHdr, "BrID"), FnCell(xmlHdr, "LodgementDate"), FnCell(xmlHdr, "BatchID"), FnGrid(FnRowNode(strXml, "TBLCONTROL")), If(intAppStatus = 1, "A", "P"), strUsrID, strDtTime, FnCell(xmlHdr, "LSTAPPRVDBY"), FnCell(xmlHdr, "LSTAPPRVDDT"))
            Return New String() {"-1", ""}
        End Function

        ''' <summary>
        ''' Changes the batch after keeping its rows in the history. "A" approves it (LSTAPPRVDBY and
        ''' LSTAPPRVDDT of the header, else the user) and "R" rejects it ("0" where it is not stored);
        ''' any other mode replaces its instruments with the grid's, waiting for approval, and answers
        ''' "0" without a change where an instrument is dated more than six months before the
        ''' lodgement date.
        ''' </summary>
        Public Function FnBRS_sUPDINCLRCashBooking(ByVal strMnuID As String, ByVal strUnqID As String, ByVal strXml As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal strAllowOverride As String, ByVal strFlag As String, ByVal intStep As Integer, ByVal strMode As String, ByVal strLang As String) As String()
            Dim xmlHdr As Xml.XmlNode = FnRowNode(strXml, "BRS_tIWClrEntry")
            Dim strBrID As String = FnCell(xmlHdr, "BrID")
            Dim strLodgementDt As String = FnCell(xmlHdr, "LodgementDate")
            Dim strBatchID As String = FnCell(xmlHdr, "BatchID")
            Select Case strMode
                Case "A"
                    Return FnSetStatus(strUnqID, "LodgementDate", strBrID, strLodgementDt, strBatchID, "A", If(FnCell(xmlHdr, "LSTAPPRVDBY") = "", strUsrID, FnCell(xmlHdr, "LSTAPPRVDBY")), If(FnCell(xmlHdr, "LSTAPPRVDDT") = "", strDtTime, FnCell(xmlHdr, "LSTAPPRVDDT")))
                Case "R"
                    Return FnSetStatus(strUnqID, "LodgementDate", strBrID, strLodgementDt, strBatchID, "R", "", "")
            End Select
            Return FnReplaceItems(strUnqID, "LodgementDate", strBrID, strLodgementDt, strBatchID, FnGrid(FnRowNode(strXml, "TBLCONTROL")), "P", strUsrID, strDtTime)
        End Function

        ''' <summary>
        ''' The grid's instruments whose number is already stored for the same account in another
        ''' batch, as a table with the column InstrNo.
        ''' </summary>
        Public Function FnBRS_sValidCheque(ByVal strUnqID As String, ByVal strXml As String) As DataSet
            Dim xmlHdr As Xml.XmlNode = FnRowNode(strXml, "BRS_tIWClrEntry")
            Dim dtRtn As New DataTable("Table")
            dtRtn.Columns.Add("InstrNo", GetType(String))
            For Each drItem As DataRow In FnGrid(FnRowNode(strXml, "TBLCONTROL")).Rows
                If objDA.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM BRS_tIWClrEntry WHERE AcctID = @p0 AND InstrNo = @p1 AND NOT (BrID = @p2 AND LodgementDate <=> @p3 AND BatchID = @p4)", FnItem(drItem, "AcctID"), FnItem(drItem, "InstrNo"), FnCell(xmlHdr, "BrID"), FnCell(xmlHdr, "LodgementDate"), FnCell(xmlHdr, "BatchID")) <> "0" Then
                    dtRtn.Rows.Add(FnItem(drItem, "InstrNo"))
                End If
            Next
            Dim dsRtn As New DataSet
            dsRtn.Tables.Add(dtRtn)
            Return dsRtn
        End Function

        ''' <summary>The history row strPKID: "-1" with it, or "1" where there is none.</summary>
        Public Function FnGetHist(ByVal strUnqID As String, ByVal strPKID As String) As String()
            Return FnRows(objDA.FuncExecDataset(strUnqID, "SELECT BrID, BusnsDt, LodgementDate, BatchID, " & strItemSel & ", Status, CrtdBy, CrtdDt, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt FROM BRS_tIWClrEntry_H WHERE PKID = @p0", strPKID), "1")
        End Function

        ''' <summary>The instruments entered for an account of the branch: "-1" with them, or "1" where there are none.</summary>
        Public Function Fngetdata(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnRows(objDA.FuncExecDataset(strUnqID, "SELECT BrID, BusnsDt, LodgementDate, BatchID, " & strItemSel & " FROM BRS_tIWClrEntry WHERE BrID = @p0 AND AcctPrID = @p1 AND AcctID = @p2 ORDER BY BatchID, Rownum", strBrID, strPrdID, strAcctID), "1")
        End Function

        ''' <summary>
        ''' The instruments of the branch dated up to strToChqDt for the product and account: "-1"
        ''' with them (Table) and their total (Table1, column Amount), or "0" where there are none.
        ''' </summary>
        Public Function FnBRS_sSelBillsView(ByVal strUnqID As String, ByVal strBrID As String, ByVal strToChqDt As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Const strWhere As String = " FROM BRS_tIWClrEntry WHERE BrID = @p0 AND InstrDate <= @p1 AND AcctPrID = @p2 AND AcctID = @p3"
            Return FnRows(objDA.FuncExecDataset(strUnqID, "SELECT BrID, BusnsDt, LodgementDate, BatchID, Rownum, InstrNo, InstrDate, TxnAmount, Favouring, DrawBankCode, Status" & strWhere & " ORDER BY InstrDate, BatchID, Rownum; SELECT SUM(TxnAmount) AS Amount" & strWhere, strBrID, strToChqDt, strPrdID, strAcctID), "0")
        End Function

        ''' <summary>Deletes the batch strScrMVal ("LodgementDate|BrID|BatchID"): "-1", or "0" where it is not stored.</summary>
        Public Overridable Function FndeleteAst(ByVal strUnqID As String, ByVal strScrID As String, ByVal strScrMVal As String, ByVal strRecStatus As String, ByVal strAllowOverride As String) As String()
            Dim arrKey() As String = Split(strScrMVal, "|")
            Return FnDelete(strUnqID, "LodgementDate", arrKey(1), arrKey(0), arrKey(2))
        End Function

        Protected Function FnDelete(ByVal strUnqID As String, ByVal strDtCol As String, ByVal strBrID As String, ByVal strDt As String, ByVal strBatchID As String) As String()
            Dim intRows As Integer = objDA.FuncExecNonQuery(strUnqID, "DELETE FROM BRS_tIWClrEntry WHERE BrID = @p0 AND " & strDtCol & " = @p1 AND BatchID = @p2", strBrID, strDt, strBatchID)
            Return New String() {If(intRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>Inserts the grid's instruments under the batch key; strDtCol is the key's date column.</summary>
        Protected Sub FnInsertItems(ByVal strUnqID As String, ByVal strDtCol As String, ByVal strBrID As String, ByVal strDt As String, ByVal strBatchID As String, ByVal dtItems As DataTable, ByVal strStatus As String, ByVal strCrtdBy As String, ByVal strCrtdDt As String, ByVal strApprvdBy As String, ByVal strApprvdDt As String)
            For Each drItem As DataRow In dtItems.Rows
                Dim lstVal As New List(Of Object) From {strBrID, strDt, strBatchID, strStatus, strCrtdBy, strCrtdDt, FnNull(strApprvdBy), FnNull(strApprvdDt)}
                Dim strCols As String = "BrID, " & strDtCol & ", BatchID, Status, CrtdBy, CrtdDt, LstApprvdBy, LstApprvdDt"
                For Each strCol As String In arrItemCols
                    If dtItems.Columns.Contains(strCol) Then
                        strCols &= ", " & strCol
                        lstVal.Add(FnNull(FnItem(drItem, strCol)))
                    End If
                Next
                Dim strParams As String = String.Join(", ", Enumerable.Range(0, lstVal.Count).Select(Function(IT) "@p" & IT))
                objDA.FuncExecNonQuery(strUnqID, "INSERT INTO BRS_tIWClrEntry (" & strCols & ") VALUES (" & strParams & ")", lstVal.ToArray())
            Next
        End Sub

        ''' <summary>
        ''' Replaces the batch's instruments with dtItems after keeping the old rows in the history;
        ''' the batch keeps who made it. "0" without a change where an instrument is dated more than
        ''' six months before the batch's date.
        ''' </summary>
        Protected Function FnReplaceItems(ByVal strUnqID As String, ByVal strDtCol As String, ByVal strBrID As String, ByVal strDt As String, ByVal strBatchID As String, ByVal dtItems As DataTable, ByVal strStatus As String, ByVal strModBy As String, ByVal strModDt As String) As String()
            For Each drItem As DataRow In dtItems.Rows
                If FnItem(drItem, "InstrDate") <> "" AndAlso strDt <> "" AndAlso CDate(FnItem(drItem, "InstrDate")) < CDate(strDt).AddMonths(-6) Then Return New String() {"0", ""}
            Next
            Dim dsMade As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT CrtdBy, CrtdDt FROM BRS_tIWClrEntry WHERE BrID = @p0 AND " & strDtCol & " = @p1 AND BatchID = @p2 LIMIT 1", strBrID, strDt, strBatchID)
            Dim strCrtdBy As String = If(dsMade.Tables(0).Rows.Count = 0, strModBy, dsMade.Tables(0).Rows(0)("CrtdBy"))
            Dim strCrtdDt As String = If(dsMade.Tables(0).Rows.Count = 0, strModDt, dsMade.Tables(0).Rows(0)("CrtdDt"))
            FnKeepHist(strUnqID, strDtCol, strBrID, strDt, strBatchID)
            FnDelete(strUnqID, strDtCol, strBrID, strDt, strBatchID)
            FnInsertItems(strUnqID, strDtCol, strBrID, strDt, strBatchID, dtItems, strStatus, strCrtdBy, strCrtdDt, "", "")
            objDA.FuncExecNonQuery(strUnqID, "UPDATE BRS_tIWClrEntry SET LstModBy = @p3, LstModDt = @p4 WHERE BrID = @p0 AND " & strDtCol & " = @p1 AND BatchID = @p2", strBrID, strDt, strBatchID, FnNull(strModBy), FnNull(strModDt))
            Return New String() {"-1", ""}
        End Function

        ''' <summary>Sets the batch's status (with its approver where given) after keeping its rows in the history; "0" where it is not stored.</summary>
        Protected Function FnSetStatus(ByVal strUnqID As String, ByVal strDtCol As String, ByVal strBrID As String, ByVal strDt As String, ByVal strBatchID As String, ByVal strStatus As String, ByVal strApprvdBy As String, ByVal strApprvdDt As String) As String()
            FnKeepHist(strUnqID, strDtCol, strBrID, strDt, strBatchID)
            Dim strSet As String = If(strApprvdBy = "", "Status = @p3", "Status = @p3, LstApprvdBy = @p4, LstApprvdDt = @p5")
            Dim intRows As Integer = objDA.FuncExecNonQuery(strUnqID, "UPDATE BRS_tIWClrEntry SET " & strSet & " WHERE BrID = @p0 AND " & strDtCol & " = @p1 AND BatchID = @p2", strBrID, strDt, strBatchID, strStatus, strApprvdBy, strApprvdDt)
            Return New String() {If(intRows > 0, "-1", "0"), ""}
        End Function

        Private Sub FnKeepHist(ByVal strUnqID As String, ByVal strDtCol As String, ByVal strBrID As String, ByVal strDt As String, ByVal strBatchID As String)
            Const strCols As String = "BrID, BusnsDt, LodgementDate, BatchID, " & strItemSel & ", Status, CrtdBy, CrtdDt, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt"
            objDA.FuncExecNonQuery(strUnqID, "INSERT INTO BRS_tIWClrEntry_H (" & strCols & ") SELECT " & strCols & " FROM BRS_tIWClrEntry WHERE BrID = @p0 AND " & strDtCol & " = @p1 AND BatchID = @p2", strBrID, strDt, strBatchID)
        End Sub

        ''' <summary>"-1" with the rows as XML, or strNone where there are none.</summary>
        Protected Function FnRows(ByVal ds As DataSet, ByVal strNone As String) As String()
            If ds.Tables(0).Rows.Count = 0 Then Return New String() {strNone, ""}
            Return New String() {"-1", objTDll.FnDSToXML(ds)}
        End Function

        ''' <summary>
        ''' The first row element named strTable (in any case) of a screen XML. The callers pass the
        ''' DataSet's XML as it is or with its escaped grids turned into plain XML, so it is read as a
        ''' document rather than a DataSet.
        ''' </summary>
        Protected Function FnRowNode(ByVal strXml As String, ByVal strTable As String) As Xml.XmlNode
            Dim xmlDoc As New Xml.XmlDocument
            xmlDoc.LoadXml(strXml)
            For Each xmlNode As Xml.XmlNode In xmlDoc.SelectNodes("//*")
                If String.Equals(xmlNode.LocalName, strTable, StringComparison.OrdinalIgnoreCase) Then Return xmlNode
            Next
            Return Nothing
        End Function

        ''' <summary>The text of the row's column strCol (in any case), or "".</summary>
        Protected Function FnCell(ByVal xmlRow As Xml.XmlNode, ByVal strCol As String) As String
            If xmlRow Is Nothing Then Return ""
            For Each xmlNode As Xml.XmlNode In xmlRow.ChildNodes
                If String.Equals(xmlNode.LocalName, strCol, StringComparison.OrdinalIgnoreCase) Then Return xmlNode.InnerText
            Next
            Return ""
        End Function

        ''' <summary>The ITEMDET rows of the row's DataGrid1, whether it holds them escaped or as XML.</summary>
        Protected Function FnGrid(ByVal xmlRow As Xml.XmlNode) As DataTable
            Dim strGrid As String = ""
            If xmlRow IsNot Nothing Then
                For Each xmlNode As Xml.XmlNode In xmlRow.ChildNodes
                    If String.Equals(xmlNode.LocalName, "DataGrid1", StringComparison.OrdinalIgnoreCase) Then
                        strGrid = If(xmlNode.SelectSingleNode(".//ITEMDET") Is Nothing, xmlNode.InnerText, xmlNode.InnerXml)
                    End If
                Next
            End If
            Dim dsGrid As DataSet = objTDll.FnXMLToDS(strGrid)
            If dsGrid.Tables.Contains("ITEMDET") Then Return dsGrid.Tables("ITEMDET")
            Return New DataTable("ITEMDET")
        End Function

        Protected Shared Function FnItem(ByVal drItem As DataRow, ByVal strCol As String) As String
            If Not drItem.Table.Columns.Contains(strCol) OrElse IsDBNull(drItem(strCol)) Then Return ""
            Return Trim(drItem(strCol))
        End Function

        Protected Shared Function FnNull(ByVal strVal As String) As Object
            If strVal Is Nothing OrElse strVal = "" Then Return Nothing
            Return strVal
        End Function
    End Class
End Namespace
