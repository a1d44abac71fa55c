Namespace BRS.DAL
    ''' <summary>
    ''' Clean tally of the outward clearing batches of an issue date (BRS_tOWClrEntrydtl). Its
    ''' delete works on BRS accounts as account creation's does, so it inherits that class.
    ''' </summary>
    Public Class DAL_CleanTally1
        Inherits DAL_BRSAcctCreation

        ''' <summary>"-1" with the batch numbers of the issue date, or "0" where it has none.</summary>
        Public Function FnBRS_sSelIssueDate(ByVal strUnqID As String, ByVal strIssueDate As String) As String()
            Return FnRtn(objDA.FuncExecDataset(strUnqID, "SELECT DISTINCT BatchID FROM BRS_tOWClrEntrydtl WHERE IssueDate = @p0 ORDER BY BatchID", strIssueDate), "0")
        End Function

        ''' <summary>"-1" with the tally of each batch of the issue date (instruments and total), or "0" where it has none.</summary>
        Public Function FnGetBatch(ByVal strUnqID As String, ByVal strIssueDate As String) As String()
            Return FnRtn(objDA.FuncExecDataset(strUnqID, "SELECT BatchID, COUNT(*) AS InstrCount, SUM(TxnAmount) AS BatchTotal FROM BRS_tOWClrEntrydtl WHERE IssueDate = @p0 GROUP BY BatchID ORDER BY BatchID", strIssueDate), "0")
        End Function

        ''' <summary>"-1" with the stored account, or "1" where it is not stored.</summary>
        Public Function Fngetdata(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return FnRtn(objDA.FuncExecDataset(strUnqID, "SELECT BrID, PrdID, AcctID, AcctName, Status FROM BRS_tInstEnt WHERE BrID = @p0 AND PrdID = @p1 AND AcctID = @p2", strBrID, strPrdID, strAcctID), "1")
        End Function

        Private Function FnRtn(ByVal ds As DataSet, ByVal strNone As String) As String()
            If ds.Tables(0).Rows.Count = 0 Then Return New String() {strNone, ""}
            Return New String() {"-1", objTDll.FnDSToXML(ds)}
        End Function
    End Class
End Namespace
