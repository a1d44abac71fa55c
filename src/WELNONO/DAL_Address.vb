''' <summary>Addresses of the records that the screens keep (accounts, branches, other banks).</summary>
Public Class DAL_Address
End Class
