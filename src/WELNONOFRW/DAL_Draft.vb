Namespace Global.WELNONOFRW.FRW.TTDraft
    ''' <summary>Saved drafts (TT_tDraft): a screen's whole XML kept under an ID until it is confirmed.</summary>
    Public Class DAL_Draft
        ''' <summary>
        ''' Every call passes strUnqID, which names a connection the caller opened with
        ''' FuncCreateConnection, so the draft work runs on the caller's connection and transaction.
        ''' </summary>
        Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objStrManip As New WELNONOFRW.FRW.TTDeveloper.StrManip

        ''' <summary>
        ''' Nothing to prepare, so it answers True at once.
        ''' </summary>
        Public Function FnInitComp() As Boolean
            Return True
        End Function

        ''' <summary>Saves a draft; answers "-1" and its ID.</summary>
        Public Function FnInsertDraft(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strKey As String, ByVal strBrID As String, ByVal strDispFields As String, ByVal strScrXml As String, ByVal strCrtdBy As String, ByVal strCrtdDt As String) As String()
            ' The insert and LAST_INSERT_ID() run as one batch on one connection, so the ID read
            ' back belongs to the row just inserted. A "-1" in the first cell marks success
            ' throughout this class.
            Dim strPKID As String = objDA.FuncExecScalar(strUnqID, "INSERT INTO TT_tDraft (MnuID, KeyVal, BrID, DispFields, ScrXML, CrtdBy, CrtdDt) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6); SELECT LAST_INSERT_ID()", strMnuID, strKey, strBrID, strDispFields, strScrXml, strCrtdBy, strCrtdDt)
            Return New String() {"-1", strPKID}
        End Function

        ''' <summary>The draft strPKID as a table whose first cell is its screen XML (no row where there is none).</summary>
        Public Function FnGetDraft(ByVal strUnqID As String, ByVal strPKID As String) As String()
            Dim dsRtn As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT ScrXML FROM TT_tDraft WHERE PKID = @p0", strPKID)
            ' Without a row the first cell is "0", yet the second cell still carries the XML of
            ' the empty table, because FnDSToXML writes the schema.
            Return New String() {If(dsRtn.Tables(0).Rows.Count = 0, "0", "-1"), objStrManip.FnDSToXML(dsRtn)}
        End Function

        Public Function FnUpdateDraft(ByVal strUnqID As String, ByVal strPKID As String, ByVal strDispFields As String, ByVal strScrXml As String, ByVal strModBy As String, ByVal strModDt As String) As String()
            ' The arguments bind in order to @p0..@p4, so strPKID comes first even though the SQL
            ' uses it last. An unknown PKID updates 0 rows and gives "0" with an empty second
            ' cell.
            Dim intRows As Integer = objDA.FuncExecNonQuery(strUnqID, "UPDATE TT_tDraft SET DispFields = @p1, ScrXML = @p2, ModBy = @p3, ModDt = @p4 WHERE PKID = @p0", strPKID, strDispFields, strScrXml, strModBy, strModDt)
            Return New String() {If(intRows > 0, "-1", "0"), ""}
        End Function

        Public Function FnDeleteDraft(ByVal strUnqID As String, ByVal strPKID As String) As String()
            ' As in the update, "0" means no draft had that ID.
            Dim intRows As Integer = objDA.FuncExecNonQuery(strUnqID, "DELETE FROM TT_tDraft WHERE PKID = @p0", strPKID)
            Return New String() {If(intRows > 0, "-1", "0"), ""}
        End Function
    End Class
End Namespace
