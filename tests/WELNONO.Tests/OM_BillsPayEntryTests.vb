Imports WELNONO.BRS_OM

''' <summary>
''' Each test builds its own rows under a branch key from NewKey; the no-record test relies on such
''' a key having no items yet.
''' </summary>
Public Class OM_BillsPayEntryTests
    ''' <summary>
    ''' The detail table always carries account 9101, and the control window runs from strFrmDt to
    ''' 2026-12-31. Passing "" for strFrmDt leaves FrmDt empty, which the view rejects.
    ''' </summary>
    Private Shared Function Tables(ByVal strBrID As String, ByVal strPrdID As String, Optional ByVal strFrmDt As String = "2026-12-01") As String
        Return "<BRS_tBillsPayableDet><BrID>" & strBrID & "</BrID><BRSPrdID>" & strPrdID & "</BRSPrdID><BRSAcctId>9101</BRSAcctId></BRS_tBillsPayableDet>" &
            "<TBLCONTROLDEF><HDU_PK_ID /></TBLCONTROLDEF><TBLCONTROL><OprBrID /><FrmDt>" & strFrmDt & "</FrmDt><ToDt>2026-12-31</ToDt><PayDet_GrdXml /></TBLCONTROL>"
    End Function

    ''' <summary>
    ''' FnFetchFrmDB is called with tag "V" as user U1, on screen MNU01 unless another is given. In
    ''' the returned array, element 0 is the outcome ("-1" when rows were found, "0" when refused or
    ''' empty) and element 1 is the reply XML.
    ''' </summary>
    Private Shared Function View(ByVal strTables As String, Optional ByVal strScr As String = "MNU01") As String()
        Return New OM_BillsPayEntry().FnFetchFrmDB(Req("V", "U1", strTables, strScr))
    End Function

    ''' <summary>Items 51 and 52 in December, 53 in January; 51 linked to account 5001.</summary>
    Private Shared Function Items() As String
        ' Items 51 (2026-12-05) and 52 (2026-12-20) fall inside the 2026-12-01 to 2026-12-31
        ' window that Tables sets, while 53 (2027-01-02) falls outside it. A December view
        ' therefore lists two rows.
        Dim strBr As String = NewKey("B")
        ' Only item 51 gets a link row, so only its grid row has AccDetail filled.
        Sql("INSERT INTO BRS_tBillsPayableDet (BrID, BRDID, BRSPrdID, BRSAcctId, InstrNo, InstrAmt, InstrDt) VALUES (@p0, '51', 'BP1', '9101', 'DD001', 2500, '2026-12-05'), (@p0, '52', 'BP1', '9101', 'DD002', 900, '2026-12-20'), (@p0, '53', 'BP1', '9101', 'DD003', 100, '2027-01-02'); " &
            "INSERT INTO BRS_tInstrAcctLink (BRID_BRS_tInstrAcctLink, BRDID_BRS_tInstrAcctLink, OprtnID, AcctID) VALUES (@p0, '51', 'SB', '5001')", strBr)
        Return strBr
    End Function

    <Fact>
    Public Sub InitPageFillsTheBranch()
        ' Both branches are sent empty, and the reply fills them with "001".
        Dim ds As DataSet = Reply(New OM_BillsPayEntry().FnInitPage(Req("N", "U1", Tables("", "")))(1))
        Assert.Equal("001", Cell(ds, "BRS_tBillsPayableDet", "BrID"))
        Assert.Equal("001", Cell(ds, "TBLCONTROL", "OprBrID"))
    End Sub

    <Fact>
    Public Sub ViewListsThePeriodsItemsWithTheirAccounts()
        Dim arrRtn() As String = View(Tables(Items(), "BP1"))
        Assert.Equal("-1", arrRtn(0))
        ' The grid travels as XML text inside the PayDet_GrdXml cell and is parsed into its own
        ' DataSet.
        Dim dsGrid As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(Cell(Reply(arrRtn(1)), "TBLCONTROL", "PayDet_GrdXml"))
        Dim dtGrid As DataTable = dsGrid.Tables("ITEMDET")
        Assert.Equal(2, dtGrid.Rows.Count)
        Assert.Equal("51", CStr(dtGrid.Rows(0)("BRDID")))
        Assert.Contains("AcctID=""5001""", CStr(dtGrid.Rows(0)("AccDetail")))
        ' Item 52 has no link row, so its AccDetail comes back as DBNull rather than an empty
        ' string.
        Assert.True(IsDBNull(dtGrid.Rows(1)("AccDetail")))
        ' The period is a filter on the query and is not carried as a grid column.
        Assert.False(dtGrid.Columns.Contains("BRSPrdID"))
    End Sub

    <Fact>
    Public Sub ViewOfAPeriodWithoutItemsAnswersNoRecord()
        Dim arrRtn() As String = View(Tables(NewKey("B"), "BP1"))
        ' An empty result is reported as "0" with message V017, not as "-1" with an empty grid.
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""V017""", arrRtn(1))
    End Sub

    <Fact>
    Public Sub ViewNeedsThePeriodAndAProductOfTheScreensGroup()
        ' An empty from date is refused before any items are read, even though the branch has
        ' items.
        Dim arrRtn() As String = View(Tables(Items(), "BP1", ""))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("FrmDt must be entered", arrRtn(1))

        Dim strScr As String = NewKey("S")
        Dim strGrp As String = NewKey("G")
        Dim strPrd As String = NewKey("P")
        ' The screen is tied to group strGrp, but the product belongs to group 'BR'. The product
        ' is therefore outside the screen's group and is reported as not valid.
        Sql("INSERT INTO BRS_tScrGrp VALUES (@p0, @p1); INSERT INTO SAM_tProduct (PrdID, PrdName, GroupID) VALUES (@p2, 'Bills receivable', 'BR')", strScr, strGrp, strPrd)
        Assert.Contains("BRSPrdID is not valid", View(Tables(Items(), strPrd), strScr)(1))
    End Sub

    <Fact>
    Public Sub OtherCallsWriteNothingAndAnswerTheRequest()
        Dim strTables As String = Tables(NewKey("B"), "BP1")
        ' The blur event on BRSAcctId returns the request unchanged, with the account still 9101.
        Dim arrRtn() As String = New OM_BillsPayEntry().FnCallFrmUIEvent(Req("V", "U1", strTables), "BRSAcctId", "OnBlur")
        Assert.Equal("-1", arrRtn(0))
        Assert.Equal("9101", Cell(Reply(arrRtn(1)), "BRS_tBillsPayableDet", "BRSAcctId"))
        ' Saving and deleting both answer with a Nothing outcome instead of "-1" or "0".
        Assert.Null(New OM_BillsPayEntry().FnSetToDB(Req("NC", "U1", strTables), False)(0))
        Assert.Null(New OM_BillsPayEntry().FnDeleteFrmDB(Req("D", "U1", strTables), True)(0))
    End Sub

    <Fact>
    Public Sub ListItemAnswersTheList()
        Dim strPurpose As String = NewKey("L")
        Sql("INSERT INTO TT_tListItem VALUES (@p0, 'DD', 'Demand draft', 1)", strPurpose)
        ' FnRtnListItem returns XML whose rows parse into a table named "Table".
        Dim ds As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(New OM_BillsPayEntry().FnRtnListItem(strPurpose, Req("N", "U1", Tables("", ""))))
        Assert.Equal("Demand draft", Cell(ds, "Table", "ItemDesc"))
    End Sub
End Class
