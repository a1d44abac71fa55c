Namespace DAL_BRS
    ''' <summary>
    ''' Other banks' branches (BRS_tOBBranches, one row per bank and branch) and their history
    ''' (BRS_tOBBranches_H). AuthStat is "A" approved, "U" waiting for approval, "R" rejected.
    ''' </summary>
    Public Class DAL_InstBrEnt
        Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objGen As New WELNONOGEN.clsWELNONOGEN
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>
        ''' Writes the branch grid (TBLCONTROL.GrdBRSOthBr_GrdXml, rows ITEMDET) of the bank
        ''' BRS_tOBBranches.OBnkID: a row whose GrdRecStatus is "NI" is inserted, any other row
        ''' updates the stored branch after keeping its old row in the history. strApprove "0" (no
        ''' approval needed) writes the rows approved and answers P001; else they wait for approval
        ''' and it answers P006. "0" with V017 where the bank is not stored.
        ''' </summary>
        Public Function FuncBRS_sInstBrEntInsUpd(ByVal strUnqID As String, ByVal strXml As String, ByVal strApprove As String, ByVal strChkCBS As String, ByVal AllowOverride As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As New DataSet
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, "", ScrXmlSchema)
            Dim strBnkID As String = ds.Tables("BRS_tOBBranches").Rows(0)("OBnkID")
            If objDA.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM BRS_tOBanks WHERE BnkID = @p0", strBnkID) = "0" Then
                Return New String() {"0", objXMLMsg.FuncAppendMessage("", "V017", "VALIDATION", objTDll.FNReadResource("V017", "en-US", "MSG"))}
            End If
            Dim strUsrID As String = objGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            Dim strLogDt As String = objGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            Dim strStat As String = If(strApprove = "0", "A", "U")
            Dim strApprvdBy As String = If(strStat = "A", strUsrID, Nothing)
            Dim strApprvdDt As String = If(strStat = "A", strLogDt, Nothing)
            Dim dtGrid As DataTable = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0)("GrdBRSOthBr_GrdXml")).Tables("ITEMDET")
            For Each drBr As DataRow In dtGrid.Rows
                If dtGrid.Columns.Contains("GrdRecStatus") AndAlso FnCol(drBr, "GrdRecStatus") = "NI" Then
                    objDA.FuncExecNonQuery(strUnqID, "INSERT INTO BRS_tOBBranches (OBnkID, OBBrID, OBBrName, MICRNo, SeqNo, LstModBy, LstModDt, AuthStat, LstApprvdBy, LstApprvdDt) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9)", strBnkID, drBr("OBBrID"), FnCol(drBr, "OBBrName"), FnCol(drBr, "MICRNo"), drBr("SeqNo"), strUsrID, strLogDt, strStat, strApprvdBy, strApprvdDt)
                Else
                    objDA.FuncExecNonQuery(strUnqID, "INSERT INTO BRS_tOBBranches_H (OBnkID, OBBrID, OBBrName, MICRNo, SeqNo, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt, AuthStat) SELECT OBnkID, OBBrID, OBBrName, MICRNo, SeqNo, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt, AuthStat FROM BRS_tOBBranches WHERE OBnkID = @p0 AND OBBrID = @p1", strBnkID, drBr("OBBrID"))
                    objDA.FuncExecNonQuery(strUnqID, "UPDATE BRS_tOBBranches SET OBBrName = @p2, MICRNo = @p3, SeqNo = @p4, LstModBy = @p5, LstModDt = @p6, AuthStat = @p7, LstApprvdBy = COALESCE(@p8, LstApprvdBy), LstApprvdDt = COALESCE(@p9, LstApprvdDt) WHERE OBnkID = @p0 AND OBBrID = @p1", strBnkID, drBr("OBBrID"), FnCol(drBr, "OBBrName"), FnCol(drBr, "MICRNo"), drBr("SeqNo"), strUsrID, strLogDt, strStat, strApprvdBy, strApprvdDt)
                End If
            Next
            Dim strMsgID As String = If(strStat = "A", "P001", "P006")
            Return New String() {"-1", objXMLMsg.FuncAppendMessage("", strMsgID, "PROCESS", objTDll.FNReadResource(strMsgID, "en-US", "MSG"))}
        End Function

        ''' <summary>
        ''' Settles the branches of the request's bank: strAction "R" rejects them; "Y" approves them
        ''' with the request's user and date. "0" where the bank has no branches.
        ''' </summary>
        Public Function FuncBRS_sUpdInstBrEnt(ByVal strUnqID As String, ByVal strDelFlg As String, ByVal strAction As String, ByVal strXml As String, ByVal AllowOverride As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As New DataSet
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, "", ScrXmlSchema)
            Dim strSet As String = If(strAction = "R", "AuthStat = 'R'", "AuthStat = 'A', LstApprvdBy = @p1, LstApprvdDt = @p2")
            Dim intRows As Integer = objDA.FuncExecNonQuery(strUnqID, "UPDATE BRS_tOBBranches SET " & strSet & " WHERE OBnkID = @p0", ds.Tables("BRS_tOBBranches").Rows(0)("OBnkID"), objGen.FnRtnEntColValue(ColnEntVar, "evUsrId"), objGen.FnRtnEntColValue(ColnEntVar, "evLogDt"))
            Return New String() {If(intRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>The bank's branches (OBBrID, OBBrName, MICRNo, SeqNo) in their order as XML, or "" where it has none.</summary>
        Public Function FuncBRS_sSelInstBrEnt(ByVal strUnqID As String, ByVal strBnkID As String, ByVal strPrdID As String) As String
            Return FnRowsXml(objDA.FuncExecDataset(strUnqID, "SELECT OBBrID, OBBrName, MICRNo, SeqNo FROM BRS_tOBBranches WHERE OBnkID = @p0 ORDER BY SeqNo", strBnkID))
        End Function

        ''' <summary>The history row with the ID strPKID as XML, or "" where there is none.</summary>
        Public Function FuncBRS_sSelInstBrEnt_H(ByVal strUnqID As String, ByVal strPKID As String) As String
            Return FnRowsXml(objDA.FuncExecDataset(strUnqID, "SELECT OBBrID, OBBrName, MICRNo, SeqNo, LstModBy, LstModDt FROM BRS_tOBBranches_H WHERE PKID = @p0", strPKID))
        End Function

        ''' <summary>The bank (OBnkID, BnkName) and its branches as a second table; "" where the bank is not stored.</summary>
        Public Function FuncBRS_sViewInstBnkEnt(ByVal strUnqID As String, ByVal strBnkID As String, ByVal strPrdID As String) As String
            Return FnRowsXml(objDA.FuncExecDataset(strUnqID, "SELECT BnkID AS OBnkID, BnkName FROM BRS_tOBanks WHERE BnkID = @p0; SELECT OBBrID, OBBrName, MICRNo, SeqNo, AuthStat FROM BRS_tOBBranches WHERE OBnkID = @p0 ORDER BY SeqNo", strBnkID))
        End Function

        Private Function FnCol(ByVal drRow As DataRow, ByVal strCol As String) As String
            If Not drRow.Table.Columns.Contains(strCol) OrElse IsDBNull(drRow(strCol)) Then Return ""
            Return drRow(strCol)
        End Function

        Private Function FnRowsXml(ByVal ds As DataSet) As String
            If ds.Tables(0).Rows.Count = 0 Then Return ""
            Return objTDll.FnDSToXML(ds)
        End Function
    End Class
End Namespace
