Namespace BRS.BL
    ''' <summary>The clean tally's delete checks BRS accounts as account creation's does.</summary>
    Public Class BL_CleanTally1
        Inherits BL_BRSAcctCreation
    End Class
End Namespace
