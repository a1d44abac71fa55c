Namespace BRS_DAL
    ''' <summary>
    ''' ECS processing: the ECS records of a branch (BRS_tECSRcds) for a purpose and value date that
    ''' are not yet processed (Status "N"), and their marking as processed (Status "Y").
    ''' </summary>
    Public Class DAL_ECSPrcs
        Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon

        ''' <summary>The pending records of the branch, purpose and value date (one table; no row where there are none).</summary>
        Public Function FnECS_FetchBrchRcds(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPurpose As String, ByVal strValueDate As String) As DataSet
            Try
                Return objDA.FuncExecDataset(strUnqID, "SELECT PKID, BrID, Purpose, ValueDate, PrdID, AcctID, AcctName, Amount FROM BRS_tECSRcds WHERE BrID = @p0 AND Purpose = @p1 AND ValueDate = @p2 AND Status = 'N' ORDER BY PKID", strBrID, strPurpose, strValueDate)
            Catch
                Throw
            End Try
        End Function

        ''' <summary>The total (Sum) and number (Count) of the records that FnECS_FetchBrchRcds answers.</summary>
        Public Function FnECS_FetchRcdsCount(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPurpose As String, ByVal strValueDate As String) As DataSet
            Try
                Return objDA.FuncExecDataset(strUnqID, "SELECT COALESCE(SUM(Amount), 0) AS `Sum`, COUNT(*) AS `Count` FROM BRS_tECSRcds WHERE BrID = @p0 AND Purpose = @p1 AND ValueDate = @p2 AND Status = 'N'", strBrID, strPurpose, strValueDate)
            Catch
                Throw
            End Try
        End Function

        ''' <summary>"-1" where the value date is a date (yyyy-MM-dd), else "0".</summary>
        Public Function FnBRS_schkValueDate(ByVal strUnqID As String, ByVal strValueDate As String) As String()
            Dim dtValue As Date
            Return New String() {If(Date.TryParseExact(strValueDate, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dtValue), "-1", "0"), ""}
        End Function

        ''' <summary>Marks the pending records of the branch, purpose and value date processed by strUsrID: "-1", or "0" where none was pending.</summary>
        Public Function FnUpdtBrStatus(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPurpose As String, ByVal strValueDate As String, ByVal strUsrID As String) As String()
            Try
                Dim intRows As Integer = objDA.FuncExecNonQuery(strUnqID, "UPDATE BRS_tECSRcds SET Status = 'Y', PrcsdBy = @p3 WHERE BrID = @p0 AND Purpose = @p1 AND ValueDate = @p2 AND Status = 'N'", strBrID, strPurpose, strValueDate, strUsrID)
                Return New String() {If(intRows > 0, "-1", "0"), ""}
            Catch
                Throw
            End Try
        End Function
    End Class
End Namespace
