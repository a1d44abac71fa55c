Imports WELNONO.OM_BRS

''' <summary>
''' Tests OM_owclearing, which marks lodged outward-clearing instruments as returned, approves the
''' return with ledger posting, and also serves a bills-payable view and list items. Lodged stores a
''' batch whose BatchID and Type are the same new key, and sets up the RETURN ledger rows and the
''' OWCBRGEN sequence. Marking through BTNupdate by MAKER gives a reference number from that
''' sequence and queues it under MNU01, keyed "lodgement|type|branch|reference|return date". A
''' CHECKER's approval sends that reference in GenNum. Lodged must run before any mark, and a mark
''' before any approval.
''' </summary>
Public Class OM_owclearingTests
    ''' <summary>The screen's tables: instruments lodged on 2026-12-15 under the clearing type, drawn on SBI; the grid rows and reference given.</summary>
    Private Shared Function Tables(ByVal strType As String, Optional ByVal strGrid As String = "", Optional ByVal strGenNum As String = "", Optional ByVal strPKID As String = "0") As String
        ' The return reason is sent escaped and stored as "Funds <1500>". The return charge 50 is
        ' stored as 50.00. strGenNum fills TBLCONTROL.GenNum, which the approval reads.
        Return "<BRS_tOWClrEntryHdr><Lodgementdate>2026-12-15</Lodgementdate><BrID>001</BrID></BRS_tOWClrEntryHdr><BRS_tOWClrEntrydtl><BrID>001</BrID><InstrNo /><TxnAmount /><ReturnDate>2026-12-15</ReturnDate><ReturnReason>Funds &lt;1500&gt;</ReturnReason></BRS_tOWClrEntrydtl>" &
            "<SAM_tGeneral><Descr>" & strType & "</Descr></SAM_tGeneral><BRS_tOBanks><BnkID>SBI</BnkID></BRS_tOBanks><TBLCONTROL><DataGrid1>" & Security.SecurityElement.Escape(If(strGrid = "", "", "<NewDataSet>" & strGrid & "</NewDataSet>")) & "</DataGrid1><GenNum>" & strGenNum & "</GenNum><ReturnCharge>50</ReturnCharge></TBLCONTROL>" &
            "<TBLCONTROLDEF><HDU_PK_ID>" & strPKID & "</HDU_PK_ID></TBLCONTROLDEF><TBLOMTASK><CTLID /></TBLOMTASK>"
    End Function

    Private Shared Function Row(ByVal strSel As String, ByVal strBatch As String, ByVal strInstr As String) As String
        ' Sel "Y" picks the instrument for marking; "N" leaves it as it is.
        Return "<ITEMDET Sel=""" & strSel & """ BrID=""001"" BatchID=""" & strBatch & """ InstrNo=""" & strInstr & """ />"
    End Function

    ''' <summary>A batch of branch 001 under a clearing type of its own with instruments 1001 (1500 on SB100) and 1002 (400) on SBI and 1003 on HDFC; the return's ledger setup. Answers the type; the batch is its type too.</summary>
    Private Shared Function Lodged() As String
        Dim strType As String = NewKey("T")
        Sql("INSERT INTO BRS_tOWClrEntryHdr (BrID, BatchID, Lodgementdate, Type, AuthStat) VALUES ('001', @p0, '2026-12-15', @p0, 'A')", strType)
        ' Instruments 1001 and 1002 are drawn on SBI, and 1003 on HDFC.
        Sql("INSERT INTO BRS_tOWClrEntrydtl (BrID, BatchID, InstrNo, TxnAmount, DrawBankCode, IssueDate, PrdID, AcctID) VALUES ('001', @p0, '1001', 1500, 'SBI', '2026-12-10', 'SB', 'SB100'), ('001', @p0, '1002', 400, 'SBI', '2026-12-10', 'SB', 'SB101'), ('001', @p0, '1003', 700, 'HDFC', '2026-12-10', 'SB', 'SB102')", strType)
        ' INSERT IGNORE keeps these shared rows from being duplicated. The ledger test shows slot
        ' 1 debiting the instrument's own account under GL100 and slot 2 crediting OWCLR under
        ' GL400.
        Sql("INSERT IGNORE INTO BRS_tCommSetup (Purpose, SlNo, PrdID, AcctID, GLHeadID) VALUES ('RETURN', 1, '', '', 'GL100'), ('RETURN', 2, 'GL', 'OWCLR', 'GL400')")
        Sql("INSERT IGNORE INTO TT_tSequence (Purpose, BrID, NextVal) VALUES ('OWCBRGEN', '', 1)")
        Return strType
    End Function

    Private Shared Function UIEvent(ByVal strCtrl As String, ByVal strTables As String) As String()
        Return New OM_owclearing().FnCallFrmUIEvent(ReqLog("N", "MAKER", strTables), strCtrl, "Click")
    End Function

    Private Shared Function RetOf(ByVal strType As String, ByVal strInstr As String) As String
        ' CONCAT_WS skips NULLs, so an instrument never marked gives "" and a marked one gives,
        ' for example, "U|7|50.00".
        Return Scalar("SELECT CONCAT_WS('|', RetStat, GenNum, ReturnCharge) FROM BRS_tOWClrEntrydtl WHERE BatchID = @p0 AND InstrNo = @p1", strType, strInstr)
    End Function

    ''' <summary>Marks instrument 1001 of the batch returned; answers the reference it got.</summary>
    Private Shared Function Mark(ByVal strType As String) As String
        ' NextVal read before the mark is the reference that the mark takes.
        Dim strGen As String = Scalar("SELECT NextVal FROM TT_tSequence WHERE Purpose = 'OWCBRGEN' AND BrID = ''")
        UIEvent("BTNupdate", Tables(strType, Row("Y", strType, "1001") & Row("N", strType, "1002")))
        Return strGen
    End Function

    <Fact>
    Public Sub InitPageTakesBusinessDatesBranchGeneralClearingAndNoCharge()
        Dim ds As DataSet = Reply(New OM_owclearing().FnInitPage(ReqLog("N", "U1", Tables("")))(1))
        Assert.Equal("2026-12-15", Cell(ds, "BRS_tOWClrEntryHdr", "Lodgementdate"))
        Assert.Equal("2026-12-15", Cell(ds, "BRS_tOWClrEntrydtl", "ReturnDate"))
        Assert.Equal("001", Cell(ds, "BRS_tOWClrEntrydtl", "BrID"))
        Assert.Equal("GeneralClearing", Cell(ds, "SAM_tGeneral", "Descr"))
        Assert.Equal("0", Cell(ds, "TBLCONTROL", "ReturnCharge"))
    End Sub

    <Fact>
    Public Sub FilterListsTheBanksInstrumentsNotReturned()
        Dim strType As String = Lodged()
        ' The filter lists only SBI's 1001 and 1002, with Sel as the grid's first column.
        Dim arrRtn() As String = UIEvent("BTNfilter", Tables(strType))
        Assert.Equal("-1", arrRtn(0))
        Dim dtGrid As DataTable = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(Cell(Reply(arrRtn(1)), "TBLCONTROL", "DataGrid1")).Tables(0)
        Assert.Equal("Sel", dtGrid.Columns(0).ColumnName)
        Assert.Equal("1001,1002", String.Join(",", dtGrid.Rows.Cast(Of DataRow).Select(Function(dr) CStr(dr("InstrNo")))))

        Mark(strType)
        ' Once 1001 is marked returned, filtering on it answers status "0" and V017.
        arrRtn = UIEvent("BTNfilter", Tables(strType).Replace("<InstrNo />", "<InstrNo>1001</InstrNo>"))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""V017""", arrRtn(1))
    End Sub

    <Fact>
    Public Sub MarkingReturnsTheChosenInstrumentsUnderANewReference()
        Dim strType As String = Lodged()
        Dim strGen As String = Scalar("SELECT NextVal FROM TT_tSequence WHERE Purpose = 'OWCBRGEN' AND BrID = ''")
        ' The mark reports status "0" even with P001 and the generated number in the message.
        Dim arrRtn() As String = UIEvent("BTNupdate", Tables(strType, Row("Y", strType, "1001") & Row("N", strType, "1002")))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""P001""", arrRtn(1))
        Assert.Contains("The generated number is " & strGen & ".", arrRtn(1))
        Assert.Equal("U|" & strGen & "|50.00", RetOf(strType, "1001"))
        Assert.Equal("Funds <1500>", Scalar("SELECT ReturnReason FROM BRS_tOWClrEntrydtl WHERE BatchID = @p0 AND InstrNo = '1001'", strType))
        ' Instrument 1002 was sent with Sel "N" and stays unmarked.
        Assert.Equal("", RetOf(strType, "1002"))
        Assert.Equal("1", Scalar("SELECT COUNT(*) FROM TT_tUnAuth WHERE MnuID = 'MNU01' AND KeyVal = @p0 AND BrID = '001'", "2026-12-15|" & strType & "|001|" & strGen & "|2026-12-15"))
    End Sub

    <Fact>
    Public Sub ApprovalReturnsTheInstrumentsAndPostsThem()
        Dim strType As String = Lodged()
        Dim strGen As String = Mark(strType)
        Dim strPKID As String = Scalar("SELECT PKID FROM TT_tUnAuth WHERE KeyVal = @p0", "2026-12-15|" & strType & "|001|" & strGen & "|2026-12-15")
        ' The U fetch with the queue row's PKID answers the marking's reference in GenNum.
        Assert.Equal(strGen, Cell(Reply(New OM_owclearing().FnFetchFrmDB(ReqLog("U", "CHECKER", Tables(strType, "", "", strPKID)))(1)), "TBLCONTROL", "GenNum"))

        Dim arrRtn() As String = New OM_owclearing().FnSetToDB(ReqLog("A", "CHECKER", Tables(strType, "", strGen)), False)
        Assert.Equal("-1", arrRtn(0))
        Assert.Contains("ID=""P003""", arrRtn(1))
        ' Approval sets RetStat to A, keeps the reference and charge, and removes the queue row.
        Assert.Equal("A|" & strGen & "|50.00", RetOf(strType, "1001"))
        Assert.Equal("", Scalar("SELECT PKID FROM TT_tUnAuth WHERE PKID = @p0", strPKID))
        ' The posting is recorded in BRS_tAutoLdgr with ClrType equal to the type, Purpose RETURN
        ' and Posted Y; its InsGrpID groups the ledger rows.
        Dim strGrp As String = Scalar("SELECT InsGrpID FROM BRS_tAutoLdgr WHERE ClrType = @p0 AND Purpose = 'RETURN' AND Posted = 'Y'", strType)
        Dim dtLdgr As DataTable = Sql("SELECT AcctID, GLHeadID, DrAmt, CrAmt FROM FAS_tTxnDetails WHERE OprtngBrID = '001' AND InsGrpID = @p0 ORDER BY PKID", strGrp)
        ' Only 1001 was marked, so one pair is posted: SB100 debited 1500 under GL100, and OWCLR
        ' credited 1500 under GL400.
        Assert.Equal("SB100 GL100 1500.00 0.00|OWCLR GL400 0.00 1500.00", String.Join("|", dtLdgr.Rows.Cast(Of DataRow).Select(Function(dr) String.Join(" ", dr.ItemArray))))
    End Sub

    <Fact>
    Public Sub ApprovalByTheMakerLeavesTheMarkingWaiting()
        Dim strType As String = Lodged()
        Dim strGen As String = Mark(strType)
        ' The maker approving its own marking answers P009. The instrument stays U, and no ledger
        ' group is written.
        Dim arrRtn() As String = New OM_owclearing().FnSetToDB(ReqLog("A", "MAKER", Tables(strType, "", strGen)), False)
        Assert.Contains("ID=""P009""", arrRtn(1))
        Assert.Equal("U|" & strGen & "|50.00", RetOf(strType, "1001"))
        Assert.Equal("", Scalar("SELECT PKID FROM BRS_tAutoLdgr WHERE ClrType = @p0", strType))
    End Sub

    <Fact>
    Public Sub ViewListsTheBillsPayableOfThePeriod()
        Dim strBr As String = NewKey("B")
        Sql("INSERT INTO BRS_tBillsPayableDet (BrID, BRDID, BRSPrdID, BRSAcctId, InstrNo, InstrAmt, InstrDt) VALUES (@p0, '61', 'BP1', '9101', 'DD061', 2500, '2026-12-05')", strBr)
        ' The view fetch is built with Req rather than ReqLog, and only the period 1–31 December
        ' and the bills-payable account are given.
        Dim arrRtn() As String = New OM_owclearing().FnFetchFrmDB(Req("V", "U1", "<BRS_tBillsPayableDet><BrID>" & strBr & "</BrID><BRSPrdID>BP1</BRSPrdID><BRSAcctId>9101</BRSAcctId></BRS_tBillsPayableDet><TBLCONTROLDEF><HDU_PK_ID /></TBLCONTROLDEF><TBLCONTROL><OprBrID /><FrmDt>2026-12-01</FrmDt><ToDt>2026-12-31</ToDt><PayDet_GrdXml /></TBLCONTROL>"))
        Assert.Equal("-1", arrRtn(0))
        ' The bill dated 5 December falls in the period, and the answer puts it in PayDet_GrdXml
        ' as XML text.
        Assert.Contains("InstrNo=""DD061""", Cell(Reply(arrRtn(1)), "TBLCONTROL", "PayDet_GrdXml"))
    End Sub

    <Fact>
    Public Sub ListItemsOfAPurpose()
        Dim strPurpose As String = NewKey("P")
        Sql("INSERT INTO TT_tListItem (Purpose, ItemID, ItemDesc, SeqOrder) VALUES (@p0, 'R01', 'Funds insufficient', 1)", strPurpose)
        ' This screen's FnRtnListItem is given a full request as its second argument.
        Dim ds As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(New OM_owclearing().FnRtnListItem(strPurpose, ReqLog("N", "U1", Tables(""))))
        Assert.Equal("Funds insufficient", Cell(ds, "Table", "ItemDesc"))
    End Sub
End Class
