Namespace BRS.BL
    ''' <summary>Checks of the batch opening screen: "-1" lets the action go on, "0" answers its message.</summary>
    Public Class BL_BatchOpening
        Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>A delete needs the customer's other-bank account stored and not sent back for editing.</summary>
        Public Function FnRecValdtn(ByVal strUnqID As String, ByVal strXml As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As New DataSet
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, "", ScrXmlSchema)
            If objDA.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM CUS_tOthBnkAcct WHERE BrID = @p0 AND CusId = @p1 AND SendToEdit <> 'Y'", ds.Tables("SAM_tCountryMaster").Rows(0)("BrID"), ds.Tables("CUS_tOthBnkAcct").Rows(0)("CusId")) = "0" Then
                Return New String() {"0", objXMLMsg.FuncAppendMessage("", "V017", "VALIDATION", objTDll.FNReadResource("V017", "en-US", "MSG"))}
            End If
            Return New String() {"-1", ""}
        End Function
    End Class
End Namespace
