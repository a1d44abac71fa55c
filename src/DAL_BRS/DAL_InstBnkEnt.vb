Namespace DAL_BRS
    ''' <summary>
    ''' Other banks (BRS_tOBanks) and their history (BRS_tOBanks_H). AuthStat is "A" once the bank
    ''' is approved (or written where no approval is needed), "U" while it waits, "R" when rejected.
    ''' </summary>
    Public Class DAL_InstBnkEnt
        Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objGen As New WELNONOGEN.clsWELNONOGEN
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>
        ''' Writes the request's bank (TBLCONTROL: BnkID, BnkName, BnkType), inserting it or
        ''' replacing the stored one. strApprove "0" (no approval needed) writes it approved and
        ''' answers P001; else it waits for approval and answers P006.
        ''' </summary>
        Public Function FuncBRS_sInstBnkEnt(ByVal strUnqID As String, ByVal strXml As String, ByVal strApprove As String, ByVal strAllwOvrd As String, ByVal AllowOverride As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim drBnk As DataRow = FnRequestRow(strXml, ColnEntVar)
            Dim strUsrID As String = objGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            Dim strLogDt As String = objGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            Dim blnApprvd As Boolean = strApprove = "0"
            objDA.FuncExecNonQuery(strUnqID, "INSERT INTO BRS_tOBanks (BnkID, BnkName, BnkType, CrtdBy, CrtdDt, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt, AuthStat) VALUES (@p0, @p1, @p2, @p3, @p4, @p3, @p4, @p5, @p6, @p7) " &
                "ON DUPLICATE KEY UPDATE BnkName = @p1, BnkType = @p2, LstModBy = @p3, LstModDt = @p4, LstApprvdBy = @p5, LstApprvdDt = @p6, AuthStat = @p7",
                drBnk("BnkID"), drBnk("BnkName"), drBnk("BnkType"), strUsrID, strLogDt, If(blnApprvd, strUsrID, Nothing), If(blnApprvd, strLogDt, Nothing), If(blnApprvd, "A", "U"))
            Dim strMsgID As String = If(blnApprvd, "P001", "P006")
            Return New String() {"-1", objXMLMsg.FuncAppendMessage("", strMsgID, "PROCESS", objTDll.FNReadResource(strMsgID, "en-US", "MSG"))}
        End Function

        ''' <summary>
        ''' Updates the request's bank after keeping its old row in the history. strStat "Y" writes a
        ''' change, "N" approves (the request's user and date), "R" rejects. "0" where the bank is
        ''' not stored.
        ''' </summary>
        Public Function FuncBRS_sUpdInstBnkEnt(ByVal strUnqID As String, ByVal strStat As String, ByVal strXml As String, ByVal AllowOverride As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim drBnk As DataRow = FnRequestRow(strXml, ColnEntVar)
            Dim strSet As String
            Select Case strStat
                Case "N"
                    strSet = "BnkName = @p1, BnkType = @p2, LstApprvdBy = @p3, LstApprvdDt = @p4, AuthStat = 'A'"
                Case "R"
                    strSet = "AuthStat = 'R'"
                Case Else
                    strSet = "BnkName = @p1, BnkType = @p2, LstModBy = @p3, LstModDt = @p4"
            End Select
            objDA.FuncExecNonQuery(strUnqID, "INSERT INTO BRS_tOBanks_H (BnkID, BnkName, BnkType, CrtdBy, CrtdDt, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt, AuthStat) SELECT BnkID, BnkName, BnkType, CrtdBy, CrtdDt, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt, AuthStat FROM BRS_tOBanks WHERE BnkID = @p0", drBnk("BnkID"))
            Dim intRows As Integer = objDA.FuncExecNonQuery(strUnqID, "UPDATE BRS_tOBanks SET " & strSet & " WHERE BnkID = @p0", drBnk("BnkID"), drBnk("BnkName"), drBnk("BnkType"), objGen.FnRtnEntColValue(ColnEntVar, "evUsrId"), objGen.FnRtnEntColValue(ColnEntVar, "evLogDt"))
            Return New String() {If(intRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>The stored bank as XML, or "" where there is none.</summary>
        Public Function FuncBRS_sSelInstBnkEnt(ByVal strUnqID As String, ByVal strBnkID As String, ByVal strPrdID As String) As String
            Return FnRowsXml(objDA.FuncExecDataset(strUnqID, "SELECT BnkID, BnkName, BnkType FROM BRS_tOBanks WHERE BnkID = @p0", strBnkID))
        End Function

        ''' <summary>The history row with the ID strPKID as XML, or "" where there is none.</summary>
        Public Function FuncBRS_sSelInstBnkEnt_H(ByVal strUnqID As String, ByVal strPKID As String) As String
            Return FnRowsXml(objDA.FuncExecDataset(strUnqID, "SELECT BnkID, BnkName, BnkType, LstModBy, LstModDt FROM BRS_tOBanks_H WHERE PKID = @p0", strPKID))
        End Function

        ''' <summary>The bank for viewing, with who made, changed and approved it; "" where there is none.</summary>
        Public Function FuncBRS_sViewInstBnkEnt(ByVal strUnqID As String, ByVal strBnkID As String, ByVal strPrdID As String) As String
            Return FnRowsXml(objDA.FuncExecDataset(strUnqID, "SELECT BnkID, BnkName, BnkType, CrtdBy, CrtdDt, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt, AuthStat FROM BRS_tOBanks WHERE BnkID = @p0", strBnkID))
        End Function

        Private Function FnRequestRow(ByVal strXml As String, ByRef ColnEntVar() As Collection) As DataRow
            Dim ds As New DataSet
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, "", ScrXmlSchema)
            Return ds.Tables("TBLCONTROL").Rows(0)
        End Function

        Private Function FnRowsXml(ByVal ds As DataSet) As String
            If ds.Tables(0).Rows.Count = 0 Then Return ""
            Return objTDll.FnDSToXML(ds)
        End Function
    End Class
End Namespace
