Imports WELNONO.OM_BRS

''' <summary>
''' Tests the outward-clearing batch entry of OM_OWClrEntry through its public entry points: page
''' init, the fetch modes N, U, M, H, V and G, the grid button events, the save tags NC, MC, A, R,
''' NF, GF and GC, delete and list items. Each test builds the screen's XML with Tables and Instr
''' and wraps it with ReqLog. It then calls one method, reads the reply through Reply and Cell, and
''' checks the tables directly with Sql and Scalar. NewKey values serve as branch, batch and menu
''' IDs. The OWCBR sequence row with an empty BrID is shared by every test that calls NewBatch, so
''' tests compare against its current NextVal rather than a fixed number. A new-batch save needs the
''' number NewBatch fetched. Tests of approval must call ApprovalMenu before the maker's save.
''' </summary>
Public Class OM_OWClrEntryTests
    ''' <summary>The screen's tables: the batch of branch strBr, an instrument row and the grid (ITEMDET rows) in TBLCONTROL.DataGrid1.</summary>
    Private Shared Function Tables(ByVal strBr As String, ByVal strBatch As String, Optional ByVal strGrid As String = "", Optional ByVal strPKID As String = "0", Optional ByVal strCtl As String = "") As String
        ' The grid is escaped with SecurityElement.Escape, so it travels as text inside DataGrid1
        ' rather than as child elements; an empty strGrid leaves DataGrid1 empty instead of
        ' sending an empty NewDataSet. The lodgement date 2026-12-15 and issue date 2026-12-10
        ' keep the detail row inside the six-month rule. strPKID lands in TBLCONTROLDEF.HDU_PK_ID,
        ' which the U, H and G fetches and the GF and GC saves use to pick a queued, history or
        ' draft row. strCtl is appended inside TBLCONTROL. Empty elements such as <InstrNo /> are
        ' placeholders that tests fill with Replace.
        Return "<BRS_tOWClrEntryHdr><Lodgementdate>2026-12-15</Lodgementdate><Type>GeneralClearing</Type><BrID>" & strBr & "</BrID><BatchID>" & strBatch & "</BatchID><SubBatchID>1</SubBatchID><PrdID /><AcctID /><BatchTotalAmount /><HdnSubBatchID /><AssetCode /></BRS_tOWClrEntryHdr>" &
            "<BRS_tOWClrEntrydtl><Rownum /><SubBatchID>1</SubBatchID><InstrType>CHQ</InstrType><InstrNo /><IssueDate>2026-12-10</IssueDate><TxnAmount /><DrawBankCode>SBI</DrawBankCode><DrawBankBranchCode>SBI01</DrawBankBranchCode><Drawername>Ravi &lt;Jr&gt;</Drawername><AcctID>SB100</AcctID><DAcctID>77001</DAcctID><PrdID>SB</PrdID><BatchTotalAmount>0</BatchTotalAmount></BRS_tOWClrEntrydtl>" &
            "<TBLCONTROL><DataGrid1>" & Security.SecurityElement.Escape(If(strGrid = "", "", "<NewDataSet>" & strGrid & "</NewDataSet>")) & "</DataGrid1>" & strCtl & "</TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & strPKID & "</HDU_PK_ID></TBLCONTROLDEF><TBLOMTASK><CTLID /></TBLOMTASK>"
    End Function

    ''' <summary>A grid row: an instrument on SBI of the sub-batch.</summary>
    Private Shared Function Instr(ByVal strNo As String, Optional ByVal strIssue As String = "2026-12-10", Optional ByVal strAmt As String = "100", Optional ByVal strSub As String = "1", Optional ByVal strRow As String = "1") As String
        ' BatchTotalAmount repeats TxnAmount. strRow sets the Rownum that the grid update matches
        ' on, so a second row needs strRow:="2", because the default is 1 for every call.
        Return "<ITEMDET Rownum=""" & strRow & """ SubBatchID=""" & strSub & """ InstrType=""CHQ"" InstrNo=""" & strNo & """ IssueDate=""" & strIssue & """ TxnAmount=""" & strAmt & """ DrawBankCode=""SBI"" DrawBankBranchCode=""SBI01"" Drawername=""Ravi"" AcctID=""SB100"" DAcctID=""77001"" PrdID=""SB"" BatchTotalAmount=""" & strAmt & """ />"
    End Function

    ''' <summary>
    ''' Element 0 of the answer is the status ("-1", "0" or "1" in these tests) and element 1 the
    ''' reply XML. A new object per call means no instance state carries from one save to the next.
    ''' </summary>
    Private Shared Function SetToDB(ByVal strTag As String, ByVal strUsr As String, ByVal strTables As String, Optional ByVal strMnu As String = "MNU01") As String()
        Return New OM_OWClrEntry().FnSetToDB(ReqLog(strTag, strUsr, strTables, strMnu))
    End Function

    ''' <summary>
    ''' Every fetch is logged as user U1; only saves vary the user.
    ''' </summary>
    Private Shared Function Fetch(ByVal strTag As String, ByVal strTables As String, Optional ByVal strMnu As String = "MNU01") As String()
        Return New OM_OWClrEntry().FnFetchFrmDB(ReqLog(strTag, "U1", strTables, strMnu))
    End Function

    ''' <summary>
    ''' A fresh menu marked ApprvReq 'Y' makes saves under it wait in TT_tUnAuth. Saves under the
    ''' default MNU01 come back approved by 'Auto' (see the NC test).
    ''' </summary>
    Private Shared Function ApprovalMenu() As String
        Dim strMnu As String = NewKey("M")
        Sql("INSERT INTO TT_tMnuApprv (MnuID, ApprvReq) VALUES (@p0, 'Y')", strMnu)
        Return strMnu
    End Function

    ''' <summary>The batch number that the new-entry fetch gives (sequence OWCBR).</summary>
    Private Shared Function NewBatch(ByVal strBr As String) As String
        ' INSERT IGNORE creates the shared OWCBR row with NextVal 1 only once; later calls keep
        ' whatever value earlier saves advanced it to. The fetch with an empty BatchID then
        ' answers the next number.
        Sql("INSERT IGNORE INTO TT_tSequence (Purpose, BrID, NextVal) VALUES ('OWCBR', '', 1)")
        Return Cell(Reply(Fetch("N", Tables(strBr, ""))(1)), "BRS_tOWClrEntryHdr", "BatchID")
    End Function

    Private Shared Function Batch(ByVal strCol As String, ByVal strBr As String, ByVal strBatch As String) As String
        ' strCol is placed into the SQL text, so callers pass only column names. An empty answer
        ' is read by the tests as "no such batch".
        Return Scalar("SELECT " & strCol & " FROM BRS_tOWClrEntryHdr WHERE BrID = @p0 AND BatchID = @p1", strBr, strBatch)
    End Function

    Private Shared Function Instrs(ByVal strBr As String, ByVal strBatch As String) As String
        ' Each instrument is given as InstrNo:SubBatchID, ordered by InstrNo and joined by commas.
        ' For example, 1001 in sub-batch 1 and 1002 in sub-batch 2 give "1001:1,1002:2", and a
        ' batch with no instruments gives "".
        Return String.Join(",", Sql("SELECT CONCAT(InstrNo, ':', SubBatchID) FROM BRS_tOWClrEntrydtl WHERE BrID = @p0 AND BatchID = @p1 ORDER BY InstrNo", strBr, strBatch).Rows.Cast(Of DataRow).Select(Function(dr) CStr(dr(0))))
    End Function

    Private Shared Function GridOf(ByVal ds As DataSet) As DataTable
        ' The reply carries the grid as XML text in TBLCONTROL.DataGrid1, so it is parsed a second
        ' time and its first table taken.
        Return New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(Cell(ds, "TBLCONTROL", "DataGrid1")).Tables(0)
    End Function

    <Fact>
    Public Sub InitPageTakesBusinessDateBranchAndGeneralClearing()
        ' The branch is sent empty, yet 001 comes back; the issue date of the detail row is also
        ' set to the business date.
        Dim ds As DataSet = Reply(New OM_OWClrEntry().FnInitPage(ReqLog("N", "U1", Tables("", "")))(1))
        Assert.Equal("2026-12-15", Cell(ds, "BRS_tOWClrEntryHdr", "Lodgementdate"))
        Assert.Equal("001", Cell(ds, "BRS_tOWClrEntryHdr", "BrID"))
        Assert.Equal("GeneralClearing", Cell(ds, "BRS_tOWClrEntryHdr", "Type"))
        Assert.Equal("2026-12-15", Cell(ds, "BRS_tOWClrEntrydtl", "IssueDate"))
    End Sub

    <Fact>
    Public Sub NewFetchNumbersTheBatchWithoutTakingTheNumber()
        Dim strBatch As String = NewBatch(NewKey("B"))
        ' The fetched number still equals NextVal, so fetching does not consume it.
        Assert.Equal(Scalar("SELECT NextVal FROM TT_tSequence WHERE Purpose = 'OWCBR' AND BrID = ''"), strBatch)
        ' A fetch for a different branch gives the same number, because the sequence row is not
        ' per branch.
        Dim ds As DataSet = Reply(Fetch("N", Tables(NewKey("B"), ""))(1))
        Assert.Equal(strBatch, Cell(ds, "BRS_tOWClrEntryHdr", "BatchID"))
        Assert.Equal("1", Cell(ds, "BRS_tOWClrEntrydtl", "SubBatchID"))
    End Sub

    <Fact>
    Public Sub NewFetchRefusesAStoredBatchAndBrokenRules()
        Dim strBr As String = NewKey("B")
        ' A header stored under X1 makes the new-entry fetch of X1 answer status "1" with "Record
        ' already exists.".
        Sql("INSERT INTO BRS_tOWClrEntryHdr (BrID, BatchID, Lodgementdate, Type) VALUES (@p0, 'X1', '2026-12-15', 'GeneralClearing')", strBr)
        Dim arrRtn() As String = Fetch("N", Tables(strBr, "X1"))
        Assert.Equal("1", arrRtn(0))
        Assert.Contains("Record already exists.", arrRtn(1))

        Dim strMnu As String = NewKey("M")
        ' A REQ rule on BatchID for mode N under a fresh menu, with BatchID sent empty, gives
        ' status "0" and message V439 rather than the rule's own V005.
        Sql("INSERT INTO BR_tRule (MnuID, Mode, TblName, FldName, Oprtr, Val, MsgID) VALUES (@p0, 'N', 'BRS_tOWClrEntryHdr', 'BatchID', 'REQ', '', 'V005')", strMnu)
        arrRtn = Fetch("N", Tables(strBr, ""), strMnu)
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""V439""", arrRtn(1))
    End Sub

    <Fact>
    Public Sub AddToGridStartsTheGridThenAddsRows()
        Dim objOM As New OM_OWClrEntry
        ' The grid is empty, so the filled detail row (1001, amount 50) becomes row 1.
        Dim ds As DataSet = Reply(objOM.FnCallFrmUIEvent(ReqLog("N", "U1", Tables("001", "1")).Replace("<InstrNo />", "<InstrNo>1001</InstrNo>").Replace("<TxnAmount />", "<TxnAmount>50</TxnAmount>"), "BTNAddToGrid", "Click")(1))
        Assert.Equal("1", CStr(GridOf(ds).Rows(0)("Rownum")))
        ' With 1001 already in the grid as row 1, the added 1002 becomes row 2 and carries the
        ' detail row's values 1002 and 70.
        ds = Reply(objOM.FnCallFrmUIEvent(ReqLog("N", "U1", Tables("001", "1", Instr("1001"))).Replace("<InstrNo />", "<InstrNo>1002</InstrNo>").Replace("<TxnAmount />", "<TxnAmount>70</TxnAmount>"), "BTNAddToGrid", "Click")(1))
        Dim dtGrid As DataTable = GridOf(ds)
        Assert.Equal(2, dtGrid.Rows.Count)
        Assert.Equal("2", CStr(dtGrid.Rows(1)("Rownum")))
        Assert.Equal("1002", CStr(dtGrid.Rows(1)("InstrNo")))
        Assert.Equal("70", CStr(dtGrid.Rows(1)("TxnAmount")))
    End Sub

    <Fact>
    Public Sub UpdateGridChangesTheRowOfThatRownum()
        ' Setting the detail Rownum to 2 selects the second grid row, which is overwritten with
        ' 1009 and 99; row 1 (1001) must stay unchanged.
        Dim strReq As String = ReqLog("N", "U1", Tables("001", "1", Instr("1001") & Instr("1002", strRow:="2"))).Replace("<Rownum />", "<Rownum>2</Rownum>").Replace("<InstrNo />", "<InstrNo>1009</InstrNo>").Replace("<TxnAmount />", "<TxnAmount>99</TxnAmount>")
        Dim dtGrid As DataTable = GridOf(Reply(New OM_OWClrEntry().FnCallFrmUIEvent(strReq, "BTNUpdGrd", "Click")(1)))
        Assert.Equal("1001", CStr(dtGrid.Rows(0)("InstrNo")))
        Assert.Equal("1009", CStr(dtGrid.Rows(1)("InstrNo")))
        Assert.Equal("99", CStr(dtGrid.Rows(1)("TxnAmount")))
    End Sub

    <Fact>
    Public Sub NewBatchWithoutApprovalIsWrittenApprovedByAuto()
        Dim strBr As String = NewKey("B")
        Dim strBatch As String = NewBatch(strBr)
        ' MNU01 has no approval row here, so the save is approved at once: status "-1", P020,
        ' AuthStat A, approver Auto.
        Dim arrRtn() As String = SetToDB("NC", "U1", Tables(strBr, strBatch, Instr("1001") & Instr("1002", strRow:="2")))
        Assert.Equal("-1", arrRtn(0))
        Assert.Contains("ID=""P020""", arrRtn(1))
        Assert.Equal("A", Batch("AuthStat", strBr, strBatch))
        Assert.Equal("Auto", Batch("LstApprvdBy", strBr, strBatch))
        Assert.Equal("1001:1,1002:1", Instrs(strBr, strBatch))
        ' Saving takes the number: a batch saved as 7 leaves NextVal at 8.
        Assert.Equal((CLng(strBatch) + 1).ToString(), Scalar("SELECT NextVal FROM TT_tSequence WHERE Purpose = 'OWCBR' AND BrID = ''"))
    End Sub

    <Fact>
    Public Sub NewBatchWaitsForTheCheckersApproval()
        Dim strMnu As String = ApprovalMenu()
        Dim strBr As String = NewKey("B")
        Dim strBatch As String = NewBatch(strBr)
        ' Under the approval menu the maker's save answers P006 and leaves the batch at AuthStat U
        ' with a row in TT_tUnAuth.
        Assert.Contains("ID=""P006""", SetToDB("NC", "MAKER", Tables(strBr, strBatch, Instr("1001")), strMnu)(1))
        Assert.Equal("U", Batch("AuthStat", strBr, strBatch))

        ' The queue row's PKID, sent as HDU_PK_ID to the U fetch, loads the same batch back.
        Dim strPKID As String = Scalar("SELECT PKID FROM TT_tUnAuth WHERE MnuID = @p0", strMnu)
        Assert.Equal(strBatch, Cell(Reply(Fetch("U", Tables(strBr, strBatch, "", strPKID), strMnu)(1)), "BRS_tOWClrEntryHdr", "BatchID"))

        ' A different user approves: P003, AuthStat A, LstApprvdBy CHECKER, and the queue row is
        ' removed.
        Dim arrRtn() As String = SetToDB("A", "CHECKER", Tables(strBr, strBatch, Instr("1001")), strMnu)
        Assert.Equal("-1", arrRtn(0))
        Assert.Contains("ID=""P003""", arrRtn(1))
        Assert.Equal("A", Batch("AuthStat", strBr, strBatch))
        Assert.Equal("CHECKER", Batch("LstApprvdBy", strBr, strBatch))
        Assert.Equal("", Scalar("SELECT PKID FROM TT_tUnAuth WHERE PKID = @p0", strPKID))
    End Sub

    <Fact>
    Public Sub ApprovalByTheMakerIsRefused()
        Dim strMnu As String = ApprovalMenu()
        Dim strBr As String = NewKey("B")
        Dim strBatch As String = NewBatch(strBr)
        SetToDB("NC", "MAKER", Tables(strBr, strBatch, Instr("1001")), strMnu)
        ' The maker approving its own batch is refused with status "0" and P007, and the batch
        ' stays U.
        Dim arrRtn() As String = SetToDB("A", "MAKER", Tables(strBr, strBatch, Instr("1001")), strMnu)
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""P007""", arrRtn(1))
        Assert.Equal("U", Batch("AuthStat", strBr, strBatch))
    End Sub

    <Fact>
    Public Sub NewBatchWhoseNumberWasTakenGetsTheNextOne()
        Dim strBr As String = NewKey("B")
        Dim strBatch As String = NewBatch(strBr)
        ' Bumping NextVal stands for another save having taken the fetched number in between.
        Sql("UPDATE TT_tSequence SET NextVal = NextVal + 1 WHERE Purpose = 'OWCBR' AND BrID = ''")
        ' The save then stores the batch under the next number and reports it in a P010 message
        ' ending " : <number><". For example, a fetch of 5 with the sequence moved to 6 stores
        ' batch 6, and nothing is stored under 5.
        Dim arrRtn() As String = SetToDB("NC", "U1", Tables(strBr, strBatch, Instr("1001")))
        Dim strNew As String = (CLng(strBatch) + 1).ToString()
        Assert.Contains("ID=""P010""", arrRtn(1))
        Assert.Contains(" : " & strNew & "<", arrRtn(1))
        Assert.Equal("A", Batch("AuthStat", strBr, strNew))
        Assert.Equal("", Batch("AuthStat", strBr, strBatch))
    End Sub

    <Fact>
    Public Sub NewBatchRefusesAnEmptyGridStaleChequesAndLodgedInstruments()
        Dim strBr As String = NewKey("B")
        ' An empty grid is refused with status "0" and V005.
        Dim arrRtn() As String = SetToDB("NC", "U1", Tables(strBr, "S1"))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""V005""", arrRtn(1))

        ' An issue date of 2026-06-14 is more than six months before the lodgement on 2026-12-15,
        ' so the whole save is refused.
        arrRtn = SetToDB("NC", "U1", Tables(strBr, "S1", Instr("1001") & Instr("1002", "2026-06-14", strRow:="2")))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("IssueDate must be within six months of the lodgement date.", arrRtn(1))

        ' Instrument 1001 on SBI already stored for the same branch under batch OLD (with no
        ' header) makes the save answer status "1" and V023, and S1 is not written.
        Sql("INSERT INTO BRS_tOWClrEntrydtl (BrID, BatchID, InstrNo, DrawBankCode) VALUES (@p0, 'OLD', '1001', 'SBI')", strBr)
        arrRtn = SetToDB("NC", "U1", Tables(strBr, "S1", Instr("1001")))
        Assert.Equal("1", arrRtn(0))
        Assert.Contains("ID=""V023""", arrRtn(1))
        Assert.Equal("", Batch("BatchID", strBr, "S1"))
    End Sub

    <Fact>
    Public Sub ModifyFetchLoadsTheGridAndOpensTheNextSubBatch()
        Dim strBr As String = NewKey("B")
        Sql("INSERT INTO BRS_tOWClrEntryHdr (BrID, BatchID, Lodgementdate, Type, AuthStat) VALUES (@p0, 'M1', '2026-12-15', 'GeneralClearing', 'A')", strBr)
        ' Two approved instruments in sub-batches 1 and 2; only 1001's row has AcctID SB9.
        Sql("INSERT INTO BRS_tOWClrEntrydtl (BrID, BatchID, InstrNo, SubBatchID, TxnAmount, PrdID, AcctID, BatchTotalAmount) VALUES (@p0, 'M1', '1001', 1, 10, 'SB', 'SB9', 30), (@p0, 'M1', '1002', 2, 20, 'SB', 'SB8', 20)", strBr)
        Dim arrRtn() As String = Fetch("M", Tables(strBr, "M1"))
        Assert.Equal("-1", arrRtn(0))
        Dim ds As DataSet = Reply(arrRtn(1))
        Assert.Equal(2, GridOf(ds).Rows.Count)
        ' The next sub-batch is 3, one past the highest stored; it is set in both the header and
        ' the detail row. The header's AcctID comes from 1001's row.
        Assert.Equal("3", Cell(ds, "BRS_tOWClrEntryHdr", "SubBatchID"))
        Assert.Equal("3", Cell(ds, "BRS_tOWClrEntrydtl", "SubBatchID"))
        Assert.Equal("SB9", Cell(ds, "BRS_tOWClrEntryHdr", "AcctID"))

        ' A batch that does not exist (M2) and a stored header with no instruments (M3) both
        ' answer V017.
        arrRtn = Fetch("M", Tables(strBr, "M2"))
        Assert.Equal("1", arrRtn(0))
        Assert.Contains("ID=""V017""", arrRtn(1))
        Sql("INSERT INTO BRS_tOWClrEntryHdr (BrID, BatchID, Lodgementdate, Type, AuthStat) VALUES (@p0, 'M3', '2026-12-15', 'GeneralClearing', 'A')", strBr)
        Assert.Contains("ID=""V017""", Fetch("M", Tables(strBr, "M3"))(1))
    End Sub

    <Fact>
    Public Sub ModifyAddsASubBatchThatWaitsAndRejectMarksTheBatch()
        Dim strMnu As String = ApprovalMenu()
        Dim strBr As String = NewKey("B")
        Sql("INSERT INTO BRS_tOWClrEntryHdr (BrID, BatchID, Lodgementdate, Type, AuthStat) VALUES (@p0, 'M1', '2026-12-15', 'GeneralClearing', 'A')", strBr)
        Sql("INSERT INTO BRS_tOWClrEntrydtl (BrID, BatchID, InstrNo, SubBatchID) VALUES (@p0, 'M1', '1001', 1)", strBr)
        ' The grid keeps 1001 in sub-batch 1 and adds 1002 in sub-batch 2. Under the approval menu
        ' the modify save answers P001, moves the batch to U and queues it with Status P.
        Dim arrRtn() As String = SetToDB("MC", "MAKER", Tables(strBr, "M1", Instr("1001") & Instr("1002", strSub:="2", strRow:="2")), strMnu)
        Assert.Equal("-1", arrRtn(0))
        Assert.Contains("ID=""P001""", arrRtn(1))
        Assert.Equal("U", Batch("AuthStat", strBr, "M1"))
        Assert.Equal("1001:1,1002:2", Instrs(strBr, "M1"))
        Assert.Equal("P", Scalar("SELECT Status FROM TT_tUnAuth WHERE MnuID = @p0", strMnu))

        ' The checker's rejection answers P004 and sets both the batch and its queue row to R;
        ' unlike approval, the queue row stays.
        Assert.Contains("ID=""P004""", SetToDB("R", "CHECKER", Tables(strBr, "M1", Instr("1001")), strMnu)(1))
        Assert.Equal("R", Batch("AuthStat", strBr, "M1"))
        Assert.Equal("R", Scalar("SELECT Status FROM TT_tUnAuth WHERE MnuID = @p0", strMnu))
    End Sub

    <Fact>
    Public Sub ModifyWithAStaleChequeWritesNothing()
        Dim strBr As String = NewKey("B")
        Sql("INSERT INTO BRS_tOWClrEntryHdr (BrID, BatchID, Lodgementdate, Type, AuthStat) VALUES (@p0, 'M1', '2026-12-15', 'GeneralClearing', 'A')", strBr)
        ' The stale cheque refuses the modify save with V007 (a coded message, not the text NC
        ' gives). The batch stays A, and no instrument of the grid is stored.
        Dim arrRtn() As String = SetToDB("MC", "U1", Tables(strBr, "M1", Instr("1001") & Instr("1002", "2026-06-14", strRow:="2")))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""V007""", arrRtn(1))
        Assert.Equal("A", Batch("AuthStat", strBr, "M1"))
        Assert.Equal("", Instrs(strBr, "M1"))
    End Sub

    <Fact>
    Public Sub HistoryFetchShowsTheBatchBeforeTheChange()
        Dim strBr As String = NewKey("B")
        Sql("INSERT INTO BRS_tOWClrEntryHdr (BrID, BatchID, Lodgementdate, Type, AuthStat, CrtdBy) VALUES (@p0, 'M1', '2026-12-15', 'GeneralClearing', 'A', 'FIRST')", strBr)
        ' A modify by U2 of a batch created by FIRST writes the earlier state to
        ' BRS_tOWClrEntryHdr_H.
        SetToDB("MC", "U2", Tables(strBr, "M1", Instr("1001")))
        Dim strPKID As String = Scalar("SELECT PKID FROM BRS_tOWClrEntryHdr_H WHERE BrID = @p0", strBr)
        Dim ds As DataSet = Reply(Fetch("H", Tables(strBr, "M1", "", strPKID))(1))
        ' The H fetch, given that history PKID, answers the old values under the table name
        ' SAM_tPDC.
        Assert.Equal("A", Cell(ds, "SAM_tPDC", "AuthStat"))
        Assert.Equal("FIRST", Cell(ds, "SAM_tPDC", "CrtdBy"))
        ' A PKID that matches no history row answers P019.
        Assert.Contains("ID=""P019""", Fetch("H", Tables(strBr, "M1", "", "-5"))(1))
    End Sub

    Private Shared Function Bills(ByVal strAcct As String) As String
        ' TotalChequeAmount and ToChequeNo are empty placeholders that the view fetch fills.
        Return "<BRS_tBillsReceivDet><BRSPrdId>BRS</BRSPrdId><BRSAcctId>" & strAcct & "</BRSAcctId><TotalChequeAmount /><ToChequeNo /></BRS_tBillsReceivDet>"
    End Function

    <Fact>
    Public Sub ViewListsAndTotalsTheBillsUpToTheDate()
        Dim strAcct As String = NewKey("A")
        ' Bills dated 5, 15 and 16 December for one account at branch 001.
        Sql("INSERT INTO BRS_tBillsReceivDet (BrID, BRDID, BRSPrdId, BRSAcctID, InstrNo, InstrDt, InstrAmt) VALUES ('001', CONCAT(@p0, '1'), 'BRS', @p0, '1', '2026-12-05', 1000), ('001', CONCAT(@p0, '2'), 'BRS', @p0, '2', '2026-12-15', 250.50), ('001', CONCAT(@p0, '3'), 'BRS', @p0, '3', '2026-12-16', 99)", strAcct)
        Dim strCtl As String = "<BrID>001</BrID><ProcessDt>2026-12-15</ProcessDt><FromChqDt>2026-12-01</FromChqDt><ToChqDt>2026-12-15</ToChqDt>"
        Dim ds As DataSet = Reply(Fetch("V", Tables("001", "1", strCtl:=strCtl) & Bills(strAcct))(1))
        ' The window 1–15 December takes the first two bills: 1000 + 250.50 = 1250.50, counted as
        ' 2 in ToChequeNo. The bill of the 16th is left out.
        Assert.Equal("1250.50", Cell(ds, "BRS_tBillsReceivDet", "TotalChequeAmount"))
        Assert.Equal("2", Cell(ds, "BRS_tBillsReceivDet", "ToChequeNo"))
        ' An account with no bills answers status "1" and P019.
        Dim arrRtn() As String = Fetch("V", Tables("001", "1", strCtl:=strCtl) & Bills(NewKey("A")))
        Assert.Equal("1", arrRtn(0))
        Assert.Contains("ID=""P019""", arrRtn(1))
    End Sub

    <Fact>
    Public Sub DraftIsSavedChangedLoadedAndConfirmed()
        Dim strBr As String = NewKey("B")
        Dim strBatch As String = NewBatch(strBr)
        ' NF saves a draft with P005, keyed "lodgement|type|branch|batch".
        Assert.Contains("ID=""P005""", SetToDB("NF", "U1", Tables(strBr, strBatch, Instr("1001")))(1))
        Dim strPKID As String = Scalar("SELECT PKID FROM TT_tDraft WHERE KeyVal = @p0", "2026-12-15|GeneralClearing|" & strBr & "|" & strBatch)
        ' GF with the draft's PKID replaces the draft's grid with 1002. The G fetch then loads
        ' 1002, and the batch table is still untouched.
        SetToDB("GF", "U1", Tables(strBr, strBatch, Instr("1002"), strPKID))
        Assert.Equal("1002", CStr(GridOf(Reply(Fetch("G", Tables(strBr, strBatch, "", strPKID))(1))).Rows(0)("InstrNo")))
        Assert.Equal("", Batch("BatchID", strBr, strBatch))

        ' GC stores the batch from the draft (only 1002, sub-batch 1) with P020 and removes the
        ' draft row.
        Assert.Contains("ID=""P020""", SetToDB("GC", "U1", Tables(strBr, strBatch, Instr("1002"), strPKID))(1))
        Assert.Equal("1002:1", Instrs(strBr, strBatch))
        Assert.Equal("", Scalar("SELECT PKID FROM TT_tDraft WHERE PKID = @p0", strPKID))
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheBatchItsInstrumentsAndQueue()
        Dim strBr As String = NewKey("B")
        Sql("INSERT INTO BRS_tOWClrEntryHdr (BrID, BatchID, Lodgementdate, Type) VALUES (@p0, 'D1', '2026-12-15', 'GeneralClearing')", strBr)
        Sql("INSERT INTO BRS_tOWClrEntrydtl (BrID, BatchID, InstrNo) VALUES (@p0, 'D1', '1001')", strBr)
        ' The queue row uses the same "lodgement|type|branch|batch" key that delete looks for.
        Sql("INSERT INTO TT_tUnAuth (MnuID, KeyVal, BrID, Status) VALUES ('MNU01', @p0, '001', 'P')", "2026-12-15|GeneralClearing|" & strBr & "|D1")
        Dim arrRtn() As String = New OM_OWClrEntry().FnDeleteFrmDB(ReqLog("D", "U1", Tables(strBr, "D1")))
        Assert.Equal("-1", arrRtn(0))
        Assert.Equal("", Batch("BatchID", strBr, "D1"))
        Assert.Equal("", Instrs(strBr, "D1"))
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM TT_tUnAuth WHERE KeyVal = @p0", "2026-12-15|GeneralClearing|" & strBr & "|D1"))
        ' A second delete finds nothing and answers status "0".
        Assert.Equal("0", CStr(New OM_OWClrEntry().FnDeleteFrmDB(ReqLog("D", "U1", Tables(strBr, "D1")))(0)))
    End Sub

    <Fact>
    Public Sub ListItemsOfAPurpose()
        Dim strPurpose As String = NewKey("P")
        Sql("INSERT INTO TT_tListItem (Purpose, ItemID, ItemDesc, SeqOrder) VALUES (@p0, 'GeneralClearing', 'General clearing', 1)", strPurpose)
        ' FnRtnListItem answers an XML table named Table with the purpose's items.
        Dim ds As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(New OM_OWClrEntry().FnRtnListItem(strPurpose, ""))
        Assert.Equal("General clearing", Cell(ds, "Table", "ItemDesc"))
    End Sub
End Class
