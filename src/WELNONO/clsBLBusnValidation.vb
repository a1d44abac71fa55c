''' <summary>Business validations of the business layer. The screens that create it call none of its members.</summary>
Public Class clsBLBusnValidation
End Class
