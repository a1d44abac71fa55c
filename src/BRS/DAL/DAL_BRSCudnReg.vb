Namespace BRS.DAL
    ''' <summary>
    ''' Custodian registrations (DEP_tInstruInvStatus): the instruments of a registration InvID of
    ''' an account (BrID, PrdID, AcctID), one row per grid row (ITEMDET of
    ''' TBLCONTROL.Gridxml_GrdXml: SlNo, InstrType, InstrNo, InstrAmt); DEP_tInstruInvStatus_H keeps
    ''' the rows that a change replaced, the rows of one copy under the PKID of its first (CopyID).
    ''' </summary>
    Public Class DAL_BRSCudnReg
        Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objGen As New WELNONOGEN.clsWELNONOGEN
        Public Property ScrXmlSchema As String
        Private Const strCols As String = "BrID, PrdID, AcctID, InvID, SlNo, InstrType, InstrNo, InstrAmt, CrtdBy, CrtdDt, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt, SendToEdit"
        Private Const strKey As String = "BrID = @p0 AND PrdID = @p1 AND AcctID = @p2"
        Private Const strKeyInv As String = strKey & " AND InvID = @p3"

        ''' <summary>Inserts the request's registration, made by the request's user; "0" with V003 where its InvID is stored.</summary>
        Public Function FuncBRS_sINSCudnReg(ByVal strUnqID As String, ByVal strXml As String, ByVal AllowOverride As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As New DataSet
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, "", ScrXmlSchema)
            Dim arrKey() As Object = FnKey(ds)
            If objDA.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM DEP_tInstruInvStatus WHERE " & strKeyInv, arrKey) <> "0" Then
                Return New String() {"0", objXMLMsg.FuncAppendMessage("", "V003", "VALIDATION", WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(arrKey(3), objTDll.FNReadResource("V003", "en-US", "MSG")))}
            End If
            Dim strUsrID As String = objGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            Dim strLogDt As String = objGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            FnInsGrid(strUnqID, ds, arrKey, New Object() {strUsrID, strLogDt, strUsrID, strLogDt, Nothing, Nothing, "N"})
            Return New String() {"-1", ""}
        End Function

        ''' <summary>
        ''' Replaces the rows of the request's registration with its grid, after keeping the old
        ''' rows in the history. An approval (evOprtnTag "A") records the approver, a rejection
        ''' ("R") sends it back for editing, any other change records the user. "0" where the
        ''' registration is not stored.
        ''' </summary>
        Public Function FuncSAM_sUPDCudnReg(ByVal strUnqID As String, ByVal strXml As String, ByVal AllowOverride As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As New DataSet
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, "", ScrXmlSchema)
            Dim arrKey() As Object = FnKey(ds)
            Dim dsOld As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT CrtdBy, CrtdDt, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt, SendToEdit FROM DEP_tInstruInvStatus WHERE " & strKeyInv & " LIMIT 1", arrKey)
            If dsOld.Tables(0).Rows.Count = 0 Then Return New String() {"0", ""}
            Dim arrAudit() As Object = dsOld.Tables(0).Rows(0).ItemArray
            Dim strUsrID As String = objGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            Dim strLogDt As String = objGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            Select Case objGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                Case "A"
                    arrAudit(4) = strUsrID : arrAudit(5) = strLogDt : arrAudit(6) = "N"
                Case "R"
                    arrAudit(6) = "Y"
                Case Else
                    arrAudit(2) = strUsrID : arrAudit(3) = strLogDt
            End Select
            objDA.FuncExecNonQuery(strUnqID, "INSERT INTO DEP_tInstruInvStatus_H (" & strCols & ") SELECT " & strCols & " FROM DEP_tInstruInvStatus WHERE " & strKeyInv & "; UPDATE DEP_tInstruInvStatus_H SET CopyID = LAST_INSERT_ID() WHERE PKID >= LAST_INSERT_ID() AND CopyID IS NULL", arrKey)
            objDA.FuncExecNonQuery(strUnqID, "DELETE FROM DEP_tInstruInvStatus WHERE " & strKeyInv, arrKey)
            FnInsGrid(strUnqID, ds, arrKey, arrAudit)
            Return New String() {"-1", ""}
        End Function

        ''' <summary>Deletes every registration of the account; "0" with V017 where it has none.</summary>
        Public Function FuncBRS_sDelCudnReg(ByVal strUnqID As String, ByVal strXml As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            If objDA.FuncExecNonQuery(strUnqID, "DELETE FROM DEP_tInstruInvStatus WHERE " & strKey, strBrID, strPrdID, strAcctID) > 0 Then Return New String() {"-1", ""}
            Return New String() {"0", objXMLMsg.FuncAppendMessage("", "V017", "VALIDATION", objTDll.FNReadResource("V017", "en-US", "MSG"))}
        End Function

        ''' <summary>The grid rows of a registration as XML, or "" where it is not stored.</summary>
        Public Function FuncSAM_sSelCudnReg_VW(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strInvID As String) As String
            Return FnRowsXml(objDA.FuncExecDataset(strUnqID, "SELECT SlNo, InstrType, InstrNo, InstrAmt FROM DEP_tInstruInvStatus WHERE " & strKeyInv & " ORDER BY SlNo", strBrID, strPrdID, strAcctID, strInvID))
        End Function

        ''' <summary>The rows of the copy that holds the history row strPKID as XML, or "" where there is none.</summary>
        Public Function FuncSAM_sSelCudnReg_H(ByVal strUnqID As String, ByVal strPKID As String) As String
            Return FnRowsXml(objDA.FuncExecDataset(strUnqID, "SELECT h.SlNo, h.InstrType, h.InstrNo, h.InstrAmt, h.LstModBy, h.LstModDt FROM DEP_tInstruInvStatus_H h JOIN DEP_tInstruInvStatus_H n ON n.CopyID = h.CopyID WHERE n.PKID = @p0 ORDER BY h.PKID", strPKID))
        End Function

        ''' <summary>"-1" with SendToEdit, LstModBy and LstModDt of the account's registrations, or "0" where it has none.</summary>
        Public Function FnFetchRecStatus(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Dim dsStat As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT SendToEdit, LstModBy, LstModDt FROM DEP_tInstruInvStatus WHERE " & strKey & " LIMIT 1", strBrID, strPrdID, strAcctID)
            Return New String() {If(dsStat.Tables(0).Rows.Count > 0, "-1", "0"), objTDll.FnDSToXML(dsStat)}
        End Function

        ''' <summary>"-1" where the account has registrations, approved or not; else "0".</summary>
        Public Function FnBRSCudnRegChk(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String
            Return If(objDA.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM DEP_tInstruInvStatus WHERE " & strKey, strBrID, strPrdID, strAcctID) = "0", "0", "-1")
        End Function

        Private Function FnKey(ByVal ds As DataSet) As Object()
            Dim drReg As DataRow = ds.Tables("DEP_tInstruInvStatus").Rows(0)
            Return New Object() {drReg("BrID"), drReg("PrdID"), drReg("AcctID"), drReg("InvID")}
        End Function

        ''' <summary>Inserts the grid rows of ds under the key, with the audit values CrtdBy ... SendToEdit.</summary>
        Private Sub FnInsGrid(ByVal strUnqID As String, ByVal ds As DataSet, ByVal arrKey() As Object, ByVal arrAudit() As Object)
            Dim dsGrid As DataSet = objTDll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0)("Gridxml_GrdXml"), "")
            If dsGrid.Tables.Count = 0 Then Exit Sub
            For Each drGrid As DataRow In dsGrid.Tables(0).Rows
                Dim lstVal As New List(Of Object)(arrKey)
                For Each strCol As String In New String() {"SlNo", "InstrType", "InstrNo", "InstrAmt"}
                    lstVal.Add(If(dsGrid.Tables(0).Columns.Contains(strCol) AndAlso Not IsDBNull(drGrid(strCol)) AndAlso drGrid(strCol) <> "", drGrid(strCol), Nothing))
                Next
                lstVal.AddRange(arrAudit)
                objDA.FuncExecNonQuery(strUnqID, "INSERT INTO DEP_tInstruInvStatus (" & strCols & ") VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14)", lstVal.ToArray())
            Next
        End Sub

        Private Function FnRowsXml(ByVal ds As DataSet) As String
            If ds.Tables(0).Rows.Count = 0 Then Return ""
            Return objTDll.FnDSToXML(ds)
        End Function
    End Class
End Namespace
