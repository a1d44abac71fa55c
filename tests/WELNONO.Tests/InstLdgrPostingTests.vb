''' <summary>
''' The ledger classes that screens still out of the build call (the clearing screens' automatic
''' posting, the IBT register's entry, approval and deletion), run on a connection of the test's own.
''' </summary>
Public Class InstLdgrPostingTests
    ''' <summary>
    ''' Opens a connection under a fresh ID, "TEST" plus a GUID without dashes, and passes that ID
    ''' to the call, because the ledger methods take a connection ID instead of opening one
    ''' themselves. The close sits in Finally, so the connection is released even when the call or
    ''' an assertion inside it throws.
    ''' </summary>
    Private Shared Function Run(Of T)(ByVal fnCall As Func(Of String, T)) As T
        Dim objDA As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Dim strID As String = "TEST" & Guid.NewGuid().ToString("N")
        objDA.FuncCreateConnection(strID, New WELNONOFRW.FRW.CBS_Config.CBS_Config().GetCnStr())
        Try
            Return fnCall(strID)
        Finally
            objDA.FuncCloseConnection(strID)
        End Try
    End Function

    <Fact>
    Public Sub AutoLedgerPostingPostsTheWaitingClearingEntriesOnce()
        ' A new branch gets one waiting clearing entry that moves 700 from SB01/SBA1 to
        ' BRS01/BRSA1. Its date, option, type and purpose match the filters the posting call
        ' passes below.
        Dim strBr As String = NewKey("R")
        Sql("INSERT INTO BRS_tAutoLdgr (BrID, BusnDt, ClrOptn, ClrType, Purpose, InstrNo, InstrDt, Amount, DrPrdID, DrAcctID, DrGLHeadID, CrPrdID, CrAcctID, CrGLHeadID) VALUES (@p0, '2026-12-15', 'OUTWARD', 'GeneralClearing', 'RETURN', '555', '2026-12-01', 700, 'SB01', 'SBA1', 'SBDEP', 'BRS01', 'BRSA1', 'BRSCLR')", strBr)
        ' The arguments after the connection ID are business date, clearing option, clearing type,
        ' purpose, branch and user. The second reply element is 1 here and 0 on the rerun at the
        ' end.
        Dim arrRtn() As String = Run(Function(strID) New clsYrEndRoutine().FNAutoLdgrPost(strID, "2026-12-15", "OUTWARD", "GeneralClearing", "RETURN", strBr, "U1"))
        Assert.Equal({"-1", "1"}, arrRtn)
        ' Posting sets Posted to Y on the waiting row and stamps the InsGrpID it created, which
        ' links the row to the ledger headers read next.
        Dim strGrp As String = Scalar("SELECT InsGrpID FROM BRS_tAutoLdgr WHERE BrID = @p0 AND Posted = 'Y'", strBr)
        Dim dtDet As DataTable = Sql("SELECT h.AcctID, d.Amount, d.TxnType FROM INT_tInstLdgrHdr h JOIN INT_tInstLdgrDet d ON d.HdrPKID = h.PKID WHERE h.BrID = @p0 AND h.InsGrpID = @p1 ORDER BY h.PKID", strBr, strGrp)
        ' Each header carries one detail row, and ordering by header PKID gives the debit leg
        ' first (SBA1 700.00 D), then the credit leg (BRSA1 700.00 C).
        Assert.Equal("SBA1 700.00 D|BRSA1 700.00 C", String.Join("|", dtDet.Rows.Cast(Of DataRow).Select(Function(dr) dr(0) & " " & dr(1) & " " & dr(2))))
        ' The posting also reaches FAS_tTxnDetails under the same operating branch, where debits
        ' and credits balance at 700.00 each.
        Assert.Equal("700.00|700.00", Scalar("SELECT CONCAT(SUM(DrAmt), '|', SUM(CrAmt)) FROM FAS_tTxnDetails WHERE OprtngBrID = @p0", strBr))
        ' The rerun with the same filters still succeeds but finds nothing left unposted, so the
        ' second element drops to 0 and nothing is posted twice.
        Assert.Equal({"-1", "0"}, Run(Function(strID) New clsYrEndRoutine().FNAutoLdgrPost(strID, "2026-12-15", "OUTWARD", "GeneralClearing", "RETURN", strBr, "U1")))
    End Sub

    <Fact>
    Public Sub ScreenEntryTakesAGroupIsApprovedReplacedAndDeleted()
        Dim strBr As String = NewKey("R")
        ' The EVENT user CHECKER is the one approval records. The detail grid travels as escaped
        ' XML inside BOXML, with one row of 5 on A9. InsGrpID 0 on this first insert ends up
        ' stored as group 1, as the query below shows.
        Dim strXml As String = "<SCREEN><EVENT evUsrId=""CHECKER"" evDateTime=""T1"" /><DETAIL><INT_tInstLdgrHdr><BrID>" & strBr & "</BrID><PrdID>SB01</PrdID><AcctID>A9</AcctID><BusnDt>2026-12-15</BusnDt><InsGrpID>0</InsGrpID><DBrID>Main</DBrID></INT_tInstLdgrHdr>" &
            "<TBLCONTROL><BOXML>&lt;NewDataSet&gt;&lt;BO TxnACNo=""A9"" Amount=""5"" /&gt;&lt;/NewDataSet&gt;</BOXML></TBLCONTROL></DETAIL></SCREEN>"
        Dim objILP As New clsInstLdgrPosting
        Dim arrRtn() As String = Run(Function(strID) objILP.FnInsertInstLdgrEntry(strID, strXml, "INT", , False))
        ' Only the success flag and the second element, 1, are checked; 1 matches the InsGrpID the
        ' next query finds.
        Assert.Equal({"-1", "1"}, arrRtn.Take(2).ToArray())
        Assert.Equal("A9 5.00", Scalar("SELECT CONCAT(d.TxnACNo, ' ', d.Amount) FROM INT_tInstLdgrHdr h JOIN INT_tInstLdgrDet d ON d.HdrPKID = h.PKID WHERE h.BrID = @p0 AND h.InsGrpID = '1' AND h.Ldgr = 'INT'", strBr))
        ' From here on the calls address the stored group 1.
        strXml = strXml.Replace("<InsGrpID>0<", "<InsGrpID>1<")
        Assert.Equal("-1", Run(Function(strID) objILP.FnApproveInstLdgrEntry(strID, strXml, "INT", "RSAPP", False))(0))
        Assert.Equal("Y CHECKER", Scalar("SELECT CONCAT(Approve, ' ', LstApprvdBy) FROM INT_tInstLdgrHdr WHERE BrID = @p0", strBr))
        ' The update sends the same group with the account changed to A8.
        Assert.Equal("-1", Run(Function(strID) objILP.FnUpdateInstLdgrEntry(strID, strXml.Replace(">A9<", ">A8<"), "INT", , False))(0))
        ' GROUP_CONCAT over every header of the branch gives only A8, so the update replaced the
        ' A9 header instead of adding one beside it.
        Assert.Equal("A8", Scalar("SELECT GROUP_CONCAT(AcctID) FROM INT_tInstLdgrHdr WHERE BrID = @p0", strBr))
        Assert.Equal({"-1", ""}, Run(Function(strID) objILP.FnDeleteInstLdgrEntry(strID, strBr, "2026-12-15", "1", "INT", "Y")))
        ' No A8 or A9 detail row is left without its header, so both the replacement and the
        ' deletion took their detail rows along.
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM INT_tInstLdgrDet WHERE TxnACNo IN ('A8', 'A9') AND HdrPKID NOT IN (SELECT PKID FROM INT_tInstLdgrHdr)"))
        ' Deleting the same group again answers flag 0 with V017.
        Assert.Equal({"0", "V017"}, Run(Function(strID) objILP.FnDeleteInstLdgrEntry(strID, strBr, "2026-12-15", "1", "INT", "Y")))
    End Sub
End Class
