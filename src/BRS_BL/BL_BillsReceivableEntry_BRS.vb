Namespace BRS_BL
    ''' <summary>Checks of the BRS screen's bills receivable entry: the same as BL_BillsReceivableEntry.</summary>
    Public Class BL_BillsReceivableEntry_BRS
        Inherits BL_BillsReceivableEntry
    End Class
End Namespace
