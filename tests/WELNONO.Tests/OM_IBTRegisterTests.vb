Imports WELNONO.IBT.OM

''' <summary>
''' Tests of the IBT response screen through its init, fetch, UI event, save, delete and list entry
''' points. Every test works on rows keyed by fresh keys from NewCtx, so tests do not see each
''' other's ledger groups or register rows.
''' </summary>
Public Class OM_IBTRegisterTests
    ''' <summary>The rows of one test: a menu, an operation with two heads, a product, an account with dues, an IBT and its auto BO.</summary>
    Private Class Ctx
        ''' <summary>
        ''' Keys of one test's rows. OptType is the IBT's option type, and the auto BO row is keyed
        ''' by "IBT_" followed by it.
        ''' </summary>
        Public Mnu, Opr, Prd, Acct, Ibt, OptType As String
    End Class

    ''' <summary>
    ''' Inserts one test's rows: an approval flag on the menu if asked, branch 001, a product, an
    ''' operation of the given type with Principal and Interest heads, an open account with 5000
    ''' deposited and a due of -150.46 under head 2, the auto BO row, and an IBT of 1000. strPrd
    ''' lets a test use a fixed product, and INSERT IGNORE keeps a repeated branch or product from
    ''' failing.
    ''' </summary>
    Private Shared Function NewCtx(Optional ByVal blnApproval As Boolean = True, Optional ByVal strOprType As String = "RECEIPTS", Optional ByVal strPrd As String = Nothing) As Ctx
        Dim c As New Ctx With {.Mnu = NewKey("M"), .Opr = NewKey("O"), .Prd = If(strPrd, NewKey("P")), .Acct = NewKey("A"), .Ibt = NewKey("I"), .OptType = NewKey("T")}
        ' Without this row the menu needs no approval, and a confirmed save records the response
        ' as approved at once.
        If blnApproval Then Sql("INSERT INTO TT_tMnuApprv VALUES (@p0, 'Y')", c.Mnu)
        Sql("INSERT IGNORE INTO SAM_tBrMst VALUES ('001', 'Main Branch')")
        Sql("INSERT IGNORE INTO SAM_tProduct (PrdID, PrdName, IsDDCReq) VALUES (@p0, 'Savings', 'N')", c.Prd)
        Sql("INSERT INTO SAM_tOperation VALUES (@p0, 'IBT response', @p1)", c.Opr, strOprType)
        Sql("INSERT INTO SAM_tOprsOptions (OprID, PrdID, SetlmntOptnID, OptnTypeID, OptnType, GLHeadName, GLHeadIDCD, MainHead, SeqOrder) VALUES (@p0, @p1, 'TTFR', '1', 'Principal', 'Principal', 'C', 'Y', 1), (@p0, @p1, 'TTFR', '2', 'Interest', 'Interest', 'C', 'N', 2)", c.Opr, c.Prd)
        Sql("INSERT INTO SAM_tAccount VALUES ('001', @p0, @p1, 'R Kumar', 'C1', 'O', 5000)", c.Prd, c.Acct)
        Sql("INSERT INTO SAM_tAcctDue VALUES ('001', @p0, @p1, '2', -150.46)", c.Prd, c.Acct)
        ' Ties the IBT's option type to this operation, product and account, which is where a new
        ' fetch takes the header from.
        Sql("INSERT INTO IBT_tAutoBO VALUES ('001', @p0, @p1, @p2, @p3)", "IBT_" & c.OptType, c.Opr, c.Prd, c.Acct)
        ' The IBT's main branch, product and account (101, 20, 9) come back joined with the
        ' operation name as the origin detail "Transfer-101-20-9".
        Sql("INSERT INTO IBT_tRegister (IBTNo, OprtnName, OptionType, MainBrId, MainPrdId, MainAcctId, TxnAmt, ValueDt, Remarks) VALUES (@p0, 'Transfer', @p1, '101', '20', '9', 1000, '2026-12-14', 'Rent')", c.Ibt, c.OptType)
        Return c
    End Function

    ''' <summary>One BO row of the account, its amount under the Principal head.</summary>
    Private Shared Function BO(ByVal c As Ctx, ByVal strAmt As String, Optional ByVal strOption As String = "TTFR", Optional ByVal strSlNo As String = "1", Optional ByVal strAOprtn As String = "IBTRSP", Optional ByVal strAutoCr As String = "N") As String
        ' Builds one grid row. The amount goes into both Principal and TxnAmount, and InsGrpSlNo
        ' tells the rows of one group apart, so a test adding a second row passes strSlNo "2". SB
        ' carries 75, which the print test later finds as an outstanding amount.
        Return "<ITEMDET HeadName=""Transfer"" BrID=""001"" PrdID=""" & c.Prd & """ AcctID=""" & c.Acct & """ Principal=""" & strAmt & """ TxnAmount=""" & strAmt & """ AOprtnID=""" & strAOprtn & """ TxnBranch=""001"" TxnProduct=""" & c.Prd & """ TxnACNo=""" & c.Acct & """ GLType=""C"" ValueDt=""2026-12-15"" Narration=""IBT"" Option=""" & strOption & """ AutoCr=""" & strAutoCr & """ SB=""75"" VchType=""JV"" HdrUnqID=""1"" InsGrpSlNo=""" & strSlNo & """ GrdRecStatus=""N"" CyID=""INR"" OprID=""" & c.Opr & """ />"
    End Function

    ''' <summary>
    ''' Builds the request tables. Nothing for strAcct or strOpr uses the context's keys, while an
    ''' empty string sends a blank field, as the fetch tests do to let the screen fill it. strGrp
    ''' names the ledger group for view, modify, approval and delete, and strPKID keys draft and
    ''' queue fetches.
    ''' </summary>
    Private Shared Function Tables(ByVal c As Ctx, Optional ByVal strBO As String = "", Optional ByVal strGrp As String = "0", Optional ByVal strPKID As String = "", Optional ByVal strAcct As String = Nothing, Optional ByVal strApp As String = "", Optional ByVal strOpr As String = Nothing) As String
        ' The BO grid travels as escaped XML text inside BOXML, so the screen reads it as one
        ' value and not as child elements. An empty strBO sends an empty grid.
        Dim strBOXml As String = If(strBO = "", "", Security.SecurityElement.Escape("<NewDataSet>" & strBO & "</NewDataSet>"))
        Return "<INT_tInstLdgrHdr><BusnDt>2026-12-15</BusnDt><BrID>001</BrID><CyID>INR</CyID><OprID>" & If(strOpr, c.Opr) & "</OprID><PrdID>" & c.Prd & "</PrdID><AcctID>" & If(strAcct, c.Acct) & "</AcctID><InsGrpID>" & strGrp & "</InsGrpID><DBrID /><DAcctID /></INT_tInstLdgrHdr>" &
            "<IBT_tRegister><IBTNo>" & c.Ibt & "</IBTNo><MULRemarks /><OrgValueDt /><TxnAmt /></IBT_tRegister>" &
            "<TBLCONTROL><OprBrID>001</OprBrID><OriginDetail /><BOXML>" & strBOXml & "</BOXML><ActualApp>" & Security.SecurityElement.Escape(strApp) & "</ActualApp><PendingApp /><HdrCnt>0</HdrCnt><GetGridRowsCnt>0</GetGridRowsCnt><DepAmt /><CusID /><Oprtn /></TBLCONTROL>" &
            "<TBLCONTROLDEF><HDU_PK_ID>" & strPKID & "</HDU_PK_ID><DynTlBrChange /><URL /></TBLCONTROLDEF><TBLOMTASK><CTLID /><ENABLE /><VISIBLE /><READONLY /><ROWHIDE /><CLEARCTL /><FOCUSTOCTRL /></TBLOMTASK>"
    End Function

    Private Shared Function SetToDB(ByVal c As Ctx, ByVal strTag As String, ByVal strUsr As String, ByVal strTables As String) As String()
        ' In these tests a code of -1 in element 0 goes with success messages and 0 with refusals.
        ' The reply XML is in element 1.
        Return New OM_IBTRegister().FnSetToDB(Req(strTag, strUsr, strTables, c.Mnu), False)
    End Function

    Private Shared Function Fetch(ByVal c As Ctx, ByVal strTag As String, ByVal strTables As String) As String()
        ' Fetches always run as CHECKER, the user that approves and rejects in these tests.
        Return New OM_IBTRegister().FnFetchFrmDB(Req(strTag, "CHECKER", strTables, c.Mnu), False)
    End Function

    ''' <summary>Posts the response to the IBT as MAKER and answers its group.</summary>
    Private Shared Function Post(ByVal c As Ctx) As String
        ' A confirmed new save ("NC") by MAKER of one 1000 row, which equals the IBT's amount.
        ' Afterwards the register's RestTxnId holds the ledger group created for the response.
        Assert.Equal("-1", SetToDB(c, "NC", "MAKER", Tables(c, BO(c, "1000")))(0))
        Return Reg("RestTxnId", c)
    End Function

    Private Shared Function Reg(ByVal strCol As String, ByVal c As Ctx) As String
        ' strCol is placed into the SQL text as it stands, so only the column names these tests
        ' pass go there.
        Return Scalar("SELECT " & strCol & " FROM IBT_tRegister WHERE IBTNo = @p0", c.Ibt)
    End Function

    Private Shared Function Hdr(ByVal strCol As String, ByVal strGrp As String) As String
        ' Reads the ledger header of branch 001 and ledger INT for a group. The tests treat an
        ' empty answer as no such header.
        Return Scalar("SELECT " & strCol & " FROM INT_tInstLdgrHdr WHERE BrID = '001' AND InsGrpID = @p0 AND Ldgr = 'INT'", strGrp)
    End Function

    Private Shared Function Grid(ByVal arrRtn() As String) As DataSet
        ' A fetch reply carries its grid escaped in TBLCONTROL BOXML. This turns the grid back
        ' into a DataSet.
        Return New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(Cell(Reply(arrRtn(1)), "TBLCONTROL", "BOXML"))
    End Function

    Private Shared Function RecStatus(ByVal strXml As String) As String
        ' The reply's event variables come back through ColnEntVar, and evRecStatus is read from
        ' them.
        Dim ColnEntVar() As Collection = Nothing
        Reply(strXml, ColnEntVar)
        Return New WELNONO.WELNONOGEN.clsWELNONOGEN().FnRtnEntColValue(ColnEntVar, "evRecStatus")
    End Function

    <Fact>
    Public Sub InitPageFillsTheHeaderFromTheSession()
        Dim c As Ctx = NewCtx()
        Dim ds As DataSet = Reply(New OM_IBTRegister().FnInitPage(Req("N", "MAKER", Tables(c), c.Mnu), False)(1))
        Assert.Equal("2026-12-15", Cell(ds, "INT_tInstLdgrHdr", "BusnDt"))
        Assert.Equal("001", Cell(ds, "TBLCONTROL", "OprBrID"))
    End Sub

    <Fact>
    Public Sub NewFetchTakesTheHeaderFromTheBranchesAutoBOAndOnlyAnIBTNotYetTakenUp()
        Dim c As Ctx = NewCtx()
        ' Operation and account are sent blank, so the fetch must fill them from the auto BO row
        ' of the IBT's option type. The IBT's 1000 comes back as 1000.00.
        Dim arrRtn() As String = Fetch(c, "N", Tables(c, strOpr:="", strAcct:=""))
        Assert.Equal("-1", arrRtn(0))
        Dim ds As DataSet = Reply(arrRtn(1))
        Assert.Equal("Transfer-101-20-9", Cell(ds, "TBLCONTROL", "OriginDetail"))
        Assert.Equal(c.Opr, Cell(ds, "INT_tInstLdgrHdr", "OprID"))
        Assert.Equal(c.Acct, Cell(ds, "INT_tInstLdgrHdr", "AcctID"))
        Assert.Equal("1000.00", Cell(ds, "IBT_tRegister", "TxnAmt"))

        ' Once the IBT has been answered, the same new fetch is refused with V025. A fetch for an
        ' IBT key with no register row gets V025 as well.
        Post(c)
        arrRtn = Fetch(c, "N", Tables(c))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""V025""", arrRtn(1))
        c.Ibt = NewKey("I")
        Assert.Contains("ID=""V025""", Fetch(c, "N", Tables(c))(1))
    End Sub

    <Fact>
    Public Sub AccountEventFillsTheAccountAndItsAppropriation()
        Dim c As Ctx = NewCtx()
        Dim ColnEntVar() As Collection = Nothing
        ' Leaving the account field fills the account name, customer and deposit. It also asks the
        ' screen to show the deposit and hide the key fields, and carries the account's dues as
        ' the appropriation in ActualApp.
        Dim arrRtn() As String = New OM_IBTRegister().FnCallFrmUIEvent(Req("N", "MAKER", Tables(c), c.Mnu), "TXTAcctID", "Blur", False)
        Assert.Equal("-1", arrRtn(0))
        Dim ds As DataSet = Reply(arrRtn(1), ColnEntVar)
        Assert.Equal("R Kumar", Cell(ds, "INT_tInstLdgrHdr", "DAcctID"))
        Assert.Equal("C1", Cell(ds, "TBLCONTROL", "CusID"))
        Assert.Equal("5000.00", Cell(ds, "TBLCONTROL", "DepAmt"))
        Assert.Equal("ShowDepAmt|HideKeyFlds", New WELNONO.WELNONOGEN.clsWELNONOGEN().FnRtnEntColValue(ColnEntVar, "evTaskName"))
        ' This is the due of -150.46 that NewCtx inserted, reported as the overdue amount.
        Assert.Contains("OverDueAmt=""-150.46""", Cell(ds, "TBLCONTROL", "ActualApp"))
    End Sub

    <Fact>
    Public Sub AccountEventRefusesAClosedAccountAndAnOperationWithoutHeads()
        Dim c As Ctx = NewCtx()
        ' A closed account gives V002. With the account reopened, deleting the operation's heads
        ' gives V017, so the account is checked before the heads.
        Sql("UPDATE SAM_tAccount SET AcctStatus = 'C' WHERE AcctID = @p0", c.Acct)
        Dim arrRtn() As String = New OM_IBTRegister().FnCallFrmUIEvent(Req("N", "MAKER", Tables(c), c.Mnu), "TXTAcctID", "Blur", False)
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""V002""", arrRtn(1))

        Sql("UPDATE SAM_tAccount SET AcctStatus = 'O' WHERE AcctID = @p0", c.Acct)
        Sql("DELETE FROM SAM_tOprsOptions WHERE OprID = @p0", c.Opr)
        arrRtn = New OM_IBTRegister().FnCallFrmUIEvent(Req("N", "MAKER", Tables(c), c.Mnu), "TXTAcctID", "Blur", False)
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""V017""", arrRtn(1))
    End Sub

    <Fact>
    Public Sub PreclosureFramesARowThatGivesBackExcessInterest()
        Dim c As Ctx = NewCtx(strOprType:="PRECLOSURE")
        ' Adds an excess interest reversal row for this menu, operation and product under head 2.
        ' With a PRECLOSURE operation, the account event turns the -150.46 due into a framed grid
        ' row of 150.46 under Interest with operation XSREV, and reports one grid row.
        Sql("INSERT INTO SAM_tXsIntRevBO VALUES (@p0, @p1, '2', @p2, 'XSREV', 'TTFR', 'Transfer', 'INT', 'JV', 'D', 'GL2', 'N', '')", c.Mnu, c.Opr, c.Prd)
        Dim ds As DataSet = Reply(New OM_IBTRegister().FnCallFrmUIEvent(Req("N", "MAKER", Tables(c), c.Mnu), "TXTAcctID", "Blur", False)(1))
        Dim drBO As DataRow = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(Cell(ds, "TBLCONTROL", "BOXML")).Tables(0).Rows(0)
        Assert.Equal("150.46", CStr(drBO("TxnAmount")))
        Assert.Equal("150.46", CStr(drBO("Interest")))
        Assert.Equal("XSREV", CStr(drBO("AOprtnID")))
        Assert.Equal("-1", Cell(ds, "TBLCONTROL", "HdrCnt"))
        Assert.Equal("1", Cell(ds, "TBLCONTROL", "GetGridRowsCnt"))
    End Sub

    <Fact>
    Public Sub ConfirmPostsTheLedgerAndKeepsTheResponseForApproval()
        Dim c As Ctx = NewCtx()
        ' On an approval menu the confirmed save does four things: it posts the ledger group,
        ' answers P006 naming that group, sets the register's response status to U, and queues the
        ' response in IBT_tRegisterUnAuth with the group as OrgTxnId.
        Dim arrRtn() As String = SetToDB(c, "NC", "MAKER", Tables(c, BO(c, "1000")))
        Assert.Equal("-1", arrRtn(0))
        Assert.Contains("ID=""P006""", arrRtn(1))
        Dim strGrp As String = Reg("RestTxnId", c)
        Assert.Contains("group ID " & strGrp & ".", arrRtn(1))
        Assert.Equal(c.Acct, Hdr("AcctID", strGrp))
        Assert.Equal("1000.00", Scalar("SELECT d.TxnAmount FROM INT_tInstLdgrDet d JOIN INT_tInstLdgrHdr h ON h.PKID = d.HdrPKID WHERE h.BrID = '001' AND h.InsGrpID = @p0", strGrp))
        Assert.Equal("U", Reg("RespStat", c))
        Assert.Equal(strGrp, Scalar("SELECT OrgTxnId FROM IBT_tRegisterUnAuth WHERE IBTNo = @p0", c.Ibt))
    End Sub

    <Fact>
    Public Sub ConfirmOnAMenuWithoutApprovalRecordsTheResponseApproved()
        Dim c As Ctx = NewCtx(blnApproval:=False)
        ' Without the approval flag the answer is P020, the status is A, and nothing is queued.
        Assert.Contains("ID=""P020""", SetToDB(c, "NC", "MAKER", Tables(c, BO(c, "1000")))(1))
        Assert.Equal("A", Reg("RespStat", c))
        Assert.Equal("", Scalar("SELECT PKID FROM IBT_tRegisterUnAuth WHERE IBTNo = @p0", c.Ibt))
    End Sub

    <Fact>
    Public Sub BORowsMustAddUpToTheIBTsAmount()
        Dim c As Ctx = NewCtx()
        ' A row of 999 against an IBT of 1000 gives V325, and no group is recorded on the
        ' register.
        Dim arrRtn() As String = SetToDB(c, "NC", "MAKER", Tables(c, BO(c, "999")))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""V325""", arrRtn(1))
        Assert.Equal("", Reg("RestTxnId", c))
    End Sub

    <Fact>
    Public Sub ARowThatFailsBusinessValidationPostsNothing()
        Dim c As Ctx = NewCtx()
        ' The second row of 0 fails validation with V002. The first row is valid but is not posted
        ' either, so no header exists for the account.
        Dim arrRtn() As String = SetToDB(c, "NC", "MAKER", Tables(c, BO(c, "1000") & BO(c, "0", strSlNo:="2")))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""V002""", arrRtn(1))
        Assert.Equal("", Reg("RestTxnId", c))
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM INT_tInstLdgrHdr WHERE AcctID = @p0", c.Acct))
    End Sub

    <Fact>
    Public Sub ViewFetchBuildsTheGridFromTheLedger()
        Dim c As Ctx = NewCtx()
        Dim strGrp As String = Post(c)
        ' View rebuilds the grid from the ledger. TxnAmount comes back as 1000 while Principal is
        ' 1000.00, and record status U shows the response awaits approval. An unknown group,
        ' 987654, gives P019.
        Dim arrRtn() As String = Fetch(c, "V", Tables(c, strGrp:=strGrp))
        Assert.Equal("-1", arrRtn(0))
        Dim drRow As DataRow = Grid(arrRtn).Tables(0).Rows(0)
        Assert.Equal("1000", CStr(drRow("TxnAmount")))
        Assert.Equal("1000.00", CStr(drRow("Principal")))
        Assert.Equal("TTFR", CStr(drRow("Option")))
        Assert.Equal("U", RecStatus(arrRtn(1)))

        arrRtn = Fetch(c, "V", Tables(c, strGrp:="987654"))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""P019""", arrRtn(1))
    End Sub

    <Fact>
    Public Sub ModifyAndUnauthorisedFetchLoadTheResponseUntilItIsApproved()
        Dim c As Ctx = NewCtx()
        Dim strGrp As String = Post(c)
        ' Modify with a blank operation and account fills both from the group. The unauthorised
        ' fetch is keyed by the queue row's PKID in HDU_PK_ID. After approval, the modify fetch
        ' returns an empty BOXML.
        Dim ds As DataSet = Reply(Fetch(c, "M", Tables(c, strOpr:="", strAcct:=""))(1))
        Assert.Equal(strGrp, Cell(ds, "INT_tInstLdgrHdr", "InsGrpID"))
        Assert.Equal(c.Acct, Cell(ds, "INT_tInstLdgrHdr", "AcctID"))

        Dim strPKID As String = Scalar("SELECT PKID FROM IBT_tRegisterUnAuth WHERE IBTNo = @p0", c.Ibt)
        ds = Reply(Fetch(c, "U", Tables(c, strPKID:=strPKID, strOpr:="", strAcct:=""))(1))
        Assert.Equal(c.Acct, Cell(ds, "INT_tInstLdgrHdr", "AcctID"))
        Assert.Contains("TxnAmount=""1000""", Cell(ds, "TBLCONTROL", "BOXML"))

        SetToDB(c, "A", "CHECKER", Tables(c, BO(c, "1000"), strGrp))
        Assert.Equal("", Cell(Reply(Fetch(c, "M", Tables(c, strOpr:="", strAcct:=""))(1)), "TBLCONTROL", "BOXML"))
    End Sub

    <Fact>
    Public Sub ChangeReplacesTheLedgerEntryAfterTheBusinessChecks()
        Dim c As Ctx = NewCtx()
        Dim strGrp As String = Post(c)
        ' Rows of 600 and 400 still add up to 1000, so the change replaces the single detail with
        ' two. A group that does not exist gives E001 and creates no header. A zero row fails with
        ' "TxnAmount is not valid. 0" and leaves both earlier rows as they were.
        Dim arrRtn() As String = SetToDB(c, "MC", "MAKER", Tables(c, BO(c, "600") & BO(c, "400", strSlNo:="2"), strGrp))
        Assert.Contains("ID=""P001""", arrRtn(1))
        Assert.Equal("2", Scalar("SELECT COUNT(*) FROM INT_tInstLdgrDet d JOIN INT_tInstLdgrHdr h ON h.PKID = d.HdrPKID WHERE h.BrID = '001' AND h.InsGrpID = @p0", strGrp))

        arrRtn = SetToDB(c, "MC", "MAKER", Tables(c, BO(c, "1000"), "987654"))
        Assert.Contains("ID=""E001""", arrRtn(1))
        Assert.Equal("", Hdr("PKID", "987654"))

        arrRtn = SetToDB(c, "MC", "MAKER", Tables(c, BO(c, "1000") & BO(c, "0", strSlNo:="2"), strGrp))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("TxnAmount is not valid. 0", arrRtn(1))
        Assert.Equal("2", Scalar("SELECT COUNT(*) FROM INT_tInstLdgrDet d JOIN INT_tInstLdgrHdr h ON h.PKID = d.HdrPKID WHERE h.BrID = '001' AND h.InsGrpID = @p0 AND d.TxnAmount > 0", strGrp))
    End Sub

    <Fact>
    Public Sub ApprovalApprovesTheLedgerAndTheRegisterOnce()
        Dim c As Ctx = NewCtx()
        Dim strGrp As String = Post(c)
        ' Approval sets the header's Approve flag, sets the register to status A with CHECKER as
        ' approver, removes the queue row and writes one history copy. A second approval answers 0
        ' and adds no second copy.
        Dim arrRtn() As String = SetToDB(c, "A", "CHECKER", Tables(c, BO(c, "1000"), strGrp))
        Assert.Equal("-1", arrRtn(0))
        Assert.Contains("ID=""P003""", arrRtn(1))
        Assert.Equal("Y", Hdr("Approve", strGrp))
        Assert.Equal("A", Reg("RespStat", c))
        Assert.Equal("CHECKER", Reg("ApprvdBy", c))
        Assert.Equal("", Scalar("SELECT PKID FROM IBT_tRegisterUnAuth WHERE IBTNo = @p0", c.Ibt))
        Assert.Equal("Y", Scalar("SELECT Approve FROM INT_tInstLdgrHdr_H WHERE BrID = '001' AND InsGrpID = @p0", strGrp))

        arrRtn = SetToDB(c, "A", "CHECKER", Tables(c, BO(c, "1000"), strGrp))
        Assert.Equal("0", arrRtn(0))
        Assert.Equal("1", Scalar("SELECT COUNT(*) FROM INT_tInstLdgrHdr_H WHERE BrID = '001' AND InsGrpID = @p0", strGrp))
    End Sub

    <Fact>
    Public Sub ApprovalFromTheViewApprovesAsA()
        Dim c As Ctx = NewCtx()
        Dim strGrp As String = Post(c)
        ' VA, approval from the view, ends in the same approved state as A.
        Assert.Contains("ID=""P003""", SetToDB(c, "VA", "CHECKER", Tables(c, BO(c, "1000"), strGrp))(1))
        Assert.Equal("A", Reg("RespStat", c))
    End Sub

    <Fact>
    Public Sub ApprovalOfADividendProductRecordsItsJournalAmount()
        ' Product 1115 is fixed so that approval writes the posted amount to IBT_tJLPostingDIV1,
        ' which this test reads back by account.
        Dim c As Ctx = NewCtx(strPrd:="1115")
        Dim strGrp As String = Post(c)
        SetToDB(c, "A", "CHECKER", Tables(c, BO(c, "1000"), strGrp))
        Assert.Equal("1000.00", Scalar("SELECT TxnAmt FROM IBT_tJLPostingDIV1 WHERE AcctID = @p0", c.Acct))
    End Sub

    <Fact>
    Public Sub RejectionSendsTheResponseBack()
        Dim c As Ctx = NewCtx()
        Dim strGrp As String = Post(c)
        ' Rejection flags the header, sets the register to R, and a later view reports record
        ' status R.
        Dim arrRtn() As String = SetToDB(c, "R", "CHECKER", Tables(c, BO(c, "1000"), strGrp))
        Assert.Contains("ID=""P004""", arrRtn(1))
        Assert.Equal("Y", Hdr("Reject", strGrp))
        Assert.Equal("R", Reg("RespStat", c))
        Assert.Equal("R", RecStatus(Fetch(c, "V", Tables(c, strGrp:=strGrp))(1)))
    End Sub

    <Fact>
    Public Sub RejectionThroughTheQueueNeedsAQueuedTransaction()
        Dim c As Ctx = NewCtx()
        Dim strGrp As String = Post(c)
        ' VR needs a pending TT_tUnAuth row whose key is the group and the business date joined by
        ' "|". Without it the answer is Err006 and nothing is rejected. With it, the queue row
        ' turns R and both the header and its history copy carry Reject Y.
        Dim arrRtn() As String = SetToDB(c, "VR", "CHECKER", Tables(c, BO(c, "1000"), strGrp))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""Err006""", arrRtn(1))
        Assert.Equal("", Hdr("Reject", strGrp))

        Sql("INSERT INTO TT_tUnAuth (MnuID, KeyVal, BrID, CrtdBy, Status) VALUES (@p0, @p1, '001', 'MAKER', 'P')", c.Mnu, strGrp & "|2026-12-15")
        arrRtn = SetToDB(c, "VR", "CHECKER", Tables(c, BO(c, "1000"), strGrp))
        Assert.Contains("ID=""P004""", arrRtn(1))
        Assert.Equal("R", Scalar("SELECT Status FROM TT_tUnAuth WHERE MnuID = @p0", c.Mnu))
        Assert.Equal("Y", Hdr("Reject", strGrp))
        Assert.Equal("Y", Scalar("SELECT Reject FROM INT_tInstLdgrHdr_H WHERE BrID = '001' AND InsGrpID = @p0", strGrp))
    End Sub

    <Fact>
    Public Sub HistoryFetchReadsTheLatestCopy()
        Dim c As Ctx = NewCtx()
        Dim strGrp As String = Post(c)
        SetToDB(c, "A", "CHECKER", Tables(c, BO(c, "1000"), strGrp))
        ' After approval the live ledger amount is changed to 1. The history fetch still shows
        ' 1000, so it reads the stored copy and not the live rows. An unknown group gives V002.
        Sql("UPDATE INT_tInstLdgrDet d JOIN INT_tInstLdgrHdr h ON h.PKID = d.HdrPKID SET d.TxnAmount = 1 WHERE h.BrID = '001' AND h.InsGrpID = @p0", strGrp)
        Dim arrRtn() As String = Fetch(c, "H", Tables(c, strGrp:=strGrp))
        Assert.Equal("-1", arrRtn(0))
        Assert.Equal("1000", CStr(Grid(arrRtn).Tables(0).Rows(0)("TxnAmount")))

        arrRtn = Fetch(c, "H", Tables(c, strGrp:="987654"))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""V002""", arrRtn(1))
    End Sub

    <Fact>
    Public Sub HistoryFetchShowsOneWholeVersionAfterTwoChanges()
        Dim c As Ctx = NewCtx()
        Dim strGrp As String = Post(c)
        ' Runs two rounds of queue, reject and change, then approves. The history fetch must
        ' return only the last version, 700 and 300, as exactly two rows and not rows gathered
        ' from several copies.
        Dim strQueue As String = "INSERT INTO TT_tUnAuth (MnuID, KeyVal, BrID, CrtdBy, Status) VALUES (@p0, @p1, '001', 'MAKER', 'P')"
        Sql(strQueue, c.Mnu, strGrp & "|2026-12-15")
        SetToDB(c, "VR", "CHECKER", Tables(c, BO(c, "1000"), strGrp))
        SetToDB(c, "MC", "MAKER", Tables(c, BO(c, "600") & BO(c, "400", strSlNo:="2"), strGrp))
        Sql(strQueue, c.Mnu, strGrp & "|2026-12-15")
        SetToDB(c, "VR", "CHECKER", Tables(c, BO(c, "600") & BO(c, "400", strSlNo:="2"), strGrp))
        SetToDB(c, "MC", "MAKER", Tables(c, BO(c, "700") & BO(c, "300", strSlNo:="2"), strGrp))
        SetToDB(c, "A", "CHECKER", Tables(c, BO(c, "700") & BO(c, "300", strSlNo:="2"), strGrp))
        Dim dtGrid As DataTable = Grid(Fetch(c, "H", Tables(c, strGrp:=strGrp))).Tables(0)
        Assert.Equal(2, dtGrid.Rows.Count)
        Assert.Equal("700 300", CStr(dtGrid.Rows(0)("TxnAmount")) & " " & CStr(dtGrid.Rows(1)("TxnAmount")))
    End Sub

    <Fact>
    Public Sub PrintWritesTheReportOfTheSettlementOption()
        Dim c As Ctx = NewCtx()
        ' With no parameters for either report, printing answers V002.
        Sql("DELETE FROM RPT_tReportParam WHERE RptCode IN ('VCH_IBT', 'DEPDISP_IBT')")
        Dim arrRtn() As String = SetToDB(c, "P", "MAKER", Tables(c, BO(c, "1000")))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""V002""", arrRtn(1))

        ' Sets parameters for the two reports. pBrID is taken from header field BrID (kind D),
        ' pUser from event variable evUsrId (kind H), and the kind X parameters carry the grid or
        ' appropriation XML. The written file has the report code on its first line and the first
        ' parameter on its third.
        Sql("INSERT INTO RPT_tReportParam VALUES ('VCH_IBT', 1, 'pBrID', 'INT_tInstLdgrHdr', 'BrID', 'D', ''), ('VCH_IBT', 2, 'pBO', '', '', 'X', ''), ('DEPDISP_IBT', 1, 'pUser', '', 'evUsrId', 'H', ''), ('DEPDISP_IBT', 2, 'pApp', '', '', 'X', '')")
        arrRtn = SetToDB(c, "P", "MAKER", Tables(c, BO(c, "1000")))
        Assert.Equal("-1", arrRtn(0))
        Dim arrLines() As String = IO.File.ReadAllLines(Cell(Reply(arrRtn(1)), "TBLCONTROLDEF", "URL"))
        Assert.Equal("Report: VCH_IBT", arrLines(0))
        Assert.Equal("pBrID=001", arrLines(2))
        Assert.Contains("<TxnAmount>1000</TxnAmount>", String.Join("", arrLines))

        Dim strApp As String = "<Apprptn><ApprRec OptnTypeID=""2"" GLHeadName=""MI"" OSAmt=""0"" BrID=""001"" /></Apprptn>"
        ' Option TCSH with operation 320 and auto credit Y switches the print to DEPDISP_IBT.
        ' There the appropriation sent with OSAmt 0 comes out with OSAmt 75, the row's SB value.
        arrRtn = SetToDB(c, "P", "MAKER", Tables(c, BO(c, "1000", "TCSH", strAOprtn:="320", strAutoCr:="Y"), strApp:=strApp))
        arrLines = IO.File.ReadAllLines(Cell(Reply(arrRtn(1)), "TBLCONTROLDEF", "URL"))
        Assert.Equal("Report: DEPDISP_IBT", arrLines(0))
        Assert.Equal("pUser=MAKER", arrLines(2))
        Assert.Contains("<OSAmt>75</OSAmt>", String.Join("", arrLines))
    End Sub

    <Fact>
    Public Sub DraftIsSavedChangedLoadedAndConfirmed()
        Dim c As Ctx = NewCtx()
        ' NF saves a draft (P005). GF changes it by its PKID and G loads it back. GC then confirms
        ' it (P023), which posts the response and deletes the draft row.
        Assert.Contains("ID=""P005""", SetToDB(c, "NF", "MAKER", Tables(c))(1))
        Dim strPKID As String = Scalar("SELECT PKID FROM TT_tDraft WHERE MnuID = @p0", c.Mnu)
        Dim strOther As String = NewKey("A")
        SetToDB(c, "GF", "MAKER", Tables(c, strPKID:=strPKID, strAcct:=strOther))
        Assert.Equal(strOther, Cell(Reply(Fetch(c, "G", Tables(c, strPKID:=strPKID, strOpr:="", strAcct:=""))(1)), "INT_tInstLdgrHdr", "AcctID"))

        Dim arrRtn() As String = SetToDB(c, "GC", "MAKER", Tables(c, BO(c, "1000"), strPKID:=strPKID))
        Assert.Contains("ID=""P023""", arrRtn(1))
        Assert.NotEqual("", Reg("RestTxnId", c))
        Assert.Equal("", Scalar("SELECT PKID FROM TT_tDraft WHERE PKID = @p0", strPKID))
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheGroupsLedgerEntry()
        Dim c As Ctx = NewCtx()
        Dim strGrp As String = Post(c)
        ' Delete removes the group's header. A second delete of the same group finds nothing and
        ' gives V017.
        Dim arrRtn() As String = New OM_IBTRegister().FnDeleteFrmDB(Req("D", "MAKER", Tables(c, strGrp:=strGrp), c.Mnu), False)
        Assert.Contains("ID=""P002""", arrRtn(1))
        Assert.Equal("", Hdr("PKID", strGrp))
        arrRtn = New OM_IBTRegister().FnDeleteFrmDB(Req("D", "MAKER", Tables(c, strGrp:=strGrp), c.Mnu), False)
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""V017""", arrRtn(1))
    End Sub

    <Fact>
    Public Sub ListItemsOfEachPurpose()
        Dim c As Ctx = NewCtx()
        Dim strItem As String = NewKey("L")
        ' One item is inserted under each of BSOPR and CY, and FnRtnListItem must return it for
        ' both purposes.
        Sql("INSERT INTO TT_tListItem VALUES ('BSOPR', @p0, 'IBT response', 1), ('CY', @p0, 'Rupee', 1)", strItem)
        For Each strPurpose As String In New String() {"BSOPR", "CY"}
            Assert.Contains(strItem, New OM_IBTRegister().FnRtnListItem(strPurpose, Req("N", "MAKER", Tables(c), c.Mnu)))
        Next
    End Sub

    <Fact>
    Public Sub FieldValuesOfTheScreenAnswerNullWhenBlank()
        ' The Ctx holds only a product, so its other keys are Nothing. FnGetFldValues answers
        ' "Null" for a blank field and Nothing for a table the DataSet lacks.
        Dim ds As DataSet = Reply(Req("N", "MAKER", Tables(New Ctx With {.Prd = "20"}, strAcct:="")))
        Assert.Equal("001", New OM_IBTRegister().FnGetFldValues(ds, "INT_tInstLdgrHdr", "BrID"))
        Assert.Equal("Null", New OM_IBTRegister().FnGetFldValues(ds, "INT_tInstLdgrHdr", "AcctID"))
        Assert.Null(New OM_IBTRegister().FnGetFldValues(ds, "NoSuchTable", "BrID"))
    End Sub
End Class
