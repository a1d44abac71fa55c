Namespace BRS.BL
    ''' <summary>Checks of the instrument type screen: "-1" lets the action go on, "0" answers its message.</summary>
    Public Class BL_BRSInstrType
        Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objGen As New WELNONOGEN.clsWELNONOGEN
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>A new type needs a code that is neither stored nor waiting for approval.</summary>
        Public Function FnChkInsInstrType(ByVal strXml As String, ByVal strUnqID As String) As String()
            ' XML comes before the unique ID here and in FnChkModInstrType, unlike
            ' FnChkDelInstrType, so positional callers must follow each signature.
            Dim strCode As String = FnCode(strXml)
            ' FnCode turns a null code into an empty string and trims spaces, so a blank code
            ' fails here with Code as the message parameter.
            If strCode = "" Then Return FnFail("V005", "Code")
            ' Every stored row with this code counts, whatever its SendToEdit, and the count is
            ' compared as text with "0".
            If objDA.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM SAM_tInstrType WHERE Code = @p0", strCode) <> "0" Then Return FnFail("V003", strCode)
            Return New String() {"-1", ""}
        End Function

        ''' <summary>A change or view needs a stored type.</summary>
        Public Function FnChkModInstrType(ByVal strXml As String, ByVal strUnqID As String) As String()
            If objDA.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM SAM_tInstrType WHERE Code = @p0", FnCode(strXml)) = "0" Then Return FnFail("V017", "")
            Return New String() {"-1", ""}
        End Function

        ''' <summary>A delete needs a stored type that is approved.</summary>
        Public Function FnChkDelInstrType(ByVal strUnqID As String, ByVal strXml As String) As String()
            ' Rows sent back for editing are not counted, nor are rows whose SendToEdit is NULL,
            ' since that comparison is unknown in SQL.
            If objDA.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM SAM_tInstrType WHERE Code = @p0 AND SendToEdit <> 'Y'", FnCode(strXml)) = "0" Then Return FnFail("V017", "")
            Return New String() {"-1", ""}
        End Function

        ''' <summary>
        ''' Each check parses the request anew with ScrXmlSchema and reads Code from the first
        ''' SAM_tInstrType row.
        ''' </summary>
        Private Function FnCode(ByVal strXml As String) As String
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As New DataSet
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, "", ScrXmlSchema)
            Dim objCode As Object = ds.Tables("SAM_tInstrType").Rows(0)("Code")
            Return If(IsDBNull(objCode), "", Trim(objCode))
        End Function

        ''' <summary>
        ''' Fills the parameter into the en-US resource text of the message ID and answers "0" with
        ''' it as a VALIDATION message.
        ''' </summary>
        Private Function FnFail(ByVal strMsgID As String, ByVal strParam As String) As String()
            Dim strMsg As String = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strParam, objTDll.FNReadResource(strMsgID, "en-US", "MSG"))
            Return New String() {"0", objXMLMsg.FuncAppendMessage("", strMsgID, "VALIDATION", strMsg)}
        End Function
    End Class
End Namespace
