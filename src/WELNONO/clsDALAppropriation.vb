''' <summary>
''' The appropriation of an account under an operation: for each head (option type) of the
''' operation (SAM_tOprsOptions), what the account owes under it (SAM_tAcctDue). The answers are
''' XML of the DataSet Apprptn with ApprRec rows.
''' </summary>
Public Class clsDALAppropriation
    Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip

    ''' <summary>
    ''' One ApprRec row per head of the operation: OptnTypeID, OptnType, GLHeadName, GLHeadIDCD,
    ''' MainHead, and the account's due under it as OverDueAmt, PendAmt and OSAmt (OptnAmt 0; a
    ''' negative due is excess interest to give back). Where the operation has no heads, one row
    ''' with the single column Msg holding the message code V017.
    ''' </summary>
    Public Function FnGetODAmt(ByVal strUnqID As String, ByVal strAcctID As String, ByVal strPrdID As String, ByVal strBrID As String, ByVal strOprID As String, ByVal strBusnDt As String, ByVal strValueDt As String, ByVal strOprtnType As String) As String
        Try
            Dim dsRtn As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT t.OptnTypeID, t.OptnType, t.Due AS OverDueAmt, '0' AS OptnAmt, t.Due AS PendAmt, @p2 AS BrID, @p1 AS PrdID, @p0 AS AcctID, t.GLHeadName, t.MainHead, t.Due AS OSAmt, t.GLHeadIDCD, @p4 AS Purpose FROM (SELECT o.OptnTypeID, MIN(o.OptnType) AS OptnType, MIN(o.GLHeadName) AS GLHeadName, MAX(o.MainHead) AS MainHead, MIN(o.GLHeadIDCD) AS GLHeadIDCD, (SELECT COALESCE(SUM(a.DueAmt), 0) FROM SAM_tAcctDue a WHERE a.BrID = @p2 AND a.PrdID = @p1 AND a.AcctID = @p0 AND a.OptnTypeID = o.OptnTypeID) AS Due FROM SAM_tOprsOptions o WHERE o.OprID = @p3 GROUP BY o.OptnTypeID) t ORDER BY t.OptnTypeID", strAcctID, strPrdID, strBrID, strOprID, strOprtnType)
            If dsRtn.Tables(0).Rows.Count = 0 Then dsRtn = objDA.FuncExecDataset(strUnqID, "SELECT 'V017' AS Msg")
            Return FnApprXml(dsRtn)
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' What a posted group holds, by product, business date and group: one ApprRec row per ledger
    ''' detail row, its amount as OptnAmt under the main head of its option (no amount due).
    ''' </summary>
    Public Function Fn_SAM_sGetODAmt_View(ByVal strUnqID As String, ByVal strPrdID As String, ByVal strBusnDt As String, ByVal intInsGrp As Integer) As String
        Try
            Return FnApprXml(objDA.FuncExecDataset(strUnqID, "SELECT o.OptnTypeID, o.OptnType, '0' AS OverDueAmt, d.TxnAmount AS OptnAmt, '0' AS PendAmt, d.BrID, d.PrdID, d.AcctID, o.GLHeadName, o.MainHead, '0' AS OSAmt, o.GLHeadIDCD FROM INT_tInstLdgrDet d JOIN INT_tInstLdgrHdr h ON h.PKID = d.HdrPKID LEFT JOIN SAM_tOprsOptions o ON o.PKID = (SELECT o2.PKID FROM SAM_tOprsOptions o2 WHERE o2.OprID = h.OprID AND o2.SetlmntOptnID = d.`Option` ORDER BY o2.MainHead DESC, o2.SeqOrder LIMIT 1) WHERE h.PrdID = @p0 AND h.BusnsDt = @p1 AND h.InsGrpID = @p2 AND h.Ldgr = 'INT' ORDER BY d.PKID", strPrdID, strBusnDt, intInsGrp))
        Catch
            Throw
        End Try
    End Function

    Private Function FnApprXml(ByVal dsRtn As DataSet) As String
        dsRtn.DataSetName = "Apprptn"
        dsRtn.Tables(0).TableName = "ApprRec"
        Return objTDll.FnDSToXML(dsRtn)
    End Function
End Class
