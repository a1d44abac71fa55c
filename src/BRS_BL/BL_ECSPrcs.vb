Namespace BRS_BL
    ''' <summary>
    ''' Holds only the screen's schema and caption properties, and defines no checks of its own.
    ''' </summary>
    Public Class BL_ECSPrcs
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String
    End Class
End Namespace
