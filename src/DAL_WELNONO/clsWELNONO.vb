Namespace DAL_WELNONO
    ''' <summary>Shared data access of the screens: connection string, record status, lists.</summary>
    Public Class clsWELNONO
        Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objGen As New WELNONOGEN.clsWELNONOGEN

        Public Function FuncInitComp() As Boolean
            Return True
        End Function

        Public Function GetCnStr() As String
            Return New WELNONOFRW.FRW.CBS_Config.CBS_Config().GetCnStr()
        End Function

        ''' <summary>
        ''' Puts the record's queue status into the event collection: evRecStatus is "U" while a
        ''' change of the key waits for approval, "R" while it was rejected back to its maker, and
        ''' "A" otherwise.
        ''' </summary>
        Public Function FnReturnRecStatusEnt(ByVal strUnqID As String, ByVal strLang As String, ByVal strMnuID As String, ByVal strKey As String, ByRef ColnEntVar() As Collection, ByVal strMode As String, ByVal strBrID As String, ByVal strFlag1 As String, ByVal strFlag2 As String) As String()
            Dim strStatus As String = objDA.FuncExecScalar(strUnqID, "SELECT Status FROM TT_tUnAuth WHERE MnuID = @p0 AND KeyVal = @p1", strMnuID, strKey)
            objGen.FnChngEntColValues(ColnEntVar, "evRecStatus", If(strStatus = "", "A", If(strStatus = "R", "R", "U")))
            Return New String() {"-1", ""}
        End Function
    End Class
End Namespace
