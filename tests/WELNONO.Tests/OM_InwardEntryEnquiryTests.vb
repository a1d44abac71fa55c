Imports WELNONO.OM_BRS

''' <summary>
''' Tests an enquiry screen whose entry points act on several tables: SAM_tCountryMaster for new,
''' modify and view, CUS_tOthBnkAcct for delete, and BRS_tIWClrEntry for the BTNFilter and
''' BTNGrid1select events. Tables assembles every section of the request at once; Filter swaps the
''' inward filter and strHdn carries the grid key. All calls run under menu IWENQ. InwardBatch
''' writes two inward lines straight into the table under a fresh branch key, and Grid parses the
''' XML grid text of a reply back into a table.
''' </summary>
Public Class OM_InwardEntryEnquiryTests
    ''' <summary>The screen's tables: country, other bank's account, the filters and the grid key.</summary>
    Private Shared Function Tables(Optional ByVal strCou As String = "", Optional ByVal strName As String = "", Optional ByVal strCus As String = "", Optional ByVal strFilter As String = "<BrID>001</BrID><AcctBrID /><AcctPrID /><AcctID /><Status />", Optional ByVal strHdn As String = "") As String
        ' The default filter asks for branch 001 with empty account fields and status. FromDate
        ' and ToDate bound the inward lines the enquiry considers.
        Return "<SAM_tCountryMaster><CouCode>" & strCou & "</CouCode><CouName>" & strName & "</CouName><BrID>001</BrID></SAM_tCountryMaster><CUS_tOthBnkAcct><CusId>" & strCus & "</CusId><DCusId>" & strCus & "</DCusId></CUS_tOthBnkAcct>" &
            "<BRS_tIWClrEntry>" & strFilter & "<InstrType /><ClrType /><ChequeNo /><TxnAmount /><DataGrid1 /><DataGrid2 /></BRS_tIWClrEntry><TBLCONTROL><DataGrid1 /><hdnbrid>" & strHdn & "</hdnbrid><FromDate>2026-12-01</FromDate><ToDate>2026-12-31</ToDate><BusnsDt /></TBLCONTROL>"
    End Function

    Private Shared Function Filter(ByVal strBr As String, ByVal strStatus As String) As String
        Return "<BrID>" & strBr & "</BrID><AcctBrID /><AcctPrID /><AcctID /><Status>" & strStatus & "</Status>"
    End Function

    Private Shared Function SetToDB(ByVal strTag As String, ByVal strUsr As String, ByVal strTables As String) As String()
        ' Every save here passes an empty string as the second argument to FnSetToDB.
        Return New OM_InwardEntryEnquiry().FnSetToDB(Req(strTag, strUsr, strTables, "IWENQ"), "")
    End Function

    Private Shared Function Fetch(ByVal strTag As String, ByVal strTables As String) As String()
        Return New OM_InwardEntryEnquiry().FnFetchFrmDB(Req(strTag, "U1", strTables, "IWENQ"))
    End Function

    Private Shared Function UIEvent(ByVal strTables As String, ByVal strCtrl As String) As String()
        Return New OM_InwardEntryEnquiry().FnCallFrmUIEvent(Req("N", "U1", strTables, "IWENQ"), strCtrl, "OnClick")
    End Function

    Private Shared Function Delete(ByVal strCus As String) As String()
        Return New OM_InwardEntryEnquiry().FnDeleteFrmDB(Req("D", "U1", Tables(, , strCus), "IWENQ"))
    End Function

    ''' <summary>Two instruments of a new branch's batch 1 of 2026-12-15, account CA 2001: 300001 (5000, A) and 300002 (700, P).</summary>
    Private Shared Function InwardBatch() As String
        Dim strBr As String = NewKey("B")
        ' Both lines belong to account 001/CA/2001, with Status A and P respectively, so a status
        ' filter can tell them apart. This batch is keyed by LodgementDate.
        Sql("INSERT INTO BRS_tIWClrEntry (BrID, LodgementDate, BatchID, Rownum, AcctBrID, AcctPrID, AcctID, InstrNo, InstrDate, TxnAmount, Status) VALUES (@p0, '2026-12-15', '1', 1, '001', 'CA', '2001', '300001', '2026-12-10', 5000, 'A'), (@p0, '2026-12-15', '1', 2, '001', 'CA', '2001', '300002', '2026-12-11', 700, 'P')", strBr)
        Return strBr
    End Function

    Private Shared Function Grid(ByVal strXml As String, ByVal strCol As String) As DataTable
        ' The named column of the reply holds XML text, which is parsed and its first table
        ' returned.
        Return New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(Cell(Reply(strXml), "BRS_tIWClrEntry", strCol)).Tables(0)
    End Function

    <Fact>
    Public Sub InitPageFillsTheBranch()
        ' With the branch fields empty, init fills both BrID and AcctBrID with 001.
        Dim ds As DataSet = Reply(New OM_InwardEntryEnquiry().FnInitPage(Req("N", "U1", Tables(, , , "<BrID /><AcctBrID />"), "IWENQ"))(1))
        Assert.Equal("001", Cell(ds, "BRS_tIWClrEntry", "BrID"))
        Assert.Equal("001", Cell(ds, "BRS_tIWClrEntry", "AcctBrID"))
    End Sub

    <Fact>
    Public Sub NewFetchProposesTheNextCountryCode()
        ' ON DUPLICATE KEY UPDATE NextVal = NextVal seeds the CONMT sequence only when it is
        ' absent and keeps any value it has already reached, so the proposed code is compared with
        ' whatever NextVal holds now.
        Sql("INSERT INTO TT_tSequence (Purpose, BrID, NextVal) VALUES ('CONMT', '', 700) ON DUPLICATE KEY UPDATE NextVal = NextVal")
        Dim strCode As String = Cell(Reply(Fetch("N", Tables())(1)), "SAM_tCountryMaster", "CouCode")
        Assert.Equal(Scalar("SELECT NextVal FROM TT_tSequence WHERE Purpose = 'CONMT' AND BrID = ''"), strCode)
    End Sub

    <Fact>
    Public Sub NewCountryIsStoredOnce()
        Dim strCou As String = NewKey("C")
        ' A new country is stored approved at once: Approve Y, Reject and SendToEdit N, ApprvdBy
        ' is the creator, and the approval time equals the creation time (the comparison yields
        ' 1).
        Assert.Contains("ID=""P006""", SetToDB("NC", "MAKER", Tables(strCou, "India"))(1))
        Assert.Equal("India|MAKER|Y|N|N|MAKER|1", Scalar("SELECT CONCAT_WS('|', CouName, CrtdBy, Approve, Reject, SendToEdit, ApprvdBy, CrtdDt = ApprvdDt) FROM SAM_tCountryMaster WHERE CouCode = @p0", strCou))

        ' A second NC on the same code answers 0 with E001 and leaves the first name in place.
        Dim arrRtn() As String = SetToDB("NC", "MAKER", Tables(strCou, "Other"))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""E001""", arrRtn(1))
        Assert.Equal("India", Scalar("SELECT CouName FROM SAM_tCountryMaster WHERE CouCode = @p0", strCou))
    End Sub

    <Fact>
    Public Sub ModifyAndViewFetchTheCountry()
        Dim strCou As String = NewKey("C")
        Sql("INSERT INTO SAM_tCountryMaster (CouCode, CouName) VALUES (@p0, 'Nepal')", strCou)
        Assert.Equal("Nepal", Cell(Reply(Fetch("M", Tables(strCou))(1)), "SAM_tCountryMaster", "CouName"))
        Assert.Equal("Nepal", Cell(Reply(Fetch("V", Tables(strCou))(1)), "SAM_tCountryMaster", "CouName"))

        ' An unknown code answers 0 with V017.
        Dim arrRtn() As String = Fetch("M", Tables(NewKey("C")))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""V017""", arrRtn(1))
    End Sub

    <Fact>
    Public Sub ModifyConfirmRenamesTheCountry()
        Dim strCou As String = NewKey("C")
        Sql("INSERT INTO SAM_tCountryMaster (CouCode, CouName) VALUES (@p0, 'Nepal')", strCou)
        ' MC renames the country in place and records the modifying user U2 in LstModBy.
        Assert.Contains("ID=""P001""", SetToDB("MC", "U2", Tables(strCou, "Federal Nepal"))(1))
        Assert.Equal("Federal Nepal", Scalar("SELECT CouName FROM SAM_tCountryMaster WHERE CouCode = @p0", strCou))
        Assert.Equal("U2", Scalar("SELECT LstModBy FROM SAM_tCountryMaster WHERE CouCode = @p0", strCou))
    End Sub

    <Fact>
    Public Sub DeleteRemovesAnApprovedOrSentBackAccountAndItsQueue()
        Dim strCus As String = NewKey("C")
        ' An approved account with a queue row keyed branch|customer is deleted together with that
        ' row, and the reply is P002.
        Sql("INSERT INTO CUS_tOthBnkAcct (BrID, CusId, Approve, SendToEdit) VALUES ('001', @p0, 'Y', 'N')", strCus)
        Sql("INSERT INTO TT_tUnAuth (MnuID, KeyVal, BrID, Status) VALUES ('IWENQ', @p0, '001', 'P')", "001|" & strCus)
        Assert.Contains("ID=""P002""", Delete(strCus)(1))
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM CUS_tOthBnkAcct WHERE CusId = @p0", strCus))
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM TT_tUnAuth WHERE KeyVal = @p0", "001|" & strCus))

        strCus = NewKey("C")
        ' An account that is neither approved nor sent back cannot be deleted and stays. Setting
        ' SendToEdit to Y then lets the delete succeed.
        Sql("INSERT INTO CUS_tOthBnkAcct (BrID, CusId, Approve, SendToEdit) VALUES ('001', @p0, 'N', 'N')", strCus)
        Assert.Equal("0", Delete(strCus)(0))
        Assert.Equal("1", Scalar("SELECT COUNT(*) FROM CUS_tOthBnkAcct WHERE CusId = @p0", strCus))

        Sql("UPDATE CUS_tOthBnkAcct SET SendToEdit = 'Y' WHERE CusId = @p0", strCus)
        Assert.Equal("-1", Delete(strCus)(0))
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM CUS_tOthBnkAcct WHERE CusId = @p0", strCus))
    End Sub

    <Fact>
    Public Sub FilterListsTheMatchingInstruments()
        Dim strBr As String = InwardBatch()
        ' Status P returns only 300002, an empty status returns both lines, and status R, which
        ' matches neither line, answers 0 with V017.
        Dim arrRtn() As String = UIEvent(Tables(, , , Filter(strBr, "P")), "BTNFilter")
        Assert.Equal("-1", arrRtn(0))
        Dim dtGrid As DataTable = Grid(arrRtn(1), "DataGrid2")
        Assert.Equal(1, dtGrid.Rows.Count)
        Assert.Equal("300002", CStr(dtGrid.Rows(0)("InstrNo")))
        Assert.Equal(2, Grid(UIEvent(Tables(, , , Filter(strBr, "")), "BTNFilter")(1), "DataGrid2").Rows.Count)

        arrRtn = UIEvent(Tables(, , , Filter(strBr, "R")), "BTNFilter")
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""V017""", arrRtn(1))
    End Sub

    <Fact>
    Public Sub Grid1SelectShowsTheBatchsInstrumentsOfTheAccount()
        Dim strBr As String = InwardBatch()
        ' hdnbrid holds branch|date|batch|account branch|product|account. The matching key lists
        ' both lines, while an unknown account answers 0 with V017.
        Dim arrRtn() As String = UIEvent(Tables(, , , , strBr & "|2026-12-15|1|001|CA|2001"), "BTNGrid1select")
        Assert.Equal("-1", arrRtn(0))
        Assert.Equal(2, Grid(arrRtn(1), "DataGrid1").Rows.Count)

        arrRtn = UIEvent(Tables(, , , , strBr & "|2026-12-15|1|001|CA|9999"), "BTNGrid1select")
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""V017""", arrRtn(1))
    End Sub

    <Theory>
    <InlineData("BSOPR")>
    <InlineData("CY")>
    Public Sub ListItemAnswersTheListOfThePurpose(ByVal strPurpose As String)
        ' A fresh item ID per run lets Assert.Single check exactly this item, whatever else the
        ' purpose already lists.
        Dim strItem As String = NewKey("I")
        Sql("INSERT INTO TT_tListItem (Purpose, ItemID, ItemDesc, SeqOrder) VALUES (@p0, @p1, 'Item', 1)", strPurpose, strItem)
        Dim ds As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(New OM_InwardEntryEnquiry().FnRtnListItem(strPurpose, Req("N", "U1", Tables(), "IWENQ")))
        Assert.Single(ds.Tables("Table").Select("ItemID = '" & strItem & "'"))
    End Sub
End Class
