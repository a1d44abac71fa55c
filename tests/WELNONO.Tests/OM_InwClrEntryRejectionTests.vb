Imports WELNONO.OM_BRS

''' <summary>
''' Drives the inward clearing rejection screen through its init, fetch, save, approve, UI event,
''' delete and list entry points against the database, checking stored columns and the message IDs
''' in each reply. Each test seeds its own approved inward cheque under a fresh number from Inward,
''' and Tables builds the screen XML that every call receives. A maker's MC save writes the
''' rejection onto the entry with RetStat U and queues it in TT_tUnAuth under the key
''' date|branch|type|cheque. A later A call by a different user sets RetStat A and removes the queue
''' row; for type Returned it also posts the ledger lines from the Returned setup.
''' </summary>
Public Class OM_InwClrEntryRejectionTests
    ''' <summary>The screen's tables for a rejection of the type on cheque strChq of branch 001 on 2026-12-15.</summary>
    Private Shared Function Tables(ByVal strType As String, ByVal strChq As String, Optional ByVal strPKID As String = "0") As String
        ' The reason is sent escaped as &lt;5000&gt; so the request stays well-formed XML, and it
        ' is read back unescaped as Insufficient funds <5000>. strPKID stays 0 except for the U
        ' fetch, which reloads a queued rejection by its TT_tUnAuth PKID.
        Return "<BRS_tIWClrEntry><BRID>001</BRID></BRS_tIWClrEntry><TBLCONTROL><Type>" & strType & "</Type><Date>2026-12-15</Date><CheqNo>" & strChq & "</CheqNo><FileBatNo /><FileSno /><BankName /><Amt /><BrName /><PrdName /><AcctDetl /><AcctName /><ModifyCheqNo />" &
            "<returncharge>150</returncharge><ReturnReason>Insufficient funds &lt;5000&gt;</ReturnReason></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & strPKID & "</HDU_PK_ID><DynTlBrChange /></TBLCONTROLDEF><TBLOMTASK><CTLID /></TBLOMTASK>"
    End Function

    ''' <summary>An approved inward HighValue cheque of 5000 on account 001/SB/SB200 presented by HDFC (Fort); the ledger setup of the type Returned.</summary>
    Private Shared Function Inward() As String
        ' A fresh cheque number per call keeps each test's entry row and queue key apart from
        ' those of other tests.
        Dim strChq As String = NewKey("C")
        ' Status A makes this an approved entry. FileBatchNo F1, FileSNo 7 and amount 5000 are the
        ' values the modify fetch later shows as F1|7|...|5000.00.
        Sql("INSERT INTO BRS_tIWClrEntry (BrID, BusnsDt, InstrNo, InstrDate, ClrType, AcctBrID, AcctPrID, AcctID, TxnAmount, DrawBankCode, DrawBankBranchCode, FileBatchNo, FileSNo, Status) VALUES ('001', '2026-12-15', @p0, '2026-12-12', 'HighValue', '001', 'SB', 'SB200', 5000, 'HDFCR', 'HD01', 'F1', '7', 'A')", strChq)
        ' INSERT IGNORE skips rows whose key already exists, so the shared bank, branch, account
        ' and setup rows can be seeded by every test.
        Sql("INSERT IGNORE INTO BRS_tOBanks (BnkID, BnkName) VALUES ('HDFCR', 'HDFC Bank')")
        Sql("INSERT IGNORE INTO BRS_tOBBranches (OBnkID, OBBrID, OBBrName) VALUES ('HDFCR', 'HD01', 'Fort')")
        Sql("INSERT IGNORE INTO SAM_tAccount (BrID, PrdID, AcctID, AccountName) VALUES ('001', 'SB', 'SB200', 'Kumar')")
        ' These are two Returned setup lines. After approval, SlNo 1 appears as the INWCLR debit
        ' under GL300, and SlNo 2, which has a blank product and account, appears as the credit to
        ' the cheque's own account SB200 under GL100.
        Sql("INSERT IGNORE INTO BRS_tCommSetup (Purpose, SlNo, PrdID, AcctID, GLHeadID) VALUES ('Returned', 1, 'GL', 'INWCLR', 'GL300'), ('Returned', 2, '', '', 'GL100')")
        Return strChq
    End Function

    Private Shared Function SetToDB(ByVal strTag As String, ByVal strUsr As String, ByVal strTables As String) As String()
        ' Every save in this class passes False as the second argument to FnSetToDB.
        Return New OM_InwClrEntryRejection().FnSetToDB(ReqLog(strTag, strUsr, strTables), False)
    End Function

    Private Shared Function Fetch(ByVal strTag As String, ByVal strTables As String) As String()
        ' Fetches always run as user U1; only saves vary the user, which matters for the maker and
        ' checker rules.
        Return New OM_InwClrEntryRejection().FnFetchFrmDB(ReqLog(strTag, "U1", strTables))
    End Function

    Private Shared Function Ent(ByVal strCol As String, ByVal strChq As String) As String
        ' strCol is spliced into the SELECT so callers can pass expressions such as CONCAT_WS,
        ' while the cheque number goes in as a parameter.
        Return Scalar("SELECT " & strCol & " FROM BRS_tIWClrEntry WHERE InstrNo = @p0", strChq)
    End Function

    <Fact>
    Public Sub InitPageTakesDateBranchForcepassedAndNoCharge()
        ' With an empty type and cheque, init fills the business date, branch 001, the default
        ' type Forcepassed and a return charge of 0, even though the request carries 150.
        Dim ds As DataSet = Reply(New OM_InwClrEntryRejection().FnInitPage(ReqLog("N", "U1", Tables("", "")))(1))
        Assert.Equal("2026-12-15", Cell(ds, "TBLCONTROL", "Date"))
        Assert.Equal("001", Cell(ds, "BRS_tIWClrEntry", "BRID"))
        Assert.Equal("Forcepassed", Cell(ds, "TBLCONTROL", "Type"))
        Assert.Equal("0", Cell(ds, "TBLCONTROL", "returncharge"))
    End Sub

    <Fact>
    Public Sub ModifyFetchShowsTheChequeOrNothing()
        Dim strChq As String = Inward()
        ' A modify fetch of the approved cheque answers -1 and fills the display fields from the
        ' entry, bank, bank branch and account rows.
        Dim arrRtn() As String = Fetch("M", Tables("Returned", strChq))
        Assert.Equal("-1", arrRtn(0))
        Dim ds As DataSet = Reply(arrRtn(1))
        ' Amt comes back with two decimals, so 5000 becomes 5000.00, and AcctDetl joins branch,
        ' product and account as 001/SB/SB200.
        Assert.Equal("F1|7|HDFC Bank|Fort|5000.00|001/SB/SB200|Kumar|" & strChq, String.Join("|", {"FileBatNo", "FileSno", "BankName", "BrName", "Amt", "AcctDetl", "AcctName", "ModifyCheqNo"}.Select(Function(strCol) Cell(ds, "TBLCONTROL", strCol))))
        Assert.Equal("C|Y", Cell(ds, "TBLCONTROLDEF", "DynTlBrChange"))

        ' A cheque number with no entry answers 0 with V017.
        arrRtn = Fetch("M", Tables("Returned", NewKey("C")))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""V017""", arrRtn(1))
    End Sub

    <Fact>
    Public Sub RejectionWaitsAndItsApprovalPostsTheReturn()
        Dim strChq As String = Inward()
        ' Saving against a cheque that does not exist (the X suffix) answers 0 with E001, and
        ' nothing is queued under that key.
        Dim arrRtn() As String = SetToDB("MC", "MAKER", Tables("Returned", strChq & "X"))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""E001""", arrRtn(1))
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM TT_tUnAuth WHERE KeyVal = @p0", "2026-12-15|001|Returned|" & strChq & "X"))
        ' The real cheque is accepted with P001. The entry is updated at once with the type, the
        ' unescaped reason, a charge of 150.00 and RetStat U.
        arrRtn = SetToDB("MC", "MAKER", Tables("Returned", strChq))
        Assert.Equal("-1", arrRtn(0))
        Assert.Contains("ID=""P001""", arrRtn(1))
        Assert.Equal("Returned|Insufficient funds <5000>|150.00|U", Ent("CONCAT_WS('|', RetType, ReturnReason, ReturnCharge, RetStat)", strChq))
        ' While the rejection waits for approval, a modify fetch of the same cheque under type
        ' Forcepassed answers 0.
        Assert.Equal("0", Fetch("M", Tables("Forcepassed", strChq))(0))

        Dim strKey As String = "2026-12-15|001|Returned|" & strChq
        ' The queue row's PKID lets a U fetch, sent with an empty type and cheque, reload the
        ' pending rejection's cheque number.
        Dim strPKID As String = Scalar("SELECT PKID FROM TT_tUnAuth WHERE KeyVal = @p0", strKey)
        Assert.Equal(strChq, Cell(Reply(Fetch("U", Tables("", "", strPKID))(1)), "TBLCONTROL", "CheqNo"))

        ' A different user approves: the reply is P003, RetStat becomes A, RetApprvdBy records the
        ' checker, and the queue row is gone.
        arrRtn = SetToDB("A", "CHECKER", Tables("Returned", strChq))
        Assert.Equal("-1", arrRtn(0))
        Assert.Contains("ID=""P003""", arrRtn(1))
        Assert.Equal("A", Ent("RetStat", strChq))
        Assert.Equal("CHECKER", Ent("RetApprvdBy", strChq))
        Assert.Equal("", Scalar("SELECT PKID FROM TT_tUnAuth WHERE PKID = @p0", strPKID))
        ' The auto ledger row for INWARD clearing with purpose Returned is marked Posted Y, and
        ' its InsGrpID ties together the FAS transaction lines it produced.
        Dim strGrp As String = Scalar("SELECT InsGrpID FROM BRS_tAutoLdgr WHERE InstrNo = @p0 AND ClrOptn = 'INWARD' AND Purpose = 'Returned' AND Posted = 'Y'", strChq)
        Dim dtLdgr As DataTable = Sql("SELECT AcctID, GLHeadID, DrAmt, CrAmt FROM FAS_tTxnDetails WHERE OprtngBrID = '001' AND InsGrpID = @p0 ORDER BY PKID", strGrp)
        ' In PKID order, INWCLR is debited 5000.00 under GL300 and SB200 is credited 5000.00 under
        ' GL100, so the posting balances.
        Assert.Equal("INWCLR GL300 5000.00 0.00|SB200 GL100 0.00 5000.00", String.Join("|", dtLdgr.Rows.Cast(Of DataRow).Select(Function(dr) String.Join(" ", dr.ItemArray))))
        ' Once the rejection is approved as Returned, the cheque can no longer be fetched for
        ' modify.
        Assert.Equal("0", Fetch("M", Tables("Returned", strChq))(0))
    End Sub

    <Fact>
    Public Sub ApprovalByTheMakerIsRefused()
        Dim strChq As String = Inward()
        SetToDB("MC", "MAKER", Tables("Returned", strChq))
        ' Approval by the same user who made the change answers 0 with P007 and leaves RetStat at
        ' U.
        Dim arrRtn() As String = SetToDB("A", "MAKER", Tables("Returned", strChq))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""P007""", arrRtn(1))
        Assert.Equal("U", Ent("RetStat", strChq))
    End Sub

    <Fact>
    Public Sub ApprovalOfARejectionWhoseChequeIsGoneAnswersE014()
        Dim strChq As String = Inward()
        SetToDB("MC", "MAKER", Tables("Returned", strChq))
        ' With the inward row deleted after queuing, approval finds no cheque and answers E014,
        ' and the queue row is kept.
        Sql("DELETE FROM BRS_tIWClrEntry WHERE InstrNo = @p0", strChq)
        Dim arrRtn() As String = SetToDB("A", "CHECKER", Tables("Returned", strChq))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""E014""", arrRtn(1))
        Assert.Equal("1", Scalar("SELECT COUNT(*) FROM TT_tUnAuth WHERE KeyVal = @p0", "2026-12-15|001|Returned|" & strChq))
    End Sub

    <Fact>
    Public Sub ForcePassedRejectionIsApprovedWithoutPosting()
        Dim strChq As String = Inward()
        ' Even with Forcepassed setup lines present, approving a Forcepassed rejection leaves the
        ' auto ledger row at Posted N.
        Sql("INSERT IGNORE INTO BRS_tCommSetup (Purpose, SlNo, PrdID, AcctID, GLHeadID) VALUES ('Forcepassed', 1, 'GL', 'INWCLR', 'GL300'), ('Forcepassed', 2, '', '', 'GL100')")
        SetToDB("MC", "MAKER", Tables("Forcepassed", strChq))
        Assert.Contains("ID=""P003""", SetToDB("A", "CHECKER", Tables("Forcepassed", strChq))(1))
        Assert.Equal("Forcepassed|A", Ent("CONCAT_WS('|', RetType, RetStat)", strChq))
        Assert.Equal("N", Scalar("SELECT Posted FROM BRS_tAutoLdgr WHERE InstrNo = @p0", strChq))
    End Sub

    <Fact>
    Public Sub UIEventAndDeleteAnswerTheScreenBack()
        ' Cheque 1 is never seeded: both the UI event and the delete answer with the screen
        ' holding the values they were given.
        Dim strReq As String = ReqLog("N", "U1", Tables("Returned", "1"))
        Dim objOM As New OM_InwClrEntryRejection
        Assert.Equal("Returned", Cell(Reply(CStr(objOM.FnCallFrmUIEvent(strReq, "Type", "Change")(1))), "TBLCONTROL", "Type"))
        Dim arrRtn() As String = New OM_InwClrEntryRejection().FnDeleteFrmDB(strReq)
        Assert.Equal("-1", arrRtn(0))
        Assert.Equal("1", Cell(Reply(arrRtn(1)), "TBLCONTROL", "CheqNo"))
    End Sub

    <Fact>
    Public Sub FetchOfAMissingQueuedRejectionPassesTheErrorOn()
        ' A U fetch with PKID -5, which matches no queue row, throws instead of answering with a
        ' message.
        Assert.ThrowsAny(Of Exception)(Function() New OM_InwClrEntryRejection().FnFetchFrmDB(ReqLog("U", "U1", Tables("Returned", "1", "-5"))))
    End Sub

    <Fact>
    Public Sub ListItemsOfAPurpose()
        Dim strPurpose As String = NewKey("P")
        Sql("INSERT INTO TT_tListItem (Purpose, ItemID, ItemDesc, SeqOrder) VALUES (@p0, 'Returned', 'Returned', 1)", strPurpose)
        ' FnRtnListItem answers XML whose rows land in a table named Table once parsed; here the
        ' request argument is empty.
        Dim ds As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(New OM_InwClrEntryRejection().FnRtnListItem(strPurpose, ""))
        Assert.Equal("Returned", Cell(ds, "Table", "ItemID"))
    End Sub
End Class
