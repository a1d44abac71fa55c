Namespace BL_BRS
    ''' <summary>
    ''' Keeps only schema and caption XML and defines no check functions.
    ''' </summary>
    Public Class BL_ChequeDiscounting
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String
    End Class
End Namespace
