Imports WELNONO.BRS_OM

''' <summary>
''' The bills receivable status screens (OM_BillsRecStat, _CCC, _EMP): a bill entered on the bills
''' receivable entry screen is chosen, realised (its status, charges and the accounts' amounts),
''' approved or rejected, viewed, and posted to the ledger by FnPostSetToDB.
''' </summary>
Public Class OM_BillsRecStatTests
    ''' <summary>The keys of one bill of a BRS account, linked to a savings account.</summary>
    Private Class Bill
        ''' <summary>
        ''' Each key comes from NewKey with its own prefix. Br, BRSPrd and BRSAcct identify the
        ''' bill's BRS account, and Opr and SBAcct identify the savings account it is linked
        ''' through. InstrNo is the cheque number that later turns up as TxnChqNo in the ledger
        ''' detail rows.
        ''' </summary>
        Public Br, BRSPrd, BRSAcct, Opr, SBPrd, SBAcct, InstrNo As String
    End Class

    ''' <summary>
    ''' A savings product and a BRS product with GL heads for a fresh operation, a BRS account, and
    ''' a bill of 1500 deposited on 2026-12-14 entered (without approval) on the entry screen.
    ''' </summary>
    Private Shared Function NewBill(Optional ByVal blnHeads As Boolean = True) As Bill
        ' The bill is always stored under BRDID 1, and Accts, Grid and Realz all rely on that
        ' number.
        Dim b As New Bill With {.Br = NewKey("B"), .BRSPrd = NewKey("P"), .BRSAcct = NewKey("A"), .Opr = NewKey("O"), .SBPrd = NewKey("S"), .SBAcct = NewKey("C"), .InstrNo = NewKey("N")}
        ' Both products go in one statement. Their PrdType values, SB and BRS, are what the
        ' posting test later expects in the ledger header's Ldgr column.
        Sql("INSERT INTO SAM_tProduct (PrdID, PrdName, PrdType, PrdCatgy) VALUES (@p0, 'Savings', 'SB', 'DEP'), (@p1, 'Bills', 'BRS', 'BRS')", b.SBPrd, b.BRSPrd)
        Sql("INSERT INTO SAM_tOperation VALUES (@p0, 'Credit', 'Deposit')", b.Opr)
        If blnHeads Then
            ' Two heads are added for the same operation and option BCHK: the savings product is
            ' credited ('C', head SBDEP) and the BRS product is debited ('D', head BRSCLR). With
            ' blnHeads False these rows are missing, and the status screens answer V716 on save
            ' and P037 on posting.
            Sql("INSERT INTO SAM_tOprsOptions (OprID, PrdID, SetlmntOptnID, SetlmntOptnName, OptnTypeID, OptnType, GLHeadID, GLHeadName, GLHeadIDCD, MainHead, SeqOrder) VALUES " &
                "(@p0, @p1, 'BCHK', 'Collection', '1', 'Principal', 'SBDEP', 'Deposits', 'C', 'Y', 1), (@p0, @p2, 'BCHK', 'Collection', '1', 'Principal', 'BRSCLR', 'Bills clearing', 'D', 'Y', 1)", b.Opr, b.SBPrd, b.BRSPrd)
        End If
        ' The account name stored here is what the modify fetch returns as AccountName.
        Sql("INSERT INTO BRS_tInstEnt (BrID, PrdID, AcctID, AcctName) VALUES (@p0, @p1, @p2, 'Bills account')", b.Br, b.BRSPrd, b.BRSAcct)
        ' INSERT IGNORE seeds the IGRP sequence of branch 001 only when that row is missing, so a
        ' second NewBill does not fail on a duplicate key.
        Sql("INSERT IGNORE INTO TT_tSequence (Purpose, BrID, NextVal) VALUES ('IGRP', '001', 1)")
        ' The entry request carries one bill of amount 1500 under BRDID 1, linked to the savings
        ' account through the operation. HDU_PK_ID and the accounts grid are left empty.
        Dim strEntry As String = "<BRS_tBillsReceivDet><BrID>" & b.Br & "</BrID><BRDID>1</BRDID><InstrNo>" & b.InstrNo & "</InstrNo><InstrAmt>1500</InstrAmt><InstrDt>2026-12-10</InstrDt><InstrDepDt>2026-12-14</InstrDepDt><DrawnBnk>SBI</DrawnBnk><DrawnBr>MAIN</DrawnBr><BRSPrdId>" & b.BRSPrd & "</BRSPrdId><BRSAcctID>" & b.BRSAcct & "</BRSAcctID></BRS_tBillsReceivDet>" &
            "<BRS_tInstrAcctLink><BRID_BRS_tInstrAcctLink>" & b.Br & "</BRID_BRS_tInstrAcctLink><OprtnID>" & b.Opr & "</OprtnID><AcctID>" & b.SBAcct & "</AcctID></BRS_tInstrAcctLink>" &
            "<TBLCONTROLDEF><HDU_PK_ID /></TBLCONTROLDEF><TBLCONTROL><OprBrID /><GrdActDet_GrdXml /></TBLCONTROL>"
        ' The entry screen reports success as "-1" in the first element, so setup stops here if
        ' the bill is refused.
        Assert.Equal("-1", New OM_BillsReceivableEntry().FnSetToDB(Req("NC", "MAKER", strEntry, "BILLREC"), False)(0))
        Return b
    End Function

    ''' <summary>The accounts of the bill: the savings account realises strAmt.</summary>
    Private Shared Function Accts(ByVal b As Bill, ByVal strAmt As String) As String
        ' One ITEMDET, written as attributes, for BRDID 1 of the bill's branch. strAmt is the
        ' realised amount; passing 1000 against the 1500 bill is how the V717 refusal is reached.
        Return "<NewDataSet><ITEMDET BRDID_BRS_tInstrAcctLink=""1"" BRID_BRS_tInstrAcctLink=""" & b.Br & """ OprtnId=""" & b.Opr & """ AcctID=""" & b.SBAcct & """ PrdID=""" & b.SBPrd & """ AcctRealzAmt=""" & strAmt & """ OprType=""Deposit"" PrdType=""SB"" /></NewDataSet>"
    End Function

    ''' <summary>The grid of the realisation: the bill with its status and its accounts (hdnaccdet) in an element.</summary>
    Private Shared Function Grid(ByVal b As Bill, Optional ByVal strStat As String = "Realised", Optional ByVal strAmt As String = "1500", Optional ByVal intRows As Integer = 1, Optional ByVal strComm As String = "0") As String
        ' The accounts XML sits in a CDATA section, so its quotes and angle brackets reach
        ' hdnaccdet as text. The account name likewise carries escaped angle brackets. strComm
        ' becomes CommAmt, while other bank charges stay 0 and are not waived.
        Dim strRow As String = "<ITEMDET><BrID>" & b.Br & "</BrID><BRDID>1</BRDID><BRSPrdId>" & b.BRSPrd & "</BRSPrdId><BRSAcctID>" & b.BRSAcct & "</BRSAcctID><AccountName>Bills &lt;BRS&gt; account</AccountName><InstrNo>" & b.InstrNo & "</InstrNo><InstrDt>2026-12-10</InstrDt><InstrAmt>1500.00</InstrAmt><InstrDepDt>2026-12-14</InstrDepDt><DrawnBnk>SBI</DrawnBnk><DrawnBr>MAIN</DrawnBr>" &
            "<InstrStat>" & strStat & "</InstrStat><InstrStatDt>2026-12-15</InstrStatDt><CommAmt>" & strComm & "</CommAmt><OthBnkChrg>0</OthBnkChrg><WaiveOthBnkChrg>N</WaiveOthBnkChrg><hdnaccdet><![CDATA[" & Accts(b, strAmt) & "]]></hdnaccdet></ITEMDET>"
        ' Every repeated row is identical. With intRows 2 the same cheque appears twice, which is
        ' the case ChequeListedTwiceIsRefused expects to be refused.
        Return "<NewDataSet>" & String.Concat(Enumerable.Repeat(strRow, intRows)) & "</NewDataSet>"
    End Function

    ''' <summary>
    ''' Builds the request tables of the status screens. strGrid goes into DataGrid1, strMulti into
    ''' Multiselect and strPKID into HDU_PK_ID. strValueDt fills both the header's Valuedate and the
    ''' control's ValueDate.
    ''' </summary>
    Private Shared Function Tables(ByVal b As Bill, Optional ByVal strGrid As String = "", Optional ByVal strMulti As String = "", Optional ByVal strPKID As String = "", Optional ByVal strValueDt As String = "2026-12-15") As String
        ' SecurityElement.Escape turns <, >, &, and quotes into entities, so the grid and the
        ' selection travel as element text rather than nested elements. GrdActDet_GrdXml gets the
        ' 1500 accounts only when a grid is given.
        Return "<BRS_tBillsReceivDet><BrID>" & b.Br & "</BrID><BRSPrdId>" & b.BRSPrd & "</BRSPrdId><BRSAcctID>" & b.BRSAcct & "</BRSAcctID><InstrDepDt>2026-12-14</InstrDepDt><UptoDate>2026-12-15</UptoDate><FrmBrID>" & b.Br & "</FrmBrID><ToBrID>" & b.Br & "</ToBrID><CMPID /><Valuedate>" & strValueDt & "</Valuedate></BRS_tBillsReceivDet>" &
            "<BRS_tInstrAcctLink><BRID_BRS_tInstrAcctLink /><OprtnID /><AcctID /></BRS_tInstrAcctLink><TBLCONTROLDEF><HDU_PK_ID>" & strPKID & "</HDU_PK_ID></TBLCONTROLDEF>" &
            "<TBLCONTROL><OpBrID /><TransDate /><UptoDate>2026-12-15</UptoDate><ValueDate>" & strValueDt & "</ValueDate><FromDate>2026-12-01</FromDate><ToDate>2026-12-15</ToDate><DataGrid1>" & Security.SecurityElement.Escape(strGrid) & "</DataGrid1>" &
            "<GrdActDet_GrdXml>" & If(strGrid = "", "", Security.SecurityElement.Escape(Accts(b, "1500"))) & "</GrdActDet_GrdXml><Multiselect>" & Security.SecurityElement.Escape(strMulti) & "</Multiselect></TBLCONTROL>"
    End Function

    ''' <summary>
    ''' Creates a screen by class name through reflection on the assembly of OM_BillsRecStat, so one
    ''' theory can run against all three classes. The result is Object, so the FnSetToDB and
    ''' FnFetchFrmDB calls on it are late-bound, which VB allows only with Option Strict Off.
    ''' </summary>
    Private Shared Function Scr(ByVal strClass As String) As Object
        Return Activator.CreateInstance(GetType(OM_BillsRecStat).Assembly.GetType("WELNONO.BRS_OM." & strClass))
    End Function

    ''' <summary>
    ''' blnOverride is passed as FnSetToDB's second argument. With False the save answers "0" with
    ''' P002 and stores nothing, so the True default is what lets the other tests' saves go through.
    ''' </summary>
    Private Shared Function SetToDB(ByVal strClass As String, ByVal strTag As String, ByVal strUsr As String, ByVal strTables As String, Optional ByVal strMnu As String = "BILLSTAT", Optional ByVal blnOverride As Boolean = True) As String()
        Return Scr(strClass).FnSetToDB(Req(strTag, strUsr, strTables, strMnu), blnOverride)
    End Function

    ''' <summary>
    ''' Fetches always run as CHECKER, with False as FnFetchFrmDB's second argument.
    ''' </summary>
    Private Shared Function Fetch(ByVal strClass As String, ByVal strTag As String, ByVal strTables As String, Optional ByVal strMnu As String = "BILLSTAT") As String()
        Return Scr(strClass).FnFetchFrmDB(Req(strTag, "CHECKER", strTables, strMnu), False)
    End Function

    ''' <summary>The first table of the grid in DataGrid1 of a reply.</summary>
    Private Shared Function GridOf(ByVal strReply As String) As DataTable
        ' DataGrid1 holds XML as text. FnXMLToDS parses it, and the first table holds the grid
        ' rows.
        Return New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(Cell(Reply(strReply), "TBLCONTROL", "DataGrid1")).Tables(0)
    End Function

    ''' <summary>
    ''' Registers a fresh menu with ApprvReq 'Y'. Saves made under this menu wait in TT_tUnAuth for
    ''' a checker instead of changing the bill, whereas the default BILLSTAT menu lets them through
    ''' at once.
    ''' </summary>
    Private Shared Function ApprovalMenu() As String
        Dim strMnu As String = NewKey("M")
        Sql("INSERT INTO TT_tMnuApprv (MnuID, ApprvReq) VALUES (@p0, 'Y')", strMnu)
        Return strMnu
    End Function

    ''' <summary>The bill's realisation as stored: status, date, approval and the account's realised amount.</summary>
    Private Shared Function Realz(ByVal b As Bill) As String
        ' IFNULL turns each missing column into an empty string, and CONCAT_WS keeps every
        ' separator, so five values always give four bars. The join matches the account link on
        ' branch and BRDID. For example, a realisation without approval reads as "Realised|<status
        ' date>|Y|Auto|1500.00".
        Return Scalar("SELECT CONCAT_WS('|', IFNULL(d.InstrStat, ''), IFNULL(d.InstrStatDt, ''), IFNULL(d.RealzApprove, ''), IFNULL(d.RealzLstApprvdBy, ''), IFNULL(l.AcctRealzAmt, '')) FROM BRS_tBillsReceivDet d JOIN BRS_tInstrAcctLink l ON l.BRID_BRS_tInstrAcctLink = d.BrID AND l.BRDID_BRS_tInstrAcctLink = d.BRDID WHERE d.BrID = @p0 AND d.BRDID = '1'", b.Br)
    End Function

    ''' <summary>
    ''' The Realz value when status, date, approval, approver and realised amount are all empty,
    ''' which is the state NewBill leaves behind.
    ''' </summary>
    Private Const strUnrealised As String = "||||"

    <Theory, InlineData("OM_BillsRecStat"), InlineData("OM_BillsRecStat_CCC")>
    Public Sub InitPageFillsBranchAndDates(ByVal strClass As String)
        ' The request is sent with an empty branch. The second element of FnInitPage's result is
        ' the reply, whose branch fields the screen fills with 001.
        Dim ds As DataSet = Reply(Scr(strClass).FnInitPage(Req("N", "U1", Tables(New Bill With {.Br = ""})), False)(1))
        Assert.Equal("001", Cell(ds, "BRS_tBillsReceivDet", "BrID"))
        Assert.Equal("001", Cell(ds, "TBLCONTROL", "OpBrID"))
        Assert.Equal("2026-12-15", Cell(ds, "TBLCONTROL", "TransDate"))
    End Sub

    <Theory, InlineData("OM_BillsRecStat"), InlineData("OM_BillsRecStat_CCC"), InlineData("OM_BillsRecStat_EMP")>
    Public Sub ModifyFetchListsTheEnteredBillsThatWaitForRealisation(ByVal strClass As String)
        Dim b As Bill = NewBill()
        ' The "M" fetch lists the bill under its product and account. AccountName is the name
        ' stored in BRS_tInstEnt, and the amount comes back with two decimals.
        Dim dtGrid As DataTable = GridOf(Fetch(strClass, "M", Tables(b))(1))
        Assert.Equal(1, dtGrid.Rows.Count)
        Assert.Equal(b.InstrNo & "|1500.00|" & b.BRSAcct & "|Bills account", String.Join("|", dtGrid.Rows(0)("InstrNo"), dtGrid.Rows(0)("InstrAmt"), dtGrid.Rows(0)("AccountID"), dtGrid.Rows(0)("AccountName")))
    End Sub

    <Theory, InlineData("OM_BillsRecStat"), InlineData("OM_BillsRecStat_CCC")>
    Public Sub ChoosingBillsBuildsTheGridWithTheirAccounts(ByVal strClass As String)
        Dim b As Bill = NewBill()
        ' Firing OnChange on Multiselect with one chosen bill (branch, BRDID 1, account) makes the
        ' screen return a DataGrid1 row for it. That row's hdnaccdet holds the bill's linked
        ' accounts as XML.
        Dim arrRtn() As String = Scr(strClass).FnCallFrmUIEvent(Req("M", "MAKER", Tables(b, strMulti:="<NewDataSet><ITEMDET><BrID>" & b.Br & "</BrID><BRDID>1</BRDID><AccountID>" & b.BRSAcct & "</AccountID></ITEMDET></NewDataSet>")), "Multiselect", "OnChange", False)
        Assert.Equal("-1", arrRtn(0))
        Dim drRow As DataRow = GridOf(arrRtn(1)).Rows(0)
        Assert.Equal(b.InstrNo, CStr(drRow("InstrNo")))
        ' hdnaccdet is XML text inside the grid, so it is parsed a second time to reach the
        ' account row.
        Dim drAcct As DataRow = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(drRow("hdnaccdet")).Tables(0).Rows(0)
        Assert.Equal(b.SBAcct & "|" & b.Opr & "|Deposit", String.Join("|", drAcct("AcctID"), drAcct("OprtnId"), drAcct("OprType")))
    End Sub

    <Fact>
    Public Sub PreApprovalOfTheGridOpensTheAuthorizePage()
        ' No request is needed: PREAPPROVE on FXMULTIGRID answers with the page name alone.
        Dim arrRtn() As String = New OM_BillsRecStat().FnCallFrmUIEvent("", "FXMULTIGRID", "PREAPPROVE", False)
        Assert.Equal({"-1", "Authorize"}, arrRtn)
    End Sub

    <Theory, InlineData("OM_BillsRecStat"), InlineData("OM_BillsRecStat_CCC"), InlineData("OM_BillsRecStat_EMP")>
    Public Sub SaveWithoutConfirmationAsksAndWritesNothing(ByVal strClass As String)
        Dim b As Bill = NewBill()
        ' Without the override flag the screen answers "0" with P002, and Realz shows that nothing
        ' was stored.
        Dim arrRtn() As String = SetToDB(strClass, "MC", "MAKER", Tables(b, Grid(b)), blnOverride:=False)
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""P002""", arrRtn(1))
        Assert.Equal(strUnrealised, Realz(b))
    End Sub

    <Theory, InlineData("OM_BillsRecStat", "P020"), InlineData("OM_BillsRecStat_CCC", "P020"), InlineData("OM_BillsRecStat_EMP", "P001")>
    Public Sub RealisationWithoutApprovalIsRecordedAndPostsTheLedgerTheScreenBuilds(ByVal strClass As String, ByVal strMsg As String)
        Dim b As Bill = NewBill()
        ' Here the override is on and there is no approval menu, so the realisation is stored at
        ' once. The non-EMP screens stamp RealzApprove Y and approver Auto, while _EMP leaves both
        ' empty, which is the reason for the If in the expected value.
        Dim arrRtn() As String = SetToDB(strClass, "MC", "MAKER", Tables(b, Grid(b)))
        Assert.Equal("-1", arrRtn(0))
        Assert.Contains("ID=""" & strMsg & """", arrRtn(1))
        Assert.Equal("Realised|2026-12-15|" & If(strClass.EndsWith("EMP"), "|", "Y|Auto") & "|1500.00", Realz(b))

        ' Posting receives the same grid. The group ID is then read back from the savings
        ' account's ledger header and must appear in the reply text.
        arrRtn = Scr(strClass).FnPostSetToDB(Req("MC", "MAKER", Tables(b, Grid(b)), "BILLSTAT"), False)
        Assert.Equal("-1", arrRtn(0))
        Dim strGrp As String = Scalar("SELECT InsGrpID FROM INT_tInstLdgrHdr WHERE AcctID = @p0", b.SBAcct)
        Assert.Contains("posted under group ID " & strGrp & ".", arrRtn(1))
        ' Ordering by header PKID puts the savings row first. The savings account is credited 1500
        ' under SBDEP and the BRS account debited 1500 under BRSCLR, and both rows carry the
        ' cheque number.
        Dim dtDet As DataTable = Sql("SELECT h.AcctID, h.Ldgr, d.OptnID, d.Amount, d.TxnType, d.TxnChqNo FROM INT_tInstLdgrHdr h JOIN INT_tInstLdgrDet d ON d.HdrPKID = h.PKID WHERE h.InsGrpID = @p0 AND h.AcctID IN (@p1, @p2) ORDER BY h.PKID", strGrp, b.SBAcct, b.BRSAcct)
        Assert.Equal({b.SBAcct, "SB", "SBDEP", "1500.00", "C", b.InstrNo}, dtDet.Rows(0).ItemArray.Select(Function(o) CStr(o)).ToArray())
        Assert.Equal({b.BRSAcct, "BRS", "BRSCLR", "1500.00", "D", b.InstrNo}, dtDet.Rows(1).ItemArray.Select(Function(o) CStr(o)).ToArray())
        ' The FAS rows of the group balance: debits 1500 against credits 1500.
        Assert.Equal("1500.00|1500.00", Scalar("SELECT CONCAT(SUM(DrAmt), '|', SUM(CrAmt)) FROM FAS_tTxnDetails WHERE InsGrpID = @p0 AND AcctID IN (@p1, @p2)", strGrp, b.SBAcct, b.BRSAcct))
    End Sub

    <Theory, InlineData("OM_BillsRecStat"), InlineData("OM_BillsRecStat_CCC"), InlineData("OM_BillsRecStat_EMP")>
    Public Sub CommissionIsTakenFromTheAccountAndPostedOnItsTwoSides(ByVal strClass As String)
        Dim b As Bill = NewBill()
        ' Two commission setup rows: row 1 debits BRSCOMM on the BRS side, and row 2 credits
        ' COMMINC through the GL head. INSERT IGNORE lets every theory case reuse them.
        Sql("INSERT IGNORE INTO BRS_tCommSetup VALUES ('BRSComm', 1, '', 'BRSCOMM', 'COMM', 'Debit', 'BRS', '3', 'Commission', 'BRSCLR', 'Bills clearing', 'BCHK', 'Collection', 'D', 'JV', 'Commission'), " &
            "('BRSComm', 2, 'GLCOMM', 'COMMINC', 'COMM', 'Credit', 'GL', '3', 'Commission', 'COMMINC', 'Commission income', 'BCHK', 'Collection', 'C', 'JV', 'Commission')")
        ' Posting is called directly with a commission of 100 and no earlier save. The grid row's
        ' Realised status is enough for it to post.
        Dim arrRtn() As String = Scr(strClass).FnPostSetToDB(Req("MC", "MAKER", Tables(b, Grid(b, strComm:="100")), "BILLSTAT"), False)
        Assert.Equal("-1", arrRtn(0))
        Dim strGrp As String = Scalar("SELECT InsGrpID FROM INT_tInstLdgrHdr WHERE AcctID = @p0", b.SBAcct)
        Dim dtDet As DataTable = Sql("SELECT h.AcctID, d.Amount, d.TxnType FROM INT_tInstLdgrHdr h JOIN INT_tInstLdgrDet d ON d.HdrPKID = h.PKID WHERE h.InsGrpID = @p0 AND d.TxnChqNo = @p1 ORDER BY h.PKID", strGrp, b.InstrNo)
        ' Worked through: a bill of 1500 less commission of 100 credits the savings account 1400
        ' and debits the BRS account 1400. BRSCOMM takes a debit of 100 and COMMINC a credit of
        ' 100. Debits are 1400+100 and credits 1400+100, both 1500, which the next line checks for
        ' the branch.
        Assert.Equal(b.SBAcct & " 1400.00 C|BRSCOMM 100.00 D|" & b.BRSAcct & " 1400.00 D|COMMINC 100.00 C", String.Join("|", dtDet.Rows.Cast(Of DataRow).Select(Function(dr) dr(0) & " " & dr(1) & " " & dr(2))))
        Assert.Equal("1500.00|1500.00", Scalar("SELECT CONCAT(SUM(DrAmt), '|', SUM(CrAmt)) FROM FAS_tTxnDetails WHERE InsGrpID = @p0 AND OprtngBrID = @p1", strGrp, b.Br))
    End Sub

    <Theory, InlineData("OM_BillsRecStat"), InlineData("OM_BillsRecStat_CCC"), InlineData("OM_BillsRecStat_EMP")>
    Public Sub PostingSkipsABillThatIsNotRealisedAndPostsTheNext(ByVal strClass As String)
        Dim b1 As Bill = NewBill(), b2 As Bill = NewBill()
        ' The string replacements drop the first grid's closing tag and the second grid's opening
        ' tag, leaving one NewDataSet with two ITEMDET rows: b1 marked Returned and b2 Realised.
        Dim strGrid As String = Grid(b1, "Returned").Replace("</ITEMDET></NewDataSet>", "</ITEMDET>") & Grid(b2).Replace("<NewDataSet><ITEMDET>", "<ITEMDET>")
        ' The header tables describe b2. The Returned row of b1 is skipped while b2 still posts,
        ' so b1's savings account gets no ledger header.
        Dim arrRtn() As String = Scr(strClass).FnPostSetToDB(Req("MC", "MAKER", Tables(b2, strGrid), "BILLSTAT"), False)
        Assert.Equal("-1", arrRtn(0))
        Assert.Equal(b2.InstrNo, Scalar("SELECT d.TxnChqNo FROM INT_tInstLdgrHdr h JOIN INT_tInstLdgrDet d ON d.HdrPKID = h.PKID WHERE h.AcctID = @p0", b2.SBAcct))
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM INT_tInstLdgrHdr WHERE AcctID = @p0", b1.SBAcct))
    End Sub

    <Theory, InlineData("OM_BillsRecStat"), InlineData("OM_BillsRecStat_CCC"), InlineData("OM_BillsRecStat_EMP")>
    Public Sub PostingAnAccountWhoseOperationHasNoGLHeadsNamesTheBillAndPostsNothing(ByVal strClass As String)
        Dim b As Bill = NewBill(blnHeads:=False)
        ' The bill has no GL heads for its operation. The reply names P037 together with the
        ' cheque number, and neither account gets a ledger header.
        Dim arrRtn() As String = Scr(strClass).FnPostSetToDB(Req("MC", "MAKER", Tables(b, Grid(b)), "BILLSTAT"), False)
        Assert.Contains("ID=""P037""", arrRtn(1))
        Assert.Contains(b.InstrNo, arrRtn(1))
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM INT_tInstLdgrHdr WHERE AcctID IN (@p0, @p1)", b.SBAcct, b.BRSAcct))
    End Sub

    <Theory, InlineData("OM_BillsRecStat", "P020"), InlineData("OM_BillsRecStat_CCC", "P003"), InlineData("OM_BillsRecStat_EMP", "P020")>
    Public Sub RealisationUnderApprovalWaitsUntilTheCheckerApproves(ByVal strClass As String, ByVal strMsg As String)
        Dim b As Bill = NewBill()
        Dim strMnu As String = ApprovalMenu()
        ' Under the approval menu the maker's save answers P001, but the bill stays unrealised
        ' until it is approved.
        Assert.Contains("ID=""P001""", SetToDB(strClass, "MC", "MAKER", Tables(b, Grid(b)), strMnu)(1))
        Assert.Equal(strUnrealised, Realz(b))
        ' Approval by the same MAKER who saved is answered P007.
        Assert.Contains("ID=""P007""", SetToDB(strClass, "A", "MAKER", Tables(b, Grid(b)), strMnu)(1))

        ' The checker's approval applies the queued realisation with approver CHECKER and clears
        ' the menu's row in TT_tUnAuth. Which success message comes back depends on the screen, as
        ' the InlineData shows.
        Dim arrRtn() As String = SetToDB(strClass, "A", "CHECKER", Tables(b, Grid(b)), strMnu)
        Assert.Equal("-1", arrRtn(0))
        Assert.Contains("ID=""" & strMsg & """", arrRtn(1))
        Assert.Equal("Realised|2026-12-15|Y|CHECKER|1500.00", Realz(b))
        Assert.Equal("", Scalar("SELECT PKID FROM TT_tUnAuth WHERE MnuID = @p0", strMnu))
    End Sub

    <Theory, InlineData("OM_BillsRecStat"), InlineData("OM_BillsRecStat_CCC"), InlineData("OM_BillsRecStat_EMP")>
    Public Sub RejectedRealisationLeavesTheBillAsItWasAndCannotBeApproved(ByVal strClass As String)
        Dim b As Bill = NewBill()
        Dim strMnu As String = ApprovalMenu()
        SetToDB(strClass, "MC", "MAKER", Tables(b, Grid(b)), strMnu)
        ' The checker's rejection answers P004, leaves the bill unrealised and writes no
        ' BRS_tBillsReceivDet_H history row. A later approval of the same menu is answered V040.
        Dim arrRtn() As String = SetToDB(strClass, "R", "CHECKER", Tables(b, Grid(b)), strMnu)
        Assert.Equal("-1", arrRtn(0))
        Assert.Contains("ID=""P004""", arrRtn(1))
        Assert.Equal(strUnrealised, Realz(b))
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM BRS_tBillsReceivDet_H WHERE BrID = @p0", b.Br))
        Assert.Contains("ID=""V040""", SetToDB(strClass, "A", "CHECKER", Tables(b, Grid(b)), strMnu)(1))
        Assert.Equal(strUnrealised, Realz(b))
    End Sub

    <Theory, InlineData("OM_BillsRecStat"), InlineData("OM_BillsRecStat_CCC"), InlineData("OM_BillsRecStat_EMP")>
    Public Sub PendingFetchShowsTheQueuedRealisation(ByVal strClass As String)
        Dim b As Bill = NewBill()
        Dim strMnu As String = ApprovalMenu()
        SetToDB(strClass, "MC", "MAKER", Tables(b, Grid(b)), strMnu)
        ' The PKID of the queued realisation is sent both as the selected PK_ID and as HDU_PK_ID.
        ' The "U" fetch then shows the grid as it was queued, with status Realised.
        Dim strPKID As String = Scalar("SELECT PKID FROM TT_tUnAuth WHERE MnuID = @p0", strMnu)
        Dim arrRtn() As String = Fetch(strClass, "U", Tables(b, strMulti:="<NewDataSet><ITEMDET><PK_ID>" & strPKID & "</PK_ID></ITEMDET></NewDataSet>", strPKID:=strPKID), strMnu)
        Assert.Equal("-1", arrRtn(0))
        Assert.Equal("Realised", CStr(GridOf(arrRtn(1)).Rows(0)("InstrStat")))
    End Sub

    <Theory, InlineData("OM_BillsRecStat"), InlineData("OM_BillsRecStat_CCC"), InlineData("OM_BillsRecStat_EMP")>
    Public Sub ViewShowsTheStatusAndHistoryTheStateBeforeTheRealisation(ByVal strClass As String)
        Dim b As Bill = NewBill()
        ' With no approval menu the save realises the bill at once, so the "V" fetch already shows
        ' Realised.
        SetToDB(strClass, "MC", "MAKER", Tables(b, Grid(b)))
        Assert.Equal("Realised", CStr(GridOf(Fetch(strClass, "V", Tables(b))(1)).Rows(0)("InstrStat")))

        ' The realisation writes a history row. Fetching it with "H" shows the state before the
        ' change: an empty InstrStat, but the savings account still present in hdnaccdet.
        Dim strPKID As String = Scalar("SELECT PKID FROM BRS_tBillsReceivDet_H WHERE BrID = @p0", b.Br)
        Dim drHist As DataRow = GridOf(Fetch(strClass, "H", Tables(b, strPKID:=strPKID))(1)).Rows(0)
        Assert.Equal(b.InstrNo & "|", CStr(drHist("InstrNo") & "|" & drHist("InstrStat")))
        Assert.Contains(b.SBAcct, CStr(drHist("hdnaccdet")))
    End Sub

    <Theory, InlineData("OM_BillsRecStat"), InlineData("OM_BillsRecStat_CCC")>
    Public Sub ListItemAnswersTheList(ByVal strClass As String)
        Dim strPurpose As String = NewKey("L")
        ' A list row is stored under a fresh purpose, and FnRtnListItem, called with an empty
        ' second argument, returns it as XML.
        Sql("INSERT INTO TT_tListItem VALUES (@p0, 'Realised', 'Realised', 1)", strPurpose)
        Assert.Contains("<ItemID>Realised</ItemID>", CStr(Scr(strClass).FnRtnListItem(strPurpose, "")))
    End Sub

    ' The rules a realisation rests on; each refusal leaves the bill as it was.

    <Theory, InlineData("OM_BillsRecStat"), InlineData("OM_BillsRecStat_CCC")>
    Public Sub ValueDateBeforeTheDepositIsRefused(ByVal strClass As String)
        Dim b As Bill = NewBill()
        ' A value date earlier than the bill's deposit date is answered "0" with a message that
        ' names the instrument.
        Dim arrRtn() As String = SetToDB(strClass, "MC", "MAKER", Tables(b, Grid(b), strValueDt:="2026-12-01"))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("Value Date For Instrument No " & b.InstrNo & " is not valid.", arrRtn(1))
        Assert.Equal(strUnrealised, Realz(b))
    End Sub

    <Theory, InlineData("OM_BillsRecStat"), InlineData("OM_BillsRecStat_CCC"), InlineData("OM_BillsRecStat_EMP")>
    Public Sub AccountsThatDoNotAddUpToTheBillAreRefused(ByVal strClass As String)
        Dim b As Bill = NewBill()
        ' The account realises 1000 against a bill of 1500, so the amounts do not add up and the
        ' answer is V717.
        Dim arrRtn() As String = SetToDB(strClass, "MC", "MAKER", Tables(b, Grid(b, strAmt:="1000")))
        Assert.Contains("ID=""V717""", arrRtn(1))
        Assert.Equal(strUnrealised, Realz(b))
    End Sub

    <Theory, InlineData("OM_BillsRecStat"), InlineData("OM_BillsRecStat_CCC"), InlineData("OM_BillsRecStat_EMP")>
    Public Sub AccountWithoutGLHeadsIsRefused(ByVal strClass As String)
        Dim b As Bill = NewBill(blnHeads:=False)
        ' On save the missing GL heads give V716, where posting the same bill gives P037.
        Assert.Contains("ID=""V716""", SetToDB(strClass, "MC", "MAKER", Tables(b, Grid(b)))(1))
        Assert.Equal(strUnrealised, Realz(b))
    End Sub

    <Theory, InlineData("OM_BillsRecStat"), InlineData("OM_BillsRecStat_CCC"), InlineData("OM_BillsRecStat_EMP")>
    Public Sub BillAlreadyPostedCannotChange(ByVal strClass As String)
        Dim b As Bill = NewBill()
        ' Setting PostStat to 'Y' marks the bill as posted, and a later realisation is answered
        ' V709.
        Sql("UPDATE BRS_tBillsReceivDet SET PostStat = 'Y' WHERE BrID = @p0", b.Br)
        Assert.Contains("ID=""V709""", SetToDB(strClass, "MC", "MAKER", Tables(b, Grid(b)))(1))
        Assert.Equal(strUnrealised, Realz(b))
    End Sub

    <Theory, InlineData("OM_BillsRecStat"), InlineData("OM_BillsRecStat_CCC")>
    Public Sub ChequeListedTwiceIsRefused(ByVal strClass As String)
        Dim b As Bill = NewBill()
        ' Two identical rows name the same cheque twice, and the reply says that instrument
        ' already exists.
        Dim arrRtn() As String = SetToDB(strClass, "MC", "MAKER", Tables(b, Grid(b, intRows:=2)))
        Assert.Contains("Instrument No " & b.InstrNo & " already exists.", arrRtn(1))
        Assert.Equal(strUnrealised, Realz(b))
    End Sub

    <Theory, InlineData("OM_BillsRecStat"), InlineData("OM_BillsRecStat_CCC"), InlineData("OM_BillsRecStat_EMP")>
    Public Sub BillWithoutStatusIsRefused(ByVal strClass As String)
        Dim b As Bill = NewBill()
        ' An empty status is answered with "1" rather than "0", carrying V005.
        Dim arrRtn() As String = SetToDB(strClass, "MC", "MAKER", Tables(b, Grid(b, strStat:="")))
        Assert.Equal("1", arrRtn(0))
        Assert.Contains("ID=""V005""", arrRtn(1))
    End Sub

    <Theory, InlineData("OM_BillsRecStat"), InlineData("OM_BillsRecStat_CCC"), InlineData("OM_BillsRecStat_EMP")>
    Public Sub FetchNeedsTheAccountAndAProductOfTheScreensGroup(ByVal strClass As String)
        Dim b As Bill = NewBill()
        ' With a blank BRS account the fetch answers "1" with V005.
        Dim arrRtn() As String = Fetch(strClass, "V", Tables(New Bill With {.Br = b.Br, .BRSPrd = b.BRSPrd, .BRSAcct = ""}))
        Assert.Equal("1", arrRtn(0))
        Assert.Contains("ID=""V005""", arrRtn(1))

        ' A fresh menu is placed in group GRPX, a group the bill's BRS product is not tied to in
        ' this setup, and the "M" fetch under it is answered V002.
        Dim strScr As String = NewKey("G")
        Sql("INSERT INTO BRS_tScrGrp VALUES (@p0, 'GRPX')", strScr)
        arrRtn = Fetch(strClass, "M", Tables(b), strScr)
        Assert.Equal("1", arrRtn(0))
        Assert.Contains("ID=""V002""", arrRtn(1))
    End Sub
End Class
