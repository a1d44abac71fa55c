Imports WELNONO.BRS_OM

''' <summary>
''' The bills deposit details screens (OM_BillsDepDetls, _BRS): bills of a BRS account are listed,
''' picked, marked deposited (with or without approval) and their realisation posted to the ledger.
''' </summary>
Public Class OM_BillsDepDetlsTests
    ''' <summary>The keys of a stored BRS account and of one bill of 10000 on it, realised to a savings account.</summary>
    Private Class Bill
        ''' <summary>
        ''' SBAcct and InstrNo belong to the first bill and are filled through AddBill's ByRef
        ''' parameters. BRDID is the key AddBill returns.
        ''' </summary>
        Public SBPrd, BRSPrd, Opr, BRSAcct, SBAcct, InstrNo, BRDID As String
    End Class

    ''' <summary>
    ''' A savings product and a BRS product with GL heads for a fresh operation, a stored BRS account
    ''' of branch 001 and a realised bill on it (branch strBrID, received on strInstrDt).
    ''' </summary>
    Private Shared Function NewBill(Optional ByVal strBrID As String = "001", Optional ByVal blnHeads As Boolean = True) As Bill
        ' InstrNo, SBAcct and BRDID are left unset here; AddBill fills them below.
        Dim objB As New Bill With {.SBPrd = NewKey("S"), .BRSPrd = NewKey("B"), .Opr = NewKey("O"), .BRSAcct = NewKey("A")}
        ' The savings product is type SB in category DEP, and the BRS product is type BRS in
        ' category BRS.
        Sql("INSERT INTO SAM_tProduct (PrdID, PrdName, PrdType, PrdCatgy) VALUES (@p0, 'Savings', 'SB', 'DEP'), (@p1, 'Bills', 'BRS', 'BRS')", objB.SBPrd, objB.BRSPrd)
        Sql("INSERT INTO SAM_tOperation (OprID, OprName, OprType) VALUES (@p0, 'Credit', 'Credit')", objB.Opr)
        If blnHeads Then
            ' Heads of settlement option BCHK: the savings side credits principal SBDEP (main
            ' head) and charges SBCHG, and the BRS side debits principal BRSCLR. Posting expects
            ' exactly these heads; with blnHeads False it fails.
            Sql("INSERT INTO SAM_tOprsOptions (OprID, PrdID, SetlmntOptnID, SetlmntOptnName, OptnTypeID, OptnType, GLHeadID, GLHeadName, GLHeadIDCD, MainHead, SeqOrder) VALUES " &
                "(@p0, @p1, 'BCHK', 'Collection', '1', 'Principal', 'SBDEP', 'Deposits', 'C', 'Y', 1), (@p0, @p1, 'BCHK', 'Collection', '3', 'Charges', 'SBCHG', 'Charges', 'C', 'N', 2), " &
                "(@p0, @p2, 'BCHK', 'Collection', '1', 'Principal', 'BRSCLR', 'Bills clearing', 'D', 'Y', 1)", objB.Opr, objB.SBPrd, objB.BRSPrd)
        End If
        ' The BRS account is stored in branch 001 whatever strBrID is, approved (Status A) and not
        ' sent back for editing. Fetches refuse an account that is not stored like this.
        Sql("INSERT INTO BRS_tInstEnt (BrID, PrdID, AcctID, Status, SendToEdit) VALUES ('001', @p0, @p1, 'A', 'N')", objB.BRSPrd, objB.BRSAcct)
        ' objB.InstrNo and objB.SBAcct are passed ByRef, so AddBill's fresh values land in the
        ' Bill object.
        objB.BRDID = AddBill(objB, strBrID, "2026-12-10", objB.InstrNo, objB.SBAcct)
        Return objB
    End Function

    ''' <summary>
    ''' Another realised bill of 10000 on the account, numbered strBRDID in its branch (a fresh
    ''' number where none is given), linked to a fresh savings account; answers its BRDID.
    ''' </summary>
    Private Shared Function AddBill(ByVal objB As Bill, ByVal strBrID As String, ByVal strInstrDt As String, Optional ByRef strInstrNo As String = "", Optional ByRef strSBAcct As String = "", Optional ByVal strSet As String = "", Optional ByVal strBRDID As String = "") As String
        ' Both ByRef values are always replaced; callers pass empty variables only to receive the
        ' new instrument number and savings account.
        strInstrNo = NewKey("N")
        strSBAcct = NewKey("C")
        ' Without strBRDID a random number in [100000000, Integer.MaxValue) is used. Reusing a
        ' BRDID in another branch shows that a bill's key is branch plus BRDID.
        Dim strID As String = If(strBRDID <> "", strBRDID, CStr(Random.Shared.Next(100000000, Integer.MaxValue)))
        ' Every bill is realised (status R) for 10000. InstrDt decides whether the bill falls on
        ' or before the fetch's up-to date.
        Sql("INSERT INTO BRS_tBillsReceivDet (BrID, BRDID, BRSPrdId, BRSAcctID, InstrNo, InstrDt, InstrAmt, DrawnBnk, DrawnBr, InstrStat, InstrStatDt) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, 10000, 'Other Bank', 'Main Road', 'R', '2026-12-15')", strBrID, strID, objB.BRSPrd, objB.BRSAcct, strInstrNo, strInstrDt)
        ' strSet is spliced in as a SET clause so a test can change one bill, for example to
        ' PostStat = 'Y'.
        If strSet <> "" Then Sql("UPDATE BRS_tBillsReceivDet SET " & strSet & " WHERE BrID = @p0 AND BRDID = @p1", strBrID, strID)
        ' The link row realises the whole 10000 to the new savings account through the bill's
        ' operation.
        Sql("INSERT INTO BRS_tInstrAcctLink (BRID_BRS_tInstrAcctLink, BRDID_BRS_tInstrAcctLink, PrdID, AcctID, OprtnID, AcctRealzAmt) VALUES (@p0, @p1, @p2, @p3, @p4, 10000)", strBrID, strID, objB.SBPrd, strSBAcct, objB.Opr)
        Return strID
    End Function

    ''' <summary>The grid row of the bill as the screen sends it: deposited on 2026-12-15 unless strDeposited says other.</summary>
    Private Shared Function Grid(ByVal objB As Bill, Optional ByVal strComm As String = "0", Optional ByVal strOBChrg As String = "0", Optional ByVal strWaive As String = "N", Optional ByVal strDeposited As String = "Yes") As String
        Return "<NewDataSet>" & Row(objB.BRDID, objB.InstrNo, strComm, strOBChrg, strWaive, strDeposited) & "</NewDataSet>"
    End Function

    Private Shared Function Row(ByVal strBRDID As String, ByVal strInstrNo As String, Optional ByVal strComm As String = "0", Optional ByVal strOBChrg As String = "0", Optional ByVal strWaive As String = "N", Optional ByVal strDeposited As String = "Yes") As String
        ' The grid row's values are attributes of ITEMDET. CommAmt, OthBnkChrg and WaiveOthBnkChrg
        ' feed the posting's extra lines, and Deposited other than "Yes" leaves the bill out of a
        ' save.
        Return "<ITEMDET BRDID=""" & strBRDID & """ BrID=""001"" InstrNo=""" & strInstrNo & """ DrawnBnk=""Other Bank"" DrawnBr=""Main Road"" InstrAmt=""10000"" InstrDepDt=""2026-12-15"" Deposited=""" & strDeposited &
            """ InstrStat=""R"" InstrStatDt=""2026-12-15"" CommAmt=""" & strComm & """ OthBnkChrg=""" & strOBChrg & """ WaiveOthBnkChrg=""" & strWaive & """ OprType=""Credit"" />"
    End Function

    ''' <summary>The bill's linked account as the screen sends it, realised for strAmt.</summary>
    Private Shared Function Accts(ByVal objB As Bill, Optional ByVal strAmt As String = "10000") As String
        ' strAmt lets a save change AcctRealzAmt; for example, 9000 is stored as 9000.00.
        Return "<NewDataSet><ITEMDET BRDID_BRS_tInstrAcctLink=""" & objB.BRDID & """ BRID_BRS_tInstrAcctLink=""001"" PrdID=""" & objB.SBPrd & """ AcctID=""" & objB.SBAcct & """ OprtnID=""" & objB.Opr & """ AcctRealzAmt=""" & strAmt & """ /></NewDataSet>"
    End Function

    ''' <summary>The screen's tables for the bill's BRS account, its grids and (the BRS variant) its branch range.</summary>
    Private Shared Function Tables(ByVal objB As Bill, Optional ByVal strGrid As String = "", Optional ByVal strAccts As String = "", Optional ByVal strMulti As String = "", Optional ByVal strPKID As String = "0", Optional ByVal strFrmBr As String = "001", Optional ByVal strToBr As String = "001", Optional ByVal strAcct As String = Nothing) As String
        ' The grids go in as escaped XML text inside TBLCONTROL, so the screen receives them as
        ' string values. If() replaces only a Nothing strAcct with the bill's account, so an
        ' explicit "" would be sent as it is.
        Return "<BRS_tBillsReceivDet><BrID>001</BrID><FrmBrID>" & strFrmBr & "</FrmBrID><ToBrID>" & strToBr & "</ToBrID><BRSPrdId>" & objB.BRSPrd & "</BRSPrdId><BRSAcctID>" & If(strAcct, objB.BRSAcct) & "</BRSAcctID><InstrDepDt>2026-12-15</InstrDepDt></BRS_tBillsReceivDet>" &
            "<BRS_tInstrAcctLink><AcctID /></BRS_tInstrAcctLink><TBLCONTROL><OpBrID /><DtOfDep>2026-12-15</DtOfDep><UptoDate>2026-12-15</UptoDate><DataGrid1>" & Security.SecurityElement.Escape(strGrid) & "</DataGrid1><GrdActDet_GrdXml>" & Security.SecurityElement.Escape(strAccts) &
            "</GrdActDet_GrdXml><Multiselect>" & Security.SecurityElement.Escape(strMulti) & "</Multiselect></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & strPKID & "</HDU_PK_ID></TBLCONTROLDEF>"
    End Function

    Private Shared Function Screen(ByVal strClass As String) As Object
        ' The class is loaded by name from the assembly of OM_BillsDepDetls, so each theory runs
        ' against both screens. The Object result makes the calls on it late-bound.
        Return Activator.CreateInstance(GetType(OM_BillsDepDetls).Assembly.GetType("WELNONO.BRS_OM." & strClass))
    End Function

    Private Shared Function SetToDB(ByVal strClass As String, ByVal strTag As String, ByVal strUsr As String, ByVal strTables As String, Optional ByVal strMnu As String = "MNU01") As String()
        ' Every screen method here takes a trailing False argument.
        Return Screen(strClass).FnSetToDB(Req(strTag, strUsr, strTables, strMnu), False)
    End Function

    Private Shared Function Fetch(ByVal strClass As String, ByVal strTag As String, ByVal strTables As String, Optional ByVal strMnu As String = "MNU01") As String()
        Return Screen(strClass).FnFetchFrmDB(Req(strTag, "U1", strTables, strMnu), False)
    End Function

    Private Shared Function Post(ByVal strClass As String, ByVal objB As Bill, Optional ByVal strGrid As String = Nothing) As String()
        ' Posting runs as MAKER. A Nothing grid means the default Grid(objB), while the account
        ' grid is always the bill's own.
        Return Screen(strClass).FnPostSetToDB(Req("P", "MAKER", Tables(objB, If(strGrid, Grid(objB)), Accts(objB))), False)
    End Function

    Private Shared Function ApprovalMenu() As String
        Dim strMnu As String = NewKey("M")
        Sql("INSERT INTO TT_tMnuApprv (MnuID, ApprvReq) VALUES (@p0, 'Y')", strMnu)
        Return strMnu
    End Function

    Private Shared Function BillCol(ByVal strCol As String, ByVal strBRDID As String, Optional ByVal strBrID As String = "001") As String
        ' strCol is spliced into the SQL text, so it may be an expression.
        Return Scalar("SELECT " & strCol & " FROM BRS_tBillsReceivDet WHERE BrID = @p0 AND BRDID = @p1", strBrID, strBRDID)
    End Function

    ''' <summary>The pick list's choice of bill strBRDID of branch 001.</summary>
    Private Shared Function Picked(ByVal strBRDID As String) As String
        ' The pick list names the key "Brdid", in a different case from the grid's BRDID.
        Return "<NewDataSet><ITEMDET BrID=""001"" Brdid=""" & strBRDID & """ /></NewDataSet>"
    End Function

    ''' <summary>The rows of the reply's grid (DataGrid1).</summary>
    Private Shared Function GridRows(ByVal strReply As String) As DataTable
        ' DataGrid1 comes back as XML text inside the reply and is parsed again. An empty grid
        ' yields an empty table, not a missing one.
        Dim ds As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(Cell(Reply(strReply), "TBLCONTROL", "DataGrid1"))
        Return If(ds.Tables.Count = 0, New DataTable, ds.Tables(0))
    End Function

    Private Shared Function Queued(ByVal strMnu As String, ByVal strBRDID As String, Optional ByVal strCol As String = "PKID") As String
        ' Deposit queue entries are keyed "001|" plus the BRDID, unlike the account-level key used
        ' for the pending fetch below.
        Return Scalar("SELECT " & strCol & " FROM TT_tUnAuth WHERE MnuID = @p0 AND KeyVal = @p1", strMnu, "001|" & strBRDID)
    End Function

    <Theory>
    <InlineData("OM_BillsDepDetls")>
    <InlineData("OM_BillsDepDetls_BRS")>
    Public Sub InitPageFillsTheBranchAndTheDepositDate(ByVal strClass As String)
        ' A Bill with no keys set is enough; init fills OpBrID and DtOfDep from the session.
        Dim arrRtn() As String = Screen(strClass).FnInitPage(Req("N", "U1", Tables(New Bill)), False)
        Assert.Equal("-1", arrRtn(0))
        Assert.Equal("001", Cell(Reply(arrRtn(1)), "TBLCONTROL", "OpBrID"))
        Assert.Equal("2026-12-15", Cell(Reply(arrRtn(1)), "TBLCONTROL", "DtOfDep"))
    End Sub

    <Theory>
    <InlineData("OM_BillsDepDetls")>
    <InlineData("OM_BillsDepDetls_BRS")>
    Public Sub ModifyFetchListsTheBillsForDeposit(ByVal strClass As String)
        Dim objB As Bill = NewBill()
        ' The M fetch lists exactly the account's one realised, undeposited bill.
        Dim arrRtn() As String = Fetch(strClass, "M", Tables(objB))
        Assert.Equal("-1", arrRtn(0))
        Assert.Equal({objB.InstrNo}, GridRows(arrRtn(1)).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("InstrNo"))).ToArray())
    End Sub

    <Theory>
    <InlineData("OM_BillsDepDetls")>
    <InlineData("OM_BillsDepDetls_BRS")>
    Public Sub ModifyFetchShowsAnEntryPendingForTheAccount(ByVal strClass As String)
        Dim objB As Bill = NewBill()
        ' A pending entry keyed branch|product|account|deposit date, whose DataGrid1 is just
        ' "pending". Getting "pending" back shows M answers the queued screen instead of reading
        ' the bills.
        Sql("INSERT INTO TT_tUnAuth (MnuID, KeyVal, BrID, ScrXML, CrtdBy, Status) VALUES ('MNU01', @p0, '001', '<NewDataSet><TBLCONTROL><DataGrid1>pending</DataGrid1></TBLCONTROL></NewDataSet>', 'MAKER', 'P')", "001|" & objB.BRSPrd & "|" & objB.BRSAcct & "|2026-12-15")
        Dim arrRtn() As String = Fetch(strClass, "M", Tables(objB))
        Assert.Equal("-1", arrRtn(0))
        Assert.Equal("pending", Cell(Reply(arrRtn(1)), "TBLCONTROL", "DataGrid1"))
    End Sub

    <Fact>
    Public Sub ModifyFetchTakesBillsUpToTheDateThatAreNotPostedNorDepositedOnAnotherDay()
        Dim objB As Bill = NewBill()
        Dim strLate As String = "", strPosted As String = "", strOther As String = "", strSameDay As String = ""
        ' Four more bills: one received after the up-to date, one already posted, one deposited on
        ' another day and one deposited on the fetch's own date.
        AddBill(objB, "001", "2026-12-16", strLate)
        AddBill(objB, "001", "2026-12-10", strPosted, , "PostStat = 'Y'")
        AddBill(objB, "001", "2026-12-10", strOther, , "InstrDepDt = '2026-12-14'")
        AddBill(objB, "001", "2026-12-10", strSameDay, , "InstrDepDt = '2026-12-15'")
        Dim arrRtn() As String = Fetch("OM_BillsDepDetls", "M", Tables(objB))
        ' Only the original and the same-day bill are listed. Both sides are ordered so the row
        ' order does not matter.
        Assert.Equal({objB.InstrNo, strSameDay}.Order(), GridRows(arrRtn(1)).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("InstrNo"))).Order())
    End Sub

    <Fact>
    Public Sub BRSVariantTakesTheBillsOfTheBranchRange()
        ' The account's bill is in branch 002 and the extra one in 005. The range 002 to 004 takes
        ' only the first.
        Dim objB As Bill = NewBill("002")
        Dim strOut As String = ""
        AddBill(objB, "005", "2026-12-10", strOut)
        Dim arrRtn() As String = Fetch("OM_BillsDepDetls_BRS", "M", Tables(objB, strFrmBr:="002", strToBr:="004"))
        Assert.Equal({objB.InstrNo}, GridRows(arrRtn(1)).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("InstrNo"))).ToArray())
    End Sub

    <Fact>
    Public Sub FetchRefusesABRSAccountNotStoredOrSentBackForEditing()
        Dim objB As Bill = NewBill()
        ' A BRS account that is not stored answers "1" with V017. After the stored one is sent
        ' back for editing, the V fetch also answers "1".
        Dim arrRtn() As String = Fetch("OM_BillsDepDetls", "M", Tables(objB, strAcct:=NewKey("A")))
        Assert.Equal("1", arrRtn(0))
        Assert.Contains("ID=""V017""", arrRtn(1))
        Sql("UPDATE BRS_tInstEnt SET SendToEdit = 'Y' WHERE AcctID = @p0", objB.BRSAcct)
        Assert.Equal("1", Fetch("OM_BillsDepDetls", "V", Tables(objB))(0))
    End Sub

    <Theory>
    <InlineData("OM_BillsDepDetls")>
    <InlineData("OM_BillsDepDetls_BRS")>
    Public Sub PickingBillsFillsTheGridWithEachBillsAccounts(ByVal strClass As String)
        Dim objB As Bill = NewBill()
        ' Picking a bill fills its grid row. hdnaccdet holds the bill's link rows as XML,
        ' including the savings account.
        Dim arrRtn() As String = Screen(strClass).FnCallFrmUIEvent(Req("M", "U1", Tables(objB, strMulti:=Picked(objB.BRDID))), "Multiselect", "Change", False)
        Assert.Equal("-1", arrRtn(0))
        Dim drRow As DataRow = GridRows(arrRtn(1)).Rows(0)
        Assert.Equal(objB.InstrNo, CStr(drRow("InstrNo")))
        Assert.Contains("AcctID=""" & objB.SBAcct & """", CStr(drRow("hdnaccdet")))
    End Sub

    <Fact>
    Public Sub ABillIsPickedAndSavedByItsBranchAndNumber()
        Dim objB As Bill = NewBill()
        Dim strNo As String = "", strAcct As String = ""
        ' A second bill with the same BRDID but in branch 002, linked to its own account.
        AddBill(objB, "002", "2026-12-10", strNo, strAcct, strBRDID:=objB.BRDID)
        Dim arrRtn() As String = New OM_BillsDepDetls().FnCallFrmUIEvent(Req("M", "U1", Tables(objB, strMulti:=Picked(objB.BRDID))), "Multiselect", "Change", False)
        Dim dtGrid As DataTable = GridRows(arrRtn(1))
        Assert.Equal({objB.InstrNo}, dtGrid.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("InstrNo"))).ToArray())
        ' Picking the 001 bill brings neither the 002 bill nor its account.
        Assert.DoesNotContain(strAcct, CStr(dtGrid.Rows(0)("hdnaccdet")))
        SetToDB("OM_BillsDepDetls", "MC", "MAKER", Tables(objB, Grid(objB), Accts(objB, "9000")))
        ' Saving the 001 grid with 9000 leaves the 002 bill undeposited at 10000.00, so the save
        ' matches rows by branch and number.
        Assert.Equal("|10000.00", BillCol("COALESCE(Deposited, '')", objB.BRDID, "002") & "|" & Scalar("SELECT AcctRealzAmt FROM BRS_tInstrAcctLink WHERE BRID_BRS_tInstrAcctLink = '002' AND BRDID_BRS_tInstrAcctLink = @p0", objB.BRDID))
    End Sub

    <Fact>
    Public Sub PickingAPostedBillShowsItsPendingEntry()
        Dim objB As Bill = NewBill()
        Dim strMnu As String = ApprovalMenu()
        ' Saved under an approval menu, so the deposit waits in the queue.
        SetToDB("OM_BillsDepDetls", "MC", "MAKER", Tables(objB, Grid(objB), Accts(objB)), strMnu)
        Sql("UPDATE BRS_tBillsReceivDet SET PostStat = 'Y' WHERE BrID = '001' AND BRDID = @p0", objB.BRDID)
        Dim arrRtn() As String = New OM_BillsDepDetls().FnCallFrmUIEvent(Req("M", "U1", Tables(objB, strMulti:=Picked(objB.BRDID)), strMnu), "Multiselect", "Change", False)
        ' The bill is marked posted, yet picking it still shows Deposited Yes from its pending
        ' entry.
        Assert.Equal("Yes", CStr(GridRows(arrRtn(1)).Rows(0)("Deposited")))
    End Sub

    <Theory>
    <InlineData("OM_BillsDepDetls")>
    <InlineData("OM_BillsDepDetls_BRS")>
    Public Sub SaveWithoutApprovalDepositsTheBillAndKeepsItsOldState(ByVal strClass As String)
        Dim objB As Bill = NewBill()
        ' Without an approval setting the save answers "-1" with P006.
        Dim arrRtn() As String = SetToDB(strClass, "MC", "MAKER", Tables(objB, Grid(objB), Accts(objB, "9000")))
        Assert.Equal("-1", arrRtn(0))
        Assert.Contains("ID=""P006""", arrRtn(1))
        ' The bill is written at once, deposited on the deposit date, with "Auto" as its approver.
        Assert.Equal("Yes|2026-12-15|Auto", BillCol("CONCAT(Deposited, '|', InstrDepDt, '|', RealzLstApprvdBy)", objB.BRDID))
        Assert.Equal("9000.00", Scalar("SELECT AcctRealzAmt FROM BRS_tInstrAcctLink WHERE BRID_BRS_tInstrAcctLink = '001' AND BRDID_BRS_tInstrAcctLink = @p0", objB.BRDID))
        ' The history row keeps the bill's state before the save, still undeposited, and nothing
        ' is queued.
        Assert.Equal("", Scalar("SELECT COALESCE(Deposited, '') FROM BRS_tBillsDepDetls_H WHERE BRDID = @p0", objB.BRDID))
        Assert.Equal("", Queued("MNU01", objB.BRDID))
    End Sub

    <Theory>
    <InlineData("OM_BillsDepDetls")>
    <InlineData("OM_BillsDepDetls_BRS")>
    Public Sub SaveWithApprovalWritesAndQueuesEachDepositedBill(ByVal strClass As String)
        Dim objB As Bill = NewBill()
        Dim strNo As String = ""
        Dim strOther As String = AddBill(objB, "001", "2026-12-10", strNo)
        Dim strMnu As String = ApprovalMenu()
        ' The second row has Deposited "No". It gets no queue entry and stays undeposited, while
        ' the first is queued with DispFields "Credit|InstrNo" and written as sent for editing by
        ' the maker.
        Dim strGrid As String = "<NewDataSet>" & Row(objB.BRDID, objB.InstrNo) & Row(strOther, strNo, strDeposited:="No") & "</NewDataSet>"
        Dim arrRtn() As String = SetToDB(strClass, "MC", "MAKER", Tables(objB, strGrid, Accts(objB)), strMnu)
        Assert.Equal("-1", arrRtn(0))
        Assert.Equal("Credit|" & objB.InstrNo, Queued(strMnu, objB.BRDID, "DispFields"))
        Assert.Equal("Yes|Y|MAKER", BillCol("CONCAT(Deposited, '|', RealzSendToEdit, '|', RealzLstModBy)", objB.BRDID))
        Assert.Equal("", Queued(strMnu, strOther))
        Assert.Equal("", BillCol("COALESCE(Deposited, '')", strOther))
    End Sub

    <Fact>
    Public Sub SaveRefusesAChequeListedTwice()
        Dim objB As Bill = NewBill()
        ' The same bill listed twice is refused with "0" and "<InstrNo> already exists.", and
        ' nothing is deposited.
        Dim strGrid As String = "<NewDataSet>" & Row(objB.BRDID, objB.InstrNo) & Row(objB.BRDID, objB.InstrNo) & "</NewDataSet>"
        Dim arrRtn() As String = SetToDB("OM_BillsDepDetls", "MC", "MAKER", Tables(objB, strGrid, Accts(objB)))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains(objB.InstrNo & " already exists.", arrRtn(1))
        Assert.Equal("", BillCol("COALESCE(Deposited, '')", objB.BRDID))
    End Sub

    <Theory>
    <InlineData("OM_BillsDepDetls")>
    <InlineData("OM_BillsDepDetls_BRS")>
    Public Sub ApprovalWritesTheApproverAndEmptiesTheQueue(ByVal strClass As String)
        Dim objB As Bill = NewBill()
        Dim strMnu As String = ApprovalMenu()
        SetToDB(strClass, "MC", "MAKER", Tables(objB, Grid(objB), Accts(objB)), strMnu)
        ' Approval answers P003, records the checker, sets RealzApprove Y and clears
        ' RealzSendToEdit, then removes the queue entry.
        Dim arrRtn() As String = SetToDB(strClass, "A", "CHECKER", Tables(objB, Grid(objB), Accts(objB)), strMnu)
        Assert.Equal("-1", arrRtn(0))
        Assert.Contains("ID=""P003""", arrRtn(1))
        Assert.Equal("CHECKER|Y|N", BillCol("CONCAT(RealzLstApprvdBy, '|', RealzApprove, '|', RealzSendToEdit)", objB.BRDID))
        Assert.Equal("", Queued(strMnu, objB.BRDID))
    End Sub

    <Fact>
    Public Sub ApprovalRefusesTheMakerAndWhatIsNotQueued()
        Dim objB As Bill = NewBill()
        Dim strMnu As String = ApprovalMenu()
        Dim strTables As String = Tables(objB, Grid(objB), Accts(objB))
        SetToDB("OM_BillsDepDetls", "MC", "MAKER", strTables, strMnu)
        ' A maker approving their own entry is refused with P007, and the entry stays queued.
        Dim arrRtn() As String = SetToDB("OM_BillsDepDetls", "A", "MAKER", strTables, strMnu)
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""P007""", arrRtn(1))
        Assert.NotEqual("", Queued(strMnu, objB.BRDID))
        ' Under a menu with no queue entry, approval answers P008.
        Assert.Contains("ID=""P008""", SetToDB("OM_BillsDepDetls", "A", "CHECKER", strTables, NewKey("M"))(1))
    End Sub

    <Theory>
    <InlineData("OM_BillsDepDetls")>
    <InlineData("OM_BillsDepDetls_BRS")>
    Public Sub RejectionSendsTheEntryBackToItsMaker(ByVal strClass As String)
        Dim objB As Bill = NewBill()
        Dim strMnu As String = ApprovalMenu()
        SetToDB(strClass, "MC", "MAKER", Tables(objB, Grid(objB), Accts(objB)), strMnu)
        ' Rejection answers P004, marks the queue entry R, and sets RealzReject Y and RealzApprove
        ' N on the bill.
        Dim arrRtn() As String = SetToDB(strClass, "R", "CHECKER", Tables(objB, Grid(objB), Accts(objB)), strMnu)
        Assert.Equal("-1", arrRtn(0))
        Assert.Contains("ID=""P004""", arrRtn(1))
        Assert.Equal("R", Queued(strMnu, objB.BRDID, "Status"))
        Assert.Equal("Y|N", BillCol("CONCAT(RealzReject, '|', RealzApprove)", objB.BRDID))
    End Sub

    <Theory>
    <InlineData("OM_BillsDepDetls")>
    <InlineData("OM_BillsDepDetls_BRS")>
    Public Sub UnauthorisedFetchOpensTheQueuedEntryWithItsBill(ByVal strClass As String)
        Dim objB As Bill = NewBill()
        Dim strMnu As String = ApprovalMenu()
        SetToDB(strClass, "MC", "MAKER", Tables(objB, Grid(objB), Accts(objB)), strMnu)
        ' The U fetch finds the queued entry through the PK_ID sent in Multiselect.
        Dim strMulti As String = "<NewDataSet><ITEMDET PK_ID=""" & Queued(strMnu, objB.BRDID) & """ /></NewDataSet>"
        Dim arrRtn() As String = Fetch(strClass, "U", Tables(objB, strMulti:=strMulti), strMnu)
        Assert.Equal("-1", arrRtn(0))
        ' The reply restores the savings account in the account grid and Deposited Yes in the bill
        ' grid.
        Assert.Contains(objB.SBAcct, Cell(Reply(arrRtn(1)), "TBLCONTROL", "GrdActDet_GrdXml"))
        Assert.Equal("Yes", CStr(GridRows(arrRtn(1)).Rows(0)("Deposited")))
    End Sub

    <Theory>
    <InlineData("OM_BillsDepDetls")>
    <InlineData("OM_BillsDepDetls_BRS")>
    Public Sub ViewListsTheBillsOfTheAccountOrAnswersV017(ByVal strClass As String)
        Dim objB As Bill = NewBill()
        ' V lists a bill even when it is posted. Once its InstrDt moves past the up-to date, V
        ' answers "0" with V017.
        Sql("UPDATE BRS_tBillsReceivDet SET PostStat = 'Y' WHERE BrID = '001' AND BRDID = @p0", objB.BRDID)
        Dim arrRtn() As String = Fetch(strClass, "V", Tables(objB))
        Assert.Equal("-1", arrRtn(0))
        Assert.Equal(objB.InstrNo, CStr(GridRows(arrRtn(1)).Rows(0)("InstrNo")))
        Sql("UPDATE BRS_tBillsReceivDet SET InstrDt = '2026-12-16' WHERE BrID = '001' AND BRDID = @p0", objB.BRDID)
        arrRtn = Fetch(strClass, "V", Tables(objB))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""V017""", arrRtn(1))
    End Sub

    <Theory>
    <InlineData("OM_BillsDepDetls")>
    <InlineData("OM_BillsDepDetls_BRS")>
    Public Sub HistoryShowsTheBillBeforeASave(ByVal strClass As String)
        Dim objB As Bill = NewBill()
        SetToDB(strClass, "MC", "MAKER", Tables(objB, Grid(objB), Accts(objB)))
        ' Each save first writes a history row; its PKID goes in HDU_PK_ID for the H fetch.
        Dim strPKID As String = Scalar("SELECT PKID FROM BRS_tBillsDepDetls_H WHERE BRDID = @p0", objB.BRDID)
        Dim arrRtn() As String = Fetch(strClass, "H", Tables(objB, strPKID:=strPKID))
        Assert.Equal("-1", arrRtn(0))
        Dim drRow As DataRow = GridRows(arrRtn(1)).Rows(0)
        ' The history row shows the bill undeposited (empty Deposited), together with its
        ' accounts.
        Assert.Equal(objB.InstrNo & "|", CStr(drRow("InstrNo")) & "|" & CStr(drRow("Deposited")))
        Assert.Contains(objB.SBAcct, CStr(drRow("hdnaccdet")))
    End Sub

    <Theory>
    <InlineData("OM_BillsDepDetls")>
    <InlineData("OM_BillsDepDetls_BRS")>
    Public Sub PostingPostsTheRealisedBillToBothLedgers(ByVal strClass As String)
        Dim objB As Bill = NewBill()
        Dim arrRtn() As String = Post(strClass, objB)
        Assert.Equal("-1", arrRtn(0))
        ' The ledger header's group ID also appears in the reply message.
        Dim strGrp As String = Scalar("SELECT InsGrpID FROM INT_tInstLdgrHdr WHERE AcctID = @p0", objB.SBAcct)
        Assert.Contains("posted under group ID " & strGrp & ".", arrRtn(1))
        Dim dtFAS As DataTable = Sql("SELECT AcctID, GLHeadID, DrAmt, CrAmt FROM FAS_tTxnDetails WHERE InsGrpID = @p0 AND AcctID IN (@p1, @p2) ORDER BY PKID", strGrp, objB.SBAcct, objB.BRSAcct)
        ' In PKID order, the savings account is credited 10000 on SBDEP and the BRS account is
        ' debited 10000 on BRSCLR.
        Assert.Equal({objB.SBAcct & " SBDEP 0.00 10000.00", objB.BRSAcct & " BRSCLR 10000.00 0.00"}, dtFAS.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)).ToArray())
        ' Both the bill and its link row are marked PostStat Y.
        Assert.Equal("Y|Y", Scalar("SELECT CONCAT(d.PostStat, '|', l.PostStat) FROM BRS_tBillsReceivDet d JOIN BRS_tInstrAcctLink l ON l.BRID_BRS_tInstrAcctLink = d.BrID AND l.BRDID_BRS_tInstrAcctLink = d.BRDID WHERE d.BrID = '001' AND d.BRDID = @p0", objB.BRDID))
        ' After posting, the reply's BRSAcctID is emptied.
        Assert.Equal("", Cell(Reply(arrRtn(1)), "BRS_tBillsReceivDet", "BRSAcctID"))
    End Sub

    <Theory>
    <InlineData("OM_BillsDepDetls")>
    <InlineData("OM_BillsDepDetls_BRS")>
    Public Sub TwoBillsInTheGridArePostedEachToItsOwnAccount(ByVal strClass As String)
        Dim objB As Bill = NewBill()
        Dim strNo As String = "", strSB As String = ""
        Dim strOther As String = AddBill(objB, "001", "2026-12-10", strNo, strSB)
        ' A second link row realises the other bill's 10000 to its own savings account.
        Dim strAccts As String = Accts(objB).Replace("</NewDataSet>", "<ITEMDET BRDID_BRS_tInstrAcctLink=""" & strOther & """ BRID_BRS_tInstrAcctLink=""001"" PrdID=""" & objB.SBPrd & """ AcctID=""" & strSB & """ OprtnID=""" & objB.Opr & """ AcctRealzAmt=""10000"" /></NewDataSet>")
        Dim strTables As String = Tables(objB, "<NewDataSet>" & Row(objB.BRDID, objB.InstrNo) & Row(strOther, strNo) & "</NewDataSet>", strAccts)
        ' The checker approves the deposit and then posts it on the same screen.
        Dim strMnu As String = ApprovalMenu()
        SetToDB(strClass, "MC", "MAKER", strTables, strMnu)
        Dim objScreen As Object = Screen(strClass)
        ' The same screen object approves and then posts, so anything the approval leaves on the
        ' instance carries into the posting.
        Assert.Equal("-1", CStr(objScreen.FnSetToDB(Req("A", "CHECKER", strTables, strMnu), False)(0)))
        Dim arrRtn() As String = objScreen.FnPostSetToDB(Req("P", "CHECKER", strTables, strMnu), False)
        Assert.Equal("-1", arrRtn(0))
        ' In MySQL a comparison counts as 1 or 0, so each SUM counts one account's headers. "1|1"
        ' means one header per bill.
        Assert.Equal("1|1", Scalar("SELECT CONCAT(SUM(AcctID = @p0), '|', SUM(AcctID = @p1)) FROM INT_tInstLdgrHdr WHERE AcctID IN (@p0, @p1)", objB.SBAcct, strSB))
    End Sub

    <Theory>
    <InlineData("OM_BillsDepDetls")>
    <InlineData("OM_BillsDepDetls_BRS")>
    Public Sub PostingAddsTheProductChargesAndTheCommission(ByVal strClass As String)
        Dim objB As Bill = NewBill()
        ' The second 50 is taken as already added (the charge head then owes 50).
        Sql("INSERT INTO SAM_tPrdChrg VALUES (@p0, @p1, @p2, 'BCHK', '2026-01-01', 50, 0, 0, 0, 0, '3'), (@p3, @p1, @p2, 'BCHK', '2026-01-01', 50, 0, 0, 0, 0, '3'), (@p4, @p1, @p2, 'BCHK', '2026-01-01', 30, 0, 0, 0, 0, '3')", NewKey("G"), objB.SBPrd, objB.Opr, NewKey("H"), NewKey("I"))
        ' INSERT IGNORE keeps any existing commission setup under these fixed keys. The setup
        ' debits BRSCLR on the BRS side and credits COMMINC on the GL side.
        Sql("INSERT IGNORE INTO BRS_tCommSetup VALUES ('BRSComm', 1, '', 'BRSCOMM', 'COMM', 'Debit', 'BRS', '3', 'Commission', 'BRSCLR', 'Bills clearing', 'BCHK', 'Collection', 'D', 'JV', 'Commission'), " &
            "('BRSComm', 2, 'GLCOMM', 'COMMINC', 'COMM', 'Credit', 'GL', '3', 'Commission', 'COMMINC', 'Commission income', 'BCHK', 'Collection', 'C', 'JV', 'Commission')")
        Dim arrRtn() As String = Post(strClass, objB, Grid(objB, strComm:="100"))
        Assert.Equal("-1", arrRtn(0))
        Dim strGrp As String = Scalar("SELECT InsGrpID FROM INT_tInstLdgrHdr WHERE AcctID = @p0", objB.SBAcct)
        Dim dtFAS As DataTable = Sql("SELECT GLHeadID, DrAmt, CrAmt FROM FAS_tTxnDetails WHERE InsGrpID = @p0 ORDER BY PKID", strGrp)
        ' Charges are 50 + 30 = 80 credited to SBCHG, so the savings principal is 10000 − 80 =
        ' 9920 on SBDEP. The 10000 BRSCLR debit is followed by a 100 commission debit on BRSCLR
        ' and a 100 credit to COMMINC.
        Assert.Equal({"SBCHG 0.00 80.00", "SBDEP 0.00 9920.00", "BRSCLR 10000.00 0.00", "BRSCLR 100.00 0.00", "COMMINC 0.00 100.00"}, dtFAS.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)).ToArray())
    End Sub

    <Theory>
    <InlineData("OM_BillsDepDetls")>
    <InlineData("OM_BillsDepDetls_BRS")>
    Public Sub PostingOfAWaivedOtherBankChargeRecordsWhoPostedEachSide(ByVal strClass As String)
        Dim objB As Bill = NewBill()
        ' The other-bank charge setup credits OBCPAY on the GL side; the grid sends a charge of 40
        ' with the waiver set.
        Sql("INSERT IGNORE INTO BRS_tCommSetup VALUES ('BRSOthBnkCom', 1, '', 'BRSOBC', 'COMM', 'Debit', 'BRS', '4', 'Other bank charge', 'BRSCLR', 'Bills clearing', 'BCHK', 'Collection', 'D', 'JV', 'Other bank charge'), " &
            "('BRSOthBnkCom', 2, 'GLCOMM', 'OBCPAY', 'COMM', 'Credit', 'GL', '4', 'Other bank charge', 'OBCPAY', 'Other bank charges payable', 'BCHK', 'Collection', 'C', 'JV', 'Other bank charge')")
        Dim arrRtn() As String = Post(strClass, objB, Grid(objB, strOBChrg:="40", strWaive:="Y"))
        Assert.Equal("-1", arrRtn(0))
        Dim strGrp As String = Scalar("SELECT InsGrpID FROM INT_tInstLdgrHdr WHERE AcctID = @p0", objB.SBAcct)
        ' The waived charge still posts a 40 credit to OBCPAY.
        Assert.Equal("OBCPAY 0.00 40.00", Scalar("SELECT CONCAT_WS(' ', GLHeadID, DrAmt, CrAmt) FROM FAS_tTxnDetails WHERE InsGrpID = @p0 AND GLHeadID = 'OBCPAY'", strGrp))
        ' No header of the group has an approver other than MAKER, so both sides record the user
        ' who posted.
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM INT_tInstLdgrHdr WHERE InsGrpID = @p0 AND COALESCE(LstApprvdBy, '') <> 'MAKER'", strGrp))
    End Sub

    <Theory>
    <InlineData("OM_BillsDepDetls")>
    <InlineData("OM_BillsDepDetls_BRS")>
    Public Sub PostingWithoutGLHeadsNamesTheInstrumentAndPostsNothing(ByVal strClass As String)
        Dim objB As Bill = NewBill(blnHeads:=False)
        ' Without GL heads the posting answers "0" and names the instrument, writes no ledger
        ' header and leaves the bill unposted.
        Dim arrRtn() As String = Post(strClass, objB)
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("Posting failed for " & objB.InstrNo, arrRtn(1))
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM INT_tInstLdgrHdr WHERE AcctID IN (@p0, @p1)", objB.SBAcct, objB.BRSAcct))
        Assert.Equal("N", BillCol("PostStat", objB.BRDID))
    End Sub

    <Theory>
    <InlineData("OM_BillsDepDetls")>
    <InlineData("OM_BillsDepDetls_BRS")>
    Public Sub ListItemsAreThoseOfThePurpose(ByVal strClass As String)
        Dim strPurpose As String = NewKey("L")
        ' No column list is given, so the values follow the column order Purpose, ItemID,
        ' ItemDesc, SeqOrder.
        Sql("INSERT INTO TT_tListItem VALUES (@p0, 'Yes', 'Deposited', 1)", strPurpose)
        Dim ds As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(Screen(strClass).FnRtnListItem(strPurpose, Req("N", "U1", "")))
        Assert.Equal("Yes|Deposited", CStr(ds.Tables(0).Rows(0)("ItemID")) & "|" & CStr(ds.Tables(0).Rows(0)("ItemDesc")))
    End Sub

    <Theory>
    <InlineData("OM_BillsDepDetls")>
    <InlineData("OM_BillsDepDetls_BRS")>
    Public Sub DeleteAnswersNothing(ByVal strClass As String)
        ' Delete answers Nothing instead of an array.
        Assert.Null(Screen(strClass).FnDeleteFrmDB(Req("D", "U1", Tables(NewBill())), False))
    End Sub
End Class
