Imports WELNONO.BRS.OM

''' <summary>
''' Tests of OM_BatchOpening. Element 0 of each returned array is read as the outcome code: "-1" for
''' a completed run or delete, "0" for a refusal. Element 1 is the reply XML, which is checked for a
''' message ID.
''' </summary>
Public Class OM_BatchOpeningTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for every test, so each test gets its own country
    ''' code and clearing purpose. Tables embeds both, so rows written in one step are found under
    ''' the same key later in that test.
    ''' </summary>
    Private ReadOnly strCode As String = NewKey("C")
    Private ReadOnly strPurpose As String = NewKey("P")

    ''' <summary>The screen's tables: a country, an other-bank account of a customer and the clearing run's controls.</summary>
    Private Function Tables(Optional ByVal strName As String = "India", Optional ByVal strCusID As String = "") As String
        ' strName only changes CouName, so Tables("Bharat") renames this test's country while
        ' keeping its code. strCusID stays empty unless the delete test passes a customer. The
        ' TBLCONTROL part fixes the business date, the outward CLG clearing and this test's
        ' purpose, and the run matches queued entries against these values.
        Return "<SAM_tCountryMaster><CouCode>" & strCode & "</CouCode><CouName>" & strName & "</CouName><BrID>001</BrID></SAM_tCountryMaster><CUS_tOthBnkAcct><CusId>" & strCusID & "</CusId><DCusId>Asha</DCusId></CUS_tOthBnkAcct>" &
            "<TBLCONTROL><BusnsDt>2026-12-15</BusnsDt><ClrOptn>OUTWARD</ClrOptn><ClrType>CLG</ClrType><Purpose>" & strPurpose & "</Purpose></TBLCONTROL>"
    End Function

    ''' <summary>
    ''' Every save runs as user U1 under menu MNU01 unless a test passes its own menu, so business
    ''' rules are looked up for that menu.
    ''' </summary>
    Private Shared Function SetToDB(ByVal strTag As String, ByVal strTables As String, Optional ByVal strMnu As String = "MNU01") As String()
        Return New OM_BatchOpening().FnSetToDB(Req(strTag, "U1", strTables, strMnu), "")
    End Function

    ''' <summary>
    ''' Fetches run as user U1 and pass no menu argument.
    ''' </summary>
    Private Shared Function Fetch(ByVal strTag As String, ByVal strTables As String) As String()
        Return New OM_BatchOpening().FnFetchFrmDB(Req(strTag, "U1", strTables))
    End Function

    <Fact>
    Public Sub NewCountryIsProposedSavedChangedAndViewed()
        ' INSERT IGNORE seeds the CONMT sequence only when it has no row, so an existing NextVal
        ' is kept and the N fetch always has a number to propose.
        Sql("INSERT IGNORE INTO TT_tSequence (Purpose, BrID, NextVal) VALUES ('CONMT', '', 1)")
        ' The N fetch proposes a numeric CouCode in its reply, but the test goes on to save its
        ' own code rather than the proposed one.
        Assert.True(IsNumeric(Cell(Reply(Fetch("N", Tables())(1)), "SAM_tCountryMaster", "CouCode")))
        ' NC saves the row and answers P006; the next line shows it is stored already approved by
        ' the saving user.
        Assert.Contains("ID=""P006""", SetToDB("NC", Tables())(1))
        Assert.Equal("Y|U1", Scalar("SELECT CONCAT(Approve, '|', ApprvdBy) FROM SAM_tCountryMaster WHERE CouCode = @p0", strCode))
        Assert.Contains("ID=""P001""", SetToDB("MC", Tables("Bharat"))(1))
        ' The fetch request carries an empty name, so "Bharat" in the reply proves M reads the
        ' stored row, not the request.
        Assert.Equal("Bharat", Cell(Reply(Fetch("M", Tables(""))(1)), "SAM_tCountryMaster", "CouName"))
        Assert.Equal("U1|Bharat", Scalar("SELECT CONCAT(LstModBy, '|', CouName) FROM SAM_tCountryMaster WHERE CouCode = @p0", strCode))
    End Sub

    <Fact>
    Public Sub StoredCodeIsRefusedAndMissingOneIsNotFound()
        ' The first NC stores the code. Saving the same code again, even with another name, is
        ' refused with "0" and E001.
        SetToDB("NC", Tables())
        Dim arrRtn() As String = SetToDB("NC", Tables("Other"))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""E001""", arrRtn(1))
        ' Modifying a code that no row holds answers "0".
        Assert.Equal("0", SetToDB("MC", Tables().Replace(strCode, NewKey("C")))(0))
        ' Both the M and the V fetch answer "0" with V017 for the unknown code.
        For Each strTag As String In New String() {"M", "V"}
            arrRtn = Fetch(strTag, Tables().Replace(strCode, NewKey("C")))
            Assert.Equal("0", arrRtn(0))
            Assert.Contains("ID=""V017""", arrRtn(1))
        Next
    End Sub

    <Fact>
    Public Sub ClearingRunPostsTheQueuedEntriesAndRecordsTheRun()
        ' Queues one unposted entry of 100 that matches TBLCONTROL's branch, date, option, type
        ' and purpose. It debits SAV/A1/GL1 and credits CLG/C1/GL2.
        Sql("INSERT INTO BRS_tAutoLdgr (BrID, BusnDt, ClrOptn, ClrType, Purpose, InstrNo, InstrDt, Amount, DrPrdID, DrAcctID, DrGLHeadID, CrPrdID, CrAcctID, CrGLHeadID) VALUES ('001', '2026-12-15', 'OUTWARD', 'CLG', @p0, 'C1', '2026-12-10', 100, 'SAV', 'A1', 'GL1', 'CLG', 'C1', 'GL2')", strPurpose)
        ' Tag E runs the clearing for the TBLCONTROL values and answers "-1" with V446.
        Dim arrRtn() As String = SetToDB("E", Tables())
        Assert.Equal("-1", arrRtn(0))
        Assert.Contains("ID=""V446""", arrRtn(1))
        ' After the run the entry is marked Posted Y under a group ID. The debit total of that
        ' group's ledger lines in branch 001 equals the queued 100, shown as 100.00.
        Dim strGrp As String = Scalar("SELECT InsGrpID FROM BRS_tAutoLdgr WHERE Purpose = @p0 AND Posted = 'Y'", strPurpose)
        Assert.Equal("100.00", Scalar("SELECT SUM(DrAmt) FROM FAS_tTxnDetails WHERE InsGrpID = @p0 AND OprtngBrID = '001'", strGrp))
        ' The run also stores one status row for the purpose with branch, option, type and status
        ' P.
        Assert.Equal("001|OUTWARD|CLG|P", Scalar("SELECT CONCAT(BrID, '|', ClrOptn, '|', ClrType, '|', Status) FROM BRS_tClrProcessStatus WHERE Purpose = @p0", strPurpose))
    End Sub

    <Fact>
    Public Sub BrokenBusinessRuleStopsTheRun()
        ' A menu key of the test's own lets the rule below apply only to this call.
        Dim strMnu As String = NewKey("M")
        ' The rule names message V002 for TBLCONTROL.ClrOptn in mode E. The request carries
        ' OUTWARD, and the call answers V002, so the refusal comes from this rule.
        Sql("INSERT INTO BR_tRule (MnuID, Mode, TblName, FldName, Oprtr, Val, MsgID) VALUES (@p0, 'E', 'TBLCONTROL', 'ClrOptn', '=', 'INWARD', 'V002')", strMnu)
        Sql("INSERT INTO BRS_tAutoLdgr (BrID, BusnDt, ClrOptn, ClrType, Purpose, Amount) VALUES ('001', '2026-12-15', 'OUTWARD', 'CLG', @p0, 100)", strPurpose)
        ' The country name holds escaped angle brackets, so the request's XML carries markup-like
        ' text in a value and the call must still reach the rule check.
        Dim arrRtn() As String = SetToDB("E", Tables("India &lt;IN&gt;"), strMnu)
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""V002""", arrRtn(1))
        ' Nothing is posted and no run status is written, so the rule is checked before any write.
        Assert.Equal("N", Scalar("SELECT Posted FROM BRS_tAutoLdgr WHERE Purpose = @p0", strPurpose))
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM BRS_tClrProcessStatus WHERE Purpose = @p0", strPurpose))
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheOtherBankAccountOnce()
        Dim strCus As String = NewKey("C")
        ' The account is stored approved (Approve Y) and not sent back for editing (SendToEdit N).
        Sql("INSERT INTO CUS_tOthBnkAcct (BrID, CusId, Approve, SendToEdit) VALUES ('001', @p0, 'Y', 'N')", strCus)
        ' Delete uses the account's CusId from CUS_tOthBnkAcct in the request.
        Dim arrRtn() As String = New OM_BatchOpening().FnDeleteFrmDB(Req("D", "U1", Tables(strCusID:=strCus)))
        Assert.Equal("-1", arrRtn(0))
        Assert.Contains("ID=""P002""", arrRtn(1))
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM CUS_tOthBnkAcct WHERE CusId = @p0", strCus))
        ' A second delete of the same customer finds no row and answers "0", so an account is
        ' removed once.
        Assert.Equal("0", CStr(New OM_BatchOpening().FnDeleteFrmDB(Req("D", "U1", Tables(strCusID:=strCus)))(0)))
    End Sub

    <Fact>
    Public Sub InitPageAndList()
        ' The request's BusnsDt is emptied, and FnInitPage answers it filled with the business
        ' date the other tests use.
        Assert.Equal("2026-12-15", Cell(Reply(New OM_BatchOpening().FnInitPage(Req("N", "U1", Tables().Replace("2026-12-15", "")))(1)), "TBLCONTROL", "BusnsDt"))
        Dim strList As String = NewKey("L")
        ' A list row under a fresh purpose, so FnRtnListItem's reply can only contain this item.
        Sql("INSERT INTO TT_tListItem (Purpose, ItemID, ItemDesc, SeqOrder) VALUES (@p0, 'INR', 'Rupee', 1)", strList)
        Assert.Contains("<ItemDesc>Rupee</ItemDesc>", New OM_BatchOpening().FnRtnListItem(strList, Req("N", "U1", Tables())))
    End Sub
End Class
