Imports WELNONO.OM_BRS

''' <summary>
''' Tests of the inward clearing entry screen, whose batches of instruments are keyed by branch,
''' lodgement date and batch number. Most tests take a fresh branch from NewKey so stored counts are
''' their own.
''' </summary>
Public Class OM_IW_EntryScreenTests
    ''' <summary>The screen's tables: the batch header with the instrument being entered, and the grid of instruments.</summary>
    Private Shared Function Tables(ByVal strBr As String, ByVal strBatch As String, Optional ByVal strGrid As String = "", Optional ByVal strPKID As String = "0", Optional ByVal strDt As String = "2026-12-15", Optional ByVal strInstr As String = "<Rownum /><InstrNo>300001</InstrNo><TxnAmount>5000</TxnAmount>", Optional ByVal strExtra As String = "") As String
        ' The instrument being entered (strInstr) sits in the header table beside the batch keys,
        ' and the grid is escaped into DataGrid1 as text. strExtra adds further TBLCONTROL fields,
        ' as the view test does, and strPKID keys draft, queue and history fetches.
        Return "<BRS_tIWClrEntry><BRID>" & strBr & "</BRID><LodgementDate>" & strDt & "</LodgementDate><BatchID>" & strBatch & "</BatchID>" & strInstr & "<AcctBrID>001</AcctBrID><AcctPrID>CA</AcctPrID><AcctID>2001</AcctID><DAcctID /><InstrDate>2026-12-10</InstrDate><Favouring>B Traders &lt;Pune&gt;</Favouring><DrawBankCode>ICIC</DrawBankCode><DrawBankBranchCode /><FileSNo /><FileBatchNo /><FileSortCode /><FileTC /><AssetCode /></BRS_tIWClrEntry>" &
            "<TBLCONTROL><DataGrid1>" & Security.SecurityElement.Escape(strGrid) & "</DataGrid1>" & strExtra & "</TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & strPKID & "</HDU_PK_ID></TBLCONTROLDEF><TBLOMTASK><CTLID /></TBLOMTASK>"
    End Function

    ''' <summary>A grid of instruments, each "InstrNo|InstrDate|TxnAmount" or "InstrNo|InstrDate|TxnAmount|AcctID" (account CA 2001 by default).</summary>
    Private Shared Function Grid(ByVal ParamArray arrItems() As String) As String
        Dim strGrid As String = "<NewDataSet>"
        For IT As Integer = 0 To arrItems.Length - 1
            ' Appending "|2001" supplies a default account. With three fields it becomes element
            ' 3; with four, the caller's account stays element 3 and the extra field is not read.
            ' Example: "300001|d|5000" splits to 300001, d, 5000, 2001.
            Dim arrItem() As String = Split(arrItems(IT) & "|2001", "|")
            ' Rownum is the item's position, counted from 1.
            strGrid &= "<ITEMDET Rownum=""" & IT + 1 & """ AcctBrID=""001"" AcctPrID=""CA"" AcctID=""" & arrItem(3) & """ InstrNo=""" & arrItem(0) & """ InstrDate=""" & arrItem(1) & """ TxnAmount=""" & arrItem(2) & """ />"
        Next
        Return strGrid & "</NewDataSet>"
    End Function

    ''' <summary>
    ''' Two instruments, 5000 and 700, for the tests that only need a stored batch.
    ''' </summary>
    Private Shared ReadOnly strGrid2 As String = Grid("300001|2026-12-10|5000", "300002|2026-12-11|700")

    ''' <summary>A business (and lodgement) date of the test's own, so that the batch numbers of the date are its own.</summary>
    Private Shared Function NewDate() As String
        ' Picks a random day within 2,500,000 days of a fixed, far-off start, so two tests rarely
        ' share a date and batch numbering for the date starts fresh.
        Return New Date(2200, 1, 1).AddDays(Random.Shared.Next(0, 2500000)).ToString("yyyy-MM-dd")
    End Function

    Private Shared Function ReqIw(ByVal strTag As String, ByVal strUsr As String, ByVal strTables As String, Optional ByVal strMnu As String = "IWENTRY", Optional ByVal strBusnsDt As String = "2026-12-15") As String
        ' Adds a log time to the request's EVENT element. The second Replace matches only the
        ' default business date text, which it swaps for strBusnsDt.
        Return Req(strTag, strUsr, strTables, strMnu).Replace("<EVENT ", "<EVENT evLogTime=""10:00:00"" ").Replace("evBusnsDt=""2026-12-15""", "evBusnsDt=""" & strBusnsDt & """")
    End Function

    Private Shared Function SetToDB(ByVal strTag As String, ByVal strUsr As String, ByVal strTables As String, Optional ByVal strMnu As String = "IWENTRY", Optional ByVal strBusnsDt As String = "2026-12-15") As String()
        ' These entry points take the request alone, with no extra flag.
        Return New OM_IW_EntryScreen().FnSetToDB(ReqIw(strTag, strUsr, strTables, strMnu, strBusnsDt))
    End Function

    Private Shared Function Fetch(ByVal strTag As String, ByVal strTables As String, Optional ByVal strMnu As String = "IWENTRY", Optional ByVal strBusnsDt As String = "2026-12-15") As String()
        Return New OM_IW_EntryScreen().FnFetchFrmDB(ReqIw(strTag, "U1", strTables, strMnu, strBusnsDt))
    End Function

    Private Shared Function UIEvent(ByVal strTables As String, ByVal strCtrl As String) As DataTable
        Dim ds As DataSet = Reply(New OM_IW_EntryScreen().FnCallFrmUIEvent(ReqIw("N", "U1", strTables), strCtrl, "OnClick")(1))
        ' Returns the ITEMDET rows of the grid that the UI event sends back in DataGrid1.
        Return New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(Cell(ds, "TBLCONTROL", "DataGrid1")).Tables("ITEMDET")
    End Function

    Private Shared Function Stored(ByVal strBr As String, ByVal strCol As String, Optional ByVal strRow As String = "1", Optional ByVal strBatch As String = "1", Optional ByVal strDt As String = "2026-12-15") As String
        ' Reads one stored instrument by branch, date, batch and row, defaulting to row 1 of batch
        ' 1 on the default date. An empty answer means there is no such row.
        Return Scalar("SELECT " & strCol & " FROM BRS_tIWClrEntry WHERE BrID = @p0 AND LodgementDate = @p1 AND BatchID = @p2 AND Rownum = @p3", strBr, strDt, strBatch, strRow)
    End Function

    Private Shared Function ApprovalMenu() As String
        Dim strMnu As String = NewKey("M")
        ' A fresh menu that requires approval, so saves made on it are queued instead of approved
        ' automatically.
        Sql("INSERT INTO TT_tMnuApprv (MnuID, ApprvReq) VALUES (@p0, 'Y')", strMnu)
        Return strMnu
    End Function

    <Fact>
    Public Sub InitPageProposesBranchDateAndFirstBatch()
        ' Branch, batch and date are sent blank. Init proposes the session's branch, the business
        ' date as both the lodgement and instrument date, and batch 1.
        Dim ds As DataSet = Reply(New OM_IW_EntryScreen().FnInitPage(ReqIw("N", "U1", Tables("", "", , , "")))(1))
        Assert.Equal("001", Cell(ds, "BRS_tIWClrEntry", "BRID"))
        Assert.Equal("2026-12-15", Cell(ds, "BRS_tIWClrEntry", "LodgementDate"))
        Assert.Equal("2026-12-15", Cell(ds, "BRS_tIWClrEntry", "InstrDate"))
        Assert.Equal("1", Cell(ds, "BRS_tIWClrEntry", "BatchID"))
    End Sub

    <Fact>
    Public Sub GridButtonsAddAndUpdateInstruments()
        ' BTNAddToGrid appends the header's instrument with the next Rownum. BTNUpdGrd with Rownum
        ' 1 replaces that row and leaves row 2 untouched.
        Dim dtGrid As DataTable = UIEvent(Tables("001", "1"), "BTNAddToGrid")
        Assert.Equal("1", CStr(dtGrid.Rows(0)("Rownum")))
        ' The returned grid is turned back into attribute XML and sent as the next request's grid.
        Dim strGrid As String = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLInAttrFrmt(dtGrid.DataSet)

        dtGrid = UIEvent(Tables("001", "1", strGrid, , , "<Rownum /><InstrNo>300002</InstrNo><TxnAmount>700</TxnAmount>"), "BTNAddToGrid")
        Assert.Equal(2, dtGrid.Rows.Count)
        Assert.Equal("2", CStr(dtGrid.Rows(1)("Rownum")))
        Assert.Equal("300002", CStr(dtGrid.Rows(1)("InstrNo")))
        strGrid = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLInAttrFrmt(dtGrid.DataSet)

        dtGrid = UIEvent(Tables("001", "1", strGrid, , , "<Rownum>1</Rownum><InstrNo>300009</InstrNo><TxnAmount>4000</TxnAmount>"), "BTNUpdGrd")
        Assert.Equal("4000", CStr(dtGrid.Rows(0)("TxnAmount")))
        Assert.Equal("300009", CStr(dtGrid.Rows(0)("InstrNo")))
        Assert.Equal("700", CStr(dtGrid.Rows(1)("TxnAmount")))
    End Sub

    <Fact>
    Public Sub NewFetchNumbersTheNextBatchOfTheDate()
        Dim strDt As String = NewDate()
        Dim strBr As String = NewKey("B")
        ' The first new fetch on a fresh date proposes batch 1. After that batch is saved, another
        ' branch is offered 2, so numbering runs per date across branches. Fetching batch 1 again
        ' for the branch that has it gives code 1 with V023.
        Assert.Equal("1", Cell(Reply(Fetch("N", Tables(strBr, "", , , strDt), , strDt)(1)), "BRS_tIWClrEntry", "BatchID"))
        SetToDB("NC", "MAKER", Tables(strBr, "1", Grid("300001|" & strDt & "|5000"), , strDt), , strDt)
        Assert.Equal("2", Cell(Reply(Fetch("N", Tables(NewKey("B"), "", , , strDt), , strDt)(1)), "BRS_tIWClrEntry", "BatchID"))

        Dim arrRtn() As String = Fetch("N", Tables(strBr, "1", , , strDt), , strDt)
        Assert.Equal("1", arrRtn(0))
        Assert.Contains("ID=""V023""", arrRtn(1))
    End Sub

    <Fact>
    Public Sub NewBatchIsStoredApprovedOnceAndNeedsInstruments()
        Dim strBr As String = NewKey("B")
        ' Without an approval menu the save answers P020 and stores the rows approved by Auto,
        ' with 700 kept as 700.00. Saving the same batch again gives V023 (code 1). A batch with
        ' no grid gives V005 (code 0) and stores nothing, leaving the 2 rows.
        Assert.Contains("ID=""P020""", SetToDB("NC", "MAKER", Tables(strBr, "1", strGrid2))(1))
        Assert.Equal("A", Stored(strBr, "Status", "2"))
        Assert.Equal("Auto", Stored(strBr, "LstApprvdBy"))
        Assert.Equal("700.00", Stored(strBr, "TxnAmount", "2"))

        Dim arrRtn() As String = SetToDB("NC", "MAKER", Tables(strBr, "1", strGrid2))
        Assert.Equal("1", arrRtn(0))
        Assert.Contains("ID=""V023""", arrRtn(1))
        arrRtn = SetToDB("NC", "MAKER", Tables(strBr, "2"))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""V005""", arrRtn(1))
        Assert.Equal("2", Scalar("SELECT COUNT(*) FROM BRS_tIWClrEntry WHERE BrID = @p0", strBr))
    End Sub

    <Fact>
    Public Sub ApprovalGivesATakenBatchTheNextNumberAndQueuesIt()
        Dim strMnu As String = ApprovalMenu()
        Dim strDt As String = NewDate()
        Dim strGrid As String = Grid("300001|" & strDt & "|5000")
        ' On an approval menu the first save of a date takes batch 1 and answers P006.
        Assert.Contains("ID=""P006""", SetToDB("NC", "MAKER", Tables(NewKey("B"), "1", strGrid, , strDt), strMnu, strDt)(1))

        Dim strBr As String = NewKey("B")
        ' A second branch asking for batch 1 of that date is given 2, which P010 reports. The
        ' batch is stored pending and queued under the key "date|branch|2". The unauthorised fetch
        ' by that queue PKID shows batch 2, and approval then sets status A and the checker.
        Dim arrRtn() As String = SetToDB("NC", "MAKER", Tables(strBr, "1", strGrid, , strDt), strMnu, strDt)
        Assert.Contains("ID=""P010""", arrRtn(1))
        Assert.Contains(": 2<", arrRtn(1))
        Assert.Equal("P", Stored(strBr, "Status", "1", "2", strDt))
        Dim strPKID As String = Scalar("SELECT PKID FROM TT_tUnAuth WHERE MnuID = @p0 AND KeyVal = @p1", strMnu, strDt & "|" & strBr & "|2")

        Dim ds As DataSet = Reply(Fetch("U", Tables("", "", , strPKID, ""), strMnu)(1))
        Assert.Equal("2", Cell(ds, "BRS_tIWClrEntry", "BatchID"))
        Assert.Contains("ID=""P003""", SetToDB("A", "CHECKER", Tables(strBr, "2", strGrid, , strDt), strMnu)(1))
        Assert.Equal("A", Stored(strBr, "Status", "1", "2", strDt))
        Assert.Equal("CHECKER", Stored(strBr, "LstApprvdBy", "1", "2", strDt))
    End Sub

    <Fact>
    Public Sub BusinessRuleFailureListsInstrumentsAlreadyEnteredForTheAccount()
        Dim strAcct As String = NewKey("A")
        SetToDB("NC", "MAKER", Tables(NewKey("B"), "1", Grid("500001|2026-12-10|10|" & strAcct)))
        Dim strMnu As String = NewKey("M")
        ' Adds a business rule row for this menu on BatchID. The save then fails with V572, which
        ' lists the instrument already stored for the account under another branch (500001) but
        ' not the new 500002. Nothing is stored for the branch.
        Sql("INSERT INTO BR_tRule (MnuID, Mode, TblName, FldName, Oprtr, Val, MsgID) VALUES (@p0, 'NC', 'BRS_tIWClrEntry', 'BatchID', '<>', '1', 'V002')", strMnu)
        Dim strBr As String = NewKey("B")
        Dim arrRtn() As String = SetToDB("NC", "MAKER", Tables(strBr, "1", Grid("500001|2026-12-10|10|" & strAcct, "500002|2026-12-10|20|" & strAcct)), strMnu)
        Assert.Equal("0", arrRtn(0))
        Dim strMsg As String = arrRtn(1).Substring(arrRtn(1).IndexOf("<ERRMSG>"))
        Assert.Contains("ID=""V572""", strMsg)
        Assert.Contains("500001", strMsg)
        Assert.DoesNotContain("500002", strMsg)
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM BRS_tIWClrEntry WHERE BrID = @p0", strBr))
    End Sub

    <Fact>
    Public Sub ModifyFetchShowsTheBatchInItsGrid()
        Dim strBr As String = NewKey("B")
        SetToDB("NC", "MAKER", Tables(strBr, "1", strGrid2))
        ' Modify fetch returns the stored batch in its grid with two-decimal amounts. A batch that
        ' does not exist gives code 1 with V017.
        Dim ds As DataSet = Reply(Fetch("M", Tables(strBr, "1"))(1))
        Dim dtGrid As DataTable = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(Cell(ds, "TBLCONTROL", "DataGrid1")).Tables("ITEMDET")
        Assert.Equal(2, dtGrid.Rows.Count)
        Assert.Equal("700.00", CStr(dtGrid.Rows(1)("TxnAmount")))

        Dim arrRtn() As String = Fetch("M", Tables(strBr, "2"))
        Assert.Equal("1", arrRtn(0))
        Assert.Contains("ID=""V017""", arrRtn(1))
    End Sub

    <Fact>
    Public Sub ModifyReplacesTheInstrumentsQueuesThemAndKeepsHistory()
        Dim strBr As String = NewKey("B")
        SetToDB("NC", "MAKER", Tables(strBr, "1", strGrid2))
        ' EDITOR replaces two instruments with one of 5500. Row 2 goes, the status becomes P, the
        ' creator is kept, the modifier becomes EDITOR, and one queue row is added.
        Assert.Contains("ID=""P001""", SetToDB("MC", "EDITOR", Tables(strBr, "1", Grid("300001|2026-12-10|5500")))(1))
        Assert.Equal("5500.00", Stored(strBr, "TxnAmount"))
        Assert.Equal("", Stored(strBr, "TxnAmount", "2"))
        Assert.Equal("P", Stored(strBr, "Status"))
        Assert.Equal("MAKER", Stored(strBr, "CrtdBy"))
        Assert.Equal("EDITOR", Stored(strBr, "LstModBy"))
        Assert.Equal("1", Scalar("SELECT COUNT(*) FROM TT_tUnAuth WHERE MnuID = 'IWENTRY' AND KeyVal = @p0", "2026-12-15|" & strBr & "|1"))

        ' The earliest history row of the branch keeps the former 5000 and is answered under table
        ' SAM_tPDC. An unknown PKID of -5 gives P019.
        Dim strPKID As String = Scalar("SELECT MIN(PKID) FROM BRS_tIWClrEntry_H WHERE BrID = @p0", strBr)
        Assert.Equal("5000.00", Cell(Reply(Fetch("H", Tables(strBr, "1", , strPKID))(1)), "SAM_tPDC", "TxnAmount"))
        Assert.Contains("ID=""P019""", Fetch("H", Tables(strBr, "1", , "-5"))(1))
    End Sub

    <Fact>
    Public Sub ModifyRefusesAnInstrumentOlderThanSixMonths()
        Dim strBr As String = NewKey("B")
        SetToDB("NC", "MAKER", Tables(strBr, "1", strGrid2))
        ' An instrument dated just over six months before the business date gives V007. The stored
        ' amount and the queue are both left unchanged.
        Dim arrRtn() As String = SetToDB("MC", "MAKER", Tables(strBr, "1", Grid("300009|2026-06-14|90")))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""V007""", arrRtn(1))
        Assert.Equal("5000.00", Stored(strBr, "TxnAmount"))
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM TT_tUnAuth WHERE MnuID = 'IWENTRY' AND KeyVal = @p0", "2026-12-15|" & strBr & "|1"))
    End Sub

    <Fact>
    Public Sub ModifiedBatchIsApprovedOrRejectedByTheChecker()
        Dim strBr As String = NewKey("B")
        Dim strGrid As String = Grid("300001|2026-12-10|5500")
        SetToDB("NC", "MAKER", Tables(strBr, "1", strGrid2))
        SetToDB("MC", "MAKER", Tables(strBr, "1", strGrid))
        ' After a change, A approves the batch. A further change is then rejected with R, which
        ' sets both the stored rows and the queue row to R.
        Assert.Contains("ID=""P003""", SetToDB("A", "CHECKER", Tables(strBr, "1", strGrid))(1))
        Assert.Equal("A", Stored(strBr, "Status"))
        Assert.Equal("CHECKER", Stored(strBr, "LstApprvdBy"))

        SetToDB("MC", "MAKER", Tables(strBr, "1", strGrid))
        Assert.Contains("ID=""P004""", SetToDB("R", "CHECKER", Tables(strBr, "1", strGrid))(1))
        Assert.Equal("R", Stored(strBr, "Status"))
        Assert.Equal("R", Scalar("SELECT Status FROM TT_tUnAuth WHERE MnuID = 'IWENTRY' AND KeyVal = @p0", "2026-12-15|" & strBr & "|1"))
    End Sub

    <Fact>
    Public Sub RejectionOfABatchWithNothingQueuedChangesNothing()
        Dim strBr As String = NewKey("B")
        SetToDB("NC", "MAKER", Tables(strBr, "1", strGrid2))
        Dim strStatus As String = Stored(strBr, "Status")
        ' Rejecting a batch that has no queue row answers 0 and leaves its status as it was.
        Dim arrRtn() As String = SetToDB("R", "CHECKER", Tables(strBr, "1", strGrid2))
        Assert.Equal("0", arrRtn(0))
        Assert.Equal(strStatus, Stored(strBr, "Status"))
    End Sub

    <Fact>
    Public Sub ViewTotalsTheAccountsInstrumentsUpToTheDate()
        Dim strBr As String = NewKey("B")
        ' View totals the account's instruments whose cheque dates fall inside the from/to range:
        ' 5000 + 700 = 5700.00 over 2 instruments, with the third, dated after the range, left
        ' out.
        SetToDB("NC", "MAKER", Tables(strBr, "1", Grid("300001|2026-12-10|5000", "300002|2026-12-11|700", "300003|2027-01-02|1")))
        Dim strView As String = "<BrID>" & strBr & "</BrID><ProcessDt>2026-12-15</ProcessDt><FromChqDt>2026-12-01</FromChqDt><ToChqDt>2026-12-31</ToChqDt>"
        Dim strBills As String = "<BRS_tBillsReceivDet><BRSPrdId>CA</BRSPrdId><BRSAcctId>2001</BRSAcctId><TotalChequeAmount /><ToChequeNo /></BRS_tBillsReceivDet>"
        Dim ds As DataSet = Reply(Fetch("V", Tables(strBr, "1", , , , , strView) & strBills)(1))
        Assert.Equal("5700.00", Cell(ds, "BRS_tBillsReceivDet", "TotalChequeAmount"))
        Assert.Equal("2", Cell(ds, "BRS_tBillsReceivDet", "ToChequeNo"))

        ' The same view for a branch with no instruments gives code 1 with P019.
        Dim arrRtn() As String = Fetch("V", Tables(NewKey("B"), "1", , , , , strView.Replace(strBr, NewKey("B"))) & strBills)
        Assert.Equal("1", arrRtn(0))
        Assert.Contains("ID=""P019""", arrRtn(1))
    End Sub

    <Fact>
    Public Sub DraftIsSavedChangedLoadedAndConfirmed()
        Dim strBr As String = NewKey("B")
        ' NF saves a draft keyed "date|branch|batch". GF changes it to 6000 and G reloads it by
        ' PKID. GC then stores the batch (P020, since the menu needs no approval) and deletes the
        ' draft.
        Assert.Contains("ID=""P005""", SetToDB("NF", "MAKER", Tables(strBr, "1", strGrid2))(1))
        Dim strPKID As String = Scalar("SELECT PKID FROM TT_tDraft WHERE KeyVal = @p0", "2026-12-15|" & strBr & "|1")
        Dim strGrid As String = Grid("300001|2026-12-10|6000")
        Assert.Contains("ID=""P005""", SetToDB("GF", "MAKER", Tables(strBr, "1", strGrid, strPKID))(1))
        Dim ds As DataSet = Reply(Fetch("G", Tables("", "", , strPKID))(1))
        Assert.Contains("6000", Cell(ds, "TBLCONTROL", "DataGrid1"))

        Assert.Contains("ID=""P020""", SetToDB("GC", "MAKER", Tables(strBr, "1", strGrid, strPKID))(1))
        Assert.Equal("6000.00", Stored(strBr, "TxnAmount"))
        Assert.Equal("", Scalar("SELECT PKID FROM TT_tDraft WHERE PKID = @p0", strPKID))
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheBatch()
        Dim strBr As String = NewKey("B")
        SetToDB("NC", "MAKER", Tables(strBr, "1", strGrid2))
        ' Delete answers P004 and removes every row of the branch's batch.
        Dim arrRtn() As String = New OM_IW_EntryScreen().FnDeleteFrmDB(ReqIw("D", "MAKER", Tables(strBr, "1")))
        Assert.Equal("-1", arrRtn(0))
        Assert.Contains("ID=""P004""", arrRtn(1))
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM BRS_tIWClrEntry WHERE BrID = @p0", strBr))
    End Sub

    <Fact>
    Public Sub ListItemAnswersTheListOfThePurpose()
        Dim strPurpose As String = NewKey("L")
        ' A fresh purpose key keeps the returned list to this one item.
        Sql("INSERT INTO TT_tListItem (Purpose, ItemID, ItemDesc, SeqOrder) VALUES (@p0, 'H', 'High value', 1)", strPurpose)
        Dim ds As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(New OM_IW_EntryScreen().FnRtnListItem(strPurpose, ReqIw("N", "U1", Tables("", ""))))
        Assert.Equal("High value", Cell(ds, "Table", "ItemDesc"))
    End Sub
End Class
