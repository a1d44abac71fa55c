Imports WELNONO.OM_BRS

''' <summary>
''' Tests OM_StrikeBlockingOrUnblocking, which lists the instruments lodged on a drawee bank that
''' carry a given block type and writes new block types for them. Lodge stores a batch and its
''' instruments directly with Sql under a NewKey batch ID. Each request is built by StrikeReq around
''' Tables, with the grid sent in TBLCONTROLDEF.DataGrid1 as escaped XML made of Table rows from
''' Row. The tests read the stored block type back with BlockOf.
''' </summary>
Public Class OM_StrikeBlockingOrUnblockingTests
    ''' <summary>The screen reads evLogTime besides the usual event values.</summary>
    Private Shared Function StrikeReq(ByVal strTag As String, ByVal strTables As String) As String
        ' evLogTime is inserted just before the evLogDt attribute of Req's output; if that text
        ' were missing, the request would pass unchanged.
        Return Req(strTag, "U1", strTables).Replace(" evLogDt=", " evLogTime=""10:00"" evLogDt=")
    End Function

    Private Shared Function Tables(ByVal strBank As String, ByVal strBlock As String, Optional ByVal strGrid As String = "") As String
        ' Unlike the clearing entry screen, the grid and DynTlBrChange sit under TBLCONTROLDEF.
        ' strGrid is escaped whole, so callers wrap their rows in NewDataSet themselves.
        Return "<BRS_tOWClrEntryHdr><BrID>001</BrID><Lodgementdate>2026-12-15</Lodgementdate></BRS_tOWClrEntryHdr><TBLCONTROL><ClrType>GeneralClearing</ClrType><BlckType>" & strBlock & "</BlckType></TBLCONTROL>" &
            "<BRS_tOBanks><BnkID>" & strBank & "</BnkID></BRS_tOBanks><TBLCONTROLDEF><HDU_PK_ID>0</HDU_PK_ID><DataGrid1>" & Security.SecurityElement.Escape(strGrid) & "</DataGrid1><DynTlBrChange /></TBLCONTROLDEF><TBLOMTASK><CTLID /></TBLOMTASK>"
    End Function

    ''' <summary>A batch lodged at branch 001 on 2026-12-15 with instruments (number, drawee bank, issue date, block type).</summary>
    Private Shared Function Lodge(ByVal ParamArray arrInstr()() As String) As String
        Dim strBatch As String = NewKey("B")
        Sql("INSERT INTO BRS_tOWClrEntryHdr (BrID, BatchID, Lodgementdate, Type) VALUES ('001', @p0, '2026-12-15', 'GeneralClearing')", strBatch)
        ' Each instrument array is read by position: 0 number, 1 drawee bank, 2 issue date, 3
        ' block type.
        For Each arrOne() As String In arrInstr
            Sql("INSERT INTO BRS_tOWClrEntrydtl (BrID, BatchID, InstrNo, InstrType, TxnAmount, Drawername, DrawBankCode, IssueDate, BlckType) VALUES ('001', @p0, @p1, 'CHQ', 100, 'Drawer', @p2, @p3, @p4)", strBatch, arrOne(0), arrOne(1), arrOne(2), arrOne(3))
        Next
        Return strBatch
    End Function

    Private Shared Function Row(ByVal strBatch As String, ByVal strInstr As String, ByVal strBlock As String) As String
        Return "<Table BrID=""001"" BatchID=""" & strBatch & """ InstrNo=""" & strInstr & """ BlckType=""" & strBlock & """ />"
    End Function

    Private Shared Function BlockOf(ByVal strBatch As String, ByVal strInstr As String) As String
        ' Only batch and instrument are matched, which is enough because each batch ID comes from
        ' NewKey.
        Return Scalar("SELECT BlckType FROM BRS_tOWClrEntrydtl WHERE BatchID = @p0 AND InstrNo = @p1", strBatch, strInstr)
    End Function

    <Fact>
    Public Sub InitPageTakesBusinessDateAndGeneralClearing()
        Dim ds As DataSet = Reply(New OM_StrikeBlockingOrUnblocking().FnInitPage(StrikeReq("N", "<BRS_tOWClrEntryHdr><Lodgementdate /></BRS_tOWClrEntryHdr><TBLCONTROL><ClrType /></TBLCONTROL>"))(1))
        Assert.Equal("2026-12-15", Cell(ds, "BRS_tOWClrEntryHdr", "Lodgementdate"))
        Assert.Equal("GeneralClearing", Cell(ds, "TBLCONTROL", "ClrType"))
    End Sub

    <Fact>
    Public Sub FilterListsTheBanksInstrumentsOfThatBlockType()
        Dim strBank As String = NewKey("K")
        ' Only instrument 1 matches both the bank and block type U: 2 is blocked and 3 is on
        ' another bank.
        Dim strBatch As String = Lodge({"1", strBank, "2026-12-01", "U"}, {"2", strBank, "2026-12-01", "B"}, {"3", "OTHER", "2026-12-01", "U"})
        Dim arrRtn() As String = New OM_StrikeBlockingOrUnblocking().FnCallFrmUIEvent(StrikeReq("N", Tables(strBank, "U")), "BTNFilter", "Click")
        Assert.Equal("-1", arrRtn(0))
        Dim ds As DataSet = Reply(arrRtn(1))
        ' A successful filter also sets DynTlBrChange to "C|Y".
        Assert.Equal("C|Y", Cell(ds, "TBLCONTROLDEF", "DynTlBrChange"))
        Dim dtGrid As DataTable = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(Cell(ds, "TBLCONTROLDEF", "DataGrid1")).Tables(0)
        Assert.Equal(1, dtGrid.Rows.Count)
        Assert.Equal("1", CStr(dtGrid.Rows(0)("InstrNo")))
        Assert.Equal(strBatch, CStr(dtGrid.Rows(0)("BatchID")))
    End Sub

    <Fact>
    Public Sub FilterWithoutInstrumentsIsReported()
        ' A bank with no instruments answers status "0" and V017.
        Dim arrRtn() As String = New OM_StrikeBlockingOrUnblocking().FnCallFrmUIEvent(StrikeReq("N", Tables(NewKey("K"), "U")), "BTNFilter", "Click")
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""V017""", arrRtn(1))
        ' The BlckType change event returns the block type that was sent, U.
        Assert.Equal("U", Cell(Reply(New OM_StrikeBlockingOrUnblocking().FnCallFrmUIEvent(StrikeReq("N", Tables("K", "U")), "BlckType", "Change")(1)), "TBLCONTROL", "BlckType"))
    End Sub

    <Fact>
    Public Sub SaveWritesTheGridsBlockTypes()
        Dim strBank As String = NewKey("K")
        ' 2026-07-01 is within six months of 2026-12-15, so both changes are written: 1 to B and 2
        ' back to U.
        Dim strBatch As String = Lodge({"1", strBank, "2026-12-01", "U"}, {"2", strBank, "2026-07-01", "B"})
        Dim arrRtn() As String = New OM_StrikeBlockingOrUnblocking().FnSetToDB(StrikeReq("ZC", Tables(strBank, "U", "<NewDataSet>" & Row(strBatch, "1", "B") & Row(strBatch, "2", "U") & "</NewDataSet>")))
        Assert.Equal("-1", arrRtn(0))
        Assert.Contains("ID=""P001""", arrRtn(1))
        Assert.Equal("B", BlockOf(strBatch, "1"))
        Assert.Equal("U", BlockOf(strBatch, "2"))
    End Sub

    <Fact>
    Public Sub ChequeOlderThanSixMonthsStopsTheWholeSave()
        Dim strBank As String = NewKey("K")
        ' Instrument 2, dated 2026-06-14, is more than six months old. It refuses the save with
        ' status "0", and instrument 1 keeps U as well, so nothing is written.
        Dim strBatch As String = Lodge({"1", strBank, "2026-12-01", "U"}, {"2", strBank, "2026-06-14", "U"})
        Dim arrRtn() As String = New OM_StrikeBlockingOrUnblocking().FnSetToDB(StrikeReq("ZC", Tables(strBank, "U", "<NewDataSet>" & Row(strBatch, "1", "B") & Row(strBatch, "2", "B") & "</NewDataSet>")))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ChequeDt must be within six months from current date.", arrRtn(1))
        Assert.Equal("U", BlockOf(strBatch, "1"))
    End Sub

    <Fact>
    Public Sub DeleteAnswersP004()
        ' Delete answers "-1" and P004 for a request holding only an AssetCode.
        Dim arrRtn() As String = New OM_StrikeBlockingOrUnblocking().FnDeleteFrmDB(StrikeReq("D", "<BRS_tOWClrEntryHdr><AssetCode>A1</AssetCode></BRS_tOWClrEntryHdr>"))
        Assert.Equal("-1", arrRtn(0))
        Assert.Contains("ID=""P004""", arrRtn(1))
    End Sub

    <Fact>
    Public Sub ListItemsOfAPurpose()
        Dim strPurpose As String = NewKey("P")
        Sql("INSERT INTO TT_tListItem (Purpose, ItemID, ItemDesc, SeqOrder) VALUES (@p0, 'B', 'Block', 1)", strPurpose)
        Dim ds As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(New OM_StrikeBlockingOrUnblocking().FnRtnListItem(strPurpose, ""))
        Assert.Equal("Block", Cell(ds, "Table", "ItemDesc"))
    End Sub
End Class
