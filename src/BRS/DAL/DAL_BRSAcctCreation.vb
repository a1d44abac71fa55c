Namespace BRS.DAL
    ''' <summary>
    ''' BRS accounts (BRS_tInstEnt, keyed by BrID, PrdID and AcctID), their history
    ''' (BRS_tInstEnt_H) and, on delete, their addresses (SAM_tAddress under "BrID|PrdID|AcctID").
    ''' </summary>
    Public Class DAL_BRSAcctCreation
        Protected objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Protected objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objGen As New WELNONOGEN.clsWELNONOGEN
        Public Property ScrXmlSchema As String
        Private Const strCols As String = "BrID, PrdID, AcctID, OBnkID, OBrID, AcctName, SigAuthority, BnkAcctID, AcctOpeningDate, Status"
        Private Const strKey As String = "BrID = @p0 AND PrdID = @p1 AND AcctID = @p2"

        ''' <summary>Inserts the request's account, made and last changed by the request's user.</summary>
        Public Function FuncBRS_sINSAcctCreation(ByVal strUnqID As String, ByVal strXml As String, ByVal AllowOverride As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim drAcct As DataRow = FnRequestRow(strXml, ColnEntVar)
            objDA.FuncExecNonQuery(strUnqID, "INSERT INTO BRS_tInstEnt (" & strCols & ", CrtdBy, CrtdDt, LstModBy, LstModDt, SendToEdit) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p10, @p11, 'N')", FnValues(drAcct, objGen.FnRtnEntColValue(ColnEntVar, "evUsrId"), objGen.FnRtnEntColValue(ColnEntVar, "evLogDt")))
            Return New String() {"-1", ""}
        End Function

        ''' <summary>
        ''' Updates the request's account after keeping its old row in the history. An approval
        ''' (evOprtnTag "A") also records the approver; a rejection ("R") sends it back for
        ''' editing. "0" where the account is not stored.
        ''' </summary>
        Public Function FuncBRS_sUpdAcctCreation(ByVal strUnqID As String, ByVal strXml As String, ByVal AllowOverride As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim drAcct As DataRow = FnRequestRow(strXml, ColnEntVar)
            Dim arrVal() As Object = FnValues(drAcct, objGen.FnRtnEntColValue(ColnEntVar, "evUsrId"), objGen.FnRtnEntColValue(ColnEntVar, "evLogDt"))
            objDA.FuncExecNonQuery(strUnqID, "INSERT INTO BRS_tInstEnt_H (" & strCols & ", CrtdBy, CrtdDt, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt, SendToEdit) SELECT " & strCols & ", CrtdBy, CrtdDt, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt, SendToEdit FROM BRS_tInstEnt WHERE " & strKey, arrVal)
            Dim strSet As String
            Select Case objGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                Case "A"
                    strSet = "LstApprvdBy = @p10, LstApprvdDt = @p11, SendToEdit = 'N'"
                Case "R"
                    strSet = "SendToEdit = 'Y'"
                Case Else
                    strSet = "LstModBy = @p10, LstModDt = @p11"
            End Select
            Dim intRows As Integer = objDA.FuncExecNonQuery(strUnqID, "UPDATE BRS_tInstEnt SET OBnkID = @p3, OBrID = @p4, AcctName = @p5, SigAuthority = @p6, BnkAcctID = @p7, AcctOpeningDate = @p8, Status = @p9, " & strSet & " WHERE " & strKey, arrVal)
            Return New String() {If(intRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>Deletes the account and its addresses; "0" with V017 where it is not stored.</summary>
        Public Function FuncBRS_sDelAcctCreation(ByVal strUnqID As String, ByVal strXml As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Dim intRows As Integer = objDA.FuncExecNonQuery(strUnqID, "DELETE FROM BRS_tInstEnt WHERE " & strKey, strBrID, strPrdID, strAcctID)
            If intRows = 0 Then Return New String() {"0", objXMLMsg.FuncAppendMessage("", "V017", "VALIDATION", objTDll.FNReadResource("V017", "en-US", "MSG"))}
            objDA.FuncExecNonQuery(strUnqID, "DELETE FROM SAM_tAddress WHERE PURPOSE = 'BRS' AND ID = @p0", strBrID & "|" & strPrdID & "|" & strAcctID)
            Return New String() {"-1", ""}
        End Function

        ''' <summary>The stored account as XML, or "" where there is none.</summary>
        Public Function FuncBRS_sSelAcctCreation(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String
            Return FnRowsXml(objDA.FuncExecDataset(strUnqID, "SELECT " & strCols & " FROM BRS_tInstEnt WHERE " & strKey, strBrID, strPrdID, strAcctID))
        End Function

        ''' <summary>
        ''' The account for viewing, with who made, changed and approved it, and a TBLCONTROL
        ''' table with an empty HAddTr for its addresses; "" where there is none.
        ''' </summary>
        Public Function FuncBRS_sSelAcctCreationVW(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String
            Dim dsRtn As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT " & strCols & ", CrtdBy, CrtdDt, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt FROM BRS_tInstEnt WHERE " & strKey & "; SELECT '' AS HAddTr", strBrID, strPrdID, strAcctID)
            dsRtn.Tables(1).TableName = "TBLCONTROL"
            Return FnRowsXml(dsRtn)
        End Function

        ''' <summary>The history row strPKID without its key (the screen adds it) as XML, or "".</summary>
        Public Function FuncBRS_sSelAcctCreation_H(ByVal strUnqID As String, ByVal strPKID As String) As String
            Return FnRowsXml(objDA.FuncExecDataset(strUnqID, "SELECT OBnkID, OBrID, AcctName, SigAuthority, BnkAcctID, AcctOpeningDate, Status, LstModBy, LstModDt FROM BRS_tInstEnt_H WHERE PKID = @p0", strPKID))
        End Function

        ''' <summary>"-1" with SendToEdit, LstModBy and LstModDt of the account, or "0" where it is not stored.</summary>
        Public Function FnFetchRecStatus(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Dim dsStat As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT SendToEdit, LstModBy, LstModDt FROM BRS_tInstEnt WHERE " & strKey, strBrID, strPrdID, strAcctID)
            Return New String() {If(dsStat.Tables(0).Rows.Count > 0, "-1", "0"), objTDll.FnDSToXML(dsStat)}
        End Function

        ''' <summary>"-1" where the account is stored, approved or not; else "0".</summary>
        Public Function FnBRSAcctCreationChk(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String
            Return If(objDA.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM BRS_tInstEnt WHERE " & strKey, strBrID, strPrdID, strAcctID) = "0", "0", "-1")
        End Function

        Private Function FnRequestRow(ByVal strXml As String, ByRef ColnEntVar() As Collection) As DataRow
            Dim ds As New DataSet
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, "", ScrXmlSchema)
            Return ds.Tables("BRS_tInstEnt").Rows(0)
        End Function

        ''' <summary>The account's columns in the order of strCols, then the user and the date.</summary>
        Private Function FnValues(ByVal drAcct As DataRow, ByVal strUsrID As String, ByVal strDt As String) As Object()
            Dim lstVal As New List(Of Object)
            For Each strCol As String In Split(strCols, ", ")
                lstVal.Add(If(drAcct.Table.Columns.Contains(strCol) AndAlso Not IsDBNull(drAcct(strCol)), drAcct(strCol), Nothing))
            Next
            lstVal.Add(strUsrID)
            lstVal.Add(strDt)
            Return lstVal.ToArray()
        End Function

        Private Function FnRowsXml(ByVal ds As DataSet) As String
            If ds.Tables(0).Rows.Count = 0 Then Return ""
            Return objTDll.FnDSToXML(ds)
        End Function
    End Class
End Namespace
