Imports WELNONO.BRS_OM

''' <summary>
''' The bills payable status screen: the items of a BRS account are chosen, their status is saved
''' at once or after a checker's approval, rejected, viewed and kept in the history.
''' </summary>
Public Class OM_BillsPayStatTests
    ''' <summary>
    ''' This is the shared converter GridOf uses to parse the grid XML carried in replies.
    ''' </summary>
    Private Shared ReadOnly objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip

    ''' <summary>The keys of one item of 700 dated 2026-12-05, paid to a savings account.</summary>
    Private Class Item
        ''' <summary>
        ''' Acct is the BRS account the screen filters on, and SBAcct is the savings account the
        ''' item is linked to. Every key comes from NewKey.
        ''' </summary>
        Public Br, BRDID, Prd, Acct, SBAcct, InstrNo As String
    End Class

    Private Shared Function NewItem() As Item
        Dim i As New Item With {.Br = NewKey("B"), .BRDID = NewKey("D"), .Prd = NewKey("P"), .Acct = NewKey("A"), .SBAcct = NewKey("C"), .InstrNo = NewKey("N")}
        ' Each item is worth 700 and dated 2026-12-05, which is inside the 2026-12-01 to
        ' 2026-12-15 window of Tables.
        Sql("INSERT INTO BRS_tBillsPayableDet (BrID, BRDID, BRSPrdID, BRSAcctId, InstrNo, InstrAmt, InstrDt, IssuedBnk, IssuedBr) VALUES (@p0, @p1, @p2, @p3, @p4, 700, '2026-12-05', 'SBI', 'MAIN')", i.Br, i.BRDID, i.Prd, i.Acct, i.InstrNo)
        ' The link row leaves AcctRealzAmt unset, so Stat shows it empty until a status is saved.
        Sql("INSERT INTO BRS_tInstrAcctLink (BRID_BRS_tInstrAcctLink, BRDID_BRS_tInstrAcctLink, OprtnID, AcctID) VALUES (@p0, @p1, 'SB', @p2)", i.Br, i.BRDID, i.SBAcct)
        Return i
    End Function

    ''' <summary>The grid of the item with its status and its account (hdnaccdet), as the screen's choice builds it.</summary>
    Private Shared Function Grid(ByVal i As Item, Optional ByVal strStat As String = "Paid") As String
        ' The account detail is a separate XML document. It is escaped into the hdnaccdet
        ' attribute, so it rides as text inside the grid row.
        Dim strAcc As String = "<NewDataSet><ITEMDET BRDID_BRS_tInstrAcctLink=""" & i.BRDID & """ BRID_BRS_tInstrAcctLink=""" & i.Br & """ OprtnId=""SB"" AcctID=""" & i.SBAcct & """ AcctRealzAmt=""700"" /></NewDataSet>"
        ' The status date 2026-12-15 equals the window's ToDate. Once saved, it is what Stat
        ' reports.
        Return "<NewDataSet><ITEMDET BrID=""" & i.Br & """ BRDID=""" & i.BRDID & """ InstrNo=""" & i.InstrNo & """ InstrDt=""2026-12-05"" InstrAmt=""700.00"" IssuedBnk=""SBI"" IssuedBr=""MAIN"" InstrStat=""" & strStat & """ InstrStatDt=""2026-12-15"" hdnaccdet=""" & Security.SecurityElement.Escape(strAcc) & """ /></NewDataSet>"
    End Function

    Private Shared Function Tables(ByVal i As Item, Optional ByVal strGrid As String = "", Optional ByVal strMulti As String = "", Optional ByVal strPKID As String = "") As String
        ' The grid and multiselect XML are escaped so they sit as text in their elements. strPKID
        ' fills HDU_PK_ID, which the history fetch reads.
        Return "<BRS_tBillsPayableDet><BrID>" & i.Br & "</BrID><BRSPrdId>" & i.Prd & "</BRSPrdId><BRSAcctID>" & i.Acct & "</BRSAcctID></BRS_tBillsPayableDet><TBLCONTROLDEF><HDU_PK_ID>" & strPKID & "</HDU_PK_ID></TBLCONTROLDEF>" &
            "<TBLCONTROL><OprBrID /><FromDate>2026-12-01</FromDate><ToDate>2026-12-15</ToDate><GrdPayDet_GrdXml>" & Security.SecurityElement.Escape(strGrid) & "</GrdPayDet_GrdXml><GrdAccDet_GrdXml /><Multiselect>" & Security.SecurityElement.Escape(strMulti) & "</Multiselect></TBLCONTROL>"
    End Function

    ''' <summary>
    ''' The default menu BILLPAYSTAT has no approval row in these tests, so a save on it takes
    ''' effect at once.
    ''' </summary>
    Private Shared Function SetToDB(ByVal strTag As String, ByVal strUsr As String, ByVal strTables As String, Optional ByVal strMnu As String = "BILLPAYSTAT") As String()
        Return New OM_BillsPayStat().FnSetToDB(Req(strTag, strUsr, strTables, strMnu), False)
    End Function

    Private Shared Function GridOf(ByVal strReply As String) As DataTable
        Return objTDll.FnXMLToDS(Cell(Reply(strReply), "TBLCONTROL", "GrdPayDet_GrdXml")).Tables(0)
    End Function

    ''' <summary>The item's status as stored: status, date, approval, approver and the account's amount.</summary>
    Private Shared Function Stat(ByVal i As Item) As String
        ' Each column passes through IFNULL before CONCAT_WS, so NULLs become empty strings and
        ' the separators stay. An untouched item gives "||||", and an item saved without approval
        ' gives "Paid|2026-12-15|Y|Auto|700.00".
        Return Scalar("SELECT CONCAT_WS('|', IFNULL(d.InstrStat, ''), IFNULL(d.InstrStatDt, ''), IFNULL(d.ColltApprove, ''), IFNULL(d.ColltLstApprvdBy, ''), IFNULL(l.AcctRealzAmt, '')) FROM BRS_tBillsPayableDet d JOIN BRS_tInstrAcctLink l ON l.BRID_BRS_tInstrAcctLink = d.BrID AND l.BRDID_BRS_tInstrAcctLink = d.BRDID WHERE d.BrID = @p0 AND d.BRDID = @p1", i.Br, i.BRDID)
    End Function

    ''' <summary>
    ''' This is the Stat value for an item whose status, approval and amount have not been written.
    ''' </summary>
    Private Const strUnchanged As String = "||||"

    Private Shared Function ApprovalMenu() As String
        Dim strMnu As String = NewKey("M")
        ' Marking the fresh menu with ApprvReq 'Y' sends saves through the approval queue instead
        ' of straight to the item.
        Sql("INSERT INTO TT_tMnuApprv (MnuID, ApprvReq) VALUES (@p0, 'Y')", strMnu)
        Return strMnu
    End Function

    <Fact>
    Public Sub InitPageFillsTheBranch()
        ' Only the branch matters here, so an Item with an empty Br and no other keys is enough.
        Dim ds As DataSet = Reply(New OM_BillsPayStat().FnInitPage(Req("N", "U1", Tables(New Item With {.Br = ""})), False)(1))
        Assert.Equal("001", Cell(ds, "BRS_tBillsPayableDet", "BrID"))
        Assert.Equal("001", Cell(ds, "TBLCONTROL", "OprBrID"))
    End Sub

    <Fact>
    Public Sub ChoosingItemsBuildsTheGridWithTheirAccounts()
        Dim i As Item = NewItem()
        ' The multiselect lists the chosen BRDIDs, and the OnChange event builds the grid rows
        ' from the stored item and its link.
        Dim arrRtn() As String = New OM_BillsPayStat().FnCallFrmUIEvent(Req("M", "MAKER", Tables(i, strMulti:="<NewDataSet><ITEMDET><Brdid>" & i.BRDID & "</Brdid></ITEMDET></NewDataSet>")), "Multiselect", "OnChange", False)
        Dim drRow As DataRow = GridOf(arrRtn(1)).Rows(0)
        Assert.Equal(i.InstrNo & "|SBI", CStr(drRow("InstrNo") & "|" & drRow("IssuedBnk")))
        Assert.Contains(i.SBAcct, CStr(drRow("hdnaccdet")))
    End Sub

    <Fact>
    Public Sub StatusWithoutApprovalIsSavedWithItsHistory()
        Dim i As Item = NewItem()
        Dim arrRtn() As String = SetToDB("MC", "MAKER", Tables(i, Grid(i)))
        Assert.Equal("-1", arrRtn(0))
        Assert.Contains("ID=""P001""", arrRtn(1))
        ' Without approval the status is written at once with the approver "Auto", and the amount
        ' 700 moves to the link row.
        Assert.Equal("Paid|2026-12-15|Y|Auto|700.00", Stat(i))
        ' The history row keeps the item as it was before the save, so its InstrStat is NULL.
        Assert.Equal("1", Scalar("SELECT COUNT(*) FROM BRS_tBillsPayableDet_H WHERE BrID = @p0 AND InstrStat IS NULL", i.Br))
    End Sub

    <Fact>
    Public Sub StatusUnderApprovalWaitsUntilTheCheckerApproves()
        Dim i As Item = NewItem()
        Dim strMnu As String = ApprovalMenu()
        ' On an approval menu the save is answered with P001 but only queued, so the item stays
        ' unchanged.
        Assert.Contains("ID=""P001""", SetToDB("MC", "MAKER", Tables(i, Grid(i)), strMnu)(1))
        Assert.Equal(strUnchanged, Stat(i))
        ' The maker cannot approve their own entry: the answer is P007 and nothing is written.
        Assert.Contains("ID=""P007""", SetToDB("A", "MAKER", Tables(i, Grid(i)), strMnu)(1))
        Assert.Equal(strUnchanged, Stat(i))

        Dim arrRtn() As String = SetToDB("A", "CHECKER", Tables(i, Grid(i)), strMnu)
        Assert.Contains("ID=""P003""", arrRtn(1))
        Assert.Equal("Paid|2026-12-15|Y|CHECKER|700.00", Stat(i))
        ' After approval, no queued row is found for the menu.
        Assert.Equal("", Scalar("SELECT PKID FROM TT_tUnAuth WHERE MnuID = @p0", strMnu))
    End Sub

    <Fact>
    Public Sub ApprovalOfAnItemThatIsNotQueuedApprovesNone()
        Dim i1 As Item = NewItem(), i2 As Item = NewItem()
        Dim strMnu As String = ApprovalMenu()
        SetToDB("MC", "MAKER", Tables(i2, Grid(i2)), strMnu)
        ' The two grids are spliced into one NewDataSet holding both rows. Only i2 was queued.
        Dim arrRtn() As String = SetToDB("A", "CHECKER", Tables(i1, Grid(i1).Replace("</NewDataSet>", "") & Grid(i2).Replace("<NewDataSet>", "")), strMnu)
        ' Approval is all-or-nothing: one unqueued row makes the whole request fail, so the queued
        ' i2 is not written either.
        Assert.Equal("0", arrRtn(0))
        Assert.DoesNotContain("ID=""P003""", arrRtn(1))
        Assert.Equal(strUnchanged, Stat(i1))
        Assert.Equal(strUnchanged, Stat(i2))
    End Sub

    <Fact>
    Public Sub RejectedStatusLeavesTheItemAsItWas()
        Dim i As Item = NewItem()
        Dim strMnu As String = ApprovalMenu()
        SetToDB("MC", "MAKER", Tables(i, Grid(i)), strMnu)
        Assert.Contains("ID=""P004""", SetToDB("R", "CHECKER", Tables(i, Grid(i)), strMnu)(1))
        Assert.Equal(strUnchanged, Stat(i))
        ' Rejection leaves the item untouched and marks the queued row with status R.
        Assert.Equal("R", Scalar("SELECT Status FROM TT_tUnAuth WHERE MnuID = @p0", strMnu))
    End Sub

    <Fact>
    Public Sub PendingFetchShowsTheQueuedItem()
        Dim i As Item = NewItem()
        Dim strMnu As String = ApprovalMenu()
        SetToDB("MC", "MAKER", Tables(i, Grid(i)), strMnu)
        Dim strPKID As String = Scalar("SELECT PKID FROM TT_tUnAuth WHERE MnuID = @p0", strMnu)
        ' Tag "U" with the queued PKID in Multiselect reads the pending entry, so the grid shows
        ' "Paid" although the item table is still unchanged.
        Dim arrRtn() As String = New OM_BillsPayStat().FnFetchFrmDB(Req("U", "CHECKER", Tables(i, strMulti:="<NewDataSet><ITEMDET><PK_ID>" & strPKID & "</PK_ID></ITEMDET></NewDataSet>"), strMnu), False)
        Assert.Equal("Paid", CStr(GridOf(arrRtn(1)).Rows(0)("InstrStat")))
    End Sub

    <Fact>
    Public Sub ViewListsTheItemsOfThePeriodAndHistoryTheEarlierStatus()
        Dim i As Item = NewItem()
        SetToDB("MC", "MAKER", Tables(i, Grid(i)))
        Dim drRow As DataRow = GridOf(New OM_BillsPayStat().FnFetchFrmDB(Req("V", "U1", Tables(i)), False)(1)).Rows(0)
        Assert.Equal("Paid", CStr(drRow("InstrStat")))
        Assert.Contains(i.SBAcct, CStr(drRow("hdnaccdet")))

        Dim strPKID As String = Scalar("SELECT PKID FROM BRS_tBillsPayableDet_H WHERE BrID = @p0", i.Br)
        ' Tag "H" with a history PKID in HDU_PK_ID returns the pre-save snapshot, whose status is
        ' empty.
        drRow = GridOf(New OM_BillsPayStat().FnFetchFrmDB(Req("H", "U1", Tables(i, strPKID:=strPKID)), False)(1)).Rows(0)
        Assert.Equal(i.InstrNo & "|", CStr(drRow("InstrNo") & "|" & drRow("InstrStat")))
    End Sub

    <Fact>
    Public Sub ViewNeedsTheAccount()
        Dim i As Item = NewItem()
        i.Acct = ""
        Dim arrRtn() As String = New OM_BillsPayStat().FnFetchFrmDB(Req("V", "U1", Tables(i)), False)
        ' A missing account is refused with outcome "1" and message V005, unlike the entry
        ' screen's "0".
        Assert.Equal("1", arrRtn(0))
        Assert.Contains("ID=""V005""", arrRtn(1))
    End Sub
End Class
