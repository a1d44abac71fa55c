Namespace BL_BRS
    ''' <summary>Checks of the inward entry enquiry.</summary>
    Public Class BL_InwardEntryEnquiry
        Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>"-1" where the posted other bank's account (CUS_tOthBnkAcct.CusId, SAM_tCountryMaster.BrID) is authorised; else "0" with V099.</summary>
        Public Function FnRecValdtn(ByVal strUnqID As String, ByVal strXml As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As New DataSet
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, "", ScrXmlSchema)
            If objDA.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM CUS_tOthBnkAcct WHERE BrID = @p0 AND CusId = @p1 AND Approve = 'Y'", ds.Tables("SAM_tCountryMaster").Rows(0)("BrID"), ds.Tables("CUS_tOthBnkAcct").Rows(0)("CusId")) <> "0" Then Return New String() {"-1", ""}
            Return New String() {"0", objXMLMsg.FuncAppendMessage("", "V099", "VALIDATION", objTDll.FNReadResource("V099", "en-US", "MSG"))}
        End Function
    End Class
End Namespace
