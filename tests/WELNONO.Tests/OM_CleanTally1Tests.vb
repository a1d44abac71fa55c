Imports WELNONO.BRS.OM

''' <summary>
''' xUnit makes a new instance for each test, so each test has its own strDate from NewKey. That
''' value serves as the IssueDate of the rows the test inserts, and its batches and tallies are not
''' mixed with those of other tests.
''' </summary>
Public Class OM_CleanTally1Tests
    Private ReadOnly strDate As String = NewKey("D")

    ''' <summary>A request of the screen, which also needs evLogTime, for the issue date strDate.</summary>
    Private Function TallyReq(ByVal strTag As String, Optional ByVal strTables As String = Nothing) As String
        ' Passing no tables uses the default screen for strDate. The Replace adds evLogTime just
        ' before evLogDt in the request, since this screen reads it.
        Return Req(strTag, "U1", If(strTables, "<TBLCONTROL><DataGrid1 /><OprBrID /></TBLCONTROL><BRS_tOWClrEntrydtl><IssueDate>" & strDate & "</IssueDate><DataGrid1 /></BRS_tOWClrEntrydtl><TBLCONTROLDEF><HDU_PK_ID>0</HDU_PK_ID></TBLCONTROLDEF>")).Replace(" evLogDt=", " evLogTime=""10:00"" evLogDt=")
    End Function

    <Fact>
    Public Sub ViewButtonListsTheBatchesAndViewFetchTalliesThem()
        ' B1 gets two instruments of 100 and 50 and B2 gets one of 70, so the tally should show B1
        ' with 2 and 150.00 and B2 with 1 and 70.00.
        Sql("INSERT INTO BRS_tOWClrEntrydtl (BrID, BatchID, InstrNo, IssueDate, TxnAmount) VALUES ('001', 'B1', CONCAT(@p0, 1), @p0, 100), ('001', 'B1', CONCAT(@p0, 2), @p0, 50), ('001', 'B2', CONCAT(@p0, 3), @p0, 70)", strDate)
        Dim objScreen As New OM_CleanTally1
        Dim arrRtn() As String = objScreen.FnCallFrmUIEvent(TallyReq("V"), "BTNView", "OnClick")
        Assert.Equal("-1", arrRtn(0))
        Assert.Contains("BatchID=""B2""", Cell(Reply(arrRtn(1)), "TBLCONTROL", "DataGrid1"))

        ' The V fetch returns the per-batch tally as ITEMDET rows inside the detail grid, each
        ' with a count and a total.
        Dim strGrid As String = Cell(Reply(objScreen.FnFetchFrmDB(TallyReq("V"))(1)), "BRS_tOWClrEntrydtl", "DataGrid1")
        Assert.Contains("<ITEMDET BatchID=""B1"" InstrCount=""2"" BatchTotal=""150.00"" />", strGrid)
        Assert.Contains("<ITEMDET BatchID=""B2"" InstrCount=""1"" BatchTotal=""70.00"" />", strGrid)
    End Sub

    <Fact>
    Public Sub DateWithoutBatchesAnswersV017()
        Dim objScreen As New OM_CleanTally1
        ' With no rows for strDate the button answers "0" and the fetch answers "1", both with
        ' V017.
        Dim arrRtn() As String = objScreen.FnCallFrmUIEvent(TallyReq("V"), "BTNView", "OnClick")
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""V017""", arrRtn(1))
        arrRtn = objScreen.FnFetchFrmDB(TallyReq("V"))
        Assert.Equal("1", arrRtn(0))
        Assert.Contains("ID=""V017""", arrRtn(1))
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheBRSAccount()
        Dim strAcct As String = NewKey("A")
        Sql("INSERT INTO BRS_tInstEnt (BrID, PrdID, AcctID, AcctName, SendToEdit) VALUES ('001', 'SAV', @p0, 'Nostro', 'N')", strAcct)
        Dim strTables As String = "<BRS_tInstEnt><BrID>001</BrID><PrdID>SAV</PrdID><AcctID>" & strAcct & "</AcctID></BRS_tInstEnt><TBLCONTROL><OprBrID /></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>0</HDU_PK_ID></TBLCONTROLDEF>"
        ' Delete removes the account row keyed by BrID, PrdID and AcctID and answers P002.
        Assert.Contains("ID=""P002""", New OM_CleanTally1().FnDeleteFrmDB(TallyReq("D", strTables))(1))
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM BRS_tInstEnt WHERE AcctID = @p0", strAcct))
    End Sub

    <Fact>
    Public Sub InitPageListAndGeneratedId()
        Assert.Equal("2026-12-15", Cell(Reply(New OM_CleanTally1().FnInitPage(TallyReq("N"))(1)), "BRS_tOWClrEntrydtl", "IssueDate"))
        Dim strPurpose As String = NewKey("L")
        Sql("INSERT INTO TT_tListItem (Purpose, ItemID, ItemDesc, SeqOrder) VALUES (@p0, 'B', 'Batch', 1)", strPurpose)
        Assert.Contains("<ItemDesc>Batch</ItemDesc>", New OM_CleanTally1().FnRtnListItem(strPurpose, TallyReq("N")))
        Assert.Equal("12", OM_BRSAcctCreationTests.GenAcctID(New OM_CleanTally1(), 12))
        ' FnSetToDB with tag NC and an empty second argument answers Nothing rather than an array.
        Assert.Null(New OM_CleanTally1().FnSetToDB(TallyReq("NC"), ""))
    End Sub
End Class
