Namespace WELNONOGEN
    ''' <summary>
    ''' The event collection: one Collection per event value, holding its "NAME" and its "VALUE".
    ''' </summary>
    Public Class clsWELNONOGEN
        ''' <summary>The value of the event strName, whatever its case, or "" where there is none.</summary>
        Public Function FnRtnEntColValue(ByVal ColnEntVar() As Collection, ByVal strName As String) As String
            If ColnEntVar Is Nothing Then Return ""
            For Each colnItem As Collection In ColnEntVar
                If String.Equals(colnItem("NAME"), strName, StringComparison.OrdinalIgnoreCase) Then Return colnItem("VALUE")
            Next
            Return ""
        End Function

        ''' <summary>Sets the event strName to strValue, adding it where it is missing.</summary>
        Public Function FnChngEntColValues(ByRef ColnEntVar() As Collection, ByVal strName As String, ByVal strValue As Object) As Boolean
            Dim colnNew As New Collection
            colnNew.Add(strName, "NAME")
            colnNew.Add(If(IsDBNull(strValue) OrElse strValue Is Nothing, "", CStr(strValue)), "VALUE")
            If ColnEntVar Is Nothing Then ColnEntVar = New Collection() {}
            For IT As Integer = 0 To ColnEntVar.Length - 1
                If String.Equals(ColnEntVar(IT)("NAME"), strName, StringComparison.OrdinalIgnoreCase) Then
                    ColnEntVar(IT) = colnNew
                    Return True
                End If
            Next
            ReDim Preserve ColnEntVar(ColnEntVar.Length)
            ColnEntVar(ColnEntVar.Length - 1) = colnNew
            Return True
        End Function
    End Class
End Namespace
