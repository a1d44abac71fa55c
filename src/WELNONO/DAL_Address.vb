''' <summary>
''' Addresses of the records that the screens keep (accounts, branches, other banks), in
''' SAM_tAddress: each row belongs to a record by PURPOSE, ID (the record's key) and SUBID. A
''' screen's address grid is a NewDataSet of ITEMDET rows; AddID names a stored row.
''' </summary>
Public Class DAL_Address
    Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private Shared ReadOnly arrInsCols() As String = {"PURPOSE", "ID", "SUBID", "AddType", "Add1", "Add2", "City", "LSTAPPRVDBY", "LSTAPPRVDDT", "APPROVE", "REJECT", "SENDTOEDIT", "CRTDBY", "CRTDDT"}
    Private Shared ReadOnly arrAddCols() As String = {"AddType", "Add1", "Add2", "City"}

    ''' <summary>The addresses of a record as ITEMDET rows for the grid (STATUS "U"); "0" where it has none.</summary>
    Public Function FuncFetchAddDetail(ByVal strUnqID As String, ByVal strKey As String, ByVal strPurpose As String, ByVal strSubID As String) As String()
        Return FnSelAdd(strUnqID, "SELECT AddID, AddType, Add1, Add2, City, 'U' AS STATUS FROM SAM_tAddress WHERE PURPOSE = @p0 AND ID = @p1 AND (@p2 = '' OR SUBID = @p2) ORDER BY AddID", strKey, strPurpose, strSubID)
    End Function

    ''' <summary>The addresses of a record for viewing, with who made, changed and approved them; "0" where it has none.</summary>
    Public Function FuncViewAddDetail(ByVal strUnqID As String, ByVal strKey As String, ByVal strPurpose As String, ByVal strSubID As String) As String()
        Return FnSelAdd(strUnqID, "SELECT AddID, AddType, Add1, Add2, City, CRTDBY, CRTDDT, LSTMODBY, LSTMODDT, LSTAPPRVDBY, LSTAPPRVDDT FROM SAM_tAddress WHERE PURPOSE = @p0 AND ID = @p1 AND (@p2 = '' OR SUBID = @p2) ORDER BY AddID", strKey, strPurpose, strSubID)
    End Function

    ''' <summary>
    ''' Saves the ITEMDET rows of strAddXml. strModify "N" inserts each row that holds an address;
    ''' "Y" updates each row that names a stored AddID, with LSTMODBY and LSTMODDT.
    ''' </summary>
    Public Function FuncSetToDB(ByVal strUnqID As String, ByVal strAddXml As String, ByVal strModify As String, ByVal strParam As String) As String()
        Dim dsAdd As DataSet = objTDll.FnXMLToDS(strAddXml, "")
        If dsAdd.Tables.Count = 0 Then Return New String() {"-1", ""}
        For Each drAdd As DataRow In dsAdd.Tables(0).Rows
            If strModify = "Y" Then
                If FnVal(drAdd, "AddID") Is Nothing Then Continue For
                objDA.FuncExecNonQuery(strUnqID, "UPDATE SAM_tAddress SET AddType = @p1, Add1 = @p2, Add2 = @p3, City = @p4, LSTMODBY = @p5, LSTMODDT = @p6 WHERE AddID = @p0", FnVal(drAdd, "AddID"), FnVal(drAdd, "AddType"), FnVal(drAdd, "Add1"), FnVal(drAdd, "Add2"), FnVal(drAdd, "City"), FnVal(drAdd, "LSTMODBY"), FnVal(drAdd, "LSTMODDT"))
            Else
                If Array.TrueForAll(arrAddCols, Function(strCol) FnVal(drAdd, strCol) Is Nothing) Then Continue For
                Dim arrVal(arrInsCols.Length - 1) As Object
                Dim arrPrm(arrInsCols.Length - 1) As String
                For IT As Integer = 0 To arrInsCols.Length - 1
                    arrVal(IT) = FnVal(drAdd, arrInsCols(IT))
                    arrPrm(IT) = "@p" & IT
                Next
                objDA.FuncExecNonQuery(strUnqID, "INSERT INTO SAM_tAddress (" & String.Join(", ", arrInsCols) & ") VALUES (" & String.Join(", ", arrPrm) & ")", arrVal)
            End If
        Next
        Return New String() {"-1", ""}
    End Function

    Private Function FnSelAdd(ByVal strUnqID As String, ByVal strSql As String, ByVal strKey As String, ByVal strPurpose As String, ByVal strSubID As String) As String()
        Dim dsAdd As DataSet = objDA.FuncExecDataset(strUnqID, strSql, strPurpose, strKey, If(strSubID, ""))
        If dsAdd.Tables(0).Rows.Count = 0 Then Return New String() {"0", ""}
        dsAdd.Tables(0).TableName = "ITEMDET"
        Return New String() {"-1", objTDll.FnDSToXML(dsAdd)}
    End Function

    ''' <summary>The value of a column, or Nothing where the row lacks it or it is empty.</summary>
    Private Function FnVal(ByVal drRow As DataRow, ByVal strCol As String) As Object
        If Not drRow.Table.Columns.Contains(strCol) OrElse IsDBNull(drRow(strCol)) OrElse CStr(drRow(strCol)) = "" Then Return Nothing
        Return drRow(strCol)
    End Function
End Class
