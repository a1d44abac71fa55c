Namespace Global.WELNONOFRW.FRW
    ''' <summary>A screen class that the component manager saves through: its FnSetToDB.</summary>
    Public Interface ITTDLL
        Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
    End Interface
End Namespace
