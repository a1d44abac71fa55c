Namespace BL_BRS
    ''' <summary>Checks of the inward clearing entry screen, on the batch key SAM_tBrMst.BrID, BRS_tIWClrEntry.BusnsDt and BatchID.</summary>
    Public Class BL_InwardClearingEntry
        Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>"1" where the batch is already stored, else "-1".</summary>
        Public Function FnRecValdtn(ByVal strUnqID As String, ByVal strXml As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As New DataSet
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, "", ScrXmlSchema)
            Dim drHdr As DataRow = ds.Tables("BRS_tIWClrEntry").Rows(0)
            Return New String() {If(objDA.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM BRS_tIWClrEntry WHERE BrID = @p0 AND BusnsDt = @p1 AND BatchID = @p2", ds.Tables("SAM_tBrMst").Rows(0)("BrID"), drHdr("BusnsDt"), drHdr("BatchID")) = "0", "-1", "1"), ""}
        End Function
    End Class
End Namespace
