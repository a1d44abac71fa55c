''' <summary>Interest calculation routines. The screens that create it call none of its members.</summary>
Public Class clsIRC_IntRoutine
End Class
