Namespace IBT.BL
    ''' <summary>Checks of the IBT register screen.</summary>
    Public Class BL_IBTRegister
        Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon

        ''' <summary>
        ''' Whether the IBT can be taken up: a new response ("N") needs a registered IBT that no
        ''' branch has responded to yet; any other mode (a change, "M") needs one whose response is
        ''' recorded and not approved yet.
        ''' </summary>
        Public Function FnValidIBT(ByVal strUnqID As String, ByVal strIBTNo As String, ByVal strMode As String) As Boolean
            Try
                If strMode = "N" Then
                    Return objDA.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM IBT_tRegister WHERE IBTNo = @p0 AND COALESCE(RestTxnId, '') = ''", strIBTNo) <> "0"
                End If
                Return objDA.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM IBT_tRegister WHERE IBTNo = @p0 AND COALESCE(RestTxnId, '') <> '' AND COALESCE(RespStat, '') <> 'A'", strIBTNo) <> "0"
            Catch
                Throw
            End Try
        End Function
    End Class
End Namespace
