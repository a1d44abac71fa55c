Namespace BL_BRS
    ''' <summary>The checks of the BRS reconciliation screen.</summary>
    Public Class BL_RefinanceMst
        Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private objGen As New WELNONOGEN.clsWELNONOGEN
        Private objBRVld As New BRValidation.ClsBRValidation
        Private _ScrXmlSchema As String, _ScrXmlCaption As String

        Public Property ScrXmlSchema() As String
            Get
                Return _ScrXmlSchema
            End Get
            Set(ByVal value As String)
                _ScrXmlSchema = value
            End Set
        End Property

        Public Property ScrXmlCaption() As String
            Get
                Return _ScrXmlCaption
            End Get
            Set(ByVal value As String)
                _ScrXmlCaption = value
            End Set
        End Property

        ''' <summary>
        ''' The business rules of the menu for the action (BR_tRule): "0" with their messages where
        ''' one fails. Then, for the new-entry actions (N, NC, GC), "1" where a claim is already saved
        ''' under the screen's key (TBLCONTROL's OprBrID and the claim's Brid); for the others, "1"
        ''' where none is saved; else "-1".
        ''' </summary>
        Public Function FnRecValdtn(ByVal strUnqID As String, ByVal strXml As String) As String()
            Try
                Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, strErrMsg As String = ""
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, _ScrXmlSchema)
                Dim StrRet() As String = objBRVld.FnBrValidation(objGen.FnRtnEntColValue(ColnEntVar, "evMnuId"), strXml, objGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag"), strUnqID, objGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"))
                If StrRet(0) <> "-1" Then Return New String() {"0", StrRet(1)}
                Dim strKey As String = ds.Tables("TBLCONTROL").Rows(0)("OprBrID") & "|" & ds.Tables("SAM_tClaim").Rows(0)("Brid")
                Dim strFound As String = objDA.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM SAM_tClaim WHERE KeyVal = @p0", strKey)
                Dim blnNew As Boolean = Array.IndexOf(New String() {"N", "NC", "GC"}, objGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")) >= 0
                Return New String() {If((CInt(strFound) > 0) = blnNew, "1", "-1"), ""}
            Catch
                Throw
            End Try
        End Function
    End Class
End Namespace
