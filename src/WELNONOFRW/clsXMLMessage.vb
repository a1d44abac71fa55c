Namespace Global.WELNONOFRW.FRW.TTXMLMessage
    ''' <summary>
    ''' The screen XML. A request or reply is
    ''' &lt;SCREEN&gt;&lt;EVENT evScrId="..." .../&gt;&lt;DETAIL&gt;tables&lt;/DETAIL&gt;&lt;ERRMSG&gt;&lt;MSG ID="P001" TYPE="PROCESS" PARAM=""&gt;text&lt;/MSG&gt;&lt;/ERRMSG&gt;&lt;/SCREEN&gt;:
    ''' the event values are attributes of EVENT, the element after it is the screen's DataSet
    ''' (with or without an inline schema), and ERRMSG holds the messages.
    ''' </summary>
    Public Class clsXMLMessage
        Private objStrManip As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objGen As New Global.WELNONO.WELNONOGEN.clsWELNONOGEN

        ''' <summary>Splits the screen XML into the event collection, the DataSet and the messages.</summary>
        Public Function FuncGetXMLString(ByVal strXml As String, ByRef ColnEntVar() As Collection, ByRef ds As DataSet, ByRef strErrMsg As String, Optional ByVal strSchema As String = "") As Boolean
            Dim xmlDoc As New XmlDocument
            xmlDoc.LoadXml(strXml)
            Dim arrColn(-1) As Collection
            Dim strDataName As String = If(ds Is Nothing, "", ds.DataSetName)
            ds = New DataSet
            strErrMsg = ""
            For Each xmlNode As XmlNode In xmlDoc.DocumentElement.ChildNodes
                If xmlNode.NodeType <> XmlNodeType.Element Then Continue For
                If xmlNode.Name = "EVENT" Then
                    For Each xmlAttr As XmlAttribute In xmlNode.Attributes
                        objGen.FnChngEntColValues(arrColn, xmlAttr.Name, xmlAttr.Value)
                    Next
                ElseIf xmlNode.Name = "ERRMSG" Then
                    strErrMsg = xmlNode.OuterXml
                Else
                    ds = objStrManip.FnXMLToDS(xmlNode.OuterXml, strSchema)
                End If
            Next
            If ds.Tables.Count = 0 AndAlso strDataName <> "" Then ds.DataSetName = strDataName
            ColnEntVar = arrColn
            Return True
        End Function

        ''' <summary>The event values alone, as one row of the first table of dsHdr.</summary>
        Public Function FuncGetXMLString(ByVal strXml As String, ByRef dsHdr As DataSet, ByRef ds As DataSet, ByRef strErrMsg As String, Optional ByVal strSchema As String = "") As Boolean
            Dim ColnEntVar() As Collection = Nothing
            FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, strSchema)
            Dim dtHdr As New DataTable("EVENT")
            Dim drHdr As DataRow = dtHdr.NewRow()
            For Each colnItem As Collection In ColnEntVar
                dtHdr.Columns.Add(colnItem("NAME"), GetType(String))
                drHdr(colnItem("NAME")) = colnItem("VALUE")
            Next
            dtHdr.Rows.Add(drHdr)
            dsHdr = New DataSet
            dsHdr.Tables.Add(dtHdr)
            Return True
        End Function

        ''' <summary>Joins the event collection, the DataSet and the messages into the screen XML.</summary>
        Public Function FuncSetXMLString(ByVal ColnEntVar() As Collection, ByVal ds As DataSet, ByVal strErrMsg As String) As String
            Dim sbXml As New Text.StringBuilder("<SCREEN><EVENT")
            If ColnEntVar IsNot Nothing Then
                For Each colnItem As Collection In ColnEntVar
                    sbXml.Append(" " & colnItem("NAME") & "=""" & Security.SecurityElement.Escape(colnItem("VALUE")) & """")
                Next
            End If
            sbXml.Append(" />")
            If ds IsNot Nothing Then sbXml.Append(Text.RegularExpressions.Regex.Replace(objStrManip.FnDSToXML(ds), "^<\?xml[^>]*\?>", ""))
            sbXml.Append(FnMsgPart(strErrMsg))
            sbXml.Append("</SCREEN>")
            Return sbXml.ToString()
        End Function

        ''' <summary>Adds one message to the ERRMSG part, without the places {0}, {1}, ... that no value filled, and answers the whole part.</summary>
        Public Function FuncAppendMessage(ByVal strErrMsg As String, ByVal strMsgID As String, ByVal strType As String, ByVal strMsg As String, Optional ByVal strParam As String = "") As String
            strMsg = Text.RegularExpressions.Regex.Replace(If(strMsg, ""), " ?\{\d+\}", "").Trim()
            Dim strNew As String = "<MSG ID=""" & Security.SecurityElement.Escape(strMsgID) & """ TYPE=""" & Security.SecurityElement.Escape(strType) & """ PARAM=""" & Security.SecurityElement.Escape(strParam) & """>" & Security.SecurityElement.Escape(strMsg) & "</MSG>"
            Dim strPart As String = FnMsgPart(strErrMsg)
            Return strPart.Substring(0, strPart.Length - "</ERRMSG>".Length) & strNew & "</ERRMSG>"
        End Function

        ''' <summary>
        ''' The ERRMSG part of strErrMsg: the part itself, the part inside a whole screen XML, or a
        ''' plain text made one message.
        ''' </summary>
        Private Function FnMsgPart(ByVal strErrMsg As String) As String
            If strErrMsg Is Nothing OrElse strErrMsg.Trim() = "" Then Return "<ERRMSG></ERRMSG>"
            Dim intStart As Integer = strErrMsg.IndexOf("<ERRMSG")
            If intStart < 0 Then Return "<ERRMSG><MSG ID="""" TYPE=""ERROR"" PARAM="""">" & Security.SecurityElement.Escape(strErrMsg) & "</MSG></ERRMSG>"
            Dim intEnd As Integer = strErrMsg.IndexOf("</ERRMSG>", intStart)
            If intEnd < 0 Then Return "<ERRMSG></ERRMSG>"
            Return strErrMsg.Substring(intStart, intEnd - intStart) & "</ERRMSG>"
        End Function

        ''' <summary>Puts the "|"-separated values of strParam into the places {0}, {1}, ... of strMsg.</summary>
        Public Shared Function FnAssgnMsgParam(ByVal strParam As String, ByVal strMsg As String) As String
            Dim arrParam() As String = Split(If(strParam, ""), "|")
            For IT As Integer = 0 To arrParam.Length - 1
                strMsg = Replace(strMsg, "{" & IT & "}", arrParam(IT))
            Next
            Return strMsg
        End Function

        ''' <summary>
        ''' The caption of a field from the screen's caption XML (&lt;CAPTION&gt;&lt;Table Field="Caption"/&gt;&lt;/CAPTION&gt;),
        ''' or the field name where there is none.
        ''' </summary>
        Public Shared Function FnReadCaption(ByVal strCaptionXml As String, ByVal strTable As String, ByVal strField As String) As String
            If strCaptionXml Is Nothing OrElse strCaptionXml.Trim() = "" Then Return strField
            Dim xmlDoc As New XmlDocument
            xmlDoc.LoadXml(strCaptionXml)
            For Each xmlNode As XmlNode In xmlDoc.DocumentElement.ChildNodes
                If (strTable.Trim() = "" OrElse xmlNode.Name = strTable) AndAlso xmlNode.Attributes IsNot Nothing AndAlso xmlNode.Attributes(strField) IsNot Nothing Then
                    Return xmlNode.Attributes(strField).Value
                End If
            Next
            Return strField
        End Function

        ''' <summary>The text of message strErrNo with the caption of the control strCtrl as its parameter.</summary>
        Public Function FnGetMsg(ByVal strErrNo As String, ByVal strLang As String, ByVal strCtrl As String, ByVal strTable As String, ByVal strCaptionXml As String) As String
            Return FnAssgnMsgParam(FnReadCaption(strCaptionXml, strTable, strCtrl), objStrManip.FNReadResource(strErrNo, strLang, "MSG"))
        End Function

        ''' <summary>The inner XML of the first element named strTag, or "".</summary>
        Public Function GetTagValue(ByVal strXml As String, ByVal strTag As String) As String
            Dim xmlDoc As New XmlDocument
            xmlDoc.LoadXml("<ROOT>" & Text.RegularExpressions.Regex.Replace(strXml, "^<\?xml[^>]*\?>", "") & "</ROOT>")
            Dim xmlNode As XmlNode = xmlDoc.SelectSingleNode("//" & strTag)
            If xmlNode Is Nothing Then Return ""
            Return xmlNode.InnerXml
        End Function
    End Class
End Namespace
