Namespace BRS_BL
    ''' <summary>Checks of the return marking screen: its view checks the keys as the bills payable entry does.</summary>
    Public Class BL_owclearing
        Inherits BL_BillsPayEntry
    End Class
End Namespace
