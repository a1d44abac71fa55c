Imports WELNONO.OM_BRS

Public Class OM_InstBrEntTests
    ''' <summary>The screen's tables with a branch grid of rows "branch|name|SeqNo|GrdRecStatus".</summary>
    Private Shared Function Tables(ByVal strBank As String, ByVal strRows As String, Optional ByVal strPKID As String = "0") As String
        Dim strGrid As String = "<NewDataSet>"
        For Each strRow As String In Split(strRows, ",")
            ' Appending "|||" before splitting always gives at least four columns. For example,
            ' "B|Bandra||NI" gives B, Bandra, an empty SeqNo and NI. An empty strRows still yields
            ' one element from Split, so Tables(bank, "") sends one blank ITEMDET row.
            Dim arrCol() As String = Split(strRow & "|||", "|")
            strGrid &= "<ITEMDET OBBrID=""" & arrCol(0) & """ OBBrName=""" & arrCol(1) & """ MICRNo=""400002001"" SeqNo=""" & arrCol(2) & """ GrdRecStatus=""" & arrCol(3) & """ />"
        Next
        ' The grid is escaped because it travels as the text of GrdBRSOthBr_GrdXml inside the
        ' outer XML, not as child elements.
        Return "<BRS_tOBBranches><OBnkID>" & strBank & "</OBnkID><IsParent>true</IsParent></BRS_tOBBranches><TBLCONTROL><GrdBRSOthBr_GrdXml>" & Security.SecurityElement.Escape(strGrid & "</NewDataSet>") &
            "</GrdBRSOthBr_GrdXml><OprBrID /></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & strPKID & "</HDU_PK_ID></TBLCONTROLDEF><TBLOMTASK><CTLID /></TBLOMTASK>"
    End Function

    Private Shared Function SetToDB(ByVal strTag As String, ByVal strUsr As String, ByVal strTables As String, Optional ByVal strMnu As String = "MNU01") As String()
        ' Runs FnSetToDB on a new OM_InstBrEnt. Element 0 is the status and element 1 is the reply
        ' with the message IDs.
        Return New OM_InstBrEnt().FnSetToDB(Req(strTag, strUsr, strTables, strMnu), "")
    End Function

    Private Shared Function Fetch(ByVal strTag As String, ByVal strTables As String, Optional ByVal strMnu As String = "MNU01") As String()
        ' A fetch always runs as user U1, so only the tag, the tables and the menu change what is
        ' read.
        Return New OM_InstBrEnt().FnFetchFrmDB(Req(strTag, "U1", strTables, strMnu), False)
    End Function

    Private Shared Function NewBank() As String
        Dim strBank As String = NewKey("K")
        ' Inserts an approved parent bank. Branches of a bank with no row are refused, as
        ' BranchesOfUnknownBankAreRolledBack shows.
        Sql("INSERT INTO BRS_tOBanks (BnkID, BnkName, AuthStat) VALUES (@p0, 'State Bank', 'A')", strBank)
        Return strBank
    End Function

    Private Shared Function ApprovalMenu() As String
        ' A menu with ApprvReq 'Y' sends branch writes to the TT_tUnAuth queue instead of
        ' approving them at once.
        Dim strMnu As String = NewKey("M")
        Sql("INSERT INTO TT_tMnuApprv (MnuID, ApprvReq) VALUES (@p0, 'Y')", strMnu)
        Return strMnu
    End Function

    Private Shared Function Branches(ByVal strBank As String) As String
        Dim strRtn As String = ""
        For Each drBr As DataRow In Sql("SELECT OBBrID, SeqNo, AuthStat FROM BRS_tOBBranches WHERE OBnkID = @p0 ORDER BY OBBrID", strBank).Rows
            ' Summarises each branch as ID=SeqNo followed by AuthStat, ordered by ID. For example,
            ' "A=3A" means branch A with SeqNo 3, approved. A bank with no branches gives an empty
            ' string.
            strRtn &= drBr("OBBrID") & "=" & drBr("SeqNo") & drBr("AuthStat") & " "
        Next
        Return Trim(strRtn)
    End Function

    ''' <summary>The grid rows of a reply as "branch=name" in their order.</summary>
    Private Shared Function GridOf(ByVal strReply As String) As String
        Dim strRtn As String = ""
        ' The grid comes back as XML text inside a single cell, so it is parsed a second time to
        ' reach the ITEMDET rows.
        Dim dsGrid As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(Cell(Reply(strReply), "TBLCONTROL", "GrdBRSOthBr_GrdXml"))
        For Each drBr As DataRow In dsGrid.Tables("ITEMDET").Rows
            strRtn &= drBr("OBBrID") & "=" & drBr("OBBrName") & " "
        Next
        Return Trim(strRtn)
    End Function

    <Fact>
    Public Sub BranchesWithoutApprovalAreNumberedAfterTheHighestAndWritten()
        Dim strBank As String = NewBank()
        ' A and D keep their given SeqNo of 3 and 5. B has a blank SeqNo and C has the non-numeric
        ' "x", so they are numbered after the highest given, 5, in row order. B gets 6 and C gets
        ' 7.
        Dim arrRtn() As String = SetToDB("NC", "U1", Tables(strBank, "A|Fort|3|NI,B|Bandra||NI,C|Colaba|x|NI,D|Dadar|5|NI"))
        Assert.Equal("-1", arrRtn(0))
        Assert.Contains("ID=""P001""", arrRtn(1))
        Assert.Equal("A=3A B=6A C=7A D=5A", Branches(strBank))
    End Sub

    <Fact>
    Public Sub BranchesWaitForTheCheckerAndAreApprovedOnce()
        Dim strMnu As String = ApprovalMenu()
        Dim strBank As String = NewBank()
        ' With no SeqNo given, A and B are numbered 1 and 2 and stored as U. In the queued screen
        ' XML the rows' NI status is replaced by U.
        Assert.Contains("ID=""P006""", SetToDB("NC", "MAKER", Tables(strBank, "A|Fort||NI,B|Bandra||NI"), strMnu)(1))
        Assert.Equal("A=1U B=2U", Branches(strBank))
        Dim strQueued As String = Scalar("SELECT ScrXML FROM TT_tUnAuth WHERE MnuID = @p0 AND KeyVal = @p1", strMnu, strBank)
        Assert.Contains("GrdRecStatus=""U""", strQueued)
        Assert.DoesNotContain("GrdRecStatus=""NI""", strQueued)

        ' The checker's request has an empty grid, yet both stored branches become A and record
        ' CHECKER as last approver. Approval works from the queue, not from the request.
        Dim arrRtn() As String = SetToDB("A", "CHECKER", Tables(strBank, ""), strMnu)
        Assert.Equal("-1", arrRtn(0))
        Assert.Contains("ID=""P003""", arrRtn(1))
        Assert.Equal("A=1A B=2A", Branches(strBank))
        Assert.Equal("CHECKER", Scalar("SELECT LstApprvdBy FROM BRS_tOBBranches WHERE OBnkID = @p0 AND OBBrID = 'A'", strBank))
    End Sub

    <Fact>
    Public Sub BranchesOfUnknownBankAreRolledBack()
        Dim strBank As String = NewKey("K")
        ' Without the parent bank the write answers status 0 with V017 and E001, and no branch row
        ' is left behind.
        Dim arrRtn() As String = SetToDB("NC", "U1", Tables(strBank, "A|Fort||NI"))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""V017""", arrRtn(1))
        Assert.Contains("ID=""E001""", arrRtn(1))
        Assert.Equal("", Branches(strBank))
    End Sub

    <Fact>
    Public Sub ModifyFetchLoadsTheStoredGridThenTheQueuedChange()
        Dim strMnu As String = ApprovalMenu()
        Dim strBank As String = NewBank()
        ' The rows are sent B first, but the modify fetch lists A first, following their IDs and
        ' SeqNo rather than the order sent.
        SetToDB("NC", "U1", Tables(strBank, "B|Bandra|2|NI,A|Fort|1|NI"))
        Assert.Equal("A=Fort B=Bandra", GridOf(Fetch("M", Tables(strBank, ""), strMnu)(1)))

        SetToDB("MC", "MAKER", Tables(strBank, "A|Fort Mumbai|1|U,B|Bandra|2|U"), strMnu)
        SetToDB("MC", "MAKER", Tables(strBank, "A|Fort Mumbai|1|U,B|Bandra West|2|U"), strMnu)
        ' The second queued change replaces the first, so one queue row remains and the modify
        ' fetch shows its names.
        Assert.Equal("1", Scalar("SELECT COUNT(*) FROM TT_tUnAuth WHERE MnuID = @p0 AND KeyVal = @p1", strMnu, strBank))
        Assert.Equal("A=Fort Mumbai B=Bandra West", GridOf(Fetch("M", Tables(strBank, ""), strMnu)(1)))
    End Sub

    <Fact>
    Public Sub ChangeKeepsHistoryThatHistoryFetchReads()
        Dim strBank As String = NewBank()
        SetToDB("NC", "U1", Tables(strBank, "A|Fort|1|NI"))
        ' The change sends an empty GrdRecStatus and still updates the name at once. The earlier
        ' row is kept in BRS_tOBBranches_H. Fetching the history answers the old name as a
        ' TBLCONTROL field, not inside the grid.
        Assert.Contains("ID=""P001""", SetToDB("MC", "U2", Tables(strBank, "A|Fort Mumbai|1|"))(1))
        Assert.Equal("Fort Mumbai", Scalar("SELECT OBBrName FROM BRS_tOBBranches WHERE OBnkID = @p0", strBank))
        Dim strPKID As String = Scalar("SELECT PKID FROM BRS_tOBBranches_H WHERE OBnkID = @p0", strBank)
        Assert.Equal("Fort", Cell(Reply(Fetch("H", Tables(strBank, "", strPKID))(1)), "TBLCONTROL", "OBBrName"))
    End Sub

    <Fact>
    Public Sub RejectMarksTheBranches()
        Dim strMnu As String = ApprovalMenu()
        Dim strBank As String = NewBank()
        SetToDB("NC", "MAKER", Tables(strBank, "A|Fort||NI"), strMnu)
        ' Rejection marks the queued branch R. Rejecting a key that has nothing queued answers
        ' E001.
        Assert.Contains("ID=""P004""", SetToDB("R", "CHECKER", Tables(strBank, ""), strMnu)(1))
        Assert.Equal("A=1R", Branches(strBank))
        Assert.Contains("ID=""E001""", SetToDB("R", "CHECKER", Tables(NewKey("K"), ""), strMnu)(1))
    End Sub

    <Fact>
    Public Sub ViewAnswersTheBankWithItsBranchesOrNoData()
        Dim strBank As String = NewBank()
        SetToDB("NC", "U1", Tables(strBank, "A|Fort|1|NI"))
        Dim strReply As String = Fetch("V", Tables(strBank, ""))(1)
        ' The view reply carries the bank's name, which is stored only in BRS_tOBanks, under
        ' BRS_tOBranches. The branches come back in the grid.
        Assert.Equal("State Bank", Cell(Reply(strReply), "BRS_tOBBranches", "BnkName"))
        Assert.Equal("A=Fort", GridOf(strReply))
        Dim arrRtn() As String = Fetch("V", Tables(NewKey("K"), ""))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""P019""", arrRtn(1))
    End Sub

    <Fact>
    Public Sub DraftIsSavedLoadedAndConfirmed()
        Dim strBank As String = NewBank()
        ' The draft keeps the grid only in TT_tDraft, so no branch is stored until GC. GC writes A
        ' with SeqNo 1, approved, and deletes the draft row.
        Assert.Contains("ID=""P005""", SetToDB("NF", "U1", Tables(strBank, "A|Fort||NI"))(1))
        Dim strPKID As String = Scalar("SELECT PKID FROM TT_tDraft WHERE KeyVal = @p0", strBank)
        SetToDB("GF", "U1", Tables(strBank, "A|Fort Mumbai||NI", strPKID))
        Assert.Equal("A=Fort Mumbai", GridOf(Fetch("G", Tables(strBank, "", strPKID))(1)))
        Assert.Equal("", Branches(strBank))

        SetToDB("GC", "U1", Tables(strBank, "A|Fort Mumbai||NI", strPKID))
        Assert.Equal("A=1A", Branches(strBank))
        Assert.Equal("", Scalar("SELECT PKID FROM TT_tDraft WHERE PKID = @p0", strPKID))
    End Sub

    <Fact>
    Public Sub InitPageAndUIEventFillTheControlValues()
        ' InitPage answers OprBrID 001 although the request leaves it empty. The OnBlur reply on
        ' OBnkID fills ColnEntVar through Reply.
        Assert.Equal("001", Cell(Reply(New OM_InstBrEnt().FnInitPage(Req("N", "U1", Tables("", "")), False)(1)), "TBLCONTROL", "OprBrID"))
        Dim ColnEntVar() As Collection = Nothing
        Reply(New OM_InstBrEnt().FnCallFrmUIEvent(Req("N", "U1", Tables("", "")), "OBnkID", "OnBlur", False)(1), ColnEntVar)
        Assert.Equal("TopLevel D", New WELNONO.WELNONOGEN.clsWELNONOGEN().FnRtnEntColValue(ColnEntVar, "evTASKNAME"))
    End Sub

    <Fact>
    Public Sub ListItemsOfAPurpose()
        Dim strPurpose As String = NewKey("P")
        Sql("INSERT INTO TT_tListItem (Purpose, ItemID, ItemDesc, SeqOrder) VALUES (@p0, 'MUM', 'Mumbai', 1)", strPurpose)
        ' A new purpose key keeps other tests' items out of the DataSet read here.
        Dim ds As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(New OM_InstBrEnt().FnRtnListItem(strPurpose, Req("N", "U1", Tables("", ""))))
        Assert.Equal("MUM", Cell(ds, "Table", "ItemID"))
    End Sub
End Class
