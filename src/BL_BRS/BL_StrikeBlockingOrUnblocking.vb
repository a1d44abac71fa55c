Namespace BL_BRS
    ''' <summary>
    ''' Declares no check functions; keeps only its schema and caption XML.
    ''' </summary>
    Public Class BL_StrikeBlockingOrUnblocking
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String
    End Class
End Namespace
