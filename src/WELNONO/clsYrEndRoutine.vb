''' <summary>Routines run by the day's processes: the automatic ledger posting of clearing.</summary>
Public Class clsYrEndRoutine
    Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objILP As New clsInstLdgrPosting

    ''' <summary>
    ''' Posts to the instrument ledger every entry waiting in BRS_tAutoLdgr (filled by the clearing
    ''' screens) for the branch, on or before the business date, for the clearing option (OUTWARD, INWARD), clearing type
    ''' and purpose (RETURN, DISCOUNTPOSTING, ...). Each entry debits its Dr account and credits its
    ''' Cr account with its amount, as one ledger group with two balancing voucher lines, and is
    ''' then marked posted (Posted "Y") with its group ID. "-1" and the number of entries posted;
    ''' where an entry cannot be posted, the ledger's "0" answer with its message.
    ''' </summary>
    Public Function FNAutoLdgrPost(ByVal strUnqID As String, ByVal strBusnDt As String, ByVal strClrOptn As String, ByVal strClrType As String, ByVal strPurpose As String, ByVal strBrID As String, ByVal strUsrID As String) As String()
        Try
            Dim dsQueue As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT q.PKID, q.InstrNo, q.InstrDt, q.Amount, q.DrPrdID, q.DrAcctID, q.DrGLHeadID, COALESCE(pd.PrdType, 'GL') AS DrLdgr, q.CrPrdID, q.CrAcctID, q.CrGLHeadID, COALESCE(pc.PrdType, 'GL') AS CrLdgr FROM BRS_tAutoLdgr q LEFT JOIN SAM_tProduct pd ON pd.PrdID = q.DrPrdID LEFT JOIN SAM_tProduct pc ON pc.PrdID = q.CrPrdID WHERE q.BrID = @p0 AND q.BusnDt <= @p1 AND q.ClrOptn = @p2 AND q.ClrType = @p3 AND q.Purpose = @p4 AND q.Posted = 'N' ORDER BY q.PKID", strBrID, strBusnDt, strClrOptn, strClrType, strPurpose)
            For Each drQ As DataRow In dsQueue.Tables(0).Rows
                Dim strLdgrXml As String = FnLeg(drQ, "Dr", "D", 1, strBrID, strBusnDt, strUsrID) & FnLeg(drQ, "Cr", "C", 2, strBrID, strBusnDt, strUsrID)
                Dim strFASXml As String = "<NewDataSet>" & FnVch(drQ, "Dr", "D", strBrID, strBusnDt) & FnVch(drQ, "Cr", "C", strBrID, strBusnDt) & "</NewDataSet>"
                Dim StrRtn() As String = objILP.FnInsertInstLdgrEntry(strUnqID, strLdgrXml, "", strFASXml, "", "A", "en-US", "", True, "AUTOLDGR", drQ("Amount"))
                If StrRtn(0) <> "-1" Then Return StrRtn
                objDA.FuncExecNonQuery(strUnqID, "UPDATE BRS_tAutoLdgr SET Posted = 'Y', InsGrpID = @p1 WHERE PKID = @p0", drQ("PKID"), StrRtn(1))
            Next
            Return New String() {"-1", dsQueue.Tables(0).Rows.Count.ToString()}
        Catch
            Throw
        End Try
    End Function

    ''' <summary>One Ledger element: the header and detail row of the Dr or Cr side of a queued entry.</summary>
    Private Function FnLeg(ByVal drQ As DataRow, ByVal strSide As String, ByVal strTxnType As String, ByVal intHdr As Integer, ByVal strBrID As String, ByVal strBusnDt As String, ByVal strUsrID As String) As String
        Return "<Ledger><NewDataSet><HeaderLdgr" & FnAttrs("BrID", strBrID, "PrdID", drQ(strSide & "PrdID"), "AcctID", drQ(strSide & "AcctID"), "OprBrID", strBrID, "BusnsDt", strBusnDt, "CyFK", "INR", "Ldgr", drQ(strSide & "Ldgr"), "TxnSrc", "A", "Approve", "Y", "Reject", "N", "SendToEdit", "N", "HdrUnqID", intHdr, "CrtdBy", strUsrID, "CrtdDt", strBusnDt, "LstApprvdBy", strUsrID, "LstApprvdDt", strBusnDt) & " />" &
            "<DetailLdgr" & FnAttrs("TxnIDSubSlNo", 1, "OptnID", drQ(strSide & "GLHeadID"), "Amount", drQ("Amount"), "TxnType", strTxnType, "TxnBrID", strBrID, "TxnChqNo", drQ("InstrNo"), "TxnChqDt", drQ("InstrDt"), "ValueDt", strBusnDt, "AvailDt", strBusnDt, "HdrUnqID", intHdr, "Ldgr", drQ(strSide & "Ldgr")) & " /></NewDataSet></Ledger>"
    End Function

    ''' <summary>One voucher line of the Dr or Cr side of a queued entry.</summary>
    Private Function FnVch(ByVal drQ As DataRow, ByVal strSide As String, ByVal strTxnType As String, ByVal strBrID As String, ByVal strBusnDt As String) As String
        Return "<TransactionDetails" & FnAttrs("OprtngBrID", strBrID, "VchType", "JV", "VchNo", "", "PrdID", drQ(strSide & "PrdID"), "GLHeadID", drQ(strSide & "GLHeadID"), "AcctID", drQ(strSide & "AcctID"), "AcctBrID", strBrID, "ValDt", strBusnDt, "TxnType", strTxnType, "DrAmt", If(strTxnType = "D", drQ("Amount"), "0"), "CrAmt", If(strTxnType = "C", drQ("Amount"), "0"), "CyID", "INR", "InitFrom", "CLR") & " />"
    End Function

    Private Function FnAttrs(ByVal ParamArray arrPairs() As Object) As String
        Dim sbAttrs As New Text.StringBuilder
        For IT As Integer = 0 To arrPairs.Length - 1 Step 2
            sbAttrs.Append(" " & arrPairs(IT) & "=""" & Security.SecurityElement.Escape(CStr(arrPairs(IT + 1))) & """")
        Next
        Return sbAttrs.ToString()
    End Function
End Class
