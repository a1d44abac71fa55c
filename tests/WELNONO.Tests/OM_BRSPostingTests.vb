Imports WELNONO.OM_BRS

''' <summary>
''' The BRS posting screens (OM_BRSPosting, _BRS, _CCC): picking instruments builds the grid, and
''' the posting run (mode E) writes the ledger rows that the screen builds.
''' </summary>
Public Class OM_BRSPostingTests
    ''' <summary>The keys of one instrument realised to a savings account.</summary>
    Private Class Instr
        ''' <summary>
        ''' Every field except BRDID is set when the Instr is created. BRDID is filled in afterwards
        ''' from EnterBill, because the bills receivable entry picks it rather than the test.
        ''' </summary>
        Public SBPrd, BRSPrd, Opr, BRSAcct, SBAcct, InstrNo As String
        Public BRDID As String
    End Class

    ''' <summary>
    ''' A savings product and a BRS product with GL heads for a fresh operation (customer side
    ''' strCustCD, contra side D), and one bill of 10000 deposited on 2026-12-14 in branch 001,
    ''' entered through the bills receivable entry and realised to a savings account.
    ''' </summary>
    Private Shared Function NewInstr(Optional ByVal dblComm As Double = 0, Optional ByVal blnHeads As Boolean = True, Optional ByVal strCustCD As String = "C") As Instr
        ' All six keys are set before anything is inserted. The product, operation and option rows
        ' below and EnterBill's request XML all refer to them.
        Dim objI As New Instr With {.SBPrd = NewKey("S"), .BRSPrd = NewKey("B"), .Opr = NewKey("O"), .BRSAcct = NewKey("A"), .SBAcct = NewKey("C"), .InstrNo = NewKey("N")}
        ' The savings product gets PrdType 'SB'. PickingInstrumentsNestsTheirAccountsInTheGrid
        ' later reads this value back as the linked account's PrdType.
        Sql("INSERT INTO SAM_tProduct (PrdID, PrdName, PrdType, PrdCatgy) VALUES (@p0, 'Savings', 'SB', 'DEP'), (@p1, 'Bills', 'BRS', 'BRS')", objI.SBPrd, objI.BRSPrd)
        Sql("INSERT INTO SAM_tOperation VALUES (@p0, 'Credit', 'Credit')", objI.Opr)
        If blnHeads Then
            ' The first two rows are the savings product's Principal head (main head, SeqOrder 1)
            ' and its Interest head (SeqOrder 2), both on the customer side strCustCD. The third
            ' is the BRS product's Principal head on side D. With the default "C", SBDEP is
            ' credited 10000 and BRSCLR is debited 10000, so the vouchers balance. Passing "D"
            ' makes both sides debits, as UnbalancedVouchersAreRefusedAndRolledBack needs. With
            ' blnHeads False no option rows exist, which is the case
            ' InstrumentWithoutGLHeadsIsListedAsFailedAndNothingPosted tests.
            Sql("INSERT INTO SAM_tOprsOptions (OprID, PrdID, SetlmntOptnID, SetlmntOptnName, OptnTypeID, OptnType, GLHeadID, GLHeadName, GLHeadIDCD, MainHead, SeqOrder) VALUES " &
                "(@p0, @p1, 'BCHK', 'Collection', '1', 'Principal', 'SBDEP', 'Deposits', @p3, 'Y', 1), (@p0, @p1, 'BCHK', 'Collection', '2', 'Interest', 'SBINT', 'Interest', @p3, 'N', 2), " &
                "(@p0, @p2, 'BCHK', 'Collection', '1', 'Principal', 'BRSCLR', 'Bills clearing', 'D', 'Y', 1)", objI.Opr, objI.SBPrd, objI.BRSPrd, strCustCD)
        End If
        ' INSERT IGNORE skips a row whose key already exists, so calling NewInstr more than once
        ' does not fail on a duplicate. NextVal is set to 1 only by the first insert.
        Sql("INSERT IGNORE INTO TT_tSequence (Purpose, BrID, NextVal) VALUES ('IGRP', '001', 1)")
        Sql("INSERT IGNORE INTO BRS_tCommSetup VALUES ('BRSComm', 1, '', 'BRSCOMM', 'COMM', 'Debit', 'BRS', '3', 'Commission', 'BRSCLR', 'Bills clearing', 'BCHK', 'Collection', 'D', 'JV', 'Commission'), " &
            "('BRSComm', 2, 'GLCOMM', 'COMMINC', 'COMM', 'Credit', 'GL', '3', 'Commission', 'COMMINC', 'Commission income', 'BCHK', 'Collection', 'C', 'JV', 'Commission')")
        ' Bill entry starts from BRDID "1" in branch 001. The BRDID actually stored is what
        ' EnterBill returns.
        objI.BRDID = EnterBill("001", "1", objI, dblComm)
        Return objI
    End Function

    ''' <summary>
    ''' Enters the bill of objI in branch strBrID through the bills receivable entry (the next BRDID
    ''' of the branch from strBRDID on) and realises it as the realisation screen would: the bill's
    ''' status and charges, its account's product and realised amount. Answers its BRDID.
    ''' </summary>
    Private Shared Function EnterBill(ByVal strBrID As String, ByVal strBRDID As String, ByVal objI As Instr, Optional ByVal dblComm As Double = 0) As String
        ' This is the entry screen's request. It carries the bill detail (amount 10000, instrument
        ' date 2026-12-10, deposit date 2026-12-14), the link of the bill to objI.SBAcct through
        ' operation objI.Opr, and empty control elements. The keys are concatenated without
        ' escaping, so they must not contain XML markup characters.
        Dim strTables As String = "<BRS_tBillsReceivDet><BrID>" & strBrID & "</BrID><BRDID>" & strBRDID & "</BRDID><InstrNo>" & objI.InstrNo & "</InstrNo><InstrAmt>10000</InstrAmt><InstrDt>2026-12-10</InstrDt><InstrDepDt>2026-12-14</InstrDepDt><DrawnBnk>Other Bank</DrawnBnk><DrawnBr>Main Road</DrawnBr><BRSPrdId>" & objI.BRSPrd & "</BRSPrdId><BRSAcctID>" & objI.BRSAcct & "</BRSAcctID></BRS_tBillsReceivDet>" &
            "<BRS_tInstrAcctLink><BRID_BRS_tInstrAcctLink>" & strBrID & "</BRID_BRS_tInstrAcctLink><OprtnID>" & objI.Opr & "</OprtnID><AcctID>" & objI.SBAcct & "</AcctID></BRS_tInstrAcctLink>" &
            "<TBLCONTROLDEF><HDU_PK_ID></HDU_PK_ID><DynTlBrChange /></TBLCONTROLDEF><TBLOMTASK><CTLID /></TBLOMTASK><TBLCONTROL><OprBrID /><BusDt /><GrdActDet_GrdXml /></TBLCONTROL>"
        ' A first element of "-1" is treated as success here and in every test below. Any other
        ' answer fails the test before the bill is realised.
        Assert.Equal("-1", New WELNONO.BRS_OM.OM_BillsReceivableEntry().FnSetToDB(Req("NC", "MAKER", strTables), False)(0))
        ' The BRDID is read back by branch and BRS account instead of being taken from strBRDID,
        ' because the entry screen takes the next BRDID of the branch from strBRDID on. For
        ' example, a second bill entered from "1" in branch 001 gets a different BRDID than the
        ' first.
        Dim strID As String = Scalar("SELECT BRDID FROM BRS_tBillsReceivDet WHERE BrID = @p0 AND BRSAcctID = @p1", strBrID, objI.BRSAcct)
        ' This step realises the bill directly in the tables. The bill gets status R dated
        ' 2026-12-15, voucher JV1, commission dblComm and no other-bank charge. Its account link
        ' gets the savings product and a realised amount of 10000. That 10000 is the amount the
        ' posting tests expect on the SBDEP credit and the BRSCLR debit.
        Sql("UPDATE BRS_tBillsReceivDet SET JVNo = 'JV1', InstrStat = 'R', InstrStatDt = '2026-12-15', CommAmt = @p2, OthBnkChrg = 0, WaiveOthBnkChrg = 'N' WHERE BrID = @p0 AND BRDID = @p1; " &
            "UPDATE BRS_tInstrAcctLink SET PrdID = @p3, AcctRealzAmt = 10000 WHERE BRID_BRS_tInstrAcctLink = @p0 AND BRDID_BRS_tInstrAcctLink = @p1", strBrID, strID, dblComm, objI.SBPrd)
        Return strID
    End Function

    ''' <summary>
    ''' Builds the posting screen's request for branch 001, objI's BRS product and account, and
    ''' deposit date 2026-12-14. strPick replaces the picked BRDID. Passing A &amp; """
    ''' /&gt;&lt;ITEMDET BRDID=""" &amp; B closes the first ITEMDET and opens a second one, so both
    ''' bills A and B are picked.
    ''' </summary>
    Private Shared Function Tables(ByVal objI As Instr, Optional ByVal strPick As String = Nothing) As String
        ' Escape turns the inner dataset into plain text. Multiselect therefore carries it as a
        ' string value instead of nested elements of the outer request.
        Dim strMulti As String = Security.SecurityElement.Escape("<NewDataSet><ITEMDET BRDID=""" & If(strPick, objI.BRDID) & """ /></NewDataSet>")
        ' GrdStatUpd_GrdXml is sent empty because the pick event fills it with the grid that
        ' FnSetToDB later posts.
        Return "<BRS_tBillsReceivDet><BrID>001</BrID><BRSPrdId>" & objI.BRSPrd & "</BRSPrdId><BRSAcctID>" & objI.BRSAcct & "</BRSAcctID><InstrDepDt>2026-12-14</InstrDepDt></BRS_tBillsReceivDet>" &
            "<TBLCONTROLDEF><HDU_PK_ID>0</HDU_PK_ID></TBLCONTROLDEF><TBLCONTROL><OprBrID>001</OprBrID><Multiselect>" & strMulti & "</Multiselect><GrdStatUpd_GrdXml /></TBLCONTROL>"
    End Function

    ''' <summary>
    ''' The screen is created by class name from OM_BRSPosting's assembly, so each theory can run
    ''' against all three classes. The result is typed Object, so the calls made on it are bound at
    ''' run time.
    ''' </summary>
    Private Shared Function Screen(ByVal strClass As String) As Object
        Return Activator.CreateInstance(GetType(OM_BRSPosting).Assembly.GetType("WELNONO.OM_BRS." & strClass))
    End Function

    ''' <summary>Picks the instrument (UI event) and posts the grid that the pick built (mode E), on one screen.</summary>
    Private Shared Function Post(ByVal strClass As String, ByVal objI As Instr) As String()
        ' The same screen instance handles both the pick and the post.
        Dim objScreen As Object = Screen(strClass)
        ' The pick answers an array whose second element is the request with the grid filled in.
        ' That request is passed straight to FnSetToDB as the posting run.
        Dim arrGrid() As String = objScreen.FnCallFrmUIEvent(Req("E", "MAKER", Tables(objI), "BRSMPost"), "Multiselect", "OnChange", False)
        Return objScreen.FnSetToDB(arrGrid(1), False)
    End Function

    ''' <summary>
    ''' Finds the posting group through the savings account's ledger header. Each test posts a given
    ''' savings account at most once.
    ''' </summary>
    Private Shared Function GrpOf(ByVal objI As Instr) As String
        Return Scalar("SELECT InsGrpID FROM INT_tInstLdgrHdr WHERE AcctID = @p0", objI.SBAcct)
    End Function

    <Theory>
    <InlineData("OM_BRSPosting")>
    <InlineData("OM_BRSPosting_BRS")>
    <InlineData("OM_BRSPosting_CCC")>
    Public Sub PostingRunLeavesLedgerRowsAndMarksInstrumentPosted(ByVal strClass As String)
        Dim objI As Instr = NewInstr()
        Dim arrRtn() As String = Post(strClass, objI)
        ' The whole posting run answers success.
        Assert.Equal("-1", arrRtn(0))
        Dim strGrp As String = GrpOf(objI)
        ' The P020 message reports the same group ID under which the headers were written.
        Assert.Contains("ID=""P020""", arrRtn(1))
        Assert.Contains("posted under group ID " & strGrp & ".", arrRtn(1))
        ' The ledger detail rows of the two accounts in this group are ordered by header PKID, so
        ' the savings account's row comes first.
        Dim dtDet As DataTable = Sql("SELECT h.AcctID, d.OptnID, d.Amount, d.TxnType, d.TxnChqNo FROM INT_tInstLdgrHdr h JOIN INT_tInstLdgrDet d ON d.HdrPKID = h.PKID WHERE h.InsGrpID = @p0 AND h.AcctID IN (@p1, @p2) ORDER BY h.PKID", strGrp, objI.SBAcct, objI.BRSAcct)
        ' There are exactly two rows, the customer credit and the contra debit. No Interest row
        ' appears because this account owes nothing; compare
        ' RealisedAmountPaysWhatTheAccountOwesFirst.
        Assert.Equal(2, dtDet.Rows.Count)
        ' Amounts come back as text with two decimals. TxnChqNo carries the instrument number on
        ' both sides.
        Assert.Equal({objI.SBAcct, "SBDEP", "10000.00", "C", objI.InstrNo}, dtDet.Rows(0).ItemArray.Select(Function(o) CStr(o)).ToArray())
        Assert.Equal({objI.BRSAcct, "BRSCLR", "10000.00", "D", objI.InstrNo}, dtDet.Rows(1).ItemArray.Select(Function(o) CStr(o)).ToArray())
        ' The voucher lines of the two accounts balance: 10000 is debited and 10000 is credited.
        Assert.Equal("10000.00|10000.00", Scalar("SELECT CONCAT(SUM(DrAmt), '|', SUM(CrAmt)) FROM FAS_tTxnDetails WHERE InsGrpID = @p0 AND AcctID IN (@p1, @p2)", strGrp, objI.SBAcct, objI.BRSAcct))
        Assert.Equal("Y", Scalar("SELECT PostStat FROM BRS_tBillsReceivDet WHERE BrID = '001' AND BRDID = @p0", objI.BRDID))
        ' Exactly one screen-transaction row is written, keyed by the group ID under menu BRSMPost
        ' in branch 001.
        Assert.Equal("1", Scalar("SELECT COUNT(*) FROM INT_tLdgrScrTxn WHERE FASTxnID = @p0 AND MnuID = 'BRSMPost' AND BrID = '001'", strGrp))
    End Sub

    <Theory>
    <InlineData("OM_BRSPosting")>
    <InlineData("OM_BRSPosting_BRS")>
    <InlineData("OM_BRSPosting_CCC")>
    Public Sub PickOfAnInstrumentAlreadyPostedAnswersTheScreen(ByVal strClass As String)
        Dim objI As Instr = NewInstr()
        Post(strClass, objI)
        ' Picking the already posted bill still answers "-1". It is posting the resulting grid
        ' that throws, as PostedInstrumentCannotBePickedAgain shows.
        Assert.Equal("-1", CStr(Screen(strClass).FnCallFrmUIEvent(Req("E", "MAKER", Tables(objI), "BRSMPost"), "Multiselect", "OnChange", False)(0)))
    End Sub

    <Theory>
    <InlineData("OM_BRSPosting")>
    <InlineData("OM_BRSPosting_BRS")>
    <InlineData("OM_BRSPosting_CCC")>
    Public Sub InstrumentWithoutGLHeadsIsListedAsFailedAndNothingPosted(ByVal strClass As String)
        Dim objI As Instr = NewInstr(blnHeads:=False)
        Dim arrRtn() As String = Post(strClass, objI)
        ' The failure is reported as P037 in the reply; the run does not throw.
        Assert.Contains("ID=""P037""", arrRtn(1))
        Assert.Contains("Posting failed for " & objI.InstrNo, arrRtn(1))
        ' No ledger header is written for either account, and the bill's PostStat stays N.
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM INT_tInstLdgrHdr WHERE AcctID IN (@p0, @p1)", objI.SBAcct, objI.BRSAcct))
        Assert.Equal("N", Scalar("SELECT PostStat FROM BRS_tBillsReceivDet WHERE BrID = '001' AND BRDID = @p0", objI.BRDID))
    End Sub

    <Theory>
    <InlineData("OM_BRSPosting")>
    <InlineData("OM_BRSPosting_BRS")>
    <InlineData("OM_BRSPosting_CCC")>
    Public Sub TwoInstrumentsPickedTogetherAreBothPosted(ByVal strClass As String)
        Dim objA As Instr = NewInstr()
        ' objB shares products and operation with objA, so the option rows created by NewInstr
        ' serve both bills. Only the accounts and the instrument number differ.
        Dim objB As New Instr With {.SBPrd = objA.SBPrd, .BRSPrd = objA.BRSPrd, .Opr = objA.Opr, .BRSAcct = NewKey("A"), .SBAcct = NewKey("C"), .InstrNo = NewKey("N")}
        ' Entering from "1" again gives objB the next free BRDID in branch 001, distinct from
        ' objA's.
        objB.BRDID = EnterBill("001", "1", objB)
        ' Multiselect lists objA.BRDID and then objB.BRDID, so both bills are picked in one event.
        Dim arrGrid() As String = Screen(strClass).FnCallFrmUIEvent(Req("E", "MAKER", Tables(objA, objA.BRDID & """ /><ITEMDET BRDID=""" & objB.BRDID), "BRSMPost"), "Multiselect", "OnChange", False)
        Dim arrRtn() As String = Screen(strClass).FnSetToDB(arrGrid(1), False)
        Assert.Equal("-1", arrRtn(0))
        Assert.DoesNotContain("ID=""P037""", arrRtn(1))
        ' In MySQL a comparison sums as 1 or 0, so "1|1" means one ledger header for each savings
        ' account.
        Assert.Equal("1|1", Scalar("SELECT CONCAT(SUM(AcctID = @p0), '|', SUM(AcctID = @p1)) FROM INT_tInstLdgrHdr WHERE AcctID IN (@p0, @p1)", objA.SBAcct, objB.SBAcct))
        ' GROUP_CONCAT with an empty separator gives "YY" only when both bills are marked posted.
        Assert.Equal("YY", Scalar("SELECT GROUP_CONCAT(PostStat SEPARATOR '') FROM BRS_tBillsReceivDet WHERE BrID = '001' AND BRDID IN (@p0, @p1)", objA.BRDID, objB.BRDID))
    End Sub

    <Theory>
    <InlineData("OM_BRSPosting")>
    <InlineData("OM_BRSPosting_BRS")>
    <InlineData("OM_BRSPosting_CCC")>
    Public Sub InstrumentPostedBeforeAnUnbalancedOneStaysPosted(ByVal strClass As String)
        Dim objA As Instr = NewInstr()
        ' The second bill's operation debits the customer as well: its vouchers do not balance.
        Dim objB As New Instr With {.SBPrd = objA.SBPrd, .BRSPrd = objA.BRSPrd, .Opr = NewKey("O"), .BRSAcct = NewKey("A"), .SBAcct = NewKey("C"), .InstrNo = NewKey("N")}
        ' objB gets its own operation so that its option rows do not change objA's vouchers.
        Sql("INSERT INTO SAM_tOperation VALUES (@p0, 'Credit', 'Credit')", objB.Opr)
        ' Both Principal heads are on side D, so SBDEP and BRSCLR are each debited 10000 and
        ' nothing is credited.
        Sql("INSERT INTO SAM_tOprsOptions (OprID, PrdID, SetlmntOptnID, SetlmntOptnName, OptnTypeID, OptnType, GLHeadID, GLHeadName, GLHeadIDCD, MainHead, SeqOrder) VALUES " &
            "(@p0, @p1, 'BCHK', 'Collection', '1', 'Principal', 'SBDEP', 'Deposits', 'D', 'Y', 1), (@p0, @p2, 'BCHK', 'Collection', '1', 'Principal', 'BRSCLR', 'Bills clearing', 'D', 'Y', 1)", objB.Opr, objB.SBPrd, objB.BRSPrd)
        objB.BRDID = EnterBill("001", "1", objB)
        Dim arrGrid() As String = Screen(strClass).FnCallFrmUIEvent(Req("E", "MAKER", Tables(objA, objA.BRDID & """ /><ITEMDET BRDID=""" & objB.BRDID), "BRSMPost"), "Multiselect", "OnChange", False)
        Dim arrRtn() As String = Screen(strClass).FnSetToDB(arrGrid(1), False)
        ' The run as a whole still answers "-1"; objB's failure appears only in the message.
        Assert.Equal("-1", arrRtn(0))
        Assert.Contains("Posting failed for " & objB.InstrNo, arrRtn(1))
        ' "1|0" means objA's header remains even though objB failed, so one instrument's failure
        ' does not undo another's posting.
        Assert.Equal("1|0", Scalar("SELECT CONCAT(SUM(AcctID = @p0), '|', SUM(AcctID = @p1)) FROM INT_tInstLdgrHdr WHERE AcctID IN (@p0, @p1)", objA.SBAcct, objB.SBAcct))
    End Sub

    <Fact>
    Public Sub UnbalancedVouchersAreRefusedAndRolledBack()
        ' Setting the customer side to "D" makes SBDEP a debit like BRSCLR, so the vouchers cannot
        ' balance.
        Dim objI As Instr = NewInstr(strCustCD:="D")
        Dim arrRtn() As String = Post("OM_BRSPosting", objI)
        ' V702 reports the unbalanced vouchers, and no ledger header survives for either account.
        Assert.Contains("ID=""V702""", arrRtn(1))
        Assert.Contains("Posting failed for " & objI.InstrNo, arrRtn(1))
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM INT_tInstLdgrHdr WHERE AcctID IN (@p0, @p1)", objI.SBAcct, objI.BRSAcct))
    End Sub

    <Fact>
    Public Sub CommissionPostsBothSidesAndTheirVoucherLines()
        ' A commission of 150 is stored on the bill as CommAmt.
        Dim objI As Instr = NewInstr(dblComm:=150)
        Assert.Equal("-1", Post("OM_BRSPosting", objI)(0))
        Dim strGrp As String = GrpOf(objI)
        ' Only the commission detail rows of this instrument in this group are selected, by
        ' OptnType and TxnChqNo.
        Dim dtComm As DataTable = Sql("SELECT h.AcctID, d.Amount, d.TxnType FROM INT_tInstLdgrHdr h JOIN INT_tInstLdgrDet d ON d.HdrPKID = h.PKID WHERE h.InsGrpID = @p0 AND h.BrID = '001' AND d.OptnType = 'Commission' AND d.TxnChqNo = @p1 ORDER BY h.PKID", strGrp, objI.InstrNo)
        ' BRSCOMM and COMMINC are the account IDs of the two BRS_tCommSetup lines: 150 debit and
        ' 150 credit.
        Assert.Equal("BRSCOMM 150.00 D|COMMINC 150.00 C", String.Join("|", dtComm.Rows.Cast(Of DataRow).Select(Function(dr) dr(0) & " " & dr(1) & " " & dr(2))))
        ' Principal plus commission for branch 001 gives 10000 + 150 = 10150 on each side.
        Assert.Equal("10150.00|10150.00", Scalar("SELECT CONCAT(SUM(DrAmt), '|', SUM(CrAmt)) FROM FAS_tTxnDetails WHERE InsGrpID = @p0 AND OprtngBrID = '001'", strGrp))
    End Sub

    <Fact>
    Public Sub RealisedAmountPaysWhatTheAccountOwesFirst()
        Dim objI As Instr = NewInstr()
        ' The savings account owes 300 under option type '2', which is the Interest head in
        ' NewInstr's option rows.
        Sql("INSERT INTO SAM_tAcctDue VALUES ('001', @p0, @p1, '2', 300)", objI.SBPrd, objI.SBAcct)
        Assert.Equal("-1", Post("OM_BRSPosting", objI)(0))
        Dim dtDet As DataTable = Sql("SELECT d.OptnType, d.Amount FROM INT_tInstLdgrHdr h JOIN INT_tInstLdgrDet d ON d.HdrPKID = h.PKID WHERE h.AcctID = @p0 ORDER BY d.PKID", objI.SBAcct)
        ' The realised 10000 first pays the 300 of Interest. The rest, 10000 − 300 = 9700, goes to
        ' Principal.
        Assert.Equal("Interest 300.00|Principal 9700.00", String.Join("|", dtDet.Rows.Cast(Of DataRow).Select(Function(dr) dr(0) & " " & dr(1))))
    End Sub

    <Theory>
    <InlineData("OM_BRSPosting")>
    <InlineData("OM_BRSPosting_BRS")>
    <InlineData("OM_BRSPosting_CCC")>
    Public Sub PreClosureChargesArePostedAsOneRow(ByVal strClass As String)
        Dim objI As Instr = NewInstr()
        ' Adds a Preclosure head (option type 15, side C, SeqOrder 3) to the savings product under
        ' the same operation.
        Sql("INSERT INTO SAM_tOprsOptions (OprID, PrdID, SetlmntOptnID, SetlmntOptnName, OptnTypeID, OptnType, GLHeadID, GLHeadName, GLHeadIDCD, MainHead, SeqOrder) VALUES (@p0, @p1, 'BCHK', 'Collection', '15', 'Preclosure', 'PCCHG', 'Pre-closure charge', 'C', 'N', 3)", objI.Opr, objI.SBPrd)
        ' 50 for every 30 days of 5 months: 250; and a flat 100.
        Sql("INSERT INTO SAM_tPrdChrg VALUES (@p0, @p1, @p2, 'BCHK', '2026-01-01', 50, 0, 5, 0, 30, '15'), (@p3, @p1, @p2, 'BCHK', '2026-01-01', 100, 0, 0, 0, 0, '15')", NewKey("PC"), objI.SBPrd, objI.Opr, NewKey("PD"))
        Assert.Equal("-1", Post(strClass, objI)(0))
        Dim dtDet As DataTable = Sql("SELECT d.OptnID, d.Amount, d.Ldgr FROM INT_tInstLdgrHdr h JOIN INT_tInstLdgrDet d ON d.HdrPKID = h.PKID WHERE h.AcctID = @p0 ORDER BY d.PKID", objI.SBAcct)
        ' The two charges, 250 + 100, are posted as one PCCHG row of 350 in ledger LON. The
        ' savings principal falls to 10000 − 350 = 9650 in ledger SB.
        Assert.Equal("SBDEP 9650.00 SB|PCCHG 350.00 LON", String.Join("|", dtDet.Rows.Cast(Of DataRow).Select(Function(dr) dr(0) & " " & dr(1) & " " & dr(2))))
        ' The 350 reaches the voucher lines as a credit to PCCHG for the savings account.
        Assert.Equal("350.00", Scalar("SELECT CrAmt FROM FAS_tTxnDetails WHERE GLHeadID = 'PCCHG' AND AcctID = @p0", objI.SBAcct))
    End Sub

    <Fact>
    Public Sub PickingInstrumentsNestsTheirAccountsInTheGrid()
        Dim objI As Instr = NewInstr()
        Dim ds As DataSet = Reply(New OM_BRSPosting().FnCallFrmUIEvent(Req("E", "MAKER", Tables(objI), "BRSMPost"), "Multiselect", "OnChange", False)(1))
        ' The grid is an XML string inside TBLCONTROL, so it is parsed into its own DataSet.
        Dim dsGrid As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(Cell(ds, "TBLCONTROL", "GrdStatUpd_GrdXml"))
        Assert.Equal(objI.InstrNo, Cell(dsGrid, "ITEMDET", "InstrNo"))
        ' Each grid row's hdnaccdet holds a further XML dataset of the bill's linked accounts,
        ' which needs a second parse.
        Dim dsAcct As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(Cell(dsGrid, "ITEMDET", "hdnaccdet"))
        Assert.Equal(objI.SBAcct, Cell(dsAcct, "ITEMDET", "AcctID"))
        Assert.Equal("SB", Cell(dsAcct, "ITEMDET", "PrdType"))
    End Sub

    <Fact>
    Public Sub PickTakesTheBillOfTheScreensBranchWhereAnotherBranchHasTheSameBRDID()
        Dim objI As Instr = NewInstr()
        Dim strBr As String = NewKey("B")
        ' A fresh branch entered from the same BRDID gets that same BRDID, so the two branches now
        ' share it.
        Assert.Equal(objI.BRDID, EnterBill(strBr, objI.BRDID, objI))
        ' The pick's request names branch 001, and only that branch's bill is posted: one header
        ' for the account.
        Assert.Equal("-1", Post("OM_BRSPosting", objI)(0))
        Assert.Equal("1", Scalar("SELECT COUNT(*) FROM INT_tInstLdgrHdr WHERE AcctID = @p0", objI.SBAcct))
        Assert.Equal("Y", Scalar("SELECT PostStat FROM BRS_tBillsReceivDet WHERE BrID = '001' AND BRDID = @p0", objI.BRDID))
        ' The other branch's bill and its account link both keep PostStat N.
        Assert.Equal("N N", Scalar("SELECT CONCAT(d.PostStat, ' ', l.PostStat) FROM BRS_tBillsReceivDet d JOIN BRS_tInstrAcctLink l ON l.BRID_BRS_tInstrAcctLink = d.BrID AND l.BRDID_BRS_tInstrAcctLink = d.BRDID WHERE d.BrID = @p0", strBr))
    End Sub

    <Fact>
    Public Sub PostedInstrumentCannotBePickedAgain()
        Dim objI As Instr = NewInstr()
        Post("OM_BRSPosting", objI)
        ' The second post of the same bill ends in an exception rather than a message in the
        ' reply.
        Assert.ThrowsAny(Of Exception)(Sub() Post("OM_BRSPosting", objI))
    End Sub

    <Fact>
    Public Sub FetchAnswersTheScreenWhileInstrumentsWaitAndV002WhenNone()
        Dim objI As Instr = NewInstr()
        ' While a realised bill waits for posting, fetch answers "-1".
        Assert.Equal("-1", New OM_BRSPosting().FnFetchFrmDB(Req("N", "MAKER", Tables(objI), "BRSMPost"), False)(0))
        Post("OM_BRSPosting", objI)
        Dim arrRtn() As String = New OM_BRSPosting().FnFetchFrmDB(Req("N", "MAKER", Tables(objI), "BRSMPost"), False)
        ' Once the bill is posted, nothing waits, and fetch answers "1" with V002.
        Assert.Equal("1", arrRtn(0))
        Assert.Contains("ID=""V002""", arrRtn(1))
    End Sub

    <Fact>
    Public Sub FetchReturnsTheQueuedScreenOrP010FromAnotherBranch()
        Dim objI As Instr = NewInstr()
        ' The queue key joins OprBrID, BRS product, BRS account and deposit date with "|". These
        ' are the values Tables sends.
        Dim strKey As String = "001|" & objI.BRSPrd & "|" & objI.BRSAcct & "|2026-12-14"
        ' BRSAcctID is set to QUEUED so a reply built from the queue can be told apart from the
        ' request.
        Dim strQueued As String = "<DETAIL><BRS_tBillsReceivDet><BrID>001</BrID><BRSAcctID>QUEUED</BRSAcctID></BRS_tBillsReceivDet></DETAIL>"
        Dim strMnu As String = NewKey("M")
        Sql("INSERT INTO TT_tUnAuth (MnuID, KeyVal, BrID, ScrXML, Status) VALUES (@p0, @p1, '001', @p2, 'P')", strMnu, strKey, strQueued)
        ' A pending queue row for the menu and key is returned in place of the request.
        Assert.Equal("QUEUED", Cell(Reply(New OM_BRSPosting().FnFetchFrmDB(Req("N", "MAKER", Tables(objI), strMnu), False)(1)), "BRS_tBillsReceivDet", "BRSAcctID"))
        ' Once the queued row belongs to branch 002, which differs from OprBrID 001, fetch answers
        ' P010 instead.
        Sql("UPDATE TT_tUnAuth SET BrID = '002' WHERE MnuID = @p0", strMnu)
        Assert.Contains("ID=""P010""", New OM_BRSPosting().FnFetchFrmDB(Req("N", "MAKER", Tables(objI), strMnu), False)(1))
    End Sub

    <Fact>
    Public Sub InitPageSetsTheUsersBranchAndListsComeFromListItems()
        ' BrID and OprBrID are sent empty; InitPage fills both with the MAKER user's branch, 001.
        Dim strReq As String = Req("N", "MAKER", "<BRS_tBillsReceivDet><BrID /></BRS_tBillsReceivDet><TBLCONTROL><OprBrID /></TBLCONTROL>", "BRSMPost")
        Dim ds As DataSet = Reply(New OM_BRSPosting().FnInitPage(strReq, False)(1))
        Assert.Equal("001", Cell(ds, "BRS_tBillsReceivDet", "BrID"))
        Assert.Equal("001", Cell(ds, "TBLCONTROL", "OprBrID"))
        Dim strPurpose As String = NewKey("L")
        Sql("INSERT INTO TT_tListItem VALUES (@p0, 'R', 'Realised', 1)", strPurpose)
        Assert.Contains("<ItemID>R</ItemID>", New OM_BRSPosting().FnRtnListItem(strPurpose, strReq))
        ' FnDeleteFrmDB answers Nothing on this screen.
        Assert.Null(New OM_BRSPosting().FnDeleteFrmDB(strReq, False))
    End Sub
End Class
