''' <summary>The reports' settings (RPT_tReportParam).</summary>
Public Class DAL_ViewReport
    Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip

    ''' <summary>
    ''' The parameters of a report in their order (ParameterName, ParamTblName, ParameterField,
    ''' ParamSection, ParamValue): "-1" with the XML, "0" where the report has none.
    ''' </summary>
    Public Function FnGetParamByOrder(ByVal strUnqID As String, ByVal strRptCode As String) As String()
        Try
            Dim dsRtn As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT ParameterName, COALESCE(ParamTblName, '') AS ParamTblName, COALESCE(ParameterField, '') AS ParameterField, ParamSection, COALESCE(ParamValue, '') AS ParamValue FROM RPT_tReportParam WHERE RptCode = @p0 ORDER BY ParamOrder", strRptCode)
            If dsRtn.Tables(0).Rows.Count = 0 Then Return New String() {"0", ""}
            Return New String() {"-1", objTDll.FnDSToXML(dsRtn)}
        Catch
            Throw
        End Try
    End Function
End Class
