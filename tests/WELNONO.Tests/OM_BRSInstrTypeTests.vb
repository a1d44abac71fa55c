Imports WELNONO.BRS.OM

Public Class OM_BRSInstrTypeTests
    Private Shared Function Tables(ByVal strCode As String, Optional ByVal strDescr As String = "Cheque", Optional ByVal strPKID As String = "0") As String
        ' OprBrID is sent as x. The init page answers it with 001, the request's branch.
        Return "<SAM_tInstrType><Code>" & strCode & "</Code><Descr>" & strDescr & "</Descr><Detail>Detail</Detail><SeqOrder>1</SeqOrder><IsParent>true</IsParent></SAM_tInstrType><TBLCONTROLDEF><HDU_PK_ID>" & strPKID & "</HDU_PK_ID></TBLCONTROLDEF><TBLCONTROL><OprBrID>x</OprBrID></TBLCONTROL>"
    End Function

    Private Shared Function SetToDB(ByVal strTag As String, ByVal strUsr As String, ByVal strTables As String, Optional ByVal strMnu As String = "MNU01") As String()
        Return New OM_BRSInstrType().FnSetToDB(Req(strTag, strUsr, strTables, strMnu), "")
    End Function

    Private Shared Function Fetch(ByVal strTag As String, ByVal strTables As String, Optional ByVal strMnu As String = "MNU01") As String()
        Return New OM_BRSInstrType().FnFetchFrmDB(Req(strTag, "U1", strTables, strMnu))
    End Function

    Private Shared Function ApprovalMenu() As String
        Dim strMnu As String = NewKey("M")
        Sql("INSERT INTO TT_tMnuApprv (MnuID, ApprvReq) VALUES (@p0, 'Y')", strMnu)
        Return strMnu
    End Function

    <Fact>
    Public Sub NewTypeApprovedByCheckerShowsInLaterFetch()
        Dim strMnu As String = ApprovalMenu()
        Dim strCode As String = NewKey("T")
        Assert.Equal("-1", SetToDB("NC", "MAKER", Tables(strCode), strMnu)(0))
        ' Under the approval menu the new type is queued with status P, keyed by its code.
        Assert.Equal("P", Scalar("SELECT Status FROM TT_tUnAuth WHERE MnuID = @p0 AND KeyVal = @p1", strMnu, strCode))

        ' The checker submits Descr Other, but approval applies the queued Cheque and removes the
        ' queue row.
        Dim arrRtn() As String = SetToDB("A", "CHECKER", Tables(strCode, "Other"), strMnu)
        Assert.Contains("ID=""P003""", arrRtn(1))
        Assert.Equal("", Scalar("SELECT Status FROM TT_tUnAuth WHERE MnuID = @p0 AND KeyVal = @p1", strMnu, strCode))
        Assert.Equal("CHECKER", Scalar("SELECT LstApprvdBy FROM SAM_tInstrType WHERE Code = @p0", strCode))

        Dim ColnEntVar() As Collection = Nothing
        Dim ds As DataSet = Reply(Fetch("M", Tables(strCode, ""), strMnu)(1), ColnEntVar)
        Assert.Equal("Cheque", Cell(ds, "SAM_tInstrType", "Descr"))
        Assert.Equal("N", New WELNONO.WELNONOGEN.clsWELNONOGEN().FnRtnEntColValue(ColnEntVar, "evRecModifiedStatus"))
    End Sub

    <Fact>
    Public Sub SecondEntryUnderSameCodeIsRefused()
        Dim strCode As String = NewKey("T")
        SetToDB("NC", "U1", Tables(strCode))
        Dim arrRtn() As String = SetToDB("NC", "U1", Tables(strCode, "Other"))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""V003""", arrRtn(1))
        Assert.Equal("Cheque", Scalar("SELECT Descr FROM SAM_tInstrType WHERE Code = @p0", strCode))
    End Sub

    <Fact>
    Public Sub ApprovalRefusesTheMakerAndRollsBack()
        Dim strMnu As String = ApprovalMenu()
        Dim strCode As String = NewKey("T")
        SetToDB("NC", "MAKER", Tables(strCode), strMnu)
        ' The maker's own approval answers P007 and leaves LstApprvdBy empty. A code with nothing
        ' queued answers P008.
        Assert.Contains("ID=""P007""", SetToDB("A", "MAKER", Tables(strCode), strMnu)(1))
        Assert.Equal("", Scalar("SELECT LstApprvdBy FROM SAM_tInstrType WHERE Code = @p0", strCode))
        Assert.Contains("ID=""P008""", SetToDB("A", "CHECKER", Tables(NewKey("T")), strMnu)(1))
    End Sub

    <Fact>
    Public Sub RejectSendsTheChangeBackAndApprovalThenWaits()
        Dim strMnu As String = ApprovalMenu()
        Dim strCode As String = NewKey("T")
        SetToDB("NC", "MAKER", Tables(strCode), strMnu)
        ' Rejection succeeds and sets SendToEdit to Y, so approval answers V040.
        Assert.Equal("-1", SetToDB("R", "CHECKER", Tables(strCode), strMnu)(0))
        Assert.Equal("Y", Scalar("SELECT SendToEdit FROM SAM_tInstrType WHERE Code = @p0", strCode))
        Assert.Contains("ID=""V040""", SetToDB("A", "CHECKER", Tables(strCode), strMnu)(1))
    End Sub

    <Fact>
    Public Sub ModifyKeepsHistoryThatHistoryFetchReads()
        Dim strCode As String = NewKey("T")
        SetToDB("NC", "U1", Tables(strCode))
        Assert.Contains("ID=""P001""", SetToDB("MC", "U2", Tables(strCode, "Changed"))(1))
        Assert.Equal("Changed", Scalar("SELECT Descr FROM SAM_tInstrType WHERE Code = @p0", strCode))

        ' The modify copied the previous row into SAM_tInstrType_H, and the H fetch by that PKID
        ' returns the old Descr Cheque.
        Dim strPKID As String = Scalar("SELECT PKID FROM SAM_tInstrType_H WHERE Code = @p0", strCode)
        Dim ds As DataSet = Reply(Fetch("H", Tables(strCode, "", strPKID))(1))
        Assert.Equal("Cheque", Cell(ds, "SAM_tInstrType", "Descr"))
    End Sub

    <Fact>
    Public Sub ModifyUnderApprovalUpdatesTheQueuedChange()
        Dim strMnu As String = ApprovalMenu()
        Dim strCode As String = NewKey("T")
        SetToDB("NC", "MAKER", Tables(strCode), strMnu)
        ' A modify of a type still queued updates the one queue entry instead of adding a second.
        SetToDB("MC", "MAKER", Tables(strCode, "Queued"), strMnu)
        Assert.Equal("1", Scalar("SELECT COUNT(*) FROM TT_tUnAuth WHERE MnuID = @p0 AND KeyVal = @p1", strMnu, strCode))

        Dim ds As DataSet = Reply(Fetch("M", Tables(strCode, ""), strMnu)(1))
        Assert.Equal("Queued", Cell(ds, "SAM_tInstrType", "Descr"))

        Dim strPKID As String = Scalar("SELECT PKID FROM TT_tUnAuth WHERE MnuID = @p0 AND KeyVal = @p1", strMnu, strCode)
        ' The U fetch by queue PKID fills the code from the queued change, even though the tables
        ' sent have an empty code.
        ds = Reply(Fetch("U", Tables("", "", strPKID), strMnu)(1))
        Assert.Equal(strCode, Cell(ds, "SAM_tInstrType", "Code"))
    End Sub

    <Fact>
    Public Sub DraftIsSavedChangedLoadedAndConfirmed()
        Dim strCode As String = NewKey("T")
        ' NF stores only a draft keyed by the code, and GF rewrites it in place by PKID.
        Assert.Contains("ID=""P005""", SetToDB("NF", "U1", Tables(strCode, "First"))(1))
        Dim strPKID As String = Scalar("SELECT PKID FROM TT_tDraft WHERE KeyVal = @p0", strCode)
        SetToDB("GF", "U1", Tables(strCode, "Second", strPKID))

        Dim ds As DataSet = Reply(Fetch("G", Tables(strCode, "", strPKID))(1))
        Assert.Equal("Second", Cell(ds, "SAM_tInstrType", "Descr"))
        ' The G reply echoes the draft PKID in HDU_PK_ID, and no type record exists until GC.
        Assert.Equal(strPKID, Cell(ds, "TBLCONTROLDEF", "HDU_PK_ID"))
        Assert.Equal("", Scalar("SELECT Code FROM SAM_tInstrType WHERE Code = @p0", strCode))

        ' GC writes the type and deletes the draft.
        Assert.Equal("-1", SetToDB("GC", "U1", Tables(strCode, "Second", strPKID))(0))
        Assert.Equal("Second", Scalar("SELECT Descr FROM SAM_tInstrType WHERE Code = @p0", strCode))
        Assert.Equal("", Scalar("SELECT PKID FROM TT_tDraft WHERE PKID = @p0", strPKID))
    End Sub

    <Fact>
    Public Sub DraftConfirmOfMissingDraftRollsBackTheEntry()
        Dim strCode As String = NewKey("T")
        ' A draft confirm for the missing draft -5 leaves no type behind, so the insert is rolled
        ' back.
        SetToDB("GC", "U1", Tables(strCode, "Cheque", "-5"))
        Assert.Equal("", Scalar("SELECT Code FROM SAM_tInstrType WHERE Code = @p0", strCode))
    End Sub

    <Fact>
    Public Sub ViewAnswersTheTypeOrNoData()
        Dim strCode As String = NewKey("T")
        SetToDB("NC", "U1", Tables(strCode))
        Dim arrRtn() As String = Fetch("V", Tables(strCode, ""))
        Assert.Equal("U1", Cell(Reply(arrRtn(1)), "SAM_tInstrType", "CrtdBy"))
        ' For this screen an unknown code answers V017, and the N fetch for a new code succeeds
        ' with flag -1.
        Assert.Contains("ID=""V017""", Fetch("V", Tables(NewKey("T"), ""))(1))
        Assert.Equal("-1", Fetch("N", Tables(NewKey("T"), ""))(0))
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheTypeAndItsQueue()
        Dim strMnu As String = ApprovalMenu()
        Dim strCode As String = NewKey("T")
        SetToDB("NC", "MAKER", Tables(strCode), strMnu)
        ' The delete removes the type and its queue entry together.
        Dim arrRtn() As String = New OM_BRSInstrType().FnDeleteFrmDB(Req("D", "U1", Tables(strCode), strMnu))
        Assert.Contains("ID=""P002""", arrRtn(1))
        Assert.Equal("", Scalar("SELECT Code FROM SAM_tInstrType WHERE Code = @p0", strCode))
        Assert.Equal("", Scalar("SELECT PKID FROM TT_tUnAuth WHERE KeyVal = @p0", strCode))
    End Sub

    <Fact>
    Public Sub InitPageAndUIEventFillTheControlValues()
        Dim ds As DataSet = Reply(New OM_BRSInstrType().FnInitPage(Req("N", "U1", Tables("")))(1))
        Assert.Equal("001", Cell(ds, "TBLCONTROL", "OprBrID"))
        Dim ColnEntVar() As Collection = Nothing
        ' An OnBlur on Code answers with evTASKNAME set to "TopLevel D".
        Reply(New OM_BRSInstrType().FnCallFrmUIEvent(Req("N", "U1", Tables("")), "Code", "OnBlur")(1), ColnEntVar)
        Assert.Equal("TopLevel D", New WELNONO.WELNONOGEN.clsWELNONOGEN().FnRtnEntColValue(ColnEntVar, "evTASKNAME"))
    End Sub
End Class
