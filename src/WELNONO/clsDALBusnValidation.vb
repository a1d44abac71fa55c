''' <summary>Business validations of accounts for the operations on them.</summary>
Public Class clsDALBusnValidation
    Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip

    ''' <summary>
    ''' An account to be closed must be kept in the branch and product and not be closed already:
    ''' "-1" and "", else "0" with the error row (ERRORNO V082, CTRL AcctID, VALUE the account).
    ''' </summary>
    Public Function Fn_SAM_sValdnAcctStatus_Clsr(ByVal strUnqID As String, ByVal strOprID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strBusnDt As String, ByVal strMnuID As String, ByVal strOprBrID As String) As String()
        Try
            If objDA.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM SAM_tAccount WHERE BrID = @p0 AND PrdID = @p1 AND AcctID = @p2 AND COALESCE(AcctStatus, '') <> 'C'", strBrID, strPrdID, strAcctID) <> "0" Then Return New String() {"-1", ""}
            Dim dsErr As New DataSet
            Dim dtErr As DataTable = dsErr.Tables.Add("ERROR")
            dtErr.Columns.Add("ERRORNO")
            dtErr.Columns.Add("CTRL")
            dtErr.Columns.Add("VALUE")
            dtErr.Rows.Add("V082", "AcctID", strAcctID)
            Return New String() {"0", objTDll.FnDSToXML(dsErr)}
        Catch
            Throw
        End Try
    End Function
End Class
