' STAND-IN, NOT THE REPORT RENDERER. The bank's report renderer (OM_Reports.Report) is not rebuilt
' here. This plain stand-in writes the report code, the user and the parameters it was given to a
' text file under the system temp folder and answers that file's path, where the renderer would
' answer the URL of the rendered report.
Namespace OM_Reports
    Public Class Report
        Public Function ViewReport(ByVal strUnqID As String, ByVal strRptCode As String, ByVal strUsrID As String, ByVal arrParam() As String, Optional ByVal objParam1 As Object = Nothing, Optional ByVal objParam2 As Object = Nothing) As String
            Dim strPath As String = IO.Path.Combine(IO.Path.GetTempPath(), "WELNONO_" & strRptCode & "_" & Guid.NewGuid().ToString("N") & ".txt")
            Dim lstLines As New List(Of String) From {"Report: " & strRptCode, "User: " & strUsrID}
            If arrParam IsNot Nothing Then lstLines.AddRange(arrParam)
            IO.File.WriteAllLines(strPath, lstLines)
            Return strPath
        End Function
    End Class
End Namespace
