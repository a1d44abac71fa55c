Imports WELNONO.OM_BRS

''' <summary>The BRS reconciliation screen: claims reconciled for a branch pair (key "OprBrID|Brid").</summary>
Public Class OM_BRSReoncilationTests
    ''' <summary>
    ''' Builds a claim for branch strBrid over 2026-12-01 to 2026-12-15 with a debit type, claim
    ''' number C1 and amount 2500. OprBrID 001 makes the saved key "001|" &amp; strBrid. strPKID
    ''' goes into HDU_PK_ID, which the history, queued and draft fetches use to select their record.
    ''' </summary>
    Private Shared Function Tables(ByVal strBrid As String, Optional ByVal strRefiID As String = "RF1", Optional ByVal strPKID As String = "0") As String
        Return "<SAM_tClaim><Brid>" & strBrid & "</Brid><Fromdate>2026-12-01</Fromdate><Todate>2026-12-15</Todate><Txntype>D</Txntype><RefiID>" & strRefiID & "</RefiID><EligiId>EL1</EligiId><RefiAc>RA1</RefiAc><ClaimNo>C1</ClaimNo><ClaimAmt>2500</ClaimAmt></SAM_tClaim>" &
            "<TBLCONTROL><OprBrID>001</OprBrID><AssetCode>A1</AssetCode></TBLCONTROL><TBLCONTROLDEF><HDU_PK_ID>" & strPKID & "</HDU_PK_ID></TBLCONTROLDEF><TBLOMTASK><Task /></TBLOMTASK>"
    End Function

    ''' <summary>A request of the screen; evLogTime is one of the event values it reads.</summary>
    Private Shared Function RecReq(ByVal strTag As String, ByVal strUsr As String, ByVal strTables As String, ByVal strMnu As String) As String
        ' Adds evLogTime as an attribute of the EVENT element by replacing text, so Req must
        ' produce the literal "<EVENT ".
        Return Req(strTag, strUsr, strTables, strMnu).Replace("<EVENT ", "<EVENT evLogTime=""10:00"" ")
    End Function

    Private Shared Function SetToDB(ByVal strTag As String, ByVal strUsr As String, ByVal strTables As String, ByVal strMnu As String) As String()
        Return New OM_BRSReoncilation().FnSetToDB(RecReq(strTag, strUsr, strTables, strMnu))
    End Function

    ''' <summary>
    ''' Every fetch is made as user U1, whatever the user who saved.
    ''' </summary>
    Private Shared Function Fetch(ByVal strTag As String, ByVal strTables As String, ByVal strMnu As String) As String()
        Return New OM_BRSReoncilation().FnFetchFrmDB(RecReq(strTag, "U1", strTables, strMnu))
    End Function

    ''' <summary>
    ''' strCol is pasted into the SQL, so it can be an expression such as CONCAT_WS. The tests below
    ''' compare a missing row with "".
    ''' </summary>
    Private Shared Function Saved(ByVal strBrid As String, ByVal strCol As String) As String
        Return Scalar("SELECT " & strCol & " FROM SAM_tClaim WHERE KeyVal = @p0", "001|" & strBrid)
    End Function

    <Fact>
    Public Sub NewClaimIsSavedAndASecondEntryIsRefused()
        Dim strBrid As String = NewKey("B"), strMnu As String = NewKey("M")
        ' Writes a 700 debit ledger row in branch strBrid dated 2026-12-10, inside the claim
        ' period, for the new-mode fetch to find.
        Sql("INSERT INTO INT_tInstLdgrHdr (InsGrpID, BrID, PrdID, AcctID, BusnsDt) VALUES ('G1', @p0, 'SB', 'SB100', '2026-12-10'); INSERT INTO INT_tInstLdgrDet (HdrPKID, OptnID, Amount, TxnType) VALUES (LAST_INSERT_ID(), 'SBDEP', 700, 'D')", strBrid)
        Dim arrFetch() As String = Fetch("N", Tables(strBrid), strMnu)
        Assert.Equal("-1", arrFetch(0))
        ' The ledger amount comes back as 700.00 in the reply's Table.
        Assert.Equal("700.00", Cell(Reply(arrFetch(1)), "Table", "Amount"))
        ' The claim number is sent escaped as C&lt;1&gt; and must be stored unescaped as C<1>.
        Dim arrRtn() As String = SetToDB("NC", "MAKER", Tables(strBrid).Replace(">C1<", ">C&lt;1&gt;<"), strMnu)
        Assert.Contains("ID=""P020""", arrRtn(1))
        Assert.Equal("2500.00 C<1>", Saved(strBrid, "CONCAT_WS(' ', ClaimAmt, ClaimNo)"))
        Assert.Equal("MAKER", Saved(strBrid, "CrtdBy"))
        Assert.Equal("MAKER", Cell(Reply(Fetch("V", Tables(strBrid), strMnu)(1)), "SAM_tClaim", "CrtdBy"))
        ' A second new entry for the same key is refused with V023.
        Assert.Contains("ID=""V023""", SetToDB("NC", "MAKER", Tables(strBrid), strMnu)(1))
        ' Once the claim exists, a new-mode fetch answers "1" with "Record already exists".
        arrRtn = Fetch("N", Tables(strBrid), strMnu)
        Assert.Equal("1", arrRtn(0))
        Assert.Contains("Record already exists", arrRtn(1))
    End Sub

    <Fact>
    Public Sub ModifiedClaimWaitsForTheCheckerAndKeepsItsHistory()
        Dim strBrid As String = NewKey("B"), strMnu As String = NewKey("M")
        SetToDB("NC", "MAKER", Tables(strBrid), strMnu)
        ' A modification is queued with P006, and the saved amount stays 2500 until the checker
        ' acts.
        Assert.Contains("ID=""P006""", SetToDB("MC", "MAKER", Tables(strBrid).Replace(">2500<", ">3000<"), strMnu)(1))
        Assert.Equal("2500.00", Saved(strBrid, "ClaimAmt"))
        ' Approval with P003 writes the queued 3000 and records CHECKER as LstApprvdBy, while
        ' CrtdBy stays MAKER.
        Assert.Contains("ID=""P003""", SetToDB("A", "CHECKER", Tables(strBrid), strMnu)(1))
        Assert.Equal("3000.00", Saved(strBrid, "ClaimAmt"))
        Assert.Equal("MAKER CHECKER", Saved(strBrid, "CONCAT(CrtdBy, ' ', LstApprvdBy)"))
        SetToDB("MC", "MAKER", Tables(strBrid).Replace(">2500<", ">3300<"), strMnu)
        SetToDB("A", "CHECKER", Tables(strBrid), strMnu)
        ' Two approved changes exist; MIN(HPKID) picks the key's earliest history row, and it
        ' holds 3000.
        Dim ds As DataSet = Reply(Fetch("H", Tables(strBrid, strPKID:=Scalar("SELECT MIN(HPKID) FROM SAM_tClaim_H WHERE KeyVal = @p0", "001|" & strBrid)), strMnu)(1))
        Assert.Equal(1, ds.Tables("SAM_tClaim").Rows.Count)
        Assert.Equal("3000.00", Cell(ds, "SAM_tClaim", "ClaimAmt"))
    End Sub

    <Fact>
    Public Sub RejectedChangeIsNotWritten()
        Dim strBrid As String = NewKey("B"), strMnu As String = NewKey("M")
        SetToDB("NC", "MAKER", Tables(strBrid), strMnu)
        SetToDB("MC", "MAKER", Tables(strBrid).Replace(">2500<", ">3000<"), strMnu)
        ' Rejection answers P004 and marks the queue row R; the saved claim keeps 2500.
        Assert.Contains("ID=""P004""", SetToDB("R", "CHECKER", Tables(strBrid), strMnu)(1))
        Assert.Equal("R", Scalar("SELECT Status FROM TT_tUnAuth WHERE MnuID = @p0", strMnu))
        Assert.Equal("2500.00", Saved(strBrid, "ClaimAmt"))
    End Sub

    <Fact>
    Public Sub ChangeSubmittedAgainAfterARejectionIsApproved()
        Dim strBrid As String = NewKey("B"), strMnu As String = NewKey("M")
        Sql("INSERT INTO TT_tMnuApprv VALUES (@p0, 'Y')", strMnu)
        SetToDB("NC", "MAKER", Tables(strBrid), strMnu)
        SetToDB("MC", "MAKER", Tables(strBrid).Replace(">2500<", ">3000<"), strMnu)
        SetToDB("R", "CHECKER", Tables(strBrid), strMnu)
        ' After a rejection, the same key can be queued again with new values, 3200 and C<2>.
        Assert.Contains("ID=""P006""", SetToDB("MC", "MAKER", Tables(strBrid).Replace(">2500<", ">3200<").Replace(">C1<", ">C&lt;2&gt;<"), strMnu)(1))
        ' MAX(PKID) picks the resubmitted queue row rather than the rejected one, which remains in
        ' the table.
        Dim strPKID As String = Scalar("SELECT MAX(PKID) FROM TT_tUnAuth WHERE MnuID = @p0", strMnu)
        ' The queued fetch returns the amount as sent, 3200, without decimals.
        Assert.Equal("3200", Cell(Reply(Fetch("U", Tables(strBrid, strPKID:=strPKID), strMnu)(1)), "SAM_tClaim", "ClaimAmt"))
        Assert.Contains("ID=""P003""", SetToDB("A", "CHECKER", Tables(strBrid), strMnu)(1))
        Assert.Equal("3200.00 C<2>", Saved(strBrid, "CONCAT_WS(' ', ClaimAmt, ClaimNo)"))
    End Sub

    <Fact>
    Public Sub ModifyFetchFillsTheClaimMasterValues()
        Dim strBrid As String = NewKey("B"), strMnu As String = NewKey("M"), strRefi As String = NewKey("R")
        SetToDB("NC", "MAKER", Tables(strBrid, strRefi), strMnu)
        ' The master row is keyed by refinance ID and eligibility EL1, which matches the claim's
        ' EligiId.
        Sql("INSERT INTO SAM_tClaimMst VALUES (@p0, 'EL1', 'RA9', 'C9', 900)", strRefi)
        Dim ds As DataSet = Reply(Fetch("M", Tables(strBrid, strRefi), strMnu)(1))
        ' A modify fetch replaces RefiAc, ClaimNo and ClaimAmt with the master's RA9, C9 and 900.
        Assert.Equal("RA9 C9 900.00", Cell(ds, "SAM_tClaim", "RefiAc") & " " & Cell(ds, "SAM_tClaim", "ClaimNo") & " " & Cell(ds, "SAM_tClaim", "ClaimAmt"))
        ' A refinance ID without a master row answers V017.
        Assert.Contains("ID=""V017""", Fetch("M", Tables(strBrid, NewKey("R")), strMnu)(1))
    End Sub

    <Fact>
    Public Sub ViewOfAnUnsavedKeyFindsNoData()
        Dim arrRtn() As String = Fetch("V", Tables(NewKey("B")), NewKey("M"))
        ' A view of a key never saved answers "1" with P019.
        Assert.Equal("1", arrRtn(0))
        Assert.Contains("ID=""P019""", arrRtn(1))
    End Sub

    <Fact>
    Public Sub BrokenRuleStopsTheSave()
        Dim strBrid As String = NewKey("B"), strMnu As String = NewKey("M")
        ' A rule for this menu allows ClaimAmt of at most 1000, so the claim of 2500 breaks it and
        ' V007 is answered.
        Sql("INSERT INTO BR_tRule (MnuID, Mode, TblName, FldName, Oprtr, Val, MsgID) VALUES (@p0, '', 'SAM_tClaim', 'ClaimAmt', '<=', '1000', 'V007')", strMnu)
        Assert.Contains("ID=""V007""", SetToDB("NC", "MAKER", Tables(strBrid), strMnu)(1))
        ' Nothing is saved for the key.
        Assert.Equal("", Saved(strBrid, "PKID"))
    End Sub

    <Fact>
    Public Sub DraftIsSavedFetchedUpdatedAndConfirmed()
        Dim strBrid As String = NewKey("B"), strMnu As String = NewKey("M")
        ' NF saves the claim only as a draft, answering P005.
        Assert.Contains("ID=""P005""", SetToDB("NF", "MAKER", Tables(strBrid), strMnu)(1))
        Dim strPKID As String = Scalar("SELECT PKID FROM TT_tDraft WHERE MnuID = @p0", strMnu)
        ' GF updates the draft found by strPKID to 2700 and answers P005 again.
        Assert.Contains("ID=""P005""", SetToDB("GF", "MAKER", Tables(strBrid, strPKID:=strPKID).Replace(">2500<", ">2700<"), strMnu)(1))
        Assert.Equal("2700", Cell(Reply(Fetch("G", Tables(strBrid, strPKID:=strPKID), strMnu)(1)), "SAM_tClaim", "ClaimAmt"))
        ' GC confirms the draft as a saved claim of 2700 (P020), and the draft row is removed.
        Assert.Contains("ID=""P020""", SetToDB("GC", "MAKER", Tables(strBrid, strPKID:=strPKID).Replace(">2500<", ">2700<"), strMnu)(1))
        Assert.Equal("2700.00", Saved(strBrid, "ClaimAmt"))
        Assert.Equal("", Scalar("SELECT PKID FROM TT_tDraft WHERE PKID = @p0", strPKID))
    End Sub

    <Fact>
    Public Sub QueuedChangeIsFetchedByItsID()
        Dim strBrid As String = NewKey("B"), strMnu As String = NewKey("M")
        SetToDB("NC", "MAKER", Tables(strBrid), strMnu)
        SetToDB("MC", "MAKER", Tables(strBrid).Replace(">2500<", ">3100<"), strMnu)
        ' A fresh menu has one queue row, so its PKID identifies the queued change.
        Dim strPKID As String = Scalar("SELECT PKID FROM TT_tUnAuth WHERE MnuID = @p0", strMnu)
        Assert.Equal("3100", Cell(Reply(Fetch("U", Tables(strBrid, strPKID:=strPKID), strMnu)(1)), "SAM_tClaim", "ClaimAmt"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheClaim()
        Dim strBrid As String = NewKey("B"), strMnu As String = NewKey("M")
        SetToDB("NC", "MAKER", Tables(strBrid), strMnu)
        ' Delete answers P004, the same ID as a rejection, and the saved row is gone.
        Assert.Contains("ID=""P004""", New OM_BRSReoncilation().FnDeleteFrmDB(RecReq("D", "MAKER", Tables(strBrid), strMnu))(1))
        Assert.Equal("", Saved(strBrid, "PKID"))
    End Sub

    Private Shared Function ClaimProcess(ByVal strReq As String, ByVal strCtrl As String) As String
        ' Only the first element of the ServerClick answer is kept, as a string.
        Return CStr(New OM_BRSReoncilation().FnCallFrmUIEvent(strReq, strCtrl, "ServerClick")(0))
    End Function

    <Fact>
    Public Sub ClaimProcessButtonsAnswerWhetherClaimsAreFound()
        Dim strBrid As String = NewKey("B"), strMnu As String = NewKey("M"), strRefi As String = NewKey("R")
        Dim strReq As String = RecReq("N", "MAKER", Tables(strBrid, strRefi), strMnu)
        ' With no master row and no saved claim, both buttons answer "0".
        Assert.Equal("0", ClaimProcess(strReq, "BTNClaimProcess"))
        Assert.Equal("0", ClaimProcess(strReq, "BTNClaimProcess_new"))
        Sql("INSERT INTO SAM_tClaimMst VALUES (@p0, 'EL1', 'RA1', 'C1', 2500)", strRefi)
        ' A master row for the refinance ID makes BTNClaimProcess_new answer "-1".
        Assert.Equal("-1", ClaimProcess(strReq, "BTNClaimProcess_new"))
        SetToDB("NC", "MAKER", Tables(strBrid, strRefi), strMnu)
        ' After the claim is saved, BTNClaimProcess answers "-1" and BTNClaimProcess_new goes back
        ' to "0".
        Assert.Equal("-1", ClaimProcess(strReq, "BTNClaimProcess"))
        Assert.Equal("0", ClaimProcess(strReq, "BTNClaimProcess_new"))
    End Sub

    <Fact>
    Public Sub InitPageSetsTheUsersBranchAndListsComeFromListItems()
        ' OprBrID is sent empty and InitPage fills it with the user's branch, 001.
        Dim strReq As String = RecReq("N", "MAKER", Tables(NewKey("B")).Replace("<OprBrID>001</OprBrID>", "<OprBrID />"), NewKey("M"))
        Assert.Equal("001", Cell(Reply(New OM_BRSReoncilation().FnInitPage(strReq)(1)), "TBLCONTROL", "OprBrID"))
        Dim strPurpose As String = NewKey("L")
        Sql("INSERT INTO TT_tListItem VALUES (@p0, 'D', 'Debit', 1)", strPurpose)
        Assert.Contains("<ItemID>D</ItemID>", New OM_BRSReoncilation().FnRtnListItem(strPurpose, strReq))
    End Sub
End Class
