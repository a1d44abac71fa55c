Imports WELNONO.OM_BRS

''' <summary>
''' Tests of OM_Batch_Open_Close: opening and closing a clearing batch whose state is kept in
''' BRS_tClearing, plus country changes and fetches, deletes of other-bank accounts and list items.
''' </summary>
Public Class OM_Batch_Open_CloseTests
    Private Shared Function Batch(ByVal strType As String, ByVal strStatus As String) As String
        ' One "Table" row: an outward clearing of type strType in branch 001 on the business date.
        ' strStatus is the requested state; the tests use "O" to open and "C" to close.
        Return "<Table><ClrOptn>OUTWARD</ClrOptn><ClrType>" & strType & "</ClrType><BrID>001</BrID><ClrDate>2026-12-15</ClrDate><clrstatus>" & strStatus & "</clrstatus></Table>"
    End Function

    Private Shared Function Country(ByVal strCode As String, ByVal strName As String) As String
        ' Only code and name are sent; the fetch tests pass an empty name so that only the stored
        ' name can come back.
        Return "<SAM_tCountryMaster><CouCode>" & strCode & "</CouCode><CouName>" & strName & "</CouName></SAM_tCountryMaster>"
    End Function

    Private Shared Function Account(ByVal strCus As String) As String
        ' The customer goes in both DCusId and CusId, branch 001 rides on the country table, and
        ' BusnsDt is left empty.
        Return "<CUS_tOthBnkAcct><DCusId>" & strCus & "</DCusId><CusId>" & strCus & "</CusId></CUS_tOthBnkAcct><SAM_tCountryMaster><BrID>001</BrID></SAM_tCountryMaster><TBLCONTROL><BusnsDt /></TBLCONTROL>"
    End Function

    Private Shared Function SetToDB(ByVal strTag As String, ByVal strTables As String, Optional ByVal strMnu As String = "MNU01") As String()
        ' FnSetToDB runs as U1 under MNU01 unless a menu is passed, and the second argument is an
        ' empty string.
        Return New OM_Batch_Open_Close().FnSetToDB(Req(strTag, "U1", strTables, strMnu), "")
    End Function

    Private Shared Function Status(ByVal strType As String) As String
        ' The stored ClrStatus of the batch, keyed by branch, date, type and option. The tests
        ' compare it with "" where no batch row should exist.
        Return Scalar("SELECT ClrStatus FROM BRS_tClearing WHERE BrID = '001' AND ClrDate = '2026-12-15' AND ClrType = @p0 AND ClrOptn = 'OUTWARD'", strType)
    End Function

    <Fact>
    Public Sub InitPageTakesBusinessDateAndBranch()
        ' Both the date and the status are empty in the request; init fills ClrDate and BrID from
        ' the user's session values.
        Dim ds As DataSet = Reply(New OM_Batch_Open_Close().FnInitPage(Req("N", "U1", Batch("", "")))(1))
        Assert.Equal("2026-12-15", Cell(ds, "Table", "ClrDate"))
        Assert.Equal("001", Cell(ds, "Table", "BrID"))
    End Sub

    <Fact>
    Public Sub BatchIsOpenedThenClosed()
        ' A fresh ClrType gives a batch key that no other test uses.
        Dim strType As String = NewKey("C")
        ' Opening answers "-1" with V448 and stores status O. Closing the same key answers V449
        ' and stores C.
        Dim arrRtn() As String = SetToDB("E", Batch(strType, "O"))
        Assert.Equal("-1", arrRtn(0))
        Assert.Contains("ID=""V448""", arrRtn(1))
        Assert.Equal("O", Status(strType))

        arrRtn = SetToDB("E", Batch(strType, "C"))
        Assert.Contains("ID=""V449""", arrRtn(1))
        Assert.Equal("C", Status(strType))
    End Sub

    <Fact>
    Public Sub StatusCheckRefusesReopeningAndClosingWhatIsNotOpen()
        Dim strType As String = NewKey("C")
        ' Closing a batch that was never opened answers code "2" with V444 and creates no row.
        Dim arrRtn() As String = SetToDB("E", Batch(strType, "C"))
        Assert.Equal("2", arrRtn(0))
        Assert.Contains("ID=""V444""", arrRtn(1))
        Assert.Equal("", Status(strType))

        SetToDB("E", Batch(strType, "O"))
        SetToDB("E", Batch(strType, "C"))
        ' Reopening a closed batch answers code "1" with V443 and leaves it closed, so codes 1 and
        ' 2 tell the two refusals apart.
        arrRtn = SetToDB("E", Batch(strType, "O"))
        Assert.Equal("1", arrRtn(0))
        Assert.Contains("ID=""V443""", arrRtn(1))
        Assert.Equal("C", Status(strType))
    End Sub

    <Fact>
    Public Sub BusinessRuleStopsTheBatch()
        Dim strMnu As String = NewKey("M")
        ' A rule under a menu of the test's own names V439 for Table.ClrOptn. The open is refused
        ' with "0" and V439, and no batch row is written.
        Sql("INSERT INTO BR_tRule (MnuID, Mode, TblName, FldName, Oprtr, Val, MsgID) VALUES (@p0, 'E', 'Table', 'ClrOptn', '=', 'INWARD', 'V439')", strMnu)
        Dim strType As String = NewKey("C")
        Dim arrRtn() As String = SetToDB("E", Batch(strType, "O"), strMnu)
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""V439""", arrRtn(1))
        Assert.Equal("", Status(strType))
    End Sub

    <Fact>
    Public Sub CountryIsChangedAndFetched()
        Dim strCode As String = NewKey("K")
        ' The country is seeded straight into the table under the name Old, so only the MC below
        ' can have changed it.
        Sql("INSERT INTO SAM_tCountryMaster (CouCode, CouName) VALUES (@p0, 'Old')", strCode)
        ' MC answers P001 and records U1 as the last modifier.
        Assert.Contains("ID=""P001""", SetToDB("MC", Country(strCode, "New"))(1))
        Assert.Equal("U1", Scalar("SELECT LstModBy FROM SAM_tCountryMaster WHERE CouCode = @p0", strCode))

        For Each strTag As String In New String() {"M", "V"}
            ' M and V both answer the stored name "New" even though the request's name is empty.
            Dim ds As DataSet = Reply(New OM_Batch_Open_Close().FnFetchFrmDB(Req(strTag, "U1", Country(strCode, "")))(1))
            Assert.Equal("New", Cell(ds, "SAM_tCountryMaster", "CouName"))
        Next
    End Sub

    <Fact>
    Public Sub UnknownCountryIsReported()
        Dim strCode As String = NewKey("K")
        ' A code that no row holds is answered "0" with V017 by the M fetch. MC on the same code
        ' is refused with "0" and E001.
        Dim arrRtn() As String = New OM_Batch_Open_Close().FnFetchFrmDB(Req("M", "U1", Country(strCode, "")))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""V017""", arrRtn(1))
        arrRtn = SetToDB("MC", Country(strCode, "New"))
        Assert.Equal("0", arrRtn(0))
        Assert.Contains("ID=""E001""", arrRtn(1))
    End Sub

    <Fact>
    Public Sub NewCountryCodeComesFromTheSequenceWithoutTakingIt()
        ' ON DUPLICATE KEY UPDATE NextVal = NextVal leaves an existing sequence unchanged and only
        ' seeds it when it is missing.
        Sql("INSERT INTO TT_tSequence (Purpose, BrID, NextVal) VALUES ('CONMT', '', 1) ON DUPLICATE KEY UPDATE NextVal = NextVal")
        Dim strNext As String = Scalar("SELECT NextVal FROM TT_tSequence WHERE Purpose = 'CONMT' AND BrID = ''")
        ' The N fetch proposes the sequence's NextVal as CouCode. NextVal is read again afterwards
        ' and is unchanged, so proposing a code does not use up the number.
        Dim ds As DataSet = Reply(New OM_Batch_Open_Close().FnFetchFrmDB(Req("N", "U1", Country("", "")))(1))
        Assert.Equal(strNext, Cell(ds, "SAM_tCountryMaster", "CouCode"))
        Assert.Equal(strNext, Scalar("SELECT NextVal FROM TT_tSequence WHERE Purpose = 'CONMT' AND BrID = ''"))
    End Sub

    <Fact>
    Public Sub AuthorisedOrSentBackAccountIsDeletedWithItsQueue()
        Dim strMnu As String = NewKey("M")
        Dim strCus As String = NewKey("C")
        Dim strSent As String = NewKey("C")
        ' One account is approved (Approve Y, SendToEdit N) and one is sent back for editing
        ' (Approve N, SendToEdit Y); both states can be deleted.
        Sql("INSERT INTO CUS_tOthBnkAcct (BrID, CusId, Approve, SendToEdit) VALUES ('001', @p0, 'Y', 'N'), ('001', @p1, 'N', 'Y')", strCus, strSent)
        ' A pending queue entry for the approved account, keyed "001|" plus the customer under the
        ' test's own menu.
        Sql("INSERT INTO TT_tUnAuth (MnuID, KeyVal, BrID, Status) VALUES (@p0, @p1, '001', 'P')", strMnu, "001|" & strCus)

        ' Deleting under that menu removes the account row and its queue entry together.
        Dim arrRtn() As String = New OM_Batch_Open_Close().FnDeleteFrmDB(Req("D", "U1", Account(strCus), strMnu))
        Assert.Equal("-1", arrRtn(0))
        Assert.Contains("ID=""P002""", arrRtn(1))
        Assert.Equal("", Scalar("SELECT CusId FROM CUS_tOthBnkAcct WHERE CusId = @p0", strCus))
        Assert.Equal("", Scalar("SELECT PKID FROM TT_tUnAuth WHERE MnuID = @p0", strMnu))

        ' The sent-back account is also deleted, here under the default menu.
        arrRtn = New OM_Batch_Open_Close().FnDeleteFrmDB(Req("D", "U1", Account(strSent)))
        Assert.Equal("-1", arrRtn(0))
        Assert.Equal("", Scalar("SELECT CusId FROM CUS_tOthBnkAcct WHERE CusId = @p0", strSent))
    End Sub

    <Fact>
    Public Sub UnapprovedAccountIsKept()
        Dim strCus As String = NewKey("C")
        ' An account neither approved nor sent back is refused with "0", and its row stays.
        Sql("INSERT INTO CUS_tOthBnkAcct (BrID, CusId, Approve, SendToEdit) VALUES ('001', @p0, 'N', 'N')", strCus)
        Dim arrRtn() As String = New OM_Batch_Open_Close().FnDeleteFrmDB(Req("D", "U1", Account(strCus)))
        Assert.Equal("0", arrRtn(0))
        Assert.Equal(strCus, Scalar("SELECT CusId FROM CUS_tOthBnkAcct WHERE CusId = @p0", strCus))
    End Sub

    <Fact>
    Public Sub ListItemsOfAPurpose()
        Dim strPurpose As String = NewKey("P")
        Sql("INSERT INTO TT_tListItem (Purpose, ItemID, ItemDesc, SeqOrder) VALUES (@p0, 'O', 'Open', 1)", strPurpose)
        ' The list reply is XML; it is parsed into a DataSet whose first table is named "Table".
        Dim ds As DataSet = New WELNONOFRW.FRW.TTDeveloper.StrManip().FnXMLToDS(New OM_Batch_Open_Close().FnRtnListItem(strPurpose, Req("N", "U1", Batch("", ""))))
        Assert.Equal("Open", Cell(ds, "Table", "ItemDesc"))
    End Sub
End Class
