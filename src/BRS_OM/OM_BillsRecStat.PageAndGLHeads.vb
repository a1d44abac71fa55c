Namespace BRS_OM
Partial Public Class OM_BillsRecStat
    ''' <summary>The page the front end opens next (e.g. "Authorize" for the approval of the chosen bills): "-1" and its name.</summary>
    Private Function FnPage(ByVal strPage As String) As String()
        Return New String() {"-1", strPage}
    End Function

    ''' <summary>The GL heads of an operation on a product under a settlement option, as objdal1.FnGetGLHeadDetl gives them.</summary>
    Private Function FnGetGLHeadDetl(ByVal strUnqID As String, ByVal strOprID As String, ByVal strSetlmntOptnID As String, ByVal strPrdID As String) As String()
        Return objdal1.FnGetGLHeadDetl(strUnqID, strOprID, strSetlmntOptnID, strPrdID)
    End Function
End Class
End Namespace
