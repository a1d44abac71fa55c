Imports WELNONO.OM_BRS

''' <summary>
''' Exercises the inward clearing entry screen, which stores one BRS_tIWClrEntry row per grid line
''' of a branch's batch, keyed by business date and batch number. Tables wraps a grid from Grid into
''' the request XML, and ReqIce stamps an evLogTime on the event before it reaches the entry points
''' under test. The menu ID decides the path: under ICE a new batch is stored already approved by
''' Auto. A menu registered in TT_tMnuApprv with ApprvReq Y instead keeps the batch at P, queued in
''' TT_tUnAuth under branch|date|batch, until a different user approves it. Each test uses a fresh
''' branch key so its batches stay apart.
''' </summary>
Public Class OM_InwardClearingEntryTests
    ''' <summary>The screen's tables: branch (with the grid of instruments), business date 2026-12-15 and batch.</summary>
    Private Shared Function Tables(ByVal strBr As String, ByVal strBatch As String, Optional ByVal strGrid As String = "", Optional ByVal strPKID As String = "0", Optional ByVal strExtra As String = "") As String
        ' The grid travels as the text of DataGrid1, so SecurityElement.Escape turns its markup
        ' into entities. strExtra appends further tables, such as the view filters.
        Return "<SAM_tBrMst><BrID>" & strBr & "</BrID><AssetCode /><DataGrid1>" & Security.SecurityElement.Escape(strGrid) & "</DataGrid1></SAM_tBrMst><BRS_tIWClrEntry><BusnsDt>2026-12-15</BusnsDt><BatchID>" & strBatch & "</BatchID></BRS_tIWClrEntry><TBLCONTROLDEF><HDU_PK_ID>" & strPKID & "</HDU_PK_ID><DynTlBrChange /></TBLCONTROLDEF><TBLOMTASK><CTLID /></TBLOMTASK>" & strExtra
    End Function

    ''' <summary>A grid of instruments of account SB 1001, each "InstrNo|InstrDate|TxnAmount".</summary>
    Private Shared Function Grid(ByVal ParamArray arrItems() As String) As String
        ' Rownum numbers the lines from 1, which is how Stored picks a line. Favouring is sent
        ' escaped and is stored with its angle brackets restored.
        Dim strGrid As String = "<NewDataSet>"
        For IT As Integer = 0 To arrItems.Length - 1
            ' Each item splits as InstrNo|InstrDate|TxnAmount, so any amount text, including a
            ' non-numeric one such as abc, reaches the screen unchecked.
            Dim arrItem() As String = Split(arrItems(IT), "|")
            strGrid &= "<ITEMDET Rownum=""" & IT + 1 & """ AcctBrID=""001"" AcctPrID=""SB"" AcctID=""1001"" InstrNo=""" & arrItem(0) & """ InstrDate=""" & arrItem(1) & """ TxnAmount=""" & arrItem(2) & """ Favouring=""Traders &lt;Pune&gt;"" />"
        Next
        Return strGrid & "</NewDataSet>"
    End Function

    ''' <summary>
    ''' This shared two-line grid is used by most tests: 100001 for 1500 and 100002 for 250.50,
    ''' which total 1750.50 in the view and in the batch list.
    ''' </summary>
    Private Shared ReadOnly strGrid2 As String = Grid("100001|2026-12-10|1500", "100002|2026-12-12|250.50")

    Private Shared Function ReqIce(ByVal strTag As String, ByVal strUsr As String, ByVal strTables As String, Optional ByVal strMnu As String = "ICE") As String
        ' Adds evLogTime as the first attribute of the EVENT element in the request built by Req.
        Return Req(strTag, strUsr, strTables, strMnu).Replace("<EVENT ", "<EVENT evLogTime=""10:00:00"" ")
    End Function

    Private Shared Function SetToDB(ByVal strTag As String, ByVal strUsr As String, ByVal strTables As String, Optional ByVal strMnu As String = "ICE") As String()
        Return New OM_InwardClearingEntry().FnSetToDB(ReqIce(strTag, strUsr, strTables, strMnu))
    End Function

    Private Shared Function Fetch(ByVal strTag As String, ByVal strTables As String, Optional ByVal strMnu As String = "ICE") As String()
        Return New OM_InwardClearingEntry().FnFetchFrmDB(ReqIce(strTag, "U1", strTables, strMnu))
    End Function

    Private Shared Function Stored(ByVal strBr As String, ByVal strCol As String, Optional ByVal strRow As String = "1") As String
        ' Reads one column of one line of batch 1 on the business date. strCol is spliced in so
        ' expressions such as CONCAT_WS work, and a missing line reads as empty.
        Return Scalar("SELECT " & strCol & " FROM BRS_tIWClrEntry WHERE BrID = @p0 AND BusnsDt = '2026-12-15' AND BatchID = '1' AND Rownum = @p1", strBr, strRow)
    End Function

    Private Shared Function ApprovalMenu() As String
        ' Registers a fresh menu that requires approval, so saves made under it are queued instead
        ' of being approved at once.
        Dim strMnu As String = NewKey("M")
        Sql("INSERT INTO TT_tMnuApprv (MnuID, ApprvReq) VALUES (@p0, 'Y')", strMnu)
        Return strMnu
    End Function

    <Fact>
    Public Sub InitPageProposesBranchDateAndFirstBatch()
        ' Init fills the empty branch and batch with branch 001, the business date and batch 1.
        Dim ds As DataSet = Reply(New OM_InwardClearingEntry().FnInitPage(ReqIce("N", "U1", Tables("", "")))(1))
        Assert.Equal("001", Cell(ds, "SAM_tBrMst", "BrID"))
        Assert.Equal("2026-12-15", Cell(ds, "BRS_tIWClrEntry", "BusnsDt"))
        Assert.Equal("1", Cell(ds, "BRS_tIWClrEntry", "BatchID"))
    End Sub

    <Fact>
    Public Sub NewBatchIsStoredApprovedAndItsKeyIsThenTaken()
        Dim strBr As String = NewKey("B")
        ' An N fetch of an unused key answers -1. Once the batch exists, the same fetch answers 1
        ' with V023.
        Assert.Equal("-1", Fetch("N", Tables(strBr, "1"))(0))
        ' Under ICE, a new confirm stores both lines already at Status A with LstApprvdBy Auto and
        ' answers P020.
        Assert.Contains("ID=""P020""", SetToDB("NC", "MAKER", Tables(strBr, "1", strGrid2))(1))
        Assert.Equal("A", Stored(strBr, "Status", "2"))
        Assert.Equal("Auto", Stored(strBr, "LstApprvdBy"))
        Assert.Equal("250.50", Stored(strBr, "TxnAmount", "2"))

        Dim arrRtn() As String = Fetch("N", Tables(strBr, "1"))
        Assert.Equal("1", arrRtn(0))
        Assert.Contains("ID=""V023""", arrRtn(1))
        ' Saving the same key again is refused with V023, so only the first two rows remain.
        Assert.Contains("ID=""V023""", SetToDB("NC", "MAKER", Tables(strBr, "1", strGrid2))(1))
        Assert.Equal("2", Scalar("SELECT COUNT(*) FROM BRS_tIWClrEntry WHERE BrID = @p0", strBr))
    End Sub

    <Fact>
    Public Sub BusinessRuleFailureRefusesTheBatch()
        Dim strMnu As String = NewKey("M")
        ' A business rule for this menu in mode NC on BatchID makes the save of batch 1 answer 0
        ' with V007, and no line is stored.
        Sql("INSERT INTO BR_tRule (MnuID, Mode, TblName, FldName, Oprtr, Val, MsgID) VALUES (@p0, 'NC', 'BRS_tIWClrEntry', 'BatchID', '<>', '1', 'V002')", strMnu)
        Dim strBr As String = NewKey("B")
        Dim arrRtn() As String = SetToDB("NC", "MAKER", Tables(strBr, "1", strGrid2), strMnu)
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""V007""", arrRtn(1))
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM BRS_tIWClrEntry WHERE BrID = @p0", strBr))
    End Sub

    <Fact>
    Public Sub BatchUnderApprovalWaitsForAnotherUser()
        Dim strMnu As String = ApprovalMenu()
        Dim strBr As String = NewKey("B")
        ' Under the approval menu the batch is stored at Status P and the reply is P006; its queue
        ' key is branch|date|batch.
        Assert.Contains("ID=""P006""", SetToDB("NC", "MAKER", Tables(strBr, "1", strGrid2), strMnu)(1))
        Assert.Equal("P", Stored(strBr, "Status"))
        Dim strPKID As String = Scalar("SELECT PKID FROM TT_tUnAuth WHERE MnuID = @p0 AND KeyVal = @p1", strMnu, strBr & "|2026-12-15|1")

        ' A U fetch by queue PKID reloads the batch's branch even though the request's branch and
        ' batch are empty.
        Dim ds As DataSet = Reply(Fetch("U", Tables("", "", "", strPKID), strMnu)(1))
        Assert.Equal(strBr, Cell(ds, "SAM_tBrMst", "BrID"))

        ' The maker's own approval answers 0 with P007. The checker's approval then sets Status A
        ' and LstApprvdBy and removes the queue row.
        Dim arrRtn() As String = SetToDB("A", "MAKER", Tables(strBr, "1", strGrid2), strMnu)
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""P007""", arrRtn(1))
        Assert.Contains("ID=""P003""", SetToDB("A", "CHECKER", Tables(strBr, "1", strGrid2), strMnu)(1))
        Assert.Equal("A", Stored(strBr, "Status"))
        Assert.Equal("CHECKER", Stored(strBr, "LstApprvdBy"))
        Assert.Equal("", Scalar("SELECT PKID FROM TT_tUnAuth WHERE PKID = @p0", strPKID))
    End Sub

    <Fact>
    Public Sub ModifyFetchShowsTheBatchInItsGrid()
        Dim strBr As String = NewKey("B")
        SetToDB("NC", "MAKER", Tables(strBr, "1", strGrid2))
        Dim ds As DataSet = Reply(Fetch("M", Tables(strBr, "1"))(1))
        ' The grid comes back as XML text inside DataGrid1 and is parsed again; both lines are
        ' present and the second is 100002.
        Dim dsGrid As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(Cell(ds, "SAM_tBrMst", "DataGrid1"))
        Assert.Equal(2, dsGrid.Tables("ITEMDET").Rows.Count)
        Assert.Equal("100002", CStr(dsGrid.Tables("ITEMDET").Rows(1)("InstrNo")))
        ' A successful modify fetch here sets DynTlBrChange to F|Y.
        Assert.Equal("F|Y", Cell(ds, "TBLCONTROLDEF", "DynTlBrChange"))

        ' Batch 2 does not exist, so the fetch answers 1 with V017.
        Dim arrRtn() As String = Fetch("M", Tables(strBr, "2"))
        Assert.Equal("1", arrRtn(0))
        Assert.Contains("ID=""V017""", arrRtn(1))
    End Sub

    <Fact>
    Public Sub ModifyReplacesTheInstrumentsQueuesThemAndKeepsHistory()
        Dim strBr As String = NewKey("B")
        SetToDB("NC", "MAKER", Tables(strBr, "1", strGrid2))
        Assert.Contains("ID=""P001""", SetToDB("MC", "MAKER", Tables(strBr, "1", Grid("100001|2026-12-10|1750")))(1))
        Assert.Equal("1750.00 Traders <Pune>", Stored(strBr, "CONCAT_WS(' ', TxnAmount, Favouring)"))
        Assert.Equal("", Stored(strBr, "TxnAmount", "2"))
        Assert.Equal("P", Stored(strBr, "Status"))
        Assert.Equal("MAKER", Stored(strBr, "CrtdBy"))
        Assert.Equal("1", Scalar("SELECT COUNT(*) FROM TT_tUnAuth WHERE MnuID = 'ICE' AND KeyVal = @p0", strBr & "|2026-12-15|1"))

        ' Modifying copies the old lines into BRS_tIWClrEntry_H. The lowest history PKID holds the
        ' original 1500 line, which an H fetch returns under SAM_tPDC.
        Dim strPKID As String = Scalar("SELECT MIN(PKID) FROM BRS_tIWClrEntry_H WHERE BrID = @p0", strBr)
        Dim ds As DataSet = Reply(Fetch("H", Tables(strBr, "1", "", strPKID))(1))
        Assert.Equal("1500.00", Cell(ds, "SAM_tPDC", "TxnAmount"))
        ' An H fetch of a PKID with no history row answers P019.
        Assert.Contains("ID=""P019""", Fetch("H", Tables(strBr, "1", "", "-5"))(1))
    End Sub

    <Fact>
    Public Sub DirectModifyRefusesAnInstrumentOlderThanSixMonths()
        Dim strBr As String = NewKey("B")
        SetToDB("NC", "MAKER", Tables(strBr, "1", strGrid2))
        ' MF applies a modify directly. A line dated one day more than six months before the
        ' business date is refused with V007, and the stored 1500.00 is left alone.
        Dim arrRtn() As String = SetToDB("MF", "MAKER", Tables(strBr, "1", Grid("100009|2026-06-14|90")))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""V007""", arrRtn(1))
        Assert.Equal("1500.00", Stored(strBr, "TxnAmount"))

        ' Tag F with a date exactly six months back is accepted with P001, stored as 90.00 and
        ' left at Status A.
        Assert.Contains("ID=""P001""", SetToDB("F", "MAKER", Tables(strBr, "1", Grid("100009|2026-06-15|90")))(1))
        Assert.Equal("90.00", Stored(strBr, "TxnAmount"))
        Assert.Equal("A", Stored(strBr, "Status"))
    End Sub

    <Fact>
    Public Sub FailedChangeIsNeitherQueuedNorHalfStored()
        Dim strBr As String = NewKey("B")
        SetToDB("NC", "MAKER", Tables(strBr, "1", strGrid2))
        ' A refused MC leaves no ICE queue row for the batch.
        Dim arrRtn() As String = SetToDB("MC", "MAKER", Tables(strBr, "1", Grid("100009|2026-06-14|90")))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""V007""", arrRtn(1))
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM TT_tUnAuth WHERE MnuID = 'ICE' AND KeyVal = @p0", strBr & "|2026-12-15|1"))

        ' The abc amount makes MF throw, and both stored lines keep their old amounts, so the
        ' replace is not partly applied.
        Assert.ThrowsAny(Of Exception)(Function() SetToDB("MF", "MAKER", Tables(strBr, "1", Grid("100001|2026-12-10|1750", "100002|2026-12-12|abc"))))
        Assert.Equal("1500.00", Stored(strBr, "TxnAmount"))
        Assert.Equal("250.50", Stored(strBr, "TxnAmount", "2"))
    End Sub

    <Fact>
    Public Sub RejectSendsTheQueuedChangeBack()
        Dim strBr As String = NewKey("B")
        SetToDB("NC", "MAKER", Tables(strBr, "1", strGrid2))
        ' C by the maker queues the change. R by the checker answers P004 and sets both the entry
        ' and the queue row to R.
        SetToDB("C", "MAKER", Tables(strBr, "1", strGrid2))
        Assert.Contains("ID=""P004""", SetToDB("R", "CHECKER", Tables(strBr, "1", strGrid2))(1))
        Assert.Equal("R", Stored(strBr, "Status"))
        Assert.Equal("R", Scalar("SELECT Status FROM TT_tUnAuth WHERE MnuID = 'ICE' AND KeyVal = @p0", strBr & "|2026-12-15|1"))
        ' After a second C, the delete removes the batch, so a later reject answers 0 and leaves
        ' the queue row at P.
        SetToDB("C", "MAKER", Tables(strBr, "1", strGrid2))
        Call New OM_InwardClearingEntry().FnDeleteFrmDB(ReqIce("D", "MAKER", Tables(strBr, "1")))
        Assert.Equal("0", SetToDB("R", "CHECKER", Tables(strBr, "1", strGrid2))(0))
        Assert.Equal("P", Scalar("SELECT Status FROM TT_tUnAuth WHERE MnuID = 'ICE' AND KeyVal = @p0", strBr & "|2026-12-15|1"))
    End Sub

    <Fact>
    Public Sub ViewTotalsTheAccountsInstrumentsUpToTheDate()
        Dim strBr As String = NewKey("B")
        ' The third instrument is dated after ToChqDt, so only 1500 and 250.50 count: a total of
        ' 1750.50 over 2 cheques, and the grid lists 100002.
        SetToDB("NC", "MAKER", Tables(strBr, "1", Grid("100001|2026-12-10|1500", "100002|2026-12-12|250.50", "100003|2027-01-05|99")))
        ' The view reads its date range and account from TBLCONTROL and BRS_tBillsReceivDet,
        ' appended through strExtra. Product SB and account 1001 match the grid lines.
        Dim strView As String = "<TBLCONTROL><BrID>" & strBr & "</BrID><ProcessDt>2026-12-15</ProcessDt><FromChqDt>2026-12-01</FromChqDt><ToChqDt>2026-12-31</ToChqDt><DataGrid1 /></TBLCONTROL><BRS_tBillsReceivDet><BRSPrdId>SB</BRSPrdId><BRSAcctId>1001</BRSAcctId><TotalChequeAmount /><ToChequeNo /></BRS_tBillsReceivDet>"
        Dim ds As DataSet = Reply(Fetch("V", Tables(strBr, "1", "", "0", strView))(1))
        Assert.Equal("1750.50", Cell(ds, "BRS_tBillsReceivDet", "TotalChequeAmount"))
        Assert.Equal("2", Cell(ds, "BRS_tBillsReceivDet", "ToChequeNo"))
        Assert.Contains("100002", Cell(ds, "TBLCONTROL", "DataGrid1"))

        ' An account with no instruments answers 1 with P019.
        Dim arrRtn() As String = Fetch("V", Tables(strBr, "1", "", "0", strView.Replace("<BRSAcctId>1001", "<BRSAcctId>9999")))
        Assert.Equal("1", arrRtn(0))
        Assert.Contains("ID=""P019""", arrRtn(1))
    End Sub

    <Fact>
    Public Sub DraftIsSavedLoadedAndConfirmed()
        Dim strBr As String = NewKey("B")
        ' NFF saves a draft in TT_tDraft, keyed branch|date|batch, and answers P005.
        Assert.Contains("ID=""P005""", SetToDB("NFF", "MAKER", Tables(strBr, "1", strGrid2))(1))
        Dim strPKID As String = Scalar("SELECT PKID FROM TT_tDraft WHERE KeyVal = @p0", strBr & "|2026-12-15|1")
        ' A G fetch by draft PKID reloads the screen and keeps the PKID in HDU_PK_ID. The GC
        ' confirm sends it back, and the draft row is removed once the batch is stored at Status
        ' A.
        Dim ds As DataSet = Reply(Fetch("G", Tables("", "", "", strPKID))(1))
        Assert.Equal(strBr, Cell(ds, "SAM_tBrMst", "BrID"))
        Assert.Equal(strPKID, Cell(ds, "TBLCONTROLDEF", "HDU_PK_ID"))

        Assert.Contains("ID=""P020""", SetToDB("GC", "MAKER", Tables(strBr, "1", strGrid2, strPKID))(1))
        Assert.Equal("A", Stored(strBr, "Status"))
        Assert.Equal("", Scalar("SELECT PKID FROM TT_tDraft WHERE PKID = @p0", strPKID))
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheBatch()
        Dim strBr As String = NewKey("B")
        SetToDB("NC", "MAKER", Tables(strBr, "1", strGrid2))
        ' Delete answers -1 with P004 and removes all lines of the batch; a second delete of the
        ' now empty key answers 0.
        Dim arrRtn() As String = New OM_InwardClearingEntry().FnDeleteFrmDB(ReqIce("D", "MAKER", Tables(strBr, "1")))
        Assert.Equal("-1", arrRtn(0))
        Assert.Contains("ID=""P004""", arrRtn(1))
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM BRS_tIWClrEntry WHERE BrID = @p0", strBr))
        Assert.Equal("0", CStr(New OM_InwardClearingEntry().FnDeleteFrmDB(ReqIce("D", "MAKER", Tables(strBr, "1")))(0)))
    End Sub

    <Fact>
    Public Sub UIEventEnablesTheSecurityBoundsOnlyWhenChecked()
        ' With SecAmtChk N, the event answers TSK_DSB and clears SecPercentLBound to 0. With Y, it
        ' answers TSK_ENB and keeps the bound at 5.
        Dim strTables As String = "<SAM_tBrMst><SecAmtChk>N</SecAmtChk><SecPercentLBound>5</SecPercentLBound><SecPercentUBound>10</SecPercentUBound></SAM_tBrMst>"
        Dim ColnEntVar() As Collection = Nothing
        ' ColnEntVar is filled by Reply and then read for evTASKNAME to learn which task the event
        ' chose.
        Dim ds As DataSet = Reply(New OM_InwardClearingEntry().FnCallFrmUIEvent(ReqIce("N", "U1", strTables), "SecAmtChk", "OnChange")(1), ColnEntVar)
        Assert.Equal("TSK_DSB", New WELNONO.WELNONOGEN.clsWELNONOGEN().FnRtnEntColValue(ColnEntVar, "evTASKNAME"))
        Assert.Equal("0", Cell(ds, "SAM_tBrMst", "SecPercentLBound"))
        ds = Reply(New OM_InwardClearingEntry().FnCallFrmUIEvent(ReqIce("N", "U1", strTables.Replace(">N<", ">Y<")), "SecAmtChk", "OnChange")(1), ColnEntVar)
        Assert.Equal("TSK_ENB", New WELNONO.WELNONOGEN.clsWELNONOGEN().FnRtnEntColValue(ColnEntVar, "evTASKNAME"))
        Assert.Equal("5", Cell(ds, "SAM_tBrMst", "SecPercentLBound"))
    End Sub

    <Fact>
    Public Sub ExecuteDatasetListsTheBatchesWithTheirTotals()
        Dim strBr As String = NewKey("B")
        SetToDB("NC", "MAKER", Tables(strBr, "1", strGrid2))
        ' FnExecuteDataset gives exactly one row for this branch's batch: Items counts its 2 lines
        ' and Amount sums 1500 + 250.50 = 1750.50.
        Dim drBatch As DataRow = New OM_InwardClearingEntry().FnExecuteDataset().Tables(0).Select("BrID = '" & strBr & "'").Single()
        Assert.Equal("2", CStr(drBatch("Items")))
        Assert.Equal("1750.50", CStr(drBatch("Amount")))
    End Sub

    <Fact>
    Public Sub ListItemAnswersTheListOfThePurpose()
        Dim strPurpose As String = NewKey("L")
        Sql("INSERT INTO TT_tListItem (Purpose, ItemID, ItemDesc, SeqOrder) VALUES (@p0, 'L', 'Local clearing', 1)", strPurpose)
        ' The list comes back as XML whose rows land in a table named Table; the item's
        ' description is checked.
        Dim ds As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(New OM_InwardClearingEntry().FnRtnListItem(strPurpose, ReqIce("N", "U1", Tables("", ""))))
        Assert.Equal("Local clearing", Cell(ds, "Table", "ItemDesc"))
    End Sub
End Class
