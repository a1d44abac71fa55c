Imports WELNONO.BRS_OM

''' <summary>
''' The bills receivable entry and the BRS screen's copy of it (blnBRS), which share their DAL and
''' BL classes: the jobs run on both screens.
''' </summary>
Public Class OM_BillsReceivableEntryTests
    ''' <summary>
    ''' Used only to read entity values, such as evModifiedBy, out of the collections the replies
    ''' fill.
    ''' </summary>
    Private Shared ReadOnly objGen As New WELNONO.WELNONOGEN.clsWELNONOGEN

    ''' <summary>
    ''' blnBRS picks the BRS screen's copy, so each theory runs against both classes.
    ''' </summary>
    Private Shared Function Scr(ByVal blnBRS As Boolean) As Object
        If blnBRS Then Return New OM_BillsReceivableEntry_BRS()
        Return New OM_BillsReceivableEntry()
    End Function

    ''' <summary>
    ''' Builds one entry request: instrument 100201, product BR1 and account 9001, linked to account
    ''' 5001 through operation SB. The D-prefixed elements are left empty for the screen to fill, as
    ''' the account event does. strPKID goes into HDU_PK_ID and strDepDt into InstrDepDt.
    ''' </summary>
    Private Shared Function Bill(ByVal strBrID As String, ByVal strBRDID As String, Optional ByVal strAmt As String = "1500", Optional ByVal strPKID As String = "", Optional ByVal strDepDt As String = "2026-12-15") As String
        Return "<BRS_tBillsReceivDet><BrID>" & strBrID & "</BrID><BRDID>" & strBRDID & "</BRDID><InstrNo>100201</InstrNo><InstrAmt>" & strAmt & "</InstrAmt><InstrDt>2026-12-10</InstrDt><InstrDepDt>" & strDepDt & "</InstrDepDt><DrawnBnk>SBI</DrawnBnk><DrawnBr>MAIN</DrawnBr><BRSPrdId>BR1</BRSPrdId><BRSAcctID>9001</BRSAcctID><DBrID /><DBRSPrdId /><DBRSAcctID /><DDrawnBnk /></BRS_tBillsReceivDet>" &
            "<BRS_tInstrAcctLink><BRID_BRS_tInstrAcctLink>" & strBrID & "</BRID_BRS_tInstrAcctLink><OprtnID>SB</OprtnID><AcctID>5001</AcctID><DBRID_BRS_tInstrAcctLink /><DOprtnID /><DAcctID /></BRS_tInstrAcctLink>" &
            "<TBLCONTROLDEF><HDU_PK_ID>" & strPKID & "</HDU_PK_ID><DynTlBrChange /></TBLCONTROLDEF><TBLOMTASK><CTLID /><ENABLE /><VISIBLE /><READONLY /><ROWHIDE /><CLEARCTL /><FOCUSTOCTRL /></TBLOMTASK><TBLCONTROL><OprBrID /><BusDt /><GrdActDet_GrdXml /></TBLCONTROL>"
    End Function

    ''' <summary>
    ''' Saves always pass False as FnSetToDB's second argument and default to the menu MNU01.
    ''' </summary>
    Private Shared Function SetToDB(ByVal blnBRS As Boolean, ByVal strTag As String, ByVal strUsr As String, ByVal strTables As String, Optional ByVal strMnu As String = "MNU01") As String()
        Return Scr(blnBRS).FnSetToDB(Req(strTag, strUsr, strTables, strMnu), False)
    End Function

    ''' <summary>
    ''' ColnEntVar is passed ByRef through Reply, so the caller receives the entity values the reply
    ''' carries.
    ''' </summary>
    Private Shared Function Fetch(ByVal blnBRS As Boolean, ByVal strTag As String, ByVal strTables As String, Optional ByVal strMnu As String = "MNU01", Optional ByRef ColnEntVar() As Collection = Nothing) As DataSet
        Dim arrRtn() As String = Scr(blnBRS).FnFetchFrmDB(Req(strTag, "U1", strTables, strMnu))
        Return Reply(arrRtn(1), ColnEntVar)
    End Function

    Private Shared Function ApprovalMenu() As String
        Dim strMnu As String = NewKey("M")
        Sql("INSERT INTO TT_tMnuApprv (MnuID, ApprvReq) VALUES (@p0, 'Y')", strMnu)
        Return strMnu
    End Function

    Private Shared Function Stored(ByVal strCol As String, ByVal strBrID As String, ByVal strBRDID As String) As String
        Return Scalar("SELECT " & strCol & " FROM BRS_tBillsReceivDet WHERE BrID = @p0 AND BRDID = @p1", strBrID, strBRDID)
    End Function

    <Theory, InlineData(False), InlineData(True)>
    Public Sub InitPageFillsBranchAndLocksTheDepositDate(ByVal blnBRS As Boolean)
        ' Both the branch and the deposit date are sent empty. The screen fills in the branch,
        ' fills the deposit date with the business date, and names the deposit-date text control
        ' in the second TBLOMTASK row.
        Dim ds As DataSet = Reply(Scr(blnBRS).FnInitPage(Req("N", "U1", Bill("", "", strDepDt:="")))(1))
        Assert.Equal("001", Cell(ds, "BRS_tBillsReceivDet", "BrID"))
        Assert.Equal("2026-12-15", Cell(ds, "BRS_tBillsReceivDet", "InstrDepDt"))
        Assert.Equal("TTDInstrDepDt_TEXT", CStr(ds.Tables("TBLOMTASK").Rows(1)("CTLID")))
    End Sub

    <Theory, InlineData(False), InlineData(True)>
    Public Sub NewEntryTakesTheNextBRDIDOfTheBranch(ByVal blnBRS As Boolean)
        Dim strBr As String = NewKey("B")
        ' Seeding the branch's BRDID sequence at 41 makes the "N" fetch offer 41 as the new BRDID.
        Sql("INSERT INTO TT_tSequence (Purpose, BrID, NextVal) VALUES ('BRDID', @p0, 41)", strBr)
        Assert.Equal("41", Cell(Fetch(blnBRS, "N", Bill(strBr, "")), "BRS_tBillsReceivDet", "BRDID"))
    End Sub

    <Theory, InlineData(False), InlineData(True)>
    Public Sub NewBillWithoutApprovalIsStoredApprovedWithItsAccount(ByVal blnBRS As Boolean)
        Dim strBr As String = NewKey("B")
        ' Without an approval menu the bill is stored as approved by Auto, together with its
        ' account link. No sequence row was seeded for this branch, yet after saving BRDID 1 the
        ' sequence's NextVal is 2.
        Dim arrRtn() As String = SetToDB(blnBRS, "NC", "MAKER", Bill(strBr, "1"))
        Assert.Equal("-1", arrRtn(0))
        Assert.Contains("ID=""P001""", arrRtn(1))
        Assert.Equal("Y", Stored("Approve", strBr, "1"))
        Assert.Equal("Auto", Stored("LstApprvdBy", strBr, "1"))
        Assert.Equal("5001", Scalar("SELECT AcctID FROM BRS_tInstrAcctLink WHERE BRID_BRS_tInstrAcctLink = @p0 AND BRDID_BRS_tInstrAcctLink = '1'", strBr))
        Assert.Equal("2", Scalar("SELECT NextVal FROM TT_tSequence WHERE Purpose = 'BRDID' AND BrID = @p0", strBr))
    End Sub

    <Theory, InlineData(False), InlineData(True)>
    Public Sub NewBillUnderApprovalIsApprovedByTheChecker(ByVal blnBRS As Boolean)
        Dim strMnu As String = ApprovalMenu()
        Dim strBr As String = NewKey("B")
        ' Under approval the new bill is answered P006 and stored with Approve N. The checker's
        ' approval answers P003, sets Approve Y with approver CHECKER and clears the queue row.
        Assert.Contains("ID=""P006""", SetToDB(blnBRS, "NC", "MAKER", Bill(strBr, "1"), strMnu)(1))
        Assert.Equal("N", Stored("Approve", strBr, "1"))

        Dim arrRtn() As String = SetToDB(blnBRS, "A", "CHECKER", Bill(strBr, "1"), strMnu)
        Assert.Contains("ID=""P003""", arrRtn(1))
        Assert.Equal("Y", Stored("Approve", strBr, "1"))
        Assert.Equal("CHECKER", Stored("LstApprvdBy", strBr, "1"))
        Assert.Equal("", Scalar("SELECT PKID FROM TT_tUnAuth WHERE MnuID = @p0", strMnu))
    End Sub

    <Theory, InlineData(False), InlineData(True)>
    Public Sub RejectMarksTheBillRejected(ByVal blnBRS As Boolean)
        Dim strMnu As String = ApprovalMenu()
        Dim strBr As String = NewKey("B")
        SetToDB(blnBRS, "NC", "MAKER", Bill(strBr, "1"), strMnu)
        ' The rejection answers P004, sets Reject on the bill and marks the queue row with status
        ' R.
        Assert.Contains("ID=""P004""", SetToDB(blnBRS, "R", "CHECKER", Bill(strBr, "1"), strMnu)(1))
        Assert.Equal("Y", Stored("Reject", strBr, "1"))
        Assert.Equal("R", Scalar("SELECT Status FROM TT_tUnAuth WHERE MnuID = @p0", strMnu))
    End Sub

    <Theory, InlineData(False), InlineData(True)>
    Public Sub ModifyKeepsHistoryThatHistoryFetchReads(ByVal blnBRS As Boolean)
        Dim strBr As String = NewKey("B")
        SetToDB(blnBRS, "NC", "MAKER", Bill(strBr, "1"))
        ' A modify by U2 to 1800 is applied at once, stored as 1800.00 with LstModBy U2, Approve Y
        ' and SendToEdit N. The history row keeps the earlier 1500.
        Assert.Contains("ID=""P001""", SetToDB(blnBRS, "MC", "U2", Bill(strBr, "1", "1800"))(1))
        Assert.Equal("1800.00", Stored("InstrAmt", strBr, "1"))
        Assert.Equal("U2", Stored("LstModBy", strBr, "1"))
        Assert.Equal("Y|N", Stored("CONCAT(Approve, '|', SendToEdit)", strBr, "1"))

        Dim strPKID As String = Scalar("SELECT PKID FROM BRS_tBillsReceivDet_H WHERE BrID = @p0", strBr)
        Dim ColnEntVar() As Collection = Nothing
        ' The "H" fetch by history PKID shows the old amount 1500.00, sets DynTlBrChange to "D|Y"
        ' and names U2 as the modifier in evModifiedBy.
        Dim ds As DataSet = Fetch(blnBRS, "H", Bill("", "", "", strPKID), ColnEntVar:=ColnEntVar)
        Assert.Equal("1500.00", Cell(ds, "BRS_tBillsReceivDet", "InstrAmt"))
        Assert.Equal("D|Y", Cell(ds, "TBLCONTROLDEF", "DynTlBrChange"))
        Assert.Equal("U2", objGen.FnRtnEntColValue(ColnEntVar, "evModifiedBy"))
    End Sub

    <Theory, InlineData(False), InlineData(True)>
    Public Sub ModifyFetchShowsThePendingChange(ByVal blnBRS As Boolean)
        Dim strMnu As String = ApprovalMenu()
        Dim strBr As String = NewKey("B")
        SetToDB(blnBRS, "NC", "MAKER", Bill(strBr, "1"), strMnu)
        SetToDB(blnBRS, "A", "CHECKER", Bill(strBr, "1"), strMnu)
        ' After the checker approved the new bill, a modify to 1800 under the approval menu is
        ' queued with P006.
        Assert.Contains("ID=""P006""", SetToDB(blnBRS, "MC", "MAKER", Bill(strBr, "1", "1800"), strMnu)(1))

        Dim ColnEntVar() As Collection = Nothing
        ' The "M" fetch shows the queued amount as sent, 1800 without decimals, with evRecStatus
        ' U.
        Dim ds As DataSet = Fetch(blnBRS, "M", Bill(strBr, "1", ""), strMnu, ColnEntVar)
        Assert.Equal("1800", Cell(ds, "BRS_tBillsReceivDet", "InstrAmt"))
        Assert.Equal("U", objGen.FnRtnEntColValue(ColnEntVar, "evRecStatus"))
    End Sub

    <Theory, InlineData(False), InlineData(True)>
    Public Sub ViewShowsTheBillWithItsAccountsOrNoData(ByVal blnBRS As Boolean)
        Dim strBr As String = NewKey("B")
        SetToDB(blnBRS, "NC", "MAKER", Bill(strBr, "1"))
        Dim ColnEntVar() As Collection = Nothing
        ' The "V" fetch shows the stored amount with two decimals, the account grid with 5001, and
        ' evRecModifiedStatus N.
        Dim ds As DataSet = Fetch(blnBRS, "V", Bill(strBr, "1", ""), ColnEntVar:=ColnEntVar)
        Assert.Equal("1500.00", Cell(ds, "BRS_tBillsReceivDet", "InstrAmt"))
        Assert.Contains("AcctID=""5001""", Cell(ds, "TBLCONTROL", "GrdActDet_GrdXml"))
        Assert.Equal("N", objGen.FnRtnEntColValue(ColnEntVar, "evRecModifiedStatus"))

        ' BRDID 2 was never stored, so the view is answered "0" with P019.
        Dim arrRtn() As String = Scr(blnBRS).FnFetchFrmDB(Req("V", "U1", Bill(strBr, "2")))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""P019""", arrRtn(1))
    End Sub

    <Theory, InlineData(False), InlineData(True)>
    Public Sub UnauthorisedFetchLoadsTheQueuedBill(ByVal blnBRS As Boolean)
        Dim strMnu As String = ApprovalMenu()
        Dim strBr As String = NewKey("B")
        SetToDB(blnBRS, "NC", "MAKER", Bill(strBr, "1", "2100"), strMnu)
        Dim strPKID As String = Scalar("SELECT PKID FROM TT_tUnAuth WHERE MnuID = @p0", strMnu)
        ' The queued bill is found by PKID alone, even with an empty branch and BRDID, and its
        ' branch and the amount 2100 come from the queue.
        Dim ds As DataSet = Fetch(blnBRS, "U", Bill("", "", "", strPKID), strMnu)
        Assert.Equal(strBr, Cell(ds, "BRS_tBillsReceivDet", "BrID"))
        Assert.Equal("2100", Cell(ds, "BRS_tBillsReceivDet", "InstrAmt"))
    End Sub

    <Theory, InlineData(False), InlineData(True)>
    Public Sub DraftIsSavedChangedLoadedAndConfirmed(ByVal blnBRS As Boolean)
        Dim strBr As String = NewKey("B")
        ' NF saves a draft, answered P005, keyed "branch|BRDID". GF then updates that draft to
        ' 1750. The "G" fetch reads 1750 back from it, and no bill is stored yet.
        Assert.Contains("ID=""P005""", SetToDB(blnBRS, "NF", "MAKER", Bill(strBr, "1"))(1))
        Dim strPKID As String = Scalar("SELECT PKID FROM TT_tDraft WHERE KeyVal = @p0", strBr & "|1")
        SetToDB(blnBRS, "GF", "MAKER", Bill(strBr, "1", "1750", strPKID))
        Assert.Equal("1750", Cell(Fetch(blnBRS, "G", Bill("", "", "", strPKID)), "BRS_tBillsReceivDet", "InstrAmt"))
        Assert.Equal("", Stored("BRDID", strBr, "1"))

        ' GC confirms the draft: the bill is stored with 1750.00 and the draft row is deleted.
        Assert.Equal("-1", SetToDB(blnBRS, "GC", "MAKER", Bill(strBr, "1", "1750", strPKID))(0))
        Assert.Equal("1750.00", Stored("InstrAmt", strBr, "1"))
        Assert.Equal("", Scalar("SELECT PKID FROM TT_tDraft WHERE PKID = @p0", strPKID))
    End Sub

    <Theory, InlineData(False), InlineData(True)>
    Public Sub SetDraftSavesTheDraftOnItsOwn(ByVal blnBRS As Boolean)
        Dim strBr As String = NewKey("B")
        ' FnSetDraft on its own stores the draft with the request's menu, MNU01, and MAKER as its
        ' creator.
        Assert.Contains("ID=""P005""", Scr(blnBRS).FnSetDraft(Req("NF", "MAKER", Bill(strBr, "1")))(1))
        Assert.Equal("MNU01", Scalar("SELECT MnuID FROM TT_tDraft WHERE KeyVal = @p0", strBr & "|1"))
        Assert.Equal("MAKER", Scalar("SELECT CrtdBy FROM TT_tDraft WHERE KeyVal = @p0", strBr & "|1"))
    End Sub

    <Theory, InlineData(False), InlineData(True)>
    Public Sub DeleteAsksFirstThenRemovesTheBillItsAccountsAndQueue(ByVal blnBRS As Boolean)
        Dim strMnu As String = ApprovalMenu()
        Dim strBr As String = NewKey("B")
        SetToDB(blnBRS, "NC", "MAKER", Bill(strBr, "1"), strMnu)
        ' Without the second argument, delete answers "0" with a yes/no prompt and the bill stays.
        ' Passing True removes the bill, its account link and its queue row, answering P002.
        Dim arrRtn() As String = Scr(blnBRS).FnDeleteFrmDB(Req("D", "U1", Bill(strBr, "1"), strMnu))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("<BTNTYPE>yesno</BTNTYPE>", arrRtn(1))
        Assert.Equal("1", Stored("BRDID", strBr, "1"))

        arrRtn = Scr(blnBRS).FnDeleteFrmDB(Req("D", "U1", Bill(strBr, "1"), strMnu), True)
        Assert.Contains("ID=""P002""", arrRtn(1))
        Assert.Equal("", Stored("BRDID", strBr, "1"))
        Assert.Equal("", Scalar("SELECT AcctID FROM BRS_tInstrAcctLink WHERE BRID_BRS_tInstrAcctLink = @p0", strBr))
        Assert.Equal("", Scalar("SELECT PKID FROM TT_tUnAuth WHERE MnuID = @p0", strMnu))
    End Sub

    <Theory, InlineData(False), InlineData(True)>
    Public Sub AccountEventFillsNamesAndWarnsOfAnOldDeposit(ByVal blnBRS As Boolean)
        Dim strBr As String = NewKey("B")
        Dim strOp As String = NewKey("O")
        ' One statement seeds a branch name, an operation name and a named account 5001 for the
        ' fresh branch and operation.
        Sql("INSERT INTO SAM_tBrMst VALUES (@p0, 'North'); INSERT INTO SAM_tOperation (OprID, OprName) VALUES (@p1, 'Savings'); INSERT INTO SAM_tAccount (BrID, PrdID, AcctID, AccountName) VALUES (@p0, @p1, '5001', 'R Kumar')", strBr, strOp)
        ' The request's operation SB is swapped for the fresh operation, so the account lookup
        ' finds the seeded rows.
        Dim strTables As String = Bill(strBr, "1").Replace("<OprtnID>SB<", "<OprtnID>" & strOp & "<")
        ' TextChanged on the account fills in the account name, the operation name and the branch
        ' name in the D-prefixed fields.
        Dim arrRtn() As String = Scr(blnBRS).FnCallFrmUIEvent(Req("M", "U1", strTables), "TXTAcctID", "TextChanged")
        Assert.Equal("-1", arrRtn(0))
        Dim ds As DataSet = Reply(arrRtn(1))
        Assert.Equal("R Kumar", Cell(ds, "BRS_tInstrAcctLink", "DAcctID"))
        Assert.Equal("Savings", Cell(ds, "BRS_tInstrAcctLink", "DOprtnID"))
        Assert.Equal("North", Cell(ds, "BRS_tBillsReceivDet", "DBrID"))

        ' With an earlier deposit date the same event answers "0" with V661, while OnBlur on the
        ' same request answers "-1".
        Dim strOld As String = Bill(strBr, "1", strDepDt:="2026-05-31")
        arrRtn = Scr(blnBRS).FnCallFrmUIEvent(Req("M", "U1", strOld), "TXTAcctID", "TextChanged")
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""V661""", arrRtn(1))
        Assert.Equal("-1", CStr(Scr(blnBRS).FnCallFrmUIEvent(Req("M", "U1", strOld), "TXTAcctID", "OnBlur")(0)))
    End Sub

    <Theory, InlineData(False), InlineData(True)>
    Public Sub ListItemAnswersTheList(ByVal blnBRS As Boolean)
        Dim strPurpose As String = NewKey("L")
        Sql("INSERT INTO TT_tListItem VALUES (@p0, 'SBI', 'State Bank', 1)", strPurpose)
        ' FnRtnListItem returns XML, and its first table, "Table", holds the stored description.
        Dim ds As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(Scr(blnBRS).FnRtnListItem(strPurpose, Req("N", "U1", Bill("", ""))))
        Assert.Equal("State Bank", Cell(ds, "Table", "ItemDesc"))
    End Sub

    ' The rules and error paths the jobs rest on.

    <Fact>
    Public Sub KeyFieldsMustBeEntered()
        ' With an empty branch the "N" fetch answers "0" naming BrID. With a branch but no BRDID,
        ' the "V" fetch names BRDID.
        Dim arrRtn() As String = New OM_BillsReceivableEntry().FnFetchFrmDB(Req("N", "U1", Bill("", "")))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("BrID must be entered", arrRtn(1))
        Assert.Contains("BRDID must be entered", New OM_BillsReceivableEntry().FnFetchFrmDB(Req("V", "U1", Bill(NewKey("B"), "")))(1))
    End Sub

    <Fact>
    Public Sub BillNeedsAnAmountAndTheMenusRules()
        Dim strBr As String = NewKey("B")
        ' An amount of 0 is answered "0" with V002.
        Dim arrRtn() As String = SetToDB(False, "NC", "U1", Bill(strBr, "1", "0"))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""V002""", arrRtn(1))

        Dim strMnu As String = NewKey("M")
        ' Under a fresh menu whose rule on DrawnBnk compares it with 'RBI', the bill, drawn on
        ' SBI, is answered "0" and is not stored.
        Sql("INSERT INTO BR_tRule (MnuID, Mode, TblName, FldName, Oprtr, Val, MsgID) VALUES (@p0, '', 'BRS_tBillsReceivDet', 'DrawnBnk', '=', 'RBI', 'V002')", strMnu)
        Assert.Equal("0", SetToDB(False, "NC", "U1", Bill(strBr, "1"), strMnu)(0))
        Assert.Equal("", Stored("BRDID", strBr, "1"))
    End Sub

    <Fact>
    Public Sub BRDIDTakenMeanwhileIsReplacedAndReported()
        Dim strBr As String = NewKey("B")
        ' The sequence is at 50 while the request asks for BRDID 45. The save answers P010, and
        ' both the reply and the stored bill carry BRDID 50.
        Sql("INSERT INTO TT_tSequence (Purpose, BrID, NextVal) VALUES ('BRDID', @p0, 50)", strBr)
        Dim arrRtn() As String = SetToDB(False, "NC", "U1", Bill(strBr, "45"))
        Assert.Contains("ID=""P010""", arrRtn(1))
        Assert.Equal("50", Cell(Reply(arrRtn(1)), "BRS_tBillsReceivDet", "BRDID"))
        Assert.Equal("50", Stored("BRDID", strBr, "50"))
    End Sub

    <Fact>
    Public Sub ApprovalByTheMakerIsRefusedAndRolledBack()
        Dim strMnu As String = ApprovalMenu()
        Dim strBr As String = NewKey("B")
        SetToDB(False, "NC", "MAKER", Bill(strBr, "1"), strMnu)
        ' The maker approving their own bill is answered "0" with P007, and Approve stays N.
        Dim arrRtn() As String = SetToDB(False, "A", "MAKER", Bill(strBr, "1"), strMnu)
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""P007""", arrRtn(1))
        Assert.Equal("N", Stored("Approve", strBr, "1"))
    End Sub

    <Fact>
    Public Sub ModifyOfAnUnapprovedBillWithNothingQueuedIsRefused()
        Dim strBr As String = NewKey("B")
        ' An unapproved bill inserted with no queue row behind it makes the "M" fetch answer V038.
        Sql("INSERT INTO BRS_tBillsReceivDet (BrID, BRDID, InstrNo, Approve) VALUES (@p0, '1', 'X', 'N')", strBr)
        Dim arrRtn() As String = New OM_BillsReceivableEntry().FnFetchFrmDB(Req("M", "U1", Bill(strBr, "1")))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""V038""", arrRtn(1))
    End Sub

    <Fact>
    Public Sub DeleteOfAMissingBillIsRefused()
        ' A confirmed delete of a BRDID that was never stored is answered V099.
        Dim arrRtn() As String = New OM_BillsReceivableEntry().FnDeleteFrmDB(Req("D", "U1", Bill(NewKey("B"), "1")), True)
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""V099""", arrRtn(1))
    End Sub

    <Fact>
    Public Sub ConfirmOfAMissingDraftRollsTheBillBack()
        Dim strBr As String = NewKey("B")
        ' Confirming a draft whose PKID -5 has no row answers P027, and no bill is left stored.
        Dim arrRtn() As String = SetToDB(False, "GC", "U1", Bill(strBr, "1", "1500", "-5"))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""P027""", arrRtn(1))
        Assert.Equal("", Stored("BRDID", strBr, "1"))
    End Sub
End Class
