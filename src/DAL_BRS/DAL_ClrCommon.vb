Namespace DAL_BRS
    ''' <summary>
    ''' What the outward and inward clearing DAL classes share: reading the screen XML that their
    ''' screens pass (with or without an inline schema; a grid in DataGrid1 either as escaped text
    ''' or, where the screen turned &amp;lt; and &amp;gt; back, as nested markup), the six-month
    ''' rule for cheques, and queuing a clearing entry for the automatic ledger posting
    ''' (clsYrEndRoutine.FNAutoLdgrPost).
    ''' </summary>
    Public Class DAL_ClrCommon
        Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip

        ''' <summary>The screen XML as a document; XML declarations anywhere in it are dropped.</summary>
        Public Function FnScreenDoc(ByVal strXml As String) As XmlDocument
            Dim xmlDoc As New XmlDocument
            xmlDoc.LoadXml(Text.RegularExpressions.Regex.Replace(strXml, "<\?xml[^>]*\?>", ""))
            Return xmlDoc
        End Function

        ''' <summary>The value of strField (whatever its case) in the first row of strTable, or "".</summary>
        Public Function FnVal(ByVal xmlDoc As XmlDocument, ByVal strTable As String, ByVal strField As String) As String
            Dim xmlFld As XmlNode = xmlDoc.SelectSingleNode("//" & strTable & "/" & strField)
            If xmlFld IsNot Nothing Then Return xmlFld.InnerText
            Dim xmlRow As XmlNode = xmlDoc.SelectSingleNode("//" & strTable)
            If xmlRow Is Nothing Then Return ""
            For Each xmlNode As XmlNode In xmlRow.ChildNodes
                If String.Equals(xmlNode.Name, strField, StringComparison.OrdinalIgnoreCase) Then Return xmlNode.InnerText
            Next
            Return ""
        End Function

        ''' <summary>The rows of the grid held in the first element strGrid (e.g. DataGrid1); a table with no rows where it is empty.</summary>
        Public Function FnGrid(ByVal xmlDoc As XmlDocument, ByVal strGrid As String) As DataTable
            Dim xmlGrid As XmlNode = xmlDoc.SelectSingleNode("//" & strGrid)
            Dim strGridXml As String = ""
            If xmlGrid IsNot Nothing Then
                strGridXml = If(xmlGrid.SelectSingleNode("*") IsNot Nothing, xmlGrid.InnerXml, xmlGrid.InnerText)
            End If
            Dim dsGrid As DataSet = objTDll.FnXMLToDS(Text.RegularExpressions.Regex.Replace(strGridXml, "<\?xml[^>]*\?>", ""))
            If dsGrid.Tables.Count = 0 Then Return New DataTable("ITEMDET")
            Return dsGrid.Tables(0)
        End Function

        ''' <summary>The value of a grid row's column, or "" where the grid has no such column.</summary>
        Public Function FnCol(ByVal drRow As DataRow, ByVal strCol As String) As String
            If Not drRow.Table.Columns.Contains(strCol) OrElse IsDBNull(drRow(strCol)) Then Return ""
            Return CStr(drRow(strCol))
        End Function

        ''' <summary>Nothing (NULL) for "", else the value.</summary>
        Public Function FnNull(ByVal strVal As String) As Object
            If strVal Is Nothing OrElse strVal.Trim() = "" Then Return Nothing
            Return strVal
        End Function

        ''' <summary>Whether a cheque dated strChqDt is more than six months older than strDt.</summary>
        Public Function FnStale(ByVal strUnqID As String, ByVal strChqDt As String, ByVal strDt As String) As Boolean
            If strChqDt = "" OrElse strDt = "" Then Return False
            Return objDA.FuncExecScalar(strUnqID, "SELECT @p0 < DATE_SUB(@p1, INTERVAL 6 MONTH)", strChqDt, strDt) = "1"
        End Function

        ''' <summary>
        ''' Queues one clearing entry in BRS_tAutoLdgr for FNAutoLdgrPost. Its two sides come from the
        ''' setup of the purpose in BRS_tCommSetup (SlNo 1 debited, SlNo 2 credited); a side whose
        ''' PrdID or AcctID is empty takes the instrument's account. Nothing is queued where the
        ''' purpose has no setup. Answers the number of entries queued.
        ''' </summary>
        Public Function FnQueueAutoLdgr(ByVal strUnqID As String, ByVal strBrID As String, ByVal strBusnDt As String, ByVal strClrOptn As String, ByVal strClrType As String, ByVal strPurpose As String, ByVal strInstrNo As String, ByVal strInstrDt As String, ByVal strAmount As String, ByVal strPrdID As String, ByVal strAcctID As String) As Integer
            Return objDA.FuncExecNonQuery(strUnqID, "INSERT INTO BRS_tAutoLdgr (BrID, BusnDt, ClrOptn, ClrType, Purpose, InstrNo, InstrDt, Amount, DrPrdID, DrAcctID, DrGLHeadID, CrPrdID, CrAcctID, CrGLHeadID) " &
                "SELECT @p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, COALESCE(NULLIF(d.PrdID, ''), @p8), COALESCE(NULLIF(d.AcctID, ''), @p9), d.GLHeadID, COALESCE(NULLIF(c.PrdID, ''), @p8), COALESCE(NULLIF(c.AcctID, ''), @p9), c.GLHeadID " &
                "FROM BRS_tCommSetup d JOIN BRS_tCommSetup c ON c.Purpose = d.Purpose AND c.SlNo = 2 WHERE d.Purpose = @p4 AND d.SlNo = 1",
                strBrID, strBusnDt, strClrOptn, strClrType, strPurpose, strInstrNo, FnNull(strInstrDt), FnNull(strAmount), strPrdID, strAcctID)
        End Function
    End Class
End Namespace
