Namespace Global.WELNONOFRW.FRW.TTDeveloper
    ''' <summary>
    ''' Conversions between XML and DataSet, and the message texts of the resource file
    ''' Resources/Messages.xml.
    ''' </summary>
    Public Class StrManip
        Private Shared dsMessages As DataSet

        ''' <summary>
        ''' Reads XML into a DataSet: an inline schema is used where the XML carries one, else
        ''' strSchema where it is given, else the schema is inferred. Empty XML gives an empty DataSet.
        ''' </summary>
        Public Function FnXMLToDS(ByVal strXml As String, Optional ByVal strSchema As String = "") As DataSet
            Dim dsRtn As New DataSet
            If strSchema <> "" Then dsRtn.ReadXmlSchema(New IO.StringReader(strSchema))
            If strXml Is Nothing OrElse strXml.Trim() = "" Then Return dsRtn
            dsRtn.ReadXml(New IO.StringReader(strXml))
            Return dsRtn
        End Function

        ''' <summary>The DataSet as XML with its schema, so empty tables and columns survive the trip.</summary>
        Public Function FnDSToXML(ByVal ds As DataSet) As String
            Dim objWriter As New IO.StringWriter
            ds.WriteXml(objWriter, XmlWriteMode.WriteSchema)
            Return objWriter.ToString()
        End Function

        ''' <summary>The rows as XML with each column an attribute of its row element.</summary>
        Public Function FnXMLInAttrFrmt(ByVal ds As DataSet) As String
            Return FnXMLInFrmt(ds, MappingType.Attribute)
        End Function

        ''' <summary>The rows as XML with each column an element of its row element.</summary>
        Public Function FnXMLInEltFrmt(ByVal ds As DataSet) As String
            Return FnXMLInFrmt(ds, MappingType.Element)
        End Function

        Private Function FnXMLInFrmt(ByVal ds As DataSet, ByVal udtMapping As MappingType) As String
            Dim dsCopy As DataSet = ds.Copy()
            For Each dtTbl As DataTable In dsCopy.Tables
                For Each dcCol As DataColumn In dtTbl.Columns
                    dcCol.ColumnMapping = udtMapping
                Next
            Next
            Return dsCopy.GetXml()
        End Function

        ''' <summary>The text of message strCode; strKind names the kind of resource and only "MSG" is kept.</summary>
        Public Function FNReadResource(ByVal strCode As String, Optional ByVal strLang As String = "", Optional ByVal strKind As String = "MSG") As String
            If dsMessages Is Nothing Then
                Dim dsRead As New DataSet
                Using objStream As IO.Stream = GetType(StrManip).Assembly.GetManifestResourceStream("WELNONO.Messages.xml")
                    dsRead.ReadXml(objStream)
                End Using
                dsMessages = dsRead
            End If
            For Each drMsg As DataRow In dsMessages.Tables("MSG").Rows
                If drMsg("ID") = strCode Then Return drMsg("MSG_Text")
            Next
            Return strCode
        End Function
    End Class
End Namespace
