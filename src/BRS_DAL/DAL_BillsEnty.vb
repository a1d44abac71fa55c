Namespace BRS_DAL
    ''' <summary>Data shared by the bills screens.</summary>
    Public Class DAL_BillsEnty
        Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon

        ''' <summary>The group of the screen strScrID (setting BRS_tScrGrp), or "" where it has none.</summary>
        Public Function FnFetchGroupID(ByVal strUnqID As String, ByVal strScrID As String) As String
            Return objDA.FuncExecScalar(strUnqID, "SELECT GroupID FROM BRS_tScrGrp WHERE ScrID = @p0", strScrID)
        End Function
    End Class
End Namespace
