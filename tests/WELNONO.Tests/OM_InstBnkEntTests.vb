Imports WELNONO.OM_BRS

Public Class OM_InstBnkEntTests
    ''' <summary>
    ''' Builds the screen's request tables for one bank. The key and name go into TBLCONTROL, and
    ''' strPKID goes into HDU_PK_ID. The queue, history and draft tests set strPKID to the PKID of
    ''' the row they want loaded. BnkType is always PSU and IsParent always true.
    ''' </summary>
    Private Shared Function Tables(ByVal strBank As String, Optional ByVal strName As String = "State Bank", Optional ByVal strPKID As String = "0") As String
        Return "<TBLCONTROL><BnkID>" & strBank & "</BnkID><BnkName>" & strName & "</BnkName><BnkType>PSU</BnkType><OprBrID /><IsParent>true</IsParent></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & strPKID & "</HDU_PK_ID></TBLCONTROLDEF><TBLOMTASK><CTLID /></TBLOMTASK>"
    End Function

    ''' <summary>
    ''' Runs FnSetToDB on a new OM_InstBnkEnt. The tests read element 0 as the status: "-1" on
    ''' success, "0" or "3" on refusal. Element 1 is the reply that carries the message ID. With the
    ''' default menu "MNU01", the tests expect a write to be approved at once.
    ''' </summary>
    Private Shared Function SetToDB(ByVal strTag As String, ByVal strUsr As String, ByVal strTables As String, Optional ByVal strMnu As String = "MNU01") As String()
        Return New OM_InstBnkEnt().FnSetToDB(Req(strTag, strUsr, strTables, strMnu), "")
    End Function

    ''' <summary>
    ''' A fetch always runs as user U1, so only the tag, the tables and the menu change what is
    ''' read.
    ''' </summary>
    Private Shared Function Fetch(ByVal strTag As String, ByVal strTables As String, Optional ByVal strMnu As String = "MNU01") As String()
        Return New OM_InstBnkEnt().FnFetchFrmDB(Req(strTag, "U1", strTables, strMnu), False)
    End Function

    ''' <summary>
    ''' Registers a new menu key in TT_tMnuApprv with ApprvReq 'Y'. Writes under that menu are
    ''' queued in TT_tUnAuth instead of being approved at once. A new key per test keeps one test's
    ''' queued rows apart from another's.
    ''' </summary>
    Private Shared Function ApprovalMenu() As String
        Dim strMnu As String = NewKey("M")
        Sql("INSERT INTO TT_tMnuApprv (MnuID, ApprvReq) VALUES (@p0, 'Y')", strMnu)
        Return strMnu
    End Function

    Private Shared Function Bank(ByVal strCol As String, ByVal strBank As String) As String
        ' strCol is put into the SQL text instead of being passed as a parameter. This lets a
        ' caller ask for an expression such as CONCAT(AuthStat, '|', BnkName), while the bank key
        ' stays a parameter.
        Return Scalar("SELECT " & strCol & " FROM BRS_tOBanks WHERE BnkID = @p0", strBank)
    End Function

    <Fact>
    Public Sub NewBankWithoutApprovalIsWrittenApproved()
        Dim strBank As String = NewKey("K")
        ' Under the default menu, tag NC writes the bank at once. It is stored with AuthStat A,
        ' and the maker is recorded as the last approver.
        Dim arrRtn() As String = SetToDB("NC", "U1", Tables(strBank))
        Assert.Equal("-1", arrRtn(0))
        Assert.Contains("ID=""P001""", arrRtn(1))
        Assert.Equal("A", Bank("AuthStat", strBank))
        Assert.Equal("U1", Bank("LstApprvdBy", strBank))
    End Sub

    <Fact>
    Public Sub NewBankWaitsForTheCheckersApproval()
        Dim strMnu As String = ApprovalMenu()
        Dim strBank As String = NewKey("K")
        ' Under an approval menu the same write answers P006. The bank is stored with AuthStat U
        ' until a checker acts.
        Assert.Contains("ID=""P006""", SetToDB("NC", "MAKER", Tables(strBank), strMnu)(1))
        Assert.Equal("U", Bank("AuthStat", strBank))

        ' The queued entry is looked up by menu and key. Tag U loads it by its PKID alone, so the
        ' bank key and name in the request are left empty.
        Dim strPKID As String = Scalar("SELECT PKID FROM TT_tUnAuth WHERE MnuID = @p0 AND KeyVal = @p1", strMnu, strBank)
        Assert.Equal("State Bank", Cell(Reply(Fetch("U", Tables("", "", strPKID), strMnu)(1)), "TBLCONTROL", "BnkName"))

        ' The checker sends a different name, yet the stored name stays State Bank. Approval
        ' applies the queued content, not the checker's request.
        Dim arrRtn() As String = SetToDB("A", "CHECKER", Tables(strBank, "Changed by the checker"), strMnu)
        Assert.Equal("-1", arrRtn(0))
        Assert.Contains("ID=""P003""", arrRtn(1))
        Assert.Equal("A|State Bank", Bank("CONCAT(AuthStat, '|', BnkName)", strBank))
        Assert.Equal("CHECKER", Bank("LstApprvdBy", strBank))
        ' Approval deletes the queue row, so looking up its PKID gives an empty string.
        Assert.Equal("", Scalar("SELECT PKID FROM TT_tUnAuth WHERE PKID = @p0", strPKID))
    End Sub

    <Fact>
    Public Sub ApprovalRefusesTheMakerAndWhatIsNotQueued()
        Dim strMnu As String = ApprovalMenu()
        Dim strBank As String = NewKey("K")
        SetToDB("NC", "MAKER", Tables(strBank), strMnu)
        ' When the maker approves their own entry, the request is refused with status 3 and P007,
        ' and the bank stays U. A key that was never queued under the menu answers P008.
        Dim arrRtn() As String = SetToDB("A", "MAKER", Tables(strBank), strMnu)
        Assert.Equal("3", arrRtn(0))
        Assert.Contains("ID=""P007""", arrRtn(1))
        Assert.Equal("U", Bank("AuthStat", strBank))
        Assert.Contains("ID=""P008""", SetToDB("A", "CHECKER", Tables(NewKey("K")), strMnu)(1))
    End Sub

    <Fact>
    Public Sub RejectedBankCannotBeApproved()
        Dim strMnu As String = ApprovalMenu()
        Dim strBank As String = NewKey("K")
        SetToDB("NC", "MAKER", Tables(strBank), strMnu)
        ' Rejection sets AuthStat R. A later approval of the same bank answers V040 and does not
        ' apply the entry.
        Assert.Contains("ID=""P004""", SetToDB("R", "CHECKER", Tables(strBank), strMnu)(1))
        Assert.Equal("R", Bank("AuthStat", strBank))
        Assert.Contains("ID=""V040""", SetToDB("A", "CHECKER", Tables(strBank), strMnu)(1))
    End Sub

    <Fact>
    Public Sub ChangeUnderApprovalIsQueuedAndShownByModifyFetch()
        Dim strMnu As String = ApprovalMenu()
        Dim strBank As String = NewKey("K")
        ' The bank is inserted directly as approved, so the modify fetch has a stored row to show
        ' before any change.
        Sql("INSERT INTO BRS_tOBanks (BnkID, BnkName, BnkType, AuthStat) VALUES (@p0, 'Stored', 'PSU', 'A')", strBank)
        Assert.Equal("Stored", Cell(Reply(Fetch("M", Tables(strBank, ""), strMnu)(1)), "TBLCONTROL", "BnkName"))

        ' Two changes by the maker leave one queue row for the key, holding the later one. The
        ' modify fetch then shows that queued name instead of the stored one.
        SetToDB("MC", "MAKER", Tables(strBank, "First"), strMnu)
        SetToDB("MC", "MAKER", Tables(strBank, "Second"), strMnu)
        Assert.Equal("1", Scalar("SELECT COUNT(*) FROM TT_tUnAuth WHERE MnuID = @p0 AND KeyVal = @p1", strMnu, strBank))
        Assert.Equal("Second", Cell(Reply(Fetch("M", Tables(strBank, ""), strMnu)(1)), "TBLCONTROL", "BnkName"))
    End Sub

    <Fact>
    Public Sub ChangeKeepsHistoryThatHistoryFetchReads()
        Dim strBank As String = NewKey("K")
        SetToDB("NC", "U1", Tables(strBank))
        ' With no approval, U2's change overwrites the name at once and keeps the earlier row in
        ' BRS_tOBanks_H. Fetching the history by that PKID reads the old name back.
        Assert.Contains("ID=""P001""", SetToDB("MC", "U2", Tables(strBank, "Changed"))(1))
        Assert.Equal("Changed", Bank("BnkName", strBank))
        Dim strPKID As String = Scalar("SELECT PKID FROM BRS_tOBanks_H WHERE BnkID = @p0", strBank)
        Assert.Equal("State Bank", Cell(Reply(Fetch("H", Tables("", "", strPKID))(1)), "TBLCONTROL", "BnkName"))
    End Sub

    <Fact>
    Public Sub ChangeOfUnknownBankFails()
        ' A change to a key that was never written fails with status 0 and E001.
        Dim arrRtn() As String = SetToDB("MC", "U1", Tables(NewKey("K")))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""E001""", arrRtn(1))
    End Sub

    <Fact>
    Public Sub ViewAnswersTheBankOrNoData()
        Dim strBank As String = NewKey("K")
        SetToDB("NC", "U1", Tables(strBank))
        ' The view reply carries the creator, U1. An unknown key answers status 0 and P019.
        Assert.Equal("U1", Cell(Reply(Fetch("V", Tables(strBank, ""))(1)), "TBLCONTROL", "CrtdBy"))
        Dim arrRtn() As String = Fetch("V", Tables(NewKey("K"), ""))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""P019""", arrRtn(1))
    End Sub

    <Fact>
    Public Sub NewEntryFetchAppliesTheBusinessRules()
        Dim strMnu As String = NewKey("M")
        ' Adds a REQ rule on TBLCONTROL.BnkID for mode N and this menu only. Fetch N passes with
        ' -1 when a key is given and fails with 0 when the key is empty.
        Sql("INSERT INTO BR_tRule (MnuID, Mode, TblName, FldName, Oprtr, Val, MsgID) VALUES (@p0, 'N', 'TBLCONTROL', 'BnkID', 'REQ', '', 'V005')", strMnu)
        Assert.Equal("-1", Fetch("N", Tables(NewKey("K")), strMnu)(0))
        Assert.Equal("0", Fetch("N", Tables(""), strMnu)(0))
    End Sub

    <Fact>
    Public Sub DraftIsSavedChangedLoadedAndConfirmed()
        Dim strBank As String = NewKey("K")
        ' Tag NF saves the screen to TT_tDraft and answers P005. GF with the draft's PKID
        ' overwrites the draft, and fetch G reads it back. Meanwhile BRS_tOBanks still has no row
        ' for the key.
        Assert.Contains("ID=""P005""", SetToDB("NF", "U1", Tables(strBank, "First"))(1))
        Dim strPKID As String = Scalar("SELECT PKID FROM TT_tDraft WHERE KeyVal = @p0", strBank)
        SetToDB("GF", "U1", Tables(strBank, "Second", strPKID))
        Assert.Equal("Second", Cell(Reply(Fetch("G", Tables(strBank, "", strPKID))(1)), "TBLCONTROL", "BnkName"))
        Assert.Equal("", Bank("BnkID", strBank))

        ' GC writes the draft's content as the bank and deletes the draft row.
        SetToDB("GC", "U1", Tables(strBank, "Second", strPKID))
        Assert.Equal("Second", Bank("BnkName", strBank))
        Assert.Equal("", Scalar("SELECT PKID FROM TT_tDraft WHERE PKID = @p0", strPKID))
    End Sub

    <Fact>
    Public Sub InitPageAndUIEventFillTheControlValues()
        ' InitPage answers OprBrID 001 even though the request leaves it empty. The OnBlur reply
        ' is passed through Reply, which fills ColnEntVar, and evTASKNAME is then read from it.
        Assert.Equal("001", Cell(Reply(New OM_InstBnkEnt().FnInitPage(Req("N", "U1", Tables("")), False)(1)), "TBLCONTROL", "OprBrID"))
        Dim ColnEntVar() As Collection = Nothing
        Reply(New OM_InstBnkEnt().FnCallFrmUIEvent(Req("N", "U1", Tables("")), "BnkID", "OnBlur", False)(1), ColnEntVar)
        Assert.Equal("TopLevel D", New WELNONO.WELNONOGEN.clsWELNONOGEN().FnRtnEntColValue(ColnEntVar, "evTASKNAME"))
    End Sub

    <Fact>
    Public Sub ListItemsOfAPurpose()
        Dim strPurpose As String = NewKey("P")
        Sql("INSERT INTO TT_tListItem (Purpose, ItemID, ItemDesc, SeqOrder) VALUES (@p0, 'PSU', 'Public sector', 1)", strPurpose)
        ' FnRtnListItem answers XML, which FnXMLToDS turns into a DataSet whose Table holds the
        ' purpose's items. A new purpose key keeps other tests' items out.
        Dim ds As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(New OM_InstBnkEnt().FnRtnListItem(strPurpose, Req("N", "U1", Tables(""))))
        Assert.Equal("PSU", Cell(ds, "Table", "ItemID"))
    End Sub
End Class
