Namespace DAL_BRS
    Public Class DAL_OWClrEntry
    End Class
End Namespace
