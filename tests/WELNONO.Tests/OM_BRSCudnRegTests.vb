Imports WELNONO.BRS.OM

Public Class OM_BRSCudnRegTests
    ''' <summary>
    ''' Each instance gets a fresh branch and account, so Amounts and the deletes see only this
    ''' test's rows.
    ''' </summary>
    Private ReadOnly strBr As String = NewKey("B")
    Private ReadOnly strAcct As String = NewKey("A")
    ''' <summary>
    ''' strTwo has rows of 5000 and 2500, and strOne has a single 7000 row at SlNo 1. Replacing one
    ''' grid with the other changes an amount and drops or adds a row.
    ''' </summary>
    Private Const strTwo As String = "<NewDataSet><ITEMDET SlNo=""1"" InstrType=""NSC"" InstrNo=""N1"" InstrAmt=""5000"" /><ITEMDET SlNo=""2"" InstrType=""KVP"" InstrNo=""K2"" InstrAmt=""2500"" /></NewDataSet>"
    Private Const strOne As String = "<NewDataSet><ITEMDET SlNo=""1"" InstrType=""NSC"" InstrNo=""N1"" InstrAmt=""7000"" /></NewDataSet>"

    ''' <summary>The screen's tables: the registration's key, its instrument grid and the draft or queue ID.</summary>
    Private Function Tables(ByVal strInv As String, Optional ByVal strGrid As String = strTwo, Optional ByVal strPKID As String = "0", Optional ByVal strAcctID As String = Nothing) As String
        ' Passing strAcctID as Nothing falls back to the instance account through If, while ""
        ' sends an empty account, as the V test needs. The draft key is Br|SAV|Acct|InvID.
        Return "<DEP_tInstruInvStatus><BrID>" & strBr & "</BrID><PrdID>SAV</PrdID><AcctID>" & If(strAcctID, strAcct) & "</AcctID><InvID>" & strInv & "</InvID><IsParent>true</IsParent></DEP_tInstruInvStatus>" &
            "<TBLCONTROL><Gridxml_GrdXml>" & Security.SecurityElement.Escape(strGrid) & "</Gridxml_GrdXml><OprBrID /></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & strPKID & "</HDU_PK_ID></TBLCONTROLDEF>"
    End Function

    Private Shared Function SetToDB(ByVal strTag As String, ByVal strUsr As String, ByVal strTables As String, Optional ByVal strMnu As String = "MNU01") As String()
        Return New OM_BRSCudnReg().FnSetToDB(Req(strTag, strUsr, strTables, strMnu), "")
    End Function

    Private Shared Function Fetch(ByVal strTag As String, ByVal strTables As String, Optional ByVal strMnu As String = "MNU01") As String()
        Return New OM_BRSCudnReg().FnFetchFrmDB(Req(strTag, "U1", strTables, strMnu))
    End Function

    Private Function Amounts() As String
        ' Every instrument row of the branch, in SlNo order and comma separated, with amounts in
        ' the two-decimal form the database stores, such as 5000.00,2500.00.
        Return Scalar("SELECT GROUP_CONCAT(InstrAmt ORDER BY SlNo) FROM DEP_tInstruInvStatus WHERE BrID = @p0", strBr)
    End Function

    <Fact>
    Public Sub NewRegistrationTakesItsNumberAndIsFetchedWithItsGrid()
        Sql("INSERT INTO TT_tSequence (Purpose, BrID, NextVal) VALUES ('CdnregId', @p0, 5)", strBr)
        ' The CdnregId sequence at 5 makes the N fetch propose InvID 5.
        Assert.Equal("5", Cell(Reply(Fetch("N", Tables("", ""))(1)), "DEP_tInstruInvStatus", "InvID"))
        Assert.Equal("-1", SetToDB("NC", "U1", Tables("5"))(0))
        Assert.Equal("5000.00,2500.00", Amounts())

        Dim ColnEntVar() As Collection = Nothing
        Dim ds As DataSet = Reply(Fetch("M", Tables("5", ""))(1), ColnEntVar)
        Assert.Contains("InstrNo=""K2""", Cell(ds, "TBLCONTROL", "Gridxml_GrdXml"))
        Assert.Equal("U1", New WELNONO.WELNONOGEN.clsWELNONOGEN().FnRtnEntColValue(ColnEntVar, "evModifiedBy"))
    End Sub

    <Fact>
    Public Sub SecondEntryOfARegistrationIsRolledBackWithV003()
        SetToDB("NC", "U1", Tables("5"))
        ' A second NC for InvID 5 answers flag 0 with V003, and the first grid stays as it was.
        Dim arrRtn() As String = SetToDB("NC", "U1", Tables("5", strOne))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""V003""", arrRtn(1))
        Assert.Equal("5000.00,2500.00", Amounts())
    End Sub

    <Fact>
    Public Sub ModifyWithoutApprovalReplacesTheGridAndHistoryShowsEachWholeCopy()
        SetToDB("NC", "U1", Tables("5"))
        ' The modify replaces the whole grid, so only 7000.00 remains. CrtdBy stays U1 while
        ' LstModBy becomes U2.
        Assert.Contains("ID=""P001""", SetToDB("MC", "U2", Tables("5", strOne))(1))
        Assert.Equal("7000.00", Amounts())
        Assert.Equal("U1|U2", Scalar("SELECT CONCAT(CrtdBy, '|', LstModBy) FROM DEP_tInstruInvStatus WHERE BrID = @p0", strBr))

        ' A second modify back to strTwo writes a second history copy.
        SetToDB("MC", "U2", Tables("5"))
        ' The lowest history PKID holds the whole original grid of two rows, and the highest holds
        ' the single 7000 row. History stores complete copies.
        Dim strGrid As String = Cell(Reply(Fetch("H", Tables("5", "", Scalar("SELECT MIN(PKID) FROM DEP_tInstruInvStatus_H WHERE BrID = @p0", strBr)))(1)), "TBLCONTROL", "Gridxml_GrdXml")
        Assert.Contains("InstrAmt=""5000.00""", strGrid)
        Assert.Contains("InstrAmt=""2500.00""", strGrid)
        Assert.DoesNotContain("7000", strGrid)
        strGrid = Cell(Reply(Fetch("H", Tables("5", "", Scalar("SELECT MAX(PKID) FROM DEP_tInstruInvStatus_H WHERE BrID = @p0", strBr)))(1)), "TBLCONTROL", "Gridxml_GrdXml")
        Assert.Contains("InstrAmt=""7000.00""", strGrid)
        Assert.DoesNotContain("5000", strGrid)
        ' A history PKID of -5 matches nothing, so the fetch answers flag 0 with P019.
        Dim arrNone() As String = Fetch("H", Tables("5", "", "-5"))
        Assert.Equal("0", arrNone(0))
        Assert.Contains("ID=""P019""", arrNone(1))
    End Sub

    <Fact>
    Public Sub ApprovalQueueRejectRequeueAndApprove()
        Dim strMnu As String = NewKey("M")
        Sql("INSERT INTO TT_tMnuApprv (MnuID, ApprvReq) VALUES (@p0, 'Y')", strMnu)
        SetToDB("NC", "MAKER", Tables("5"), strMnu)
        Dim strPKID As String = Scalar("SELECT PKID FROM TT_tUnAuth WHERE MnuID = @p0", strMnu)
        ' The U fetch by queue PKID returns the queued grid, even though the tables sent have an
        ' empty InvID.
        Assert.Contains("InstrNo=""K2""", Cell(Reply(Fetch("U", Tables("", "", strPKID), strMnu)(1)), "TBLCONTROL", "Gridxml_GrdXml"))

        ' Rejection answers P004, and approval then waits with V040 until the maker modifies.
        Assert.Contains("ID=""P004""", SetToDB("R", "CHECKER", Tables("5"), strMnu)(1))
        Assert.Contains("ID=""V040""", SetToDB("A", "CHECKER", Tables("5"), strMnu)(1))
        SetToDB("MC", "MAKER", Tables("5", strOne), strMnu)
        Assert.Contains("InstrAmt=""7000""", Cell(Reply(Fetch("M", Tables("5", ""), strMnu)(1)), "TBLCONTROL", "Gridxml_GrdXml"))
        ' With the request's evBrId changed from 001 to 002, the M fetch answers P010 instead of
        ' the record.
        Assert.Contains("ID=""P010""", New OM_BRSCudnReg().FnFetchFrmDB(Req("M", "U1", Tables("5", ""), strMnu).Replace("evBrId=""001""", "evBrId=""002"""))(1))
        ' The maker's own approval answers P007, and the checker's answers P003.
        Assert.Contains("ID=""P007""", SetToDB("A", "MAKER", Tables("5", strOne), strMnu)(1))
        Assert.Contains("ID=""P003""", SetToDB("A", "CHECKER", Tables("5", strOne), strMnu)(1))
        ' Approval records the checker and sets SendToEdit back to N.
        Assert.Equal("CHECKER|N", Scalar("SELECT CONCAT(LstApprvdBy, '|', SendToEdit) FROM DEP_tInstruInvStatus WHERE BrID = @p0", strBr))
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM TT_tUnAuth WHERE MnuID = @p0", strMnu))
    End Sub

    <Fact>
    Public Sub DraftIsSavedChangedLoadedAndConfirmed()
        Assert.Contains("ID=""P005""", SetToDB("NF", "U1", Tables("6"))(1))
        ' The draft key is Br|SAV|Acct|InvID.
        Dim strPKID As String = Scalar("SELECT PKID FROM TT_tDraft WHERE KeyVal = @p0", strBr & "|SAV|" & strAcct & "|6")
        SetToDB("GF", "U1", Tables("6", strOne, strPKID))
        Assert.Contains("InstrAmt=""7000""", Cell(Reply(Fetch("G", Tables("", "", strPKID))(1)), "TBLCONTROL", "Gridxml_GrdXml"))
        SetToDB("GC", "U1", Tables("6", strOne, strPKID))
        Assert.Equal("7000.00", Amounts())
        Assert.Equal("", Scalar("SELECT PKID FROM TT_tDraft WHERE PKID = @p0", strPKID))
    End Sub

    <Fact>
    Public Sub ViewAnswersTheGridOrNoDataAndNeedsTheAccount()
        SetToDB("NC", "U1", Tables("5"))
        Assert.Contains("InstrAmt=""5000.00""", Cell(Reply(Fetch("V", Tables("5", ""))(1)), "TBLCONTROL", "Gridxml_GrdXml"))
        Assert.Contains("ID=""P019""", Fetch("V", Tables("9", ""))(1))
        ' strAcctID "" sends an empty account, which fails with flag 0 and V005. An unknown InvID
        ' instead answers P019.
        Dim arrRtn() As String = Fetch("V", Tables("5", "", strAcctID:=""))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""V005""", arrRtn(1))
    End Sub

    <Fact>
    Public Sub DeleteRemovesEveryRegistrationOfTheAccount()
        SetToDB("NC", "U1", Tables("5"))
        SetToDB("NC", "U1", Tables("6", strOne))
        ' A delete with an empty InvID removes every registration of the account, here InvIDs 5
        ' and 6. Repeating it answers flag 0.
        Assert.Contains("ID=""P002""", New OM_BRSCudnReg().FnDeleteFrmDB(Req("D", "U1", Tables("", "")))(1))
        Assert.Equal("", Amounts())
        Assert.Equal("0", New OM_BRSCudnReg().FnDeleteFrmDB(Req("D", "U1", Tables("", "")))(0))
    End Sub

    <Fact>
    Public Sub ApprovalWritesTheLastChangeQueuedUnderTheMenu()
        Dim strMnu As String = NewKey("M")
        Sql("INSERT INTO TT_tMnuApprv (MnuID, ApprvReq) VALUES (@p0, 'Y')", strMnu)
        SetToDB("NC", "MAKER", Tables("5"), strMnu)
        SetToDB("A", "CHECKER", Tables("5"), strMnu)
        For Each strGrid As String In {strOne, strTwo}
            ' Only evScrId is changed to CUDNREG, and the menu stays the approval menu. Both
            ' modifies fall on the same queue entry, the second replacing the first.
            Assert.Equal("-1", New OM_BRSCudnReg().FnSetToDB(Req("MC", "MAKER", Tables("5", strGrid), strMnu).Replace("evScrId=""" & strMnu, "evScrId=""CUDNREG"), "")(0))
        Next
        Assert.Equal("1", Scalar("SELECT COUNT(*) FROM TT_tUnAuth WHERE MnuID = @p0", strMnu))
        Assert.Contains("ID=""P003""", SetToDB("A", "CHECKER", Tables("5", strOne), strMnu)(1))
        ' The approval applies the last queued grid, strTwo, not the strOne grid the checker
        ' submits.
        Assert.Equal("5000.00,2500.00", Amounts())
    End Sub

    <Fact>
    Public Sub InitPageUIEventAndList()
        ' The init page fills BrID from the request's evBrId, 001.
        Assert.Equal("001", Cell(Reply(New OM_BRSCudnReg().FnInitPage(Req("N", "U1", Tables("")))(1)), "DEP_tInstruInvStatus", "BrID"))
        Dim ColnEntVar() As Collection = Nothing
        Reply(New OM_BRSCudnReg().FnCallFrmUIEvent(Req("N", "U1", Tables("")), "InvID", "OnBlur")(1), ColnEntVar)
        Assert.Equal("TopLevel D", New WELNONO.WELNONOGEN.clsWELNONOGEN().FnRtnEntColValue(ColnEntVar, "evTASKNAME"))
        Dim strPurpose As String = NewKey("L")
        Sql("INSERT INTO TT_tListItem (Purpose, ItemID, ItemDesc, SeqOrder) VALUES (@p0, 'N', 'NSC', 1)", strPurpose)
        Assert.Contains("<ItemDesc>NSC</ItemDesc>", New OM_BRSCudnReg().FnRtnListItem(strPurpose, Req("N", "U1", Tables(""))))
    End Sub
End Class
