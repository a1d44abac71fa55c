Imports WELNONO.BRS.OM

Public Class OM_BRSAcctCreationTests
    ''' <summary>
    ''' BrID and PrdID are cut to three characters each, and a generated account ID is the two run
    ''' together with the number. For example, Acct(7) is strBr &amp; strPrd &amp; "7".
    ''' </summary>
    Private ReadOnly strBr As String = NewKey("").Substring(0, 3)
    Private ReadOnly strPrd As String = NewKey("").Substring(0, 3)

    ''' <summary>Account IDs are numbered per branch, and a 3-character branch can come again: each test numbers its own from the start.</summary>
    Public Sub New()
        ' xUnit creates a new instance for each test, so this delete runs before every test and
        ' leaves no BRS1 sequence row for the branch.
        Sql("DELETE FROM TT_tSequence WHERE Purpose = 'BRS1' AND BrID = @p0", strBr)
    End Sub

    ''' <summary>The screen's tables: the account (generated IDs are BrID, PrdID and a number), its address grid and the draft or queue ID.</summary>
    Private Function Tables(ByVal strAcct As String, Optional ByVal strName As String = "Nostro", Optional ByVal strAddr As String = "<NewDataSet><ITEMDET AddType=""REG"" Add1=""1 Main Road"" City=""Mumbai"" STATUS=""I"" /></NewDataSet>", Optional ByVal strPKID As String = "0") As String
        Return "<BRS_tInstEnt><BrID>" & strBr & "</BrID><PrdID>" & strPrd & "</PrdID><AcctID>" & strAcct & "</AcctID><OBnkID>HDFC</OBnkID><OBrID>MUM</OBrID><AcctName>" & strName & "</AcctName><SigAuthority>Manager</SigAuthority><BnkAcctID>5001</BnkAcctID><AcctOpeningDate>2026-12-15</AcctOpeningDate><Status>A</Status><IsParent>true</IsParent></BRS_tInstEnt>" &
            "<TBLCONTROL><HAddTr>" & Security.SecurityElement.Escape(strAddr) & "</HAddTr><Address /><OprBrID /><BusnsDt /><AddressRO /></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & strPKID & "</HDU_PK_ID></TBLCONTROLDEF>"
    End Function

    ''' <summary>
    ''' The number is appended without padding, so Acct() ends in 1 and Acct(2) in 2.
    ''' </summary>
    Private Function Acct(Optional ByVal intNo As Integer = 1) As String
        Return strBr & strPrd & intNo
    End Function

    ''' <summary>
    ''' strTag picks the action, and the menu decides whether approval is required. The default
    ''' MNU01 gets no TT_tMnuApprv row in these tests, and saves under it are written directly, with
    ''' no queue.
    ''' </summary>
    Private Shared Function SetToDB(ByVal strTag As String, ByVal strUsr As String, ByVal strTables As String, Optional ByVal strMnu As String = "MNU01") As String()
        Return New OM_BRSAcctCreation().FnSetToDB(Req(strTag, strUsr, strTables, strMnu), "")
    End Function

    Private Shared Function Fetch(ByVal strTag As String, ByVal strTables As String, Optional ByVal strMnu As String = "MNU01") As String()
        Return New OM_BRSAcctCreation().FnFetchFrmDB(Req(strTag, "U1", strTables, strMnu))
    End Function

    ''' <summary>
    ''' A fresh menu flagged ApprvReq Y, so saves under it leave a TT_tUnAuth entry for a checker,
    ''' as the queue assertions below show.
    ''' </summary>
    Private Shared Function ApprovalMenu() As String
        Dim strMnu As String = NewKey("M")
        Sql("INSERT INTO TT_tMnuApprv (MnuID, ApprvReq) VALUES (@p0, 'Y')", strMnu)
        Return strMnu
    End Function

    <Fact>
    Public Sub NewAccountTakesTheNextIdAndIsFetchedWithItsAddress()
        ' The sequence starts at 7. The N fetch proposes Acct(7), the NC save reports P006, and
        ' NextVal afterwards is 8.
        Sql("INSERT INTO TT_tSequence (Purpose, BrID, NextVal) VALUES ('BRS1', @p0, 7)", strBr)
        Assert.Equal(Acct(7), Cell(Reply(Fetch("N", Tables(""))(1)), "BRS_tInstEnt", "AcctID"))
        Assert.Contains("ID=""P006""", SetToDB("NC", "U1", Tables(Acct(7)))(1))
        Assert.Equal("8", Scalar("SELECT NextVal FROM TT_tSequence WHERE Purpose = 'BRS1' AND BrID = @p0", strBr))
        ' Address rows are keyed Br|Prd|AcctID. A save under a menu without approval stamps
        ' LSTAPPRVDBY as Auto.
        Assert.Equal("Auto", Scalar("SELECT LSTAPPRVDBY FROM SAM_tAddress WHERE ID = @p0", strBr & "|" & strPrd & "|" & Acct(7)))

        Dim ColnEntVar() As Collection = Nothing
        ' The reply's event collection is written into ColnEntVar. For an account with no queued
        ' change, its evRecModifiedStatus is N.
        Dim ds As DataSet = Reply(Fetch("M", Tables(Acct(7), ""))(1), ColnEntVar)
        Assert.Equal("Nostro", Cell(ds, "BRS_tInstEnt", "AcctName"))
        Assert.Contains("1 Main Road", Cell(ds, "TBLCONTROL", "HAddTr"))
        Assert.Equal("N", New WELNONO.WELNONOGEN.clsWELNONOGEN().FnRtnEntColValue(ColnEntVar, "evRecModifiedStatus"))
    End Sub

    <Fact>
    Public Sub IdTakenMeanwhileGivesTheNewIdToRecordAndQueue()
        Dim strMnu As String = ApprovalMenu()
        ' The sequence stands at 9 while the screen submits Acct(3).
        Sql("INSERT INTO TT_tSequence (Purpose, BrID, NextVal) VALUES ('BRS1', @p0, 9)", strBr)
        Dim arrRtn() As String = SetToDB("NC", "U1", Tables(Acct(3)), strMnu)
        ' The save answers P010 and stores the record with AcctID 9, the queue key is Br|Prd|9,
        ' and nothing exists under Acct(3).
        Assert.Contains("ID=""P010""", arrRtn(1))
        Assert.Equal("Nostro", Scalar("SELECT AcctName FROM BRS_tInstEnt WHERE BrID = @p0 AND AcctID = '9'", strBr))
        Assert.Equal("", Scalar("SELECT AcctName FROM BRS_tInstEnt WHERE AcctID = @p0", Acct(3)))
        Assert.Equal("P", Scalar("SELECT Status FROM TT_tUnAuth WHERE MnuID = @p0 AND KeyVal = @p1", strMnu, strBr & "|" & strPrd & "|9"))
    End Sub

    <Fact>
    Public Sub NewAccountNeedsItsNameAndAFreeKey()
        ' With an empty account name the save answers V005, and the key stays free for the next
        ' save.
        Assert.Contains("ID=""V005""", SetToDB("NC", "U1", Tables(Acct(), ""))(1))
        SetToDB("NC", "U1", Tables(Acct()))
        ' Saving the same key again with another name gives flag 0 and V003. The first save's
        ' address stays the only one under the key.
        Dim arrRtn() As String = SetToDB("NC", "U1", Tables(Acct(), "Other"))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""V003""", arrRtn(1))
        Assert.Equal("1", Scalar("SELECT COUNT(*) FROM SAM_tAddress WHERE ID = @p0", strBr & "|" & strPrd & "|" & Acct()))
    End Sub

    <Fact>
    Public Sub CheckerApprovesWhatTheMakerQueued()
        Dim strMnu As String = ApprovalMenu()
        SetToDB("NC", "MAKER", Tables(Acct()), strMnu)
        ' The maker cannot approve their own queued change, so the reply is P007.
        Assert.Contains("ID=""P007""", SetToDB("A", "MAKER", Tables(Acct()), strMnu)(1))
        ' The checker's approval answers P003 and stores Nostro, the queued name, not the name the
        ' checker submits. It also removes the queue entry.
        Assert.Contains("ID=""P003""", SetToDB("A", "CHECKER", Tables(Acct(), "Changed by the checker"), strMnu)(1))
        Assert.Equal("CHECKER|Nostro", Scalar("SELECT CONCAT(LstApprvdBy, '|', AcctName) FROM BRS_tInstEnt WHERE AcctID = @p0", Acct()))
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM TT_tUnAuth WHERE MnuID = @p0", strMnu))
    End Sub

    <Fact>
    Public Sub SaveAfterAFailedOneOnTheSameScreenIsStored()
        Dim objOM As New OM_BRSAcctCreation()
        ' HDU_PK_ID -5 names no draft, so the draft confirm answers flag 0 with E001 and writes no
        ' account.
        Dim arrRtn() As String = objOM.FnSetToDB(Req("GC", "U1", Tables(Acct(), strPKID:="-5")), "")
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""E001""", arrRtn(1))
        Assert.Equal("", Scalar("SELECT AcctName FROM BRS_tInstEnt WHERE AcctID = @p0", Acct()))
        ' The same OM_BRSAcctCreation instance then saves a new account normally, so a failed save
        ' leaves the instance usable.
        Assert.Contains("ID=""P006""", objOM.FnSetToDB(Req("NC", "U1", Tables(Acct(2), "Second")), "")(1))
        Assert.Equal("Second", Scalar("SELECT AcctName FROM BRS_tInstEnt WHERE AcctID = @p0", Acct(2)))
    End Sub

    <Fact>
    Public Sub RejectedChangeWaitsForItsMakerWhoseModifyRequeuesIt()
        Dim strMnu As String = ApprovalMenu()
        SetToDB("NC", "MAKER", Tables(Acct()), strMnu)
        ' A reject answers P004 and sets SendToEdit to Y on the record. Until the maker edits,
        ' approval answers V040.
        Assert.Contains("ID=""P004""", SetToDB("R", "CHECKER", Tables(Acct()), strMnu)(1))
        Assert.Equal("Y", Scalar("SELECT SendToEdit FROM BRS_tInstEnt WHERE AcctID = @p0", Acct()))
        Assert.Contains("ID=""V040""", SetToDB("A", "CHECKER", Tables(Acct()), strMnu)(1))

        Dim strKey As String = strBr & "|" & strPrd & "|" & Acct()
        ' An OFF row (STATUS I, no AddID) is added beside the REG row, which is updated through
        ' its existing AddID (STATUS U).
        Dim strAddr As String = "<NewDataSet><ITEMDET AddType=""OFF"" Add1=""9 New Street"" STATUS=""I"" /><ITEMDET AddID=""" & Scalar("SELECT AddID FROM SAM_tAddress WHERE ID = @p0", strKey) & """ AddType=""REG"" Add1=""1 Main Road"" STATUS=""U"" /></NewDataSet>"
        SetToDB("MC", "MAKER", Tables(Acct(), "Queued", strAddr), strMnu)
        ' Both address rows are in SAM_tAddress right after the maker's modify.
        Assert.Equal("1 Main Road,9 New Street", Scalar("SELECT GROUP_CONCAT(Add1 ORDER BY Add1) FROM SAM_tAddress WHERE ID = @p0", strKey))
        ' The M fetch and the U fetch by queue PKID both show the queued name.
        Assert.Equal("Queued", Cell(Reply(Fetch("M", Tables(Acct(), ""), strMnu)(1)), "BRS_tInstEnt", "AcctName"))
        Dim strPKID As String = Scalar("SELECT PKID FROM TT_tUnAuth WHERE MnuID = @p0", strMnu)
        Assert.Equal("Queued", Cell(Reply(Fetch("U", Tables(Acct(), "", "", strPKID), strMnu)(1)), "BRS_tInstEnt", "AcctName"))
    End Sub

    <Fact>
    Public Sub ModifyChangesAccountAndAddressAndKeepsHistory()
        SetToDB("NC", "U1", Tables(Acct()))
        Dim strAddID As String = Scalar("SELECT AddID FROM SAM_tAddress WHERE ID = @p0", strBr & "|" & strPrd & "|" & Acct())
        Dim strAddr As String = "<NewDataSet><ITEMDET AddID=""" & strAddID & """ AddType=""REG"" Add1=""2 Hill Road"" STATUS=""U"" /></NewDataSet>"
        ' The address row keeps its AddID, and Add1 and LSTMODBY take the new values.
        Assert.Contains("ID=""P001""", SetToDB("MC", "U2", Tables(Acct(), "Changed", strAddr))(1))
        Assert.Equal("Changed", Scalar("SELECT AcctName FROM BRS_tInstEnt WHERE AcctID = @p0", Acct()))
        Assert.Equal("2 Hill Road|U2", Scalar("SELECT CONCAT(Add1, '|', LSTMODBY) FROM SAM_tAddress WHERE AddID = @p0", strAddID))

        ' The modify copied the earlier row into BRS_tInstEnt_H, and the H fetch by that PKID
        ' returns the old name Nostro.
        Dim strPKID As String = Scalar("SELECT PKID FROM BRS_tInstEnt_H WHERE AcctID = @p0", Acct())
        Assert.Equal("Nostro", Cell(Reply(Fetch("H", Tables(Acct(), "", "", strPKID))(1)), "BRS_tInstEnt", "AcctName"))
    End Sub

    <Fact>
    Public Sub DraftIsSavedChangedLoadedAndConfirmed()
        ' NF stores only a draft keyed Br|Prd|AcctID and answers P005. GF rewrites that same draft
        ' by its PKID.
        Assert.Contains("ID=""P005""", SetToDB("NF", "U1", Tables(Acct(), "First"))(1))
        Dim strPKID As String = Scalar("SELECT PKID FROM TT_tDraft WHERE KeyVal = @p0", strBr & "|" & strPrd & "|" & Acct())
        SetToDB("GF", "U1", Tables(Acct(), "Second", strPKID:=strPKID))
        Assert.Equal("Second", Cell(Reply(Fetch("G", Tables("", "", "", strPKID))(1)), "BRS_tInstEnt", "AcctName"))
        ' GC writes the account from the draft's data and deletes the draft row.
        Assert.Equal("-1", SetToDB("GC", "U1", Tables(Acct(), "Second", strPKID:=strPKID))(0))
        Assert.Equal("Second", Scalar("SELECT AcctName FROM BRS_tInstEnt WHERE AcctID = @p0", Acct()))
        Assert.Equal("", Scalar("SELECT PKID FROM TT_tDraft WHERE PKID = @p0", strPKID))
    End Sub

    <Fact>
    Public Sub ViewAnswersAccountWithAddressesOrNoDataAndNeedsTheKey()
        SetToDB("NC", "U1", Tables(Acct()))
        Dim ds As DataSet = Reply(Fetch("V", Tables(Acct(), ""))(1))
        Assert.Equal("U1", Cell(ds, "BRS_tInstEnt", "CrtdBy"))
        ' The V reply carries the creator in the record and in each address row of the grid.
        Assert.Contains("CRTDBY=""U1""", Cell(ds, "TBLCONTROL", "HAddTr"))
        ' An unknown account answers P019. An empty AcctID fails with flag 0 and V005.
        Assert.Contains("ID=""P019""", Fetch("V", Tables(Acct(2), ""))(1))
        Dim arrRtn() As String = Fetch("V", Tables("", ""))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""V005""", arrRtn(1))
    End Sub

    <Fact>
    Public Sub DeleteRemovesAccountAddressesAndQueue()
        Dim strMnu As String = ApprovalMenu()
        SetToDB("NC", "MAKER", Tables(Acct()), strMnu)
        ' Deleting one queued account removes the record, its addresses and the queue entry
        ' together. A second delete answers flag 0.
        Assert.Contains("ID=""P002""", New OM_BRSAcctCreation().FnDeleteFrmDB(Req("D", "U1", Tables(Acct()), strMnu))(1))
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM BRS_tInstEnt WHERE AcctID = @p0", Acct()))
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM SAM_tAddress WHERE ID = @p0", strBr & "|" & strPrd & "|" & Acct()))
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM TT_tUnAuth WHERE MnuID = @p0", strMnu))
        Assert.Equal("0", New OM_BRSAcctCreation().FnDeleteFrmDB(Req("D", "U1", Tables(Acct()), strMnu))(0))
    End Sub

    <Fact>
    Public Sub InitPageUIEventListAndGeneratedId()
        Dim ds As DataSet = Reply(New OM_BRSAcctCreation().FnInitPage(Req("N", "U1", Tables("")))(1))
        ' The init page fills BrID from the request's evBrId, 001, and sets AddressRO to N.
        Assert.Equal("001", Cell(ds, "BRS_tInstEnt", "BrID"))
        Assert.Equal("N", Cell(ds, "TBLCONTROL", "AddressRO"))
        Dim ColnEntVar() As Collection = Nothing
        ' An OnBlur on AcctID answers with evTASKNAME set to "TopLevel D" in the event collection.
        Reply(New OM_BRSAcctCreation().FnCallFrmUIEvent(Req("N", "U1", Tables("")), "AcctID", "OnBlur")(1), ColnEntVar)
        Assert.Equal("TopLevel D", New WELNONO.WELNONOGEN.clsWELNONOGEN().FnRtnEntColValue(ColnEntVar, "evTASKNAME"))
        Dim strPurpose As String = NewKey("L")
        Sql("INSERT INTO TT_tListItem (Purpose, ItemID, ItemDesc, SeqOrder) VALUES (@p0, 'A', 'Active', 1)", strPurpose)
        Assert.Contains("<ItemDesc>Active</ItemDesc>", New OM_BRSAcctCreation().FnRtnListItem(strPurpose, Req("N", "U1", Tables(""))))
        ' A sequence row with an empty BrID yields the bare number 41, without a branch or product
        ' prefix.
        Assert.Equal("41", GenAcctID(New OM_BRSAcctCreation(), 41))
    End Sub

    ''' <summary>FuncGenAcctID on a connection that the caller opened, for a sequence at intNext.</summary>
    Friend Shared Function GenAcctID(ByVal objScreen As Object, ByVal intNext As Integer) As String
        Dim strPurpose As String = NewKey("S")
        ' An empty BrID ties the sequence row to the fresh purpose alone, so no other test's
        ' numbering can touch it.
        Sql("INSERT INTO TT_tSequence (Purpose, BrID, NextVal) VALUES (@p0, '', @p1)", strPurpose, intNext)
        Dim objDA As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Dim strUnqID As String = NewKey("G")
        objDA.FuncCreateConnection(strUnqID, New WELNONOFRW.FRW.CBS_Config.CBS_Config().GetCnStr())
        Try
            ' The call is late-bound through Object, so any screen class with FuncGenAcctID can
            ' use this helper. The generator returns the current NextVal and advances it by one,
            ' as the next assertion checks.
            Dim strID As String = objScreen.FuncGenAcctID(strUnqID, strPurpose)
            Assert.Equal(CStr(intNext + 1), Scalar("SELECT NextVal FROM TT_tSequence WHERE Purpose = @p0", strPurpose))
            Return strID
        Finally
            objDA.FuncCloseConnection(strUnqID)
        End Try
    End Function
End Class
