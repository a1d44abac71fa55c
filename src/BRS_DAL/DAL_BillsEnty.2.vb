Namespace BRS_DAL
    ''' <summary>Data of the bills status screens; the bills deposit details screens only create it.</summary>
    Partial Public Class DAL_BillsEnty
    End Class
End Namespace
