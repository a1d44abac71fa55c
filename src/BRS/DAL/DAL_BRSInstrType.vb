Namespace BRS.DAL
    ''' <summary>Instrument types (SAM_tInstrType) and their history (SAM_tInstrType_H).</summary>
    Public Class DAL_BRSInstrType
        Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objGen As New WELNONOGEN.clsWELNONOGEN
        Public Property ScrXmlSchema As String

        ''' <summary>Inserts the request's instrument type, made and last changed by the request's user.</summary>
        Public Function FuncBRS_sInsInstrType(ByVal strUnqID As String, ByVal strXml As String, ByVal AllowOverride As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim drType As DataRow = FnRequestRow(strXml, ColnEntVar)
            Dim strUsrID As String = objGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            Dim strLogDt As String = objGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            objDA.FuncExecNonQuery(strUnqID, "INSERT INTO SAM_tInstrType (Code, Descr, Detail, SeqOrder, CrtdBy, CrtdDt, LstModBy, LstModDt, SendToEdit) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p4, @p5, 'N')", drType("Code"), drType("Descr"), FnCol(drType, "Detail"), FnCol(drType, "SeqOrder"), strUsrID, strLogDt)
            Return New String() {"-1", ""}
        End Function

        ''' <summary>
        ''' Updates the request's instrument type after keeping its old row in the history. An
        ''' approval (evOprtnTag "A") also records the approver; a rejection ("R") sends it back
        ''' for editing. "0" where the type is not stored.
        ''' </summary>
        Public Function FuncBRS_sUpdInstrType(ByVal strUnqID As String, ByVal strXml As String, ByVal AllowOverride As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim drType As DataRow = FnRequestRow(strXml, ColnEntVar)
            Dim strUsrID As String = objGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            Dim strLogDt As String = objGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            objDA.FuncExecNonQuery(strUnqID, "INSERT INTO SAM_tInstrType_H (Code, Descr, Detail, SeqOrder, CrtdBy, CrtdDt, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt, SendToEdit) SELECT Code, Descr, Detail, SeqOrder, CrtdBy, CrtdDt, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt, SendToEdit FROM SAM_tInstrType WHERE Code = @p0", drType("Code"))
            Dim strSet As String
            Select Case objGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                Case "A"
                    strSet = "LstApprvdBy = @p4, LstApprvdDt = @p5, SendToEdit = 'N'"
                Case "R"
                    strSet = "SendToEdit = 'Y'"
                Case Else
                    strSet = "LstModBy = @p4, LstModDt = @p5"
            End Select
            Dim intRows As Integer = objDA.FuncExecNonQuery(strUnqID, "UPDATE SAM_tInstrType SET Descr = @p1, Detail = @p2, SeqOrder = @p3, " & strSet & " WHERE Code = @p0", drType("Code"), drType("Descr"), FnCol(drType, "Detail"), FnCol(drType, "SeqOrder"), strUsrID, strLogDt)
            Return New String() {If(intRows > 0, "-1", "0"), ""}
        End Function

        Public Function FuncBRS_sDelInstrType(ByVal strUnqID As String, ByVal strXml As String, ByVal strCode As String) As String()
            Dim intRows As Integer = objDA.FuncExecNonQuery(strUnqID, "DELETE FROM SAM_tInstrType WHERE Code = @p0", strCode)
            If intRows > 0 Then Return New String() {"-1", ""}
            Return New String() {"0", objXMLMsg.FuncAppendMessage("", "V017", "VALIDATION", objTDll.FNReadResource("V017", "en-US", "MSG"))}
        End Function

        ''' <summary>The stored instrument type without its code (the screen adds it) as XML, or "" where there is none.</summary>
        Public Function FuncBRS_sSelInstrType(ByVal strUnqID As String, ByVal strCode As String) As String
            Return FnRowsXml(objDA.FuncExecDataset(strUnqID, "SELECT Descr, Detail, SeqOrder FROM SAM_tInstrType WHERE Code = @p0", strCode))
        End Function

        ''' <summary>The history row with the ID strPKID as XML, or "" where there is none.</summary>
        Public Function FuncBRS_sSelInstrType_H(ByVal strUnqID As String, ByVal strPKID As String) As String
            Return FnRowsXml(objDA.FuncExecDataset(strUnqID, "SELECT Descr, Detail, SeqOrder, LstModBy, LstModDt FROM SAM_tInstrType_H WHERE PKID = @p0", strPKID))
        End Function

        ''' <summary>The instrument type for viewing, with who made, changed and approved it; "" where there is none.</summary>
        Public Function FuncBRS_sSelInstrType_VW(ByVal strUnqID As String, ByVal strCode As String) As String
            Return FnRowsXml(objDA.FuncExecDataset(strUnqID, "SELECT Descr, Detail, SeqOrder, CrtdBy, CrtdDt, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt FROM SAM_tInstrType WHERE Code = @p0", strCode))
        End Function

        ''' <summary>"-1" with SendToEdit, LstModBy and LstModDt of the type, or "0" where it is not stored.</summary>
        Public Function FnFetchRecStatus(ByVal strUnqID As String, ByVal strCode As String) As String()
            Dim dsStat As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT SendToEdit, LstModBy, LstModDt FROM SAM_tInstrType WHERE Code = @p0", strCode)
            Return New String() {If(dsStat.Tables(0).Rows.Count > 0, "-1", "0"), objTDll.FnDSToXML(dsStat)}
        End Function

        ''' <summary>"-1" where the type is stored, approved or not; else "0".</summary>
        Public Function FnInstrTypeChk(ByVal strUnqID As String, ByVal strCode As String) As String
            Return If(objDA.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM SAM_tInstrType WHERE Code = @p0", strCode) = "0", "0", "-1")
        End Function

        Private Function FnRequestRow(ByVal strXml As String, ByRef ColnEntVar() As Collection) As DataRow
            Dim ds As New DataSet
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, "", ScrXmlSchema)
            Return ds.Tables("SAM_tInstrType").Rows(0)
        End Function

        Private Function FnCol(ByVal drRow As DataRow, ByVal strCol As String) As Object
            If Not drRow.Table.Columns.Contains(strCol) OrElse IsDBNull(drRow(strCol)) Then Return Nothing
            Return drRow(strCol)
        End Function

        Private Function FnRowsXml(ByVal ds As DataSet) As String
            If ds.Tables(0).Rows.Count = 0 Then Return ""
            Return objTDll.FnDSToXML(ds)
        End Function
    End Class
End Namespace
