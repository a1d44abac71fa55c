Namespace BL_BRS
    ''' <summary>Checks of the inward entry screen, on the batch key BRS_tIWClrEntry.BRID, LodgementDate and BatchID.</summary>
    Public Class BL_IW_EntryScreen
        Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>"1" where the batch is already stored, else "-1".</summary>
        Public Function FnRecValdtn(ByVal strUnqID As String, ByVal strXml As String) As String()
            Dim drHdr As DataRow = FnScreen(strXml).Tables("BRS_tIWClrEntry").Rows(0)
            Return New String() {If(objDA.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM BRS_tIWClrEntry WHERE BrID = @p0 AND LodgementDate = @p1 AND BatchID = @p2", drHdr("BRID"), drHdr("LodgementDate"), drHdr("BatchID")) = "0", "-1", "1"), ""}
        End Function

        ''' <summary>As FnRecValdtn; a new batch also needs instruments in its grid (TBLCONTROL.DataGrid1), else "0" with V005.</summary>
        Public Function FnRecValdtn_NC(ByVal strUnqID As String, ByVal strXml As String) As String()
            Dim arrRtn() As String = FnRecValdtn(strUnqID, strXml)
            If arrRtn(0) <> "-1" Then Return arrRtn
            If Trim(FnScreen(strXml).Tables("TBLCONTROL").Rows(0)("DataGrid1").ToString()) = "" Then
                Return New String() {"0", objXMLMsg.FuncAppendMessage("", "V005", "VALIDATION", objXMLMsg.FnGetMsg("V005", "en-US", "DataGrid1", "TBLCONTROL", ScrXmlCaption))}
            End If
            Return arrRtn
        End Function

        Private Function FnScreen(ByVal strXml As String) As DataSet
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As New DataSet
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, "", ScrXmlSchema)
            Return ds
        End Function
    End Class
End Namespace
