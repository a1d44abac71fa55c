Imports WELNONO.OM_BRS

''' <summary>
''' Bills for collection, keyed by branch and BCID; the user's branch is "001". A new entry
''' advances the OBCID sequence of that branch past its BCID, so new entries take the sequence's
''' next number (NewBCID) and other rows a fresh key.
''' </summary>
Public Class OM_BillColnEntryTests
    ''' <summary>
    ''' strAmt replaces InstrAmt and strPKID fills HDU_PK_ID, which the U fetch uses to pick a queue
    ''' row. The Narration's escaped &lt;DA&gt; is stored as plain "&lt;DA&gt;", as checked after
    ''' the first save.
    ''' </summary>
    Private Shared Function Ent(ByVal strBCID As String, Optional ByVal strAmt As String = "40000", Optional ByVal strPKID As String = "") As String
        Return "<BRS_tBCBookEnt><BrID>001</BrID><PrdID>OBC</PrdID><BCID>" & strBCID & "</BCID><AcctID>5001</AcctID><DraweeName>Acme Traders</DraweeName><DraweeBnk>SBI</DraweeBnk><DraweeBr>MAIN</DraweeBr><BnkAddr1>1 Bank St</BnkAddr1><BnkAddr2 /><BnkPinCode>600001</BnkPinCode><Tenure>30</Tenure><InstrNo>BC77</InstrNo><InstrDt>2026-12-14</InstrDt><InstrAmt>" & strAmt & "</InstrAmt><LRNo>LR9</LRNo><LRDt>2026-12-13</LRDt><TransOprName>Fast Freight</TransOprName><RealizedAmt /><CommissionAmt>25</CommissionAmt><DueDt>2027-01-13</DueDt><Condition>DA</Condition><Narration>Outward bill &lt;DA&gt;</Narration></BRS_tBCBookEnt>" &
            "<TBLCONTROLDEF><HDU_PK_ID>" & strPKID & "</HDU_PK_ID></TBLCONTROLDEF><TBLCONTROL><OprBrID>001</OprBrID></TBLCONTROL>"
    End Function

    Private Shared Function SetToDB(ByVal strTag As String, ByVal strUsr As String, ByVal strTables As String, ByVal strMnu As String) As String()
        ' This screen's FnSetToDB takes only the request, passed with the given user and menu.
        Return New OM_BillColnEntry().FnSetToDB(Req(strTag, strUsr, strTables, strMnu))
    End Function

    Private Shared Function Fetch(ByVal strTag As String, ByVal strTables As String, ByVal strMnu As String) As String()
        Return New OM_BillColnEntry().FnFetchFrmDB(Req(strTag, "U1", strTables, strMnu))
    End Function

    Private Shared Function ApprovalMenu() As String
        ' A fresh menu with ApprvReq Y, so saves under it wait for a checker and are queued in
        ' TT_tUnAuth.
        Dim strMnu As String = NewKey("M")
        Sql("INSERT INTO TT_tMnuApprv (MnuID, ApprvReq) VALUES (@p0, 'Y')", strMnu)
        Return strMnu
    End Function

    Private Shared Function Stored(ByVal strCol As String, ByVal strBCID As String) As String
        ' strCol is spliced into the SQL text, so callers can pass an expression such as
        ' CONCAT(...).
        Return Scalar("SELECT " & strCol & " FROM BRS_tBCBookEnt WHERE BrID = '001' AND BCID = @p0", strBCID)
    End Function

    ''' <summary>A BCID that no entry has: the next number of the OBCID sequence of branch 001.</summary>
    Private Shared Function NewBCID() As String
        Dim strNext As String = Scalar("SELECT NextVal FROM TT_tSequence WHERE Purpose = 'OBCID' AND BrID = '001'")
        ' The branch has no OBCID row until its first entry, so the first number is taken as 1.
        ' For example, with no row the answer is "1"; with NextVal 7 it is "7".
        Return If(strNext = "", "1", strNext)
    End Function

    Private Shared Function Queued(ByVal strMnu As String) As String
        ' The menu's queue entry, or "" once approval has removed it.
        Return Scalar("SELECT PKID FROM TT_tUnAuth WHERE MnuID = @p0", strMnu)
    End Function

    <Fact>
    Public Sub InitPageFillsTheBranch()
        ' BrID is blanked in the request so the reply's "001" can only come from the user's
        ' branch.
        Dim strTables As String = Ent("").Replace("<BrID>001</BrID>", "<BrID />")
        Assert.Equal("001", Cell(Reply(New OM_BillColnEntry().FnInitPage(Req("N", "U1", strTables))(1)), "BRS_tBCBookEnt", "BrID"))
    End Sub

    <Fact>
    Public Sub NewEntryTakesTheNextOBCIDOfTheUsersBranch()
        Dim strMnu As String = ApprovalMenu()
        ' Saving under the sequence's number moves the sequence past it, so NewBCID read again
        ' afterwards is the value the N fetch must now propose. For example, save under 7, then
        ' expect the sequence's new NextVal.
        SetToDB("NC", "MAKER", Ent(NewBCID()), strMnu)
        Assert.Equal(NewBCID(), Cell(Reply(Fetch("N", Ent(""), strMnu)(1)), "BRS_tBCBookEnt", "BCID"))
    End Sub

    <Fact>
    Public Sub NewEntryIsStoredAndQueuedThenApprovedByTheChecker()
        Dim strMnu As String = ApprovalMenu()
        Dim strBCID As String = NewBCID()
        ' A maker's save under an approval menu answers "-1" with P006 and stores the entry as
        ' AuthStat U.
        Dim arrRtn() As String = SetToDB("NC", "MAKER", Ent(strBCID), strMnu)
        Assert.Equal("-1", arrRtn(0))
        Assert.Contains("ID=""P006""", arrRtn(1))
        Assert.Equal("U", Stored("AuthStat", strBCID))
        ' Condition is a reserved word in MySQL, hence the backquotes.
        Assert.Equal("DA|Outward bill <DA>", Stored("CONCAT_WS('|', `Condition`, Narration)", strBCID))

        ' The request carries no BCID and no amount, only the queue PKID, so the BCID in the reply
        ' must come from the queued entry.
        Dim ds As DataSet = Reply(Fetch("U", Ent("", "", Queued(strMnu)), strMnu)(1))
        Assert.Equal(strBCID, Cell(ds, "BRS_tBCBookEnt", "BCID"))

        ' The checker's approval answers P003, sets AuthStat A, records the checker and removes
        ' the queue entry.
        arrRtn = SetToDB("A", "CHECKER", Ent(strBCID), strMnu)
        Assert.Contains("ID=""P003""", arrRtn(1))
        Assert.Equal("A", Stored("AuthStat", strBCID))
        Assert.Equal("CHECKER", Stored("LstApprvdBy", strBCID))
        Assert.Equal("", Queued(strMnu))
    End Sub

    <Fact>
    Public Sub RejectMarksTheEntryRejected()
        Dim strMnu As String = ApprovalMenu()
        Dim strBCID As String = NewBCID()
        SetToDB("NC", "MAKER", Ent(strBCID), strMnu)
        ' Rejection answers P004 and sets AuthStat R. Unlike approval, it keeps the queue entry,
        ' marked R.
        Assert.Contains("ID=""P004""", SetToDB("R", "CHECKER", Ent(strBCID), strMnu)(1))
        Assert.Equal("R", Stored("AuthStat", strBCID))
        Assert.Equal("R", Scalar("SELECT Status FROM TT_tUnAuth WHERE MnuID = @p0", strMnu))
    End Sub

    <Fact>
    Public Sub ViewShowsTheStoredEntryOrNoData()
        Dim strMnu As String = ApprovalMenu()
        Dim strBCID As String = NewBCID()
        SetToDB("NC", "MAKER", Ent(strBCID, "12000"), strMnu)
        Dim arrRtn() As String = Fetch("V", Ent(strBCID, ""), strMnu)
        Assert.Equal("-1", arrRtn(0))
        ' V answers the stored amount with two decimals, 12000.00; the M fetch below answers the
        ' same entry as 12000.
        Assert.Equal("12000.00", Cell(Reply(arrRtn(1)), "BRS_tBCBookEnt", "InstrAmt"))

        ' A BCID with no entry is answered "0" with P019.
        arrRtn = Fetch("V", Ent(NewKey("C")), strMnu)
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""P019""", arrRtn(1))
    End Sub

    <Fact>
    Public Sub ModifyFetchShowsThePendingEntryButNotAnApprovedOrMissingOne()
        Dim strMnu As String = ApprovalMenu()
        Dim strBCID As String = NewBCID()
        SetToDB("NC", "MAKER", Ent(strBCID, "12000"), strMnu)
        Dim arrRtn() As String = Fetch("M", Ent(strBCID, ""), strMnu)
        Assert.Equal("-1", arrRtn(0))
        Assert.Equal("12000", Cell(Reply(arrRtn(1)), "BRS_tBCBookEnt", "InstrAmt"))

        SetToDB("A", "CHECKER", Ent(strBCID, "12000"), strMnu)
        ' Once the entry is approved, the M fetch refuses it with V194.
        Assert.Contains("ID=""V194""", Fetch("M", Ent(strBCID, ""), strMnu)(1))

        arrRtn = Fetch("M", Ent(NewKey("C"), ""), strMnu)
        ' An unknown BCID answers code "1" with V002, and the message's {0} placeholder is filled
        ' in.
        Assert.Equal("1", arrRtn(0))
        Assert.Contains("ID=""V002""", arrRtn(1))
        Assert.DoesNotContain("{0}", arrRtn(1))
    End Sub

    <Fact>
    Public Sub ModifyWritesTheEntryAndReplacesItsQueuedCopy()
        Dim strMnu As String = ApprovalMenu()
        Dim strBCID As String = NewBCID()
        SetToDB("NC", "MAKER", Ent(strBCID, "12000"), strMnu)
        ' MC writes the new amount and the maker at once.
        Dim arrRtn() As String = SetToDB("MC", "MAKER", Ent(strBCID, "15000"), strMnu)
        Assert.Contains("ID=""P001""", arrRtn(1))
        Assert.Equal("15000.00", Stored("InstrAmt", strBCID))
        Assert.Equal("MAKER", Stored("LstModBy", strBCID))
        ' The menu still has one queue entry, now carrying 15000, so the queued copy is replaced
        ' rather than a second one added.
        Assert.Equal("1", Scalar("SELECT COUNT(*) FROM TT_tUnAuth WHERE MnuID = @p0", strMnu))
        Assert.Contains("15000", Scalar("SELECT ScrXML FROM TT_tUnAuth WHERE MnuID = @p0", strMnu))
        ' The approval request carries 12000, yet 15000.00 stays stored, so approval does not
        ' write the request's values.
        Assert.Contains("ID=""P003""", SetToDB("A", "CHECKER", Ent(strBCID, "12000"), strMnu)(1))
        Assert.Equal("15000.00|A", Stored("CONCAT(InstrAmt, '|', AuthStat)", strBCID))
    End Sub

    <Fact>
    Public Sub ModifyWithoutApprovalWritesNothingAndReleasesItsTransaction()
        ' This menu has no TT_tMnuApprv row at all, and the entry is inserted directly as AuthStat
        ' U.
        Dim strMnu As String = NewKey("M")
        Dim strBCID As String = NewKey("C")
        Sql("INSERT INTO BRS_tBCBookEnt (BrID, BCID, InstrAmt, AuthStat) VALUES ('001', @p0, 12000, 'U')", strBCID)
        Assert.Equal("0", SetToDB("MC", "MAKER", Ent(strBCID, "15000"), strMnu)(0))
        Assert.Equal("12000.00", Stored("InstrAmt", strBCID))
        ' The refused change read the menu's setting in a serializable transaction; setting it now
        ' must not wait for that transaction's lock.
        Sql("SET SESSION innodb_lock_wait_timeout = 2; INSERT INTO TT_tMnuApprv (MnuID, ApprvReq) VALUES (@p0, 'Y')", strMnu)
        Assert.Equal("Y", Scalar("SELECT ApprvReq FROM TT_tMnuApprv WHERE MnuID = @p0", strMnu))
    End Sub

    <Fact>
    Public Sub SecondEntryUnderATakenBCIDIsNotStored()
        Dim strMnu As String = ApprovalMenu()
        Dim strBCID As String = NewBCID()
        SetToDB("NC", "MAKER", Ent(strBCID, "12000"), strMnu)
        ' A second NC under a BCID that is already stored answers "0" with V003. The first amount
        ' and the single queue entry are kept.
        Dim arrRtn() As String = SetToDB("NC", "MAKER", Ent(strBCID, "99000"), strMnu)
        Assert.DoesNotContain("ID=""P006""", arrRtn(1))
        Assert.Equal("12000.00", Stored("InstrAmt", strBCID))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""V003""", arrRtn(1))
        Assert.Equal("1", Scalar("SELECT COUNT(*) FROM TT_tUnAuth WHERE MnuID = @p0", strMnu))
    End Sub

    <Fact>
    Public Sub OtherCallsWriteNothingAndAnswerTheRequest()
        Dim strBCID As String = NewKey("C")
        ' The BCID OnBlur event answers "-1" and echoes the request's BCID back.
        Dim arrRtn() As String = New OM_BillColnEntry().FnCallFrmUIEvent(Req("N", "U1", Ent(strBCID)), "BCID", "OnBlur")
        Assert.Equal("-1", arrRtn(0))
        Assert.Equal(strBCID, Cell(Reply(arrRtn(1)), "BRS_tBCBookEnt", "BCID"))
        ' Delete answers an array whose first element is Nothing.
        Assert.Null(New OM_BillColnEntry().FnDeleteFrmDB(Req("D", "U1", Ent(strBCID)), True)(0))
    End Sub

    <Fact>
    Public Sub ListItemAnswersTheList()
        Dim strPurpose As String = NewKey("L")
        ' The insert has no column list, so it relies on the table's column order Purpose, ItemID,
        ' ItemDesc, SeqOrder.
        Sql("INSERT INTO TT_tListItem VALUES (@p0, 'DA', 'Documents against acceptance', 1)", strPurpose)
        Dim ds As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(New OM_BillColnEntry().FnRtnListItem(strPurpose, Req("N", "U1", Ent(""))))
        Assert.Equal("Documents against acceptance", Cell(ds, "Table", "ItemDesc"))
    End Sub
End Class
