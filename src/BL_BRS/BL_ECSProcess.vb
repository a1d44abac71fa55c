Namespace BL_BRS
    ''' <summary>Checks of the ECS file generation screen, on the process key TBLCONTROL.BrID and ECSID.</summary>
    Public Class BL_ECSProcess
        Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>"1" where the process is already stored, else "-1".</summary>
        Public Function FnRecValdtn(ByVal strUnqID As String, ByVal strXml As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As New DataSet
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, "", ScrXmlSchema)
            Dim drCtl As DataRow = ds.Tables("TBLCONTROL").Rows(0)
            Return New String() {If(objDA.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM BRS_tECSProcess WHERE BrID = @p0 AND ECSID = @p1", drCtl("BrID"), drCtl("ECSID")) = "0", "-1", "1"), ""}
        End Function
    End Class
End Namespace
