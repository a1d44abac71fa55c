''' <summary>Business operation components. The screens that create it call none of its members.</summary>
Public Class clsBusnsOprtnComp
End Class
