Namespace BRS_OM
Partial Public Class OM_BillsRecStat_CCC
    Implements WELNONOFRW.FRW.ITTDLL

    ''' <summary>The GL heads of an operation on a product under a settlement option, as objdal1.FnGetGLHeadDetl gives them.</summary>
    Private Function FnGetGLHeadDetl(ByVal strUnqID As String, ByVal strOprID As String, ByVal strSetlmntOptnID As String, ByVal strPrdID As String) As String()
        Return objdal1.FnGetGLHeadDetl(strUnqID, strOprID, strSetlmntOptnID, strPrdID)
    End Function
End Class
End Namespace
