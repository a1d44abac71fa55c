Namespace BRS_OM
    ''' <summary>The base that the CCC bills status screen inherits; no member of it is called.</summary>
    Public Class OM_BillsRecStatPD
    End Class
End Namespace
