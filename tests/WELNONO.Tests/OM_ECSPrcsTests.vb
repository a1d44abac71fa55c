Imports WELNONO.BRS_OM

''' <summary>
''' Tests of the ECS processing screen against the database. Each test makes its own branch through
''' Records, so rows that other tests leave behind cannot change its counts.
''' </summary>
Public Class OM_ECSPrcsTests
    ''' <summary>
    ''' Builds the screen's three request tables. The purpose defaults to ECSDR, the only purpose
    ''' Records inserts under, so any other purpose leaves the branch with nothing to find.
    ''' </summary>
    Private Shared Function Tables(ByVal strBrID As String, ByVal strValueDate As String, Optional ByVal strPurpose As String = "ECSDR") As String
        Return "<BRS_tBillsReceivDet><BrID>" & strBrID & "</BrID><CBOPurpose>" & strPurpose & "</CBOPurpose><TotAmt /><TotRecords /></BRS_tBillsReceivDet><TBLCONTROL><ValueDate>" & strValueDate & "</ValueDate><DataGrid1 /></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>0</HDU_PK_ID></TBLCONTROLDEF>"
    End Function

    ''' <summary>A fresh branch with ECS records (value date, amount, status) under purpose ECSDR.</summary>
    Private Shared Function Records(ByVal ParamArray arrRec()() As String) As String
        ' NewKey gives a fresh branch ID on each call, so Pending and the fetched totals see only
        ' the rows inserted here.
        Dim strBrID As String = NewKey("B")
        ' Each record is value date, amount and status, in that order, bound to @p1, @p2 and @p3.
        ' Product, account and name are the same on every row.
        For Each arrOne() As String In arrRec
            Sql("INSERT INTO BRS_tECSRcds (BrID, Purpose, ValueDate, PrdID, AcctID, AcctName, Amount, Status) VALUES (@p0, 'ECSDR', @p1, 'LON', 'L1', 'Ravi', @p2, @p3)", strBrID, arrOne(0), arrOne(1), arrOne(2))
        Next
        Return strBrID
    End Function

    ''' <summary>
    ''' Counts rows still in status N. An unconfirmed save leaves these rows alone, and a confirmed
    ''' save moves them to Y.
    ''' </summary>
    Private Shared Function Pending(ByVal strBrID As String) As String
        Return Scalar("SELECT COUNT(*) FROM BRS_tECSRcds WHERE BrID = @p0 AND Status = 'N'", strBrID)
    End Function

    <Fact>
    Public Sub InitPageTakesTheUsersBranchAndBusinessDate()
        Dim ds As DataSet = Reply(New OM_ECSPrcs().FnInitPage(Req("N", "U1", Tables("", "")), False)(1))
        Assert.Equal("001", Cell(ds, "BRS_tBillsReceivDet", "BrID"))
        Assert.Equal("2026-12-15", Cell(ds, "TBLCONTROL", "ValueDate"))
    End Sub

    <Fact>
    Public Sub FetchListsThePendingRecordsWithTheirTotals()
        ' Only the first two records match both the requested value date and status N, so the
        ' fetch totals 1500 + 1000 = 2500.00 over 2 rows. The processed row and the row of the
        ' following day are left out of the totals and the grid.
        Dim strBrID As String = Records({"2026-12-15", "1500", "N"}, {"2026-12-15", "1000", "N"}, {"2026-12-15", "700", "Y"}, {"2026-12-16", "300", "N"})
        Dim arrRtn() As String = New OM_ECSPrcs().FnFetchFrmDB(Req("M", "U1", Tables(strBrID, "2026-12-15")), False)
        Assert.Equal("-1", arrRtn(0))
        Dim ds As DataSet = Reply(arrRtn(1))
        Assert.Equal("2500.00", Cell(ds, "BRS_tBillsReceivDet", "TotAmt"))
        Assert.Equal("2", Cell(ds, "BRS_tBillsReceivDet", "TotRecords"))
        Assert.Equal(2, New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(Cell(ds, "TBLCONTROL", "DataGrid1")).Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub FetchWithoutPendingRecordsIsReported()
        Dim strBrID As String = Records({"2026-12-15", "1500", "N"})
        ' The branch has a pending ECSDR record, but the request asks for purpose ECSCR. The fetch
        ' therefore finds nothing and answers code 0 with message V017.
        Dim arrRtn() As String = New OM_ECSPrcs().FnFetchFrmDB(Req("M", "U1", Tables(strBrID, "2026-12-15", "ECSCR")), False)
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""V017""", arrRtn(1))
    End Sub

    <Fact>
    Public Sub SaveAsksForConfirmationBeforeWriting()
        Dim strBrID As String = Records({"2026-12-15", "1500", "N"})
        ' With the last argument False, the save only returns the yes/no prompt P002 and writes
        ' nothing, so Pending still counts the record.
        Dim arrRtn() As String = New OM_ECSPrcs().FnSetToDB(Req("MC", "U1", Tables(strBrID, "2026-12-15")), False)
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""P002""", arrRtn(1))
        Assert.Contains("<BTNTYPE>yesno</BTNTYPE>", arrRtn(1))
        Assert.Equal("1", Pending(strBrID))
    End Sub

    <Fact>
    Public Sub ConfirmedSaveMarksTheRecordsProcessed()
        ' Once confirmed, the save marks only the two pending rows of the requested value date as
        ' processed by U7. The row of the other date stays pending.
        Dim strBrID As String = Records({"2026-12-15", "1500", "N"}, {"2026-12-15", "1000", "N"}, {"2026-12-16", "300", "N"})
        Dim arrRtn() As String = New OM_ECSPrcs().FnSetToDB(Req("MC", "U7", Tables(strBrID, "2026-12-15")), True)
        Assert.Equal("-1", arrRtn(0))
        Assert.Contains("ID=""P020""", arrRtn(1))
        Assert.Equal("1", Pending(strBrID))
        Assert.Equal("2", Scalar("SELECT COUNT(*) FROM BRS_tECSRcds WHERE BrID = @p0 AND Status = 'Y' AND PrcsdBy = 'U7'", strBrID))
    End Sub

    <Fact>
    Public Sub ValueDateThatIsNotADateStopsTheSave()
        Dim strBrID As String = Records({"2026-12-15", "1500", "N"})
        ' A value date in day/month/year form is refused before any update, so the record stays
        ' pending.
        Dim arrRtn() As String = New OM_ECSPrcs().FnSetToDB(Req("MC", "U1", Tables(strBrID, "15/12/2026")), True)
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("Value Date is not valid.", arrRtn(1))
        Assert.Equal("1", Pending(strBrID))
    End Sub

    <Fact>
    Public Sub ConfirmedSaveWithNothingPendingFailsWithP037()
        ' The only record is already processed, so a confirmed save has nothing to update and
        ' answers P037.
        Dim strBrID As String = Records({"2026-12-15", "1500", "Y"})
        Dim arrRtn() As String = New OM_ECSPrcs().FnSetToDB(Req("MC", "U1", Tables(strBrID, "2026-12-15")), True)
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""P037""", arrRtn(1))
    End Sub

    <Fact>
    Public Sub ListItemsOfAPurpose()
        Dim strPurpose As String = NewKey("P")
        ' A fresh purpose key keeps the returned list to this one item.
        Sql("INSERT INTO TT_tListItem (Purpose, ItemID, ItemDesc, SeqOrder) VALUES (@p0, 'ECSDR', 'ECS debit', 1)", strPurpose)
        Dim ds As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(New OM_ECSPrcs().FnRtnListItem(strPurpose, ""))
        Assert.Equal("ECS debit", Cell(ds, "Table", "ItemDesc"))
    End Sub
End Class
