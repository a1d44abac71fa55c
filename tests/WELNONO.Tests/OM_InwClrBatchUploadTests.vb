Imports WELNONO.OM_BRS

Public Class OM_InwClrBatchUploadTests
    ''' <summary>
    ''' BrID is left empty and FileName is set, so each test can tell which fields an action fills
    ''' and which it hands back unchanged.
    ''' </summary>
    Private Const Tables As String = "<TBLCONTROL><BrID /><FileName>inw.txt</FileName></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>0</HDU_PK_ID></TBLCONTROLDEF>"

    <Fact>
    Public Sub InitPageTakesTheBranch()
        Dim ds As DataSet = Reply(New OM_InwClrBatchUpload().FnInitPage(Req("N", "U1", Tables))(1))
        Assert.Equal("001", Cell(ds, "TBLCONTROL", "BrID"))
    End Sub

    <Fact>
    Public Sub OtherActionsAnswerTheRequestBack()
        Dim strReq As String = Req("N", "U1", Tables)
        ' The fetch, set, delete and click handlers each answer status -1 and return the request's
        ' tables as sent. The file name comes back and BrID stays empty, whereas InitPage fills
        ' BrID with 001.
        Dim arrRtns()() As String = {New OM_InwClrBatchUpload().FnFetchFrmDB(strReq), New OM_InwClrBatchUpload().FnSetToDB(strReq, False),
            New OM_InwClrBatchUpload().FnDeleteFrmDB(strReq), New OM_InwClrBatchUpload().FnCallFrmUIEvent(strReq, "BTNUpload", "Click")}
        For Each arrRtn() As String In arrRtns
            Assert.Equal("-1", arrRtn(0))
            Assert.Equal("inw.txt", Cell(Reply(arrRtn(1)), "TBLCONTROL", "FileName"))
            Assert.Equal("", Cell(Reply(arrRtn(1)), "TBLCONTROL", "BrID"))
        Next
    End Sub

    <Fact>
    Public Sub ListItemsOfAPurpose()
        Dim strPurpose As String = NewKey("P")
        Sql("INSERT INTO TT_tListItem (Purpose, ItemID, ItemDesc, SeqOrder) VALUES (@p0, 'F1', 'Format one', 1)", strPurpose)
        ' A new purpose key keeps other tests' items out of the DataSet read here.
        Dim ds As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(New OM_InwClrBatchUpload().FnRtnListItem(strPurpose, Req("N", "U1", Tables)))
        Assert.Equal("F1", Cell(ds, "Table", "ItemID"))
    End Sub
End Class
