Namespace BL_BRS
    ''' <summary>Checks of the batch open/close screen.</summary>
    Public Class BL_Batch_Open_CLose
        Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>
        ''' Whether the posted batch (first table: BrID, ClrDate, ClrType, ClrOptn, clrstatus) may
        ''' change to the posted status: "-1" where it may; "1" where it is to be opened but is
        ''' already open or closed; "2" where it is to be closed but is not open.
        ''' </summary>
        Public Function FnchkStat(ByVal strUnqID As String, ByVal strXml As String, ByVal strSchema As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As New DataSet
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, "", strSchema)
            Dim drClr As DataRow = ds.Tables(0).Rows(0)
            Dim strStatus As String = objDA.FuncExecScalar(strUnqID, "SELECT ClrStatus FROM BRS_tClearing WHERE BrID = @p0 AND ClrDate = @p1 AND ClrType = @p2 AND ClrOptn = @p3", drClr("BrID"), drClr("ClrDate"), drClr("ClrType"), drClr("ClrOptn"))
            If drClr("clrstatus") = "O" Then Return New String() {If(strStatus = "", "-1", "1"), ""}
            Return New String() {If(strStatus = "O", "-1", "2"), ""}
        End Function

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
