Namespace BRS_DAL
    ''' <summary>The bills receivable of the BRS screen: the same data and members as DAL_BillsReceivableEntry.</summary>
    Public Class DAL_BillsReceivableEntry_BRS
        Inherits DAL_BillsReceivableEntry
    End Class
End Namespace
