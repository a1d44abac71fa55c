Imports WELNONO.OM_BRS

''' <summary>
''' The tests drive OM_ECSFileGeneration through its fetch tags N, M, V, H, U and G, its save, file
''' generation, delete and the SecAmtChk event. They check the replies and the BRS_tECSProcess,
''' BRS_tECSProcessDet and TT_tUnAuth rows.
''' </summary>
Public Class OM_ECSFileGenerationTests
    ''' <summary>
    ''' ECSFILE is the menu passed in every request and the MnuID of the queue and draft rows the
    ''' tests insert, so those rows are tied to this screen by it.
    ''' </summary>
    Private Const strMnu As String = "ECSFILE"
    Private Shared ReadOnly objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip

    ''' <summary>The screen reads evLogTime besides the usual event values; its key table is TBLCONTROL.</summary>
    Private Shared Function FileReq(ByVal strTag As String, ByVal strControl As String, Optional ByVal strPKID As String = "0", Optional ByVal strMore As String = "") As String
        ' strControl goes inside TBLCONTROL, strMore follows it as further tables, and strPKID
        ' goes into HDU_PK_ID for the H, U and G fetches. The Replace puts evLogTime before
        ' evLogDt.
        Return Req(strTag, "U1", "<TBLCONTROL>" & strControl & "</TBLCONTROL>" & strMore & "<TBLCONTROLDEF><HDU_PK_ID>" & strPKID & "</HDU_PK_ID></TBLCONTROLDEF>", strMnu).Replace(" evLogDt=", " evLogTime=""10:00"" evLogDt=")
    End Function

    ''' <summary>The key columns that every request's TBLCONTROL carries.</summary>
    Private Shared Function Key(ByVal strBrID As String, ByVal strECSID As String, Optional ByVal strFrom As String = "", Optional ByVal strTo As String = "", Optional ByVal strBank As String = "") As String
        ' The bank is sent here as SpcrBnkNme, while SaveReq sends SpncrBnkNme. The new fetch
        ' answers the bank as SpncrBnkNme and the modify fetch as SpcrBnkNme. DataGrid1 is sent
        ' empty for the screen to fill.
        Return "<BrID>" & strBrID & "</BrID><ECSID>" & strECSID & "</ECSID><FromChqDt>" & strFrom & "</FromChqDt><ToChqDt>" & strTo & "</ToChqDt><SpcrBnkNme>" & strBank & "</SpcrBnkNme><DataGrid1 />"
    End Function

    Private Shared Function Grid(ByVal strXml As String) As DataTable
        ' Grids come back as XML strings inside a cell and are parsed into their own table.
        Return objTDll.FnXMLToDS(strXml).Tables(0)
    End Function

    ''' <summary>A fresh branch whose account L1 (sponsor bank SBI) has instruments dated 2026-11-01, 2026-12-05 and 2026-12-10, and L2 (HDFC) one.</summary>
    Private Shared Function Branch() As String
        Dim strBrID As String = NewKey("B")
        ' The values are positional and follow the table's column order. L1 belongs to SBI and L2
        ' to HDFC, so a fetch for SBI leaves L2 out.
        Sql("INSERT INTO BRS_tECSAcct VALUES (@p0, 'LON', 'L1', 'SBI'), (@p0, 'LON', 'L2', 'HDFC')", strBrID)
        ' For the range 2026-12-01 to 2026-12-15, L1's instruments 2 and 3 (1000 and 500) fall
        ' inside it, giving 2 cheques and 1500, while instrument 1 of 2026-11-01 falls before it.
        Sql("INSERT INTO BRS_tBillsReceivDet (BrID, BRDID, BRSPrdId, BRSAcctID, InstrNo, InstrDt, InstrAmt) VALUES (@p0, '1', 'LON', 'L1', '1', '2026-11-01', 400), (@p0, '2', 'LON', 'L1', '2', '2026-12-05', 1000), (@p0, '3', 'LON', 'L1', '3', '2026-12-10', 500), (@p0, '4', 'LON', 'L2', '4', '2026-12-08', 700)", strBrID)
        Return strBrID
    End Function

    ''' <summary>A stored process of the branch with account L1 (2 instruments, 1500).</summary>
    Private Shared Function Process(ByVal strBrID As String) As String
        Dim strECSID As String = NewKey("E")
        ' The stored process covers 2026-12-01 to 2026-12-15 for SBI with ProcessDt 2026-12-15.
        ' That is the date the history fetch shows after a save has set 2026-12-16.
        Sql("INSERT INTO BRS_tECSProcess (BrID, ECSID, SpncrBnkNme, EcsFrmDt, EcsToDt, ProcessDt) VALUES (@p0, @p1, 'SBI', '2026-12-01', '2026-12-15', '2026-12-15')", strBrID, strECSID)
        Sql("INSERT INTO BRS_tECSProcessDet (BrID, ECSID, BRSPrdId, BRSAcctID, NoOfChq, Amount) VALUES (@p0, @p1, 'LON', 'L1', 2, 1500)", strBrID, strECSID)
        Return strECSID
    End Function

    ''' <summary>The save request of a process with account L1, as the new fetch gave it.</summary>
    Private Shared Function SaveReq(ByVal strBrID As String, ByVal strECSID As String, ByVal strAmount As String) As String
        ' One grid row for L1 with the given amount, escaped because the grid travels as text
        ' inside DataGrid1; the save request also carries ProcessDt 2026-12-16.
        Dim strGrid As String = "<NewDataSet><ITEMDET BRSPrdId=""LON"" BRSAcctID=""L1"" NoOfChq=""2"" Amount=""" & strAmount & """ /></NewDataSet>"
        Return FileReq("MC", "<BrID>" & strBrID & "</BrID><ECSID>" & strECSID & "</ECSID><FromChqDt>2026-12-01</FromChqDt><ToChqDt>2026-12-15</ToChqDt><SpncrBnkNme>SBI</SpncrBnkNme><ProcessDt>2026-12-16</ProcessDt><DataGrid1>" & Security.SecurityElement.Escape(strGrid) & "</DataGrid1>")
    End Function

    ''' <summary>An earlier change of the process waiting for approval, under the process's branch (the screen passes that branch).</summary>
    Private Shared Sub Queue(ByVal strBrID As String, ByVal strECSID As String)
        ' Status P marks the change as pending, and the KeyVal BrID|ECSID is the key the tests
        ' check the entry by.
        Sql("INSERT INTO TT_tUnAuth (MnuID, KeyVal, BrID, ScrXML, CrtdBy, CrtdDt, Status) VALUES (@p0, @p1, @p2, '<DETAIL />', 'U0', '2026-12-15', 'P')", strMnu, strBrID & "|" & strECSID, strBrID)
    End Sub

    <Fact>
    Public Sub InitPageTakesTheUsersBranch()
        ' Blank key values show what the init fills in, and the branch comes back as 001.
        Dim ds As DataSet = Reply(New OM_ECSFileGeneration().FnInitPage(FileReq("N", Key("", "")))(1))
        Assert.Equal("001", Cell(ds, "TBLCONTROL", "BrID"))
    End Sub

    <Fact>
    Public Sub NewFetchListsTheSponsorBanksAccountsInTheRangeUnderTheNextECSID()
        Dim strBrID As String = Branch()
        ' A random next value is written to the ECSID sequence, overwriting any earlier one
        ' through ON DUPLICATE KEY UPDATE, so the new fetch must answer exactly this number as the
        ' ECSID.
        Dim strNext As String = CStr(New Random().Next(1000, 999999))
        Sql("INSERT INTO TT_tSequence (Purpose, BrID, NextVal) VALUES ('ECSID', '', @p0) ON DUPLICATE KEY UPDATE NextVal = @p0", strNext)
        ' The new fetch reads the range 2026-12-01 to 2026-12-15, bank SBI and ProcessDt
        ' 2026-12-16, and echoes the date and the bank back.
        Dim arrRtn() As String = New OM_ECSFileGeneration().FnFetchFrmDB(FileReq("N", Key(strBrID, "", "2026-12-01", "2026-12-15", "SBI") & "<ProcessDt>2026-12-16</ProcessDt>"))
        Assert.Equal("-1", arrRtn(0))
        Dim ds As DataSet = Reply(arrRtn(1))
        Assert.Equal(strNext, Cell(ds, "TBLCONTROL", "ECSID"))
        Assert.Equal("2026-12-16", Cell(ds, "TBLCONTROL", "ProcessDt"))
        Assert.Equal("SBI", Cell(ds, "TBLCONTROL", "SpncrBnkNme"))
        Dim dtGrid As DataTable = Grid(Cell(ds, "TBLCONTROL", "DataGrid1"))
        ' Only L1 qualifies, since L2 is under HDFC. Of L1's instruments only 1000 and 500 fall in
        ' the range, giving one row with 2 cheques and 1500.00.
        Assert.Equal(1, dtGrid.Rows.Count)
        Assert.Equal("L1", CStr(dtGrid.Rows(0)("BRSAcctID")))
        Assert.Equal("2", CStr(dtGrid.Rows(0)("NoOfChq")))
        Assert.Equal("1500.00", CStr(dtGrid.Rows(0)("Amount")))
    End Sub

    <Fact>
    Public Sub NewFetchWithoutAccountsIsReported()
        ' No account of the branch is under AXIS, so the fetch answers "1" with V017.
        Dim arrRtn() As String = New OM_ECSFileGeneration().FnFetchFrmDB(FileReq("N", Key(Branch(), "", "2026-12-01", "2026-12-15", "AXIS") & "<ProcessDt />"))
        Assert.Equal("1", arrRtn(0))
        Assert.Contains("ID=""V017""", arrRtn(1))
    End Sub

    <Fact>
    Public Sub SaveWritesTheQueuedProcessWithItsAccounts()
        Dim strBrID As String = NewKey("B"), strECSID As String = NewKey("E")
        Queue(strBrID, strECSID)
        ' The save needs the entry made by Queue. It writes the header with the request's dates
        ' and bank and LstModBy U1, writes the one account row, and puts the screen into the
        ' queued ScrXML.
        Dim arrRtn() As String = New OM_ECSFileGeneration().FnSetToDB(SaveReq(strBrID, strECSID, "1500.00"))
        Assert.Equal("-1", arrRtn(0))
        Assert.Contains("ID=""P001""", arrRtn(1))
        Assert.Equal("SBI|2026-12-01|2026-12-15|2026-12-16|U1", Scalar("SELECT CONCAT_WS('|', SpncrBnkNme, EcsFrmDt, EcsToDt, ProcessDt, LstModBy) FROM BRS_tECSProcess WHERE BrID = @p0 AND ECSID = @p1", strBrID, strECSID))
        Assert.Equal("L1|2|1500.00", Scalar("SELECT CONCAT_WS('|', BRSAcctID, NoOfChq, Amount) FROM BRS_tECSProcessDet WHERE BrID = @p0 AND ECSID = @p1", strBrID, strECSID))
        Assert.Contains("<SpncrBnkNme>SBI</SpncrBnkNme>", Scalar("SELECT ScrXML FROM TT_tUnAuth WHERE MnuID = @p0 AND KeyVal = @p1", strMnu, strBrID & "|" & strECSID))
    End Sub

    <Fact>
    Public Sub SaveWithoutAQueuedEntryWritesNothing()
        Dim strBrID As String = NewKey("B"), strECSID As String = NewKey("E")
        ' Without a queued entry the save answers "0" and writes no header.
        Dim arrRtn() As String = New OM_ECSFileGeneration().FnSetToDB(SaveReq(strBrID, strECSID, "1500.00"))
        Assert.Equal("0", arrRtn(0))
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM BRS_tECSProcess WHERE BrID = @p0", strBrID))
    End Sub

    <Fact>
    Public Sub SavingAgainKeepsTheOldHeaderAndReplacesTheAccounts()
        Dim strBrID As String = NewKey("B")
        Dim strECSID As String = Process(strBrID)
        Queue(strBrID, strECSID)
        ' The stored process has 1500 and this save sends 900. GROUP_CONCAT would list both
        ' amounts if the old detail row stayed, so 900.00 alone shows the rows were replaced.
        Call New OM_ECSFileGeneration().FnSetToDB(SaveReq(strBrID, strECSID, "900.00"))
        Assert.Equal("900.00", Scalar("SELECT GROUP_CONCAT(Amount) FROM BRS_tECSProcessDet WHERE BrID = @p0 AND ECSID = @p1", strBrID, strECSID))
        ' The header as it stood before the save is kept in BRS_tECSProcess_H. The H fetch with
        ' that PKID answers its ProcessDt of 2026-12-15 rather than the saved 2026-12-16, under
        ' the table name SAM_tPDC.
        Dim strPKID As String = Scalar("SELECT PKID FROM BRS_tECSProcess_H WHERE BrID = @p0 AND ECSID = @p1", strBrID, strECSID)
        Dim arrRtn() As String = New OM_ECSFileGeneration().FnFetchFrmDB(FileReq("H", Key(strBrID, strECSID), strPKID))
        Assert.Equal("-1", arrRtn(0))
        Assert.Equal("2026-12-15", Cell(Reply(arrRtn(1)), "SAM_tPDC", "ProcessDt"))
    End Sub

    <Fact>
    Public Sub HistoryFetchWithoutTheRowAnswersP019()
        ' No history row has PKID -5, so the fetch answers "1" with P019.
        Dim arrRtn() As String = New OM_ECSFileGeneration().FnFetchFrmDB(FileReq("H", Key("001", "X"), "-5"))
        Assert.Equal("1", arrRtn(0))
        Assert.Contains("ID=""P019""", arrRtn(1))
    End Sub

    <Fact>
    Public Sub ModifyFetchLoadsTheStoredProcess()
        Dim strBrID As String = NewKey("B")
        Dim strECSID As String = Process(strBrID)
        ' The M fetch loads the header and detail rows that Process stored, by BrID and ECSID.
        Dim arrRtn() As String = New OM_ECSFileGeneration().FnFetchFrmDB(FileReq("M", Key(strBrID, strECSID)))
        Assert.Equal("-1", arrRtn(0))
        Dim ds As DataSet = Reply(arrRtn(1))
        Assert.Equal("SBI", Cell(ds, "TBLCONTROL", "SpcrBnkNme"))
        Assert.Equal("2026-12-01", Cell(ds, "TBLCONTROL", "FromChqDt"))
        Assert.Equal("1500.00", CStr(Grid(Cell(ds, "TBLCONTROL", "DataGrid1")).Rows(0)("Amount")))
    End Sub

    <Fact>
    Public Sub ModifyFetchOfAnUnknownProcessIsReported()
        ' ECSID 1 under a new branch has no process, so the fetch answers "1" with V017.
        Dim arrRtn() As String = New OM_ECSFileGeneration().FnFetchFrmDB(FileReq("M", Key(NewKey("B"), "1")))
        Assert.Equal("1", arrRtn(0))
        Assert.Contains("ID=""V017""", arrRtn(1))
    End Sub

    <Fact>
    Public Sub ViewListsTheAccountsInstrumentsUpToTheDateWithTheirTotal()
        Dim strBrID As String = Branch()
        ' The V fetch totals L1's instruments dated up to 2026-12-06: 400 from 2026-11-01 and 1000
        ' from 2026-12-05 give 1400.00, with 2 as the last instrument number. The From date of
        ' 2026-12-01 does not keep the November one out.
        Dim arrRtn() As String = New OM_ECSFileGeneration().FnFetchFrmDB(FileReq("V", Key(strBrID, "", "2026-12-01", "2026-12-06") & "<ProcessDt />", "0",
            "<BRS_tBillsReceivDet><BRSPrdId>LON</BRSPrdId><BRSAcctId>L1</BRSAcctId><TotalChequeAmount /><ToChequeNo /></BRS_tBillsReceivDet>"))
        Assert.Equal("-1", arrRtn(0))
        Dim ds As DataSet = Reply(arrRtn(1))
        Assert.Equal("1400.00", Cell(ds, "BRS_tBillsReceivDet", "TotalChequeAmount"))
        Assert.Equal("2", Cell(ds, "BRS_tBillsReceivDet", "ToChequeNo"))
    End Sub

    <Fact>
    Public Sub ViewWithoutInstrumentsAnswersP019()
        ' No L1 instrument is dated on or before 2026-10-01, so the view answers "1" with P019.
        Dim arrRtn() As String = New OM_ECSFileGeneration().FnFetchFrmDB(FileReq("V", Key(Branch(), "", "", "2026-10-01") & "<ProcessDt />", "0",
            "<BRS_tBillsReceivDet><BRSPrdId>LON</BRSPrdId><BRSAcctId>L1</BRSAcctId><TotalChequeAmount /><ToChequeNo /></BRS_tBillsReceivDet>"))
        Assert.Equal("1", arrRtn(0))
        Assert.Contains("ID=""P019""", arrRtn(1))
    End Sub

    <Fact>
    Public Sub UnauthorisedFetchAnswersTheQueuedScreen()
        ' SELECT LAST_INSERT_ID in the same batch returns the new queue PKID, and the U fetch with
        ' it answers the TBLCONTROL stored in ScrXML.
        Dim strUna As String = Scalar("INSERT INTO TT_tUnAuth (MnuID, KeyVal, BrID, ScrXML, Status) VALUES (@p0, 'K', '001', '<DETAIL><TBLCONTROL><ECSID>Q1</ECSID></TBLCONTROL></DETAIL>', 'P'); SELECT LAST_INSERT_ID()", strMnu)
        Dim arrRtn() As String = New OM_ECSFileGeneration().FnFetchFrmDB(FileReq("U", Key("001", ""), strUna))
        Assert.Equal("-1", arrRtn(0))
        Assert.Equal("Q1", Cell(Reply(arrRtn(1)), "TBLCONTROL", "ECSID"))
    End Sub

    <Fact>
    Public Sub DraftFetchAnswersTheDraftUnderItsID()
        ' The draft's ScrXML carries HDU_PK_ID 0, yet the reply is expected to carry the draft's
        ' own ID there.
        Dim strDraft As String = Scalar("INSERT INTO TT_tDraft (MnuID, KeyVal, BrID, ScrXML) VALUES (@p0, 'K', '001', '<DETAIL><TBLCONTROL><ECSID>D1</ECSID></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>0</HDU_PK_ID></TBLCONTROLDEF></DETAIL>'); SELECT LAST_INSERT_ID()", strMnu)
        Dim ds As DataSet = Reply(New OM_ECSFileGeneration().FnFetchFrmDB(FileReq("G", Key("001", ""), strDraft))(1))
        Assert.Equal("D1", Cell(ds, "TBLCONTROL", "ECSID"))
        Assert.Equal(strDraft, Cell(ds, "TBLCONTROLDEF", "HDU_PK_ID"))
    End Sub

    <Fact>
    Public Sub FileGenerationAnswersTheProcesssRecords()
        Dim strBrID As String = NewKey("B")
        Dim strECSID As String = Process(strBrID)
        ' File generation answers one record per account of the process, joining the header's bank
        ' with the account, its count and its amount.
        Dim dtRec As DataTable = New OM_ECSFileGeneration().FnFileGeneration(FileReq("E", Key(strBrID, strECSID))).Tables(0)
        Assert.Equal(1, dtRec.Rows.Count)
        Assert.Equal("SBI|L1|2|1500.00", String.Join("|", dtRec.Rows(0)("SpncrBnkNme"), dtRec.Rows(0)("BRSAcctID"), dtRec.Rows(0)("NoOfChq"), dtRec.Rows(0)("Amount")))
        ' The E save answers the process's ECSID in a table named Table.
        Dim arrRtn() As String = New OM_ECSFileGeneration().FnSetToDB(FileReq("E", Key(strBrID, strECSID)))
        Assert.Equal("-1", arrRtn(0))
        Assert.Equal(strECSID, Cell(Reply(arrRtn(1)), "Table", "ECSID"))
    End Sub

    <Fact>
    Public Sub FileGenerationOfAnUnknownProcessAnswersTheRequest()
        ' For an unknown process, file generation gives back a DataSet whose first table is the
        ' request's TBLCONTROL, and the E save answers "0". A request with no ECSID element at all
        ' throws.
        Dim ds As DataSet = New OM_ECSFileGeneration().FnFileGeneration(FileReq("E", Key(NewKey("B"), "1")))
        Assert.Equal("TBLCONTROL", ds.Tables(0).TableName)
        Assert.Equal("0", New OM_ECSFileGeneration().FnSetToDB(FileReq("E", Key(NewKey("B"), "1")))(0))
        Assert.ThrowsAny(Of Exception)(Function() New OM_ECSFileGeneration().FnFileGeneration(FileReq("E", "<BrID>" & NewKey("B") & "</BrID>")))
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheProcessAndItsQueuedEntry()
        Dim strBrID As String = NewKey("B")
        Dim strECSID As String = Process(strBrID)
        ' The queue entry sits under branch 001 but carries the process's KeyVal, and the delete
        ' is expected to remove it together with the detail rows.
        Sql("INSERT INTO TT_tUnAuth (MnuID, KeyVal, BrID, Status) VALUES (@p0, @p1, '001', 'P')", strMnu, strBrID & "|" & strECSID)
        Dim arrRtn() As String = New OM_ECSFileGeneration().FnDeleteFrmDB(FileReq("D", Key(strBrID, strECSID) & "<AssetCode />"))
        Assert.Equal("-1", arrRtn(0))
        Assert.Contains("ID=""P004""", arrRtn(1))
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM BRS_tECSProcessDet WHERE BrID = @p0", strBrID))
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM TT_tUnAuth WHERE KeyVal = @p0", strBrID & "|" & strECSID))
        ' Deleting the same process again answers "0" because nothing of it is left.
        arrRtn = New OM_ECSFileGeneration().FnDeleteFrmDB(FileReq("D", Key(strBrID, strECSID) & "<AssetCode />"))
        Assert.Equal("0", arrRtn(0))
    End Sub

    <Fact>
    Public Sub SecurityAmountCheckEnablesOrClearsTheBounds()
        Dim strBounds As String = "<SecPercentLBound>10</SecPercentLBound><SecPercentUBound>20</SecPercentUBound>"
        ' colnEnt starts as Nothing and is handed to Reply, so that the reply's event values, such
        ' as evTASKNAME, can be read from it afterwards.
        Dim colnEnt() As Collection = Nothing
        ' SecAmtChk Y answers task TSK_ENB and keeps the lower bound as sent, 10.
        Dim ds As DataSet = Reply(New OM_ECSFileGeneration().FnCallFrmUIEvent(FileReq("N", Key("001", "") & "<SecAmtChk>Y</SecAmtChk>" & strBounds), "SecAmtChk", "Click")(1), colnEnt)
        Assert.Equal("TSK_ENB", New WELNONO.WELNONOGEN.clsWELNONOGEN().FnRtnEntColValue(colnEnt, "evTASKNAME"))
        Assert.Equal("10", Cell(ds, "TBLCONTROL", "SecPercentLBound"))
        ' SecAmtChk N answers TSK_DSB and sets both bounds to 0 whatever was sent, so the 10 and
        ' 20 are cleared.
        ds = Reply(New OM_ECSFileGeneration().FnCallFrmUIEvent(FileReq("N", Key("001", "") & "<SecAmtChk>N</SecAmtChk>" & strBounds), "SecAmtChk", "Click")(1), colnEnt)
        Assert.Equal("TSK_DSB", New WELNONO.WELNONOGEN.clsWELNONOGEN().FnRtnEntColValue(colnEnt, "evTASKNAME"))
        Assert.Equal("0", Cell(ds, "TBLCONTROL", "SecPercentLBound"))
        Assert.Equal("0", Cell(ds, "TBLCONTROL", "SecPercentUBound"))
    End Sub

    <Fact>
    Public Sub ListItemsOfAPurpose()
        Dim strPurpose As String = NewKey("P")
        Sql("INSERT INTO TT_tListItem (Purpose, ItemID, ItemDesc, SeqOrder) VALUES (@p0, 'SBI', 'State Bank', 1)", strPurpose)
        ' The list items of the purpose come back as XML and are parsed with the shared StrManip.
        Dim ds As DataSet = objTDll.FnXMLToDS(New OM_ECSFileGeneration().FnRtnListItem(strPurpose, ""))
        Assert.Equal("State Bank", Cell(ds, "Table", "ItemDesc"))
    End Sub
End Class
