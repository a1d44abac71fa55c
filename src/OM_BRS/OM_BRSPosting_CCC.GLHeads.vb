Namespace OM_BRS
Partial Public Class OM_BRSPosting_CCC
    ''' <summary>The GL heads of an operation on a product under a settlement option, as objdal.FnGetGLHeadDetl gives them.</summary>
    Private Function FnGetGLHeadDetl(ByVal strUnqID As String, ByVal strOprID As String, ByVal strSetlmntOptnID As String, ByVal strPrdID As String) As String()
        Return objdal.FnGetGLHeadDetl(strUnqID, strOprID, strSetlmntOptnID, strPrdID)
    End Function
End Class
End Namespace
