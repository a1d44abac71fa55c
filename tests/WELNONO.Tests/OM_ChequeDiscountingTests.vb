Imports WELNONO.OM_BRS

''' <summary>
''' Each test builds its own branch with Lodged and then drives OM_ChequeDiscounting through its
''' entry points. It checks the returned array, whose first element is "-1" on success and "0" when
''' the request is refused or finds nothing, and the rows left in the clearing, queue and ledger
''' tables.
''' </summary>
Public Class OM_ChequeDiscountingTests
    ''' <summary>The screen's tables for branch strBr's instrument strInstr lodged on 2026-12-15, with the grid rows (BatchID|InstrNo) given.</summary>
    Private Shared Function Tables(ByVal strBr As String, ByVal strInstr As String, Optional ByVal strGridInstr As String = "", Optional ByVal strAmt As String = "", Optional ByVal strPKID As String = "0") As String
        ' An empty strGridInstr leaves DataGrid1 empty; otherwise the grid holds one row, always
        ' under batch B1. The grid is XML carried inside an XML element, so it is escaped with
        ' SecurityElement.Escape before it goes into DataGrid1.
        Dim strGrid As String = If(strGridInstr = "", "", "<NewDataSet><Table BrID=""" & strBr & """ BatchID=""B1"" InstrNo=""" & strGridInstr & """ /></NewDataSet>")
        ' The queue key the tests look up joins BrID, Lodgementdate, CLRTYPE and InstrNo, so
        ' 2026-12-15 and GeneralClearing here appear in every KeyVal, for example
        ' strBr|2026-12-15|GeneralClearing|1001. An empty strAmt leaves DiscountAmt empty, and
        ' strPKID goes into HDU_PK_ID for fetches of a queued entry.
        Return "<TBLCONTROL><BrID>" & strBr & "</BrID><CLRTYPE>GeneralClearing</CLRTYPE><InstrNo>" & strInstr & "</InstrNo></TBLCONTROL><BRS_tOWClrEntryHdr><Lodgementdate>2026-12-15</Lodgementdate></BRS_tOWClrEntryHdr>" &
            "<BRS_tOWClrEntrydtl><DiscountAmt>" & strAmt & "</DiscountAmt></BRS_tOWClrEntrydtl><TBLCONTROLDEF><HDU_PK_ID>" & strPKID & "</HDU_PK_ID><DataGrid1>" & Security.SecurityElement.Escape(strGrid) & "</DataGrid1><DynTlBrChange /></TBLCONTROLDEF><TBLOMTASK><CTLID /></TBLOMTASK>"
    End Function

    ''' <summary>A branch with batch B1 lodged on 2026-12-15 holding instrument 1001 (1500, issued 2026-12-10) and 1002 (90, issued 2026-06-14); the discount's ledger setup.</summary>
    Private Shared Function Lodged() As String
        ' Every row below is keyed by this branch, and Disc and the KeyVal lookups select by it.
        Dim strBr As String = NewKey("B")
        Sql("INSERT INTO BRS_tOWClrEntryHdr (BrID, BatchID, Lodgementdate, Type, AuthStat) VALUES (@p0, 'B1', '2026-12-15', 'GeneralClearing', 'A')", strBr)
        ' Against the lodgement date 2026-12-15, 1001 was issued five days earlier. 1002 was
        ' issued on 2026-06-14, one day before the six-month mark of 2026-06-15, which is why
        ' ChequeOlderThanSixMonthsIsNotDiscounted expects it to be refused.
        Sql("INSERT INTO BRS_tOWClrEntrydtl (BrID, BatchID, InstrNo, InstrType, TxnAmount, IssueDate, PrdID, AcctID) VALUES (@p0, 'B1', '1001', 'CHQ', 1500, '2026-12-10', 'SB', 'SB100'), (@p0, 'B1', '1002', 'CHQ', 90, '2026-06-14', 'SB', 'SB101')", strBr)
        ' These ledger setup rows carry no branch, so every call of Lodged shares them, and INSERT
        ' IGNORE skips rows that clash with an existing key instead of failing. SlNo 1 names the
        ' BILLSDISC account with GL200, while SlNo 2 gives only GL100, and the posting test
        ' expects the account for GL100 to be the instrument's own, SB100.
        Sql("INSERT IGNORE INTO BRS_tCommSetup (Purpose, SlNo, PrdID, AcctID, GLHeadID) VALUES ('DISCOUNTPOSTING', 1, 'GL', 'BILLSDISC', 'GL200'), ('DISCOUNTPOSTING', 2, '', '', 'GL100')")
        Return strBr
    End Function

    Private Shared Function SetToDB(ByVal strTag As String, ByVal strUsr As String, ByVal strTables As String) As String()
        ' Tag and user go into the logged request, so the same tables can be saved by MAKER with
        ' ZC and then approved or rejected by CHECKER with A or R.
        Return New OM_ChequeDiscounting().FnSetToDB(ReqLog(strTag, strUsr, strTables))
    End Function

    Private Shared Function Disc(ByVal strCol As String, ByVal strBr As String, ByVal strInstr As String) As String
        ' strCol is placed into the SQL text and so must be a column name; branch and instrument
        ' go as parameters, and batch B1 is fixed as in Lodged.
        Return Scalar("SELECT " & strCol & " FROM BRS_tOWClrEntrydtl WHERE BrID = @p0 AND BatchID = 'B1' AND InstrNo = @p1", strBr, strInstr)
    End Function

    <Fact>
    Public Sub InitPageTakesBusinessDateBranchAndGeneralClearing()
        ' Blank branch and instrument make the reply show only what the init fills in by itself.
        Dim ds As DataSet = Reply(New OM_ChequeDiscounting().FnInitPage(ReqLog("N", "U1", Tables("", "")))(1))
        Assert.Equal("2026-12-15", Cell(ds, "BRS_tOWClrEntryHdr", "Lodgementdate"))
        Assert.Equal("001", Cell(ds, "TBLCONTROL", "BrID"))
        Assert.Equal("GeneralClearing", Cell(ds, "TBLCONTROL", "CLRTYPE"))
    End Sub

    <Fact>
    Public Sub FilterFindsTheInstrumentWithItsAmountOrNothing()
        Dim strBr As String = Lodged()
        ' Filter runs as the BTNFilter Click event; for 1001 the reply proposes the whole
        ' TxnAmount of 1500 as DiscountAmt and returns the matching grid rows.
        Dim arrRtn() As String = New OM_ChequeDiscounting().FnCallFrmUIEvent(ReqLog("N", "U1", Tables(strBr, "1001")), "BTNFilter", "Click")
        Assert.Equal("-1", arrRtn(0))
        Dim ds As DataSet = Reply(arrRtn(1))
        Assert.Equal("1500.00", Cell(ds, "BRS_tOWClrEntrydtl", "DiscountAmt"))
        Assert.Equal("C|Y", Cell(ds, "TBLCONTROLDEF", "DynTlBrChange"))
        ' The grid comes back as an XML string inside a cell, so it is parsed again into its own
        ' DataSet.
        Dim dtGrid As DataTable = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(Cell(ds, "TBLCONTROLDEF", "DataGrid1")).Tables(0)
        Assert.Equal(1, dtGrid.Rows.Count)
        Assert.Equal("B1", CStr(dtGrid.Rows(0)("BatchID")))

        ' An instrument not lodged under the branch gives "0" with message V017 instead of a
        ' reply.
        arrRtn = New OM_ChequeDiscounting().FnCallFrmUIEvent(ReqLog("N", "U1", Tables(strBr, "9999")), "BTNFilter", "Click")
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""V017""", arrRtn(1))
    End Sub

    <Fact>
    Public Sub DiscountWaitsAndItsApprovalOnALaterDayPostsItToTheLedger()
        Dim strBr As String = Lodged()
        ' MAKER saves a discount of 1400 on 1001, less than its 1500; the row is then marked
        ' DiscStat U and holds that amount until a checker acts.
        Dim arrRtn() As String = SetToDB("ZC", "MAKER", Tables(strBr, "1001", "1001", "1400"))
        Assert.Equal("-1", arrRtn(0))
        Assert.Contains("ID=""P001""", arrRtn(1))
        Assert.Equal("U", Disc("DiscStat", strBr, "1001"))
        Assert.Equal("1400.00", Disc("DiscountAmt", strBr, "1001"))
        ' While the discount waits, Filter on the same instrument answers "0", so a waiting
        ' instrument is not offered again.
        Assert.Equal("0", CStr(New OM_ChequeDiscounting().FnCallFrmUIEvent(ReqLog("N", "U1", Tables(strBr, "1001")), "BTNFilter", "Click")(0)))

        ' The queue entry is found by its KeyVal, and its PKID is fed into HDU_PK_ID for the U
        ' fetch, whose reply names the maker as CRTDBY.
        Dim strPKID As String = Scalar("SELECT PKID FROM TT_tUnAuth WHERE KeyVal = @p0", strBr & "|2026-12-15|GeneralClearing|1001")
        Assert.Equal("MAKER", Cell(Reply(New OM_ChequeDiscounting().FnFetchFrmDB(ReqLog("U", "U1", Tables(strBr, "1001", "", "", strPKID)))(1)), "TBLCONTROL", "CRTDBY"))

        ' The request's business date is moved from 2026-12-15 to 2026-12-17, so the approval runs
        ' two days after the lodgement and is still expected to post.
        arrRtn = New OM_ChequeDiscounting().FnSetToDB(ReqLog("A", "CHECKER", Tables(strBr, "1001", "1001", "1400")).Replace("evBusnsDt=""2026-12-15""", "evBusnsDt=""2026-12-17"""))
        Assert.Equal("-1", arrRtn(0))
        Assert.Contains("ID=""P003""", arrRtn(1))
        Assert.Equal("A", Disc("DiscStat", strBr, "1001"))
        ' Approval removes the queue entry, so the lookup by its PKID finds nothing and Scalar
        ' gives an empty string.
        Assert.Equal("", Scalar("SELECT PKID FROM TT_tUnAuth WHERE PKID = @p0", strPKID))
        Dim dtLdgr As DataTable = Sql("SELECT AcctID, GLHeadID, DrAmt, CrAmt FROM FAS_tTxnDetails WHERE OprtngBrID = @p0 ORDER BY PKID", strBr)
        ' Rows are read in PKID order, and each is joined as AcctID GLHeadID DrAmt CrAmt.
        ' BILLSDISC under GL200 is debited 1400 and the instrument's account SB100 under GL100 is
        ' credited 1400, so the two legs balance.
        Assert.Equal("BILLSDISC GL200 1400.00 0.00|SB100 GL100 0.00 1400.00", String.Join("|", dtLdgr.Rows.Cast(Of DataRow).Select(Function(dr) String.Join(" ", dr.ItemArray))))
        Assert.Equal("Y", Scalar("SELECT Posted FROM BRS_tAutoLdgr WHERE BrID = @p0 AND Purpose = 'DISCOUNTPOSTING'", strBr))
    End Sub

    <Fact>
    Public Sub ApprovalByTheMakerIsRefused()
        Dim strBr As String = Lodged()
        SetToDB("ZC", "MAKER", Tables(strBr, "1001", "1001", "1400"))
        ' An approval by the same user who made the change answers "0" with P007. The waiting
        ' status and the missing auto-ledger row show that nothing was posted.
        Dim arrRtn() As String = SetToDB("A", "MAKER", Tables(strBr, "1001", "1001", "1400"))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""P007""", arrRtn(1))
        Assert.Equal("U", Disc("DiscStat", strBr, "1001"))
        Assert.Equal("", Scalar("SELECT PKID FROM BRS_tAutoLdgr WHERE BrID = @p0", strBr))
    End Sub

    <Fact>
    Public Sub ApprovalOfAGridWithoutTheWaitingInstrumentIsRefusedWithE014()
        Dim strBr As String = Lodged()
        SetToDB("ZC", "MAKER", Tables(strBr, "1001", "1001", "1400"))
        ' The checker's grid lists 1002 while the waiting instrument is 1001. The approval answers
        ' E014 and leaves DiscStat U and exactly one queue entry.
        Dim arrRtn() As String = SetToDB("A", "CHECKER", Tables(strBr, "1001", "1002", "1400"))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""E014""", arrRtn(1))
        Assert.Equal("U", Disc("DiscStat", strBr, "1001"))
        Assert.Equal("1", Scalar("SELECT COUNT(*) FROM TT_tUnAuth WHERE KeyVal = @p0", strBr & "|2026-12-15|GeneralClearing|1001"))
    End Sub

    <Fact>
    Public Sub ChequeOlderThanSixMonthsIsNotDiscounted()
        Dim strBr As String = Lodged()
        ' 1002, issued 2026-06-14, is older than six months at the 2026-12-15 lodgement, so the
        ' save answers V007 and neither marks the row nor queues it.
        Dim arrRtn() As String = SetToDB("ZC", "MAKER", Tables(strBr, "1002", "1002", "90"))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""V007""", arrRtn(1))
        Assert.Equal("", Disc("DiscStat", strBr, "1002"))
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM TT_tUnAuth WHERE KeyVal = @p0", strBr & "|2026-12-15|GeneralClearing|1002"))
    End Sub

    <Fact>
    Public Sub RejectedDiscountIsNotPosted()
        Dim strBr As String = Lodged()
        ' With no strAmt the saved DiscountAmt is 1500.00, the instrument's TxnAmount.
        SetToDB("ZC", "MAKER", Tables(strBr, "1001", "1001"))
        Assert.Equal("1500.00", Disc("DiscountAmt", strBr, "1001"))
        ' Rejecting with TBLCONTROL on 1002 while the grid holds 1001 answers "0" and leaves the
        ' waiting status U.
        Assert.Equal("0", SetToDB("R", "CHECKER", Tables(strBr, "1002", "1001"))(0))
        Assert.Equal("U", Disc("DiscStat", strBr, "1001"))
        ' Rejecting the right instrument answers P004 and marks both the row and its queue entry
        ' R, keeping the entry rather than deleting it, and nothing is posted.
        Dim arrRtn() As String = SetToDB("R", "CHECKER", Tables(strBr, "1001", "1001"))
        Assert.Equal("-1", arrRtn(0))
        Assert.Contains("ID=""P004""", arrRtn(1))
        Assert.Equal("R", Disc("DiscStat", strBr, "1001"))
        Assert.Equal("R", Scalar("SELECT Status FROM TT_tUnAuth WHERE KeyVal = @p0", strBr & "|2026-12-15|GeneralClearing|1001"))
        Assert.Equal("", Scalar("SELECT PKID FROM BRS_tAutoLdgr WHERE BrID = @p0", strBr))
    End Sub

    <Fact>
    Public Sub AnErrorInTheSaveIsPassedOn()
        Dim strTables As String = Tables(Lodged(), "1001", "1001")
        ' Cutting everything from the header table up to the detail table removes
        ' BRS_tOWClrEntryHdr from the request, and the approval is expected to let the failure out
        ' as an exception rather than answer a code; a fetch with HDU_PK_ID -5 is expected to
        ' throw too.
        Dim intStart As Integer = strTables.IndexOf("<BRS_tOWClrEntryHdr>")
        Assert.ThrowsAny(Of Exception)(Function() SetToDB("A", "CHECKER", strTables.Remove(intStart, strTables.IndexOf("<BRS_tOWClrEntrydtl>") - intStart)))
        Assert.ThrowsAny(Of Exception)(Function() New OM_ChequeDiscounting().FnFetchFrmDB(ReqLog("U", "U1", Tables(Lodged(), "1001", "", "", "-5"))))
    End Sub

    <Fact>
    Public Sub ListItemsOfAPurpose()
        Dim strPurpose As String = NewKey("P")
        Sql("INSERT INTO TT_tListItem (Purpose, ItemID, ItemDesc, SeqOrder) VALUES (@p0, 'GeneralClearing', 'General clearing', 1)", strPurpose)
        ' The list items of the purpose come back as XML and are parsed into a DataSet; the second
        ' argument is left empty here.
        Dim ds As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(New OM_ChequeDiscounting().FnRtnListItem(strPurpose, ""))
        Assert.Equal("General clearing", Cell(ds, "Table", "ItemDesc"))
    End Sub
End Class
