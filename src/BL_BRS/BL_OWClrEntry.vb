Namespace BL_BRS
    Public Class BL_OWClrEntry
    End Class
End Namespace
