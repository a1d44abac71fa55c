Namespace DAL_BRS
    ''' <summary>
    ''' Data access of the BRS reconciliation screen: the claims reconciled for a branch pair
    ''' (SAM_tClaim, keyed by KeyVal "OprBrID|Brid", with their history SAM_tClaim_H), the claim
    ''' master they are taken from (SAM_tClaimMst) and the ledger entries of a period.
    ''' </summary>
    Public Class DAL_BRSReoncilation
        Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objStrManip As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private Const strClaimCols As String = "PKID, KeyVal, Brid, Fromdate, Todate, Txntype, RefiID, EligiId, RefiAc, ClaimNo, ClaimAmt, CrtdBy, CrtdDt, LstApprvdBy, LstApprvdDt"
        Private _ScrXmlSchema As String

        Public Property ScrXmlSchema() As String
            Get
                Return _ScrXmlSchema
            End Get
            Set(ByVal value As String)
                _ScrXmlSchema = value
            End Set
        End Property

        ''' <summary>
        ''' The instrument ledger's detail rows of branch strBrID posted from strFromDt to strToDt
        ''' with the transaction type strTxnType (D or C): "-1" with the rows, "1" where there are none.
        ''' </summary>
        Public Function FnFetchBRS(ByVal strUnqID As String, ByVal strBrID As String, ByVal strFromDt As String, ByVal strToDt As String, ByVal strTxnType As String) As String()
            Try
                Dim dsRtn As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT h.InsGrpID, h.BusnsDt, h.PrdID, h.AcctID, d.OptnID, d.Amount, d.TxnType, d.TxnChqNo FROM INT_tInstLdgrHdr h JOIN INT_tInstLdgrDet d ON d.HdrPKID = h.PKID WHERE h.BrID = @p0 AND h.BusnsDt BETWEEN @p1 AND @p2 AND d.TxnType = @p3 ORDER BY h.BusnsDt, d.PKID", strBrID, strFromDt, strToDt, strTxnType)
                Return New String() {If(dsRtn.Tables(0).Rows.Count = 0, "1", "-1"), objStrManip.FnDSToXML(dsRtn)}
            Catch
                Throw
            End Try
        End Function

        ''' <summary>The claim master row of a refinance and eligibility: "-1" with RefiAc, ClaimNo and ClaimAmt, "1" where there is none.</summary>
        Public Function FnLngetClaimMst(ByVal strUnqID As String, ByVal strRefiID As String, ByVal strEligiId As String) As String()
            Try
                Dim dsRtn As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT RefiAc, ClaimNo, ClaimAmt FROM SAM_tClaimMst WHERE RefiID = @p0 AND EligiId = @p1", strRefiID, strEligiId)
                If dsRtn.Tables(0).Rows.Count = 0 Then Return New String() {"1", ""}
                Return New String() {"-1", objStrManip.FnDSToXML(dsRtn)}
            Catch
                Throw
            End Try
        End Function

        ''' <summary>The claims saved for a branch, product and account (Brid, RefiID, RefiAc): "-1" with them, "1" where there are none.</summary>
        Public Function Fngetdata(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Try
                Dim dsRtn As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT " & strClaimCols & " FROM SAM_tClaim WHERE Brid = @p0 AND RefiID = @p1 AND RefiAc = @p2", strBrID, strPrdID, strAcctID)
                If dsRtn.Tables(0).Rows.Count = 0 Then Return New String() {"1", ""}
                dsRtn.Tables(0).TableName = "SAM_tClaim"
                Return New String() {"-1", objStrManip.FnDSToXML(dsRtn)}
            Catch
                Throw
            End Try
        End Function

        ''' <summary>The claim as the history row strPKID (SAM_tClaim_H.HPKID) keeps it: "-1" with it, "1" where there is none.</summary>
        Public Function FnGetHist(ByVal strUnqID As String, ByVal strPKID As String) As String()
            Try
                Dim dsRtn As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT " & strClaimCols & " FROM SAM_tClaim_H WHERE HPKID = @p0", strPKID)
                If dsRtn.Tables(0).Rows.Count = 0 Then Return New String() {"1", ""}
                Return New String() {"-1", objStrManip.FnDSToXML(dsRtn)}
            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Saves the reconciled claim of the screen (its SAM_tClaim row, keyed by TBLCONTROL's
        ''' OprBrID and the claim's Brid) as made by strUsrID at strDtTime.
        ''' </summary>
        Public Function FnSaveBRS(ByVal strUnqID As String, ByVal strXml As String, ByVal strUsrID As String, ByVal strDtTime As String) As String()
            Try
                Dim ds As DataSet = objStrManip.FnXMLToDS(strXml)
                FnWriteClaim(strUnqID, ds, strUsrID, strDtTime, "", "")
                Return New String() {"-1", ""}
            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Writes the approved claim of the screen XML (which carries LSTAPPRVDBY and LSTAPPRVDDT in
        ''' its first table): replaces the claim of its key (keeping its maker) and adds a history row.
        ''' </summary>
        Public Function FnInsClaim(ByVal strMnuID As String, ByVal strUnqID As String, ByVal strXml As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal blnAllowOverride As Boolean, ByVal strCopyType As String, ByVal intAccess As Integer, ByVal strMode As String, ByVal strLang As String) As String()
            Try
                Dim ds As DataSet = objStrManip.FnXMLToDS(strXml)
                Dim drClaim As DataRow = ds.Tables("SAM_tClaim").Rows(0)
                Dim strKey As String = ds.Tables("TBLCONTROL").Rows(0)("OprBrID") & "|" & drClaim("Brid")
                Dim dsOld As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT CrtdBy, CrtdDt FROM SAM_tClaim WHERE KeyVal = @p0", strKey)
                Dim blnOld As Boolean = dsOld.Tables(0).Rows.Count > 0
                objDA.FuncExecNonQuery(strUnqID, "DELETE FROM SAM_tClaim WHERE KeyVal = @p0", strKey)
                Dim strPKID As String = FnWriteClaim(strUnqID, ds, If(blnOld, dsOld.Tables(0).Rows(0)("CrtdBy"), strUsrID), If(blnOld, dsOld.Tables(0).Rows(0)("CrtdDt"), strDtTime), CStr(drClaim("LSTAPPRVDBY")), CStr(drClaim("LSTAPPRVDDT")))
                objDA.FuncExecNonQuery(strUnqID, "INSERT INTO SAM_tClaim_H (" & strClaimCols & ") SELECT " & strClaimCols & " FROM SAM_tClaim WHERE PKID = @p0", strPKID)
                Return New String() {"-1", strPKID}
            Catch
                Throw
            End Try
        End Function

        ''' <summary>Deletes the claim of the key strScrMVal ("OprBrID|Brid"): "-1", or "0" where there is none.</summary>
        Public Function FndeleteAst(ByVal strUnqID As String, ByVal strScrID As String, ByVal strScrMVal As String, ByVal strFlag As String, ByVal blnDelete As Boolean) As String()
            Try
                Dim intRows As Integer = objDA.FuncExecNonQuery(strUnqID, "DELETE FROM SAM_tClaim WHERE KeyVal = @p0", strScrMVal)
                Return New String() {If(intRows > 0, "-1", "0"), ""}
            Catch
                Throw
            End Try
        End Function

        ''' <summary>The saved claims of the screen's branch (Brid) in its period (Fromdate to Todate): "-1" with them, "0" where there are none.</summary>
        Public Function FnFetchClaimDetl(ByVal strUnqID As String, ByVal strXml As String) As String()
            Try
                Dim drClaim As DataRow = objStrManip.FnXMLToDS(strXml).Tables("SAM_tClaim").Rows(0)
                Dim dsRtn As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT " & strClaimCols & " FROM SAM_tClaim WHERE Brid = @p0 AND Fromdate >= @p1 AND Todate <= @p2", CStr(drClaim("Brid")), CStr(drClaim("Fromdate")), CStr(drClaim("Todate")))
                Return New String() {If(dsRtn.Tables(0).Rows.Count = 0, "0", "-1"), objStrManip.FnDSToXML(dsRtn)}
            Catch
                Throw
            End Try
        End Function

        ''' <summary>The claims of the screen's refinance (RefiID) in the claim master that are not yet saved: "-1" with them, "0" where there are none.</summary>
        Public Function FnFetchClaimDetl_new(ByVal strUnqID As String, ByVal strXml As String) As String()
            Try
                Dim drClaim As DataRow = objStrManip.FnXMLToDS(strXml).Tables("SAM_tClaim").Rows(0)
                Dim dsRtn As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT m.RefiID, m.EligiId, m.RefiAc, m.ClaimNo, m.ClaimAmt FROM SAM_tClaimMst m WHERE m.RefiID = @p0 AND NOT EXISTS (SELECT 1 FROM SAM_tClaim c WHERE c.RefiID = m.RefiID AND c.ClaimNo = m.ClaimNo)", CStr(drClaim("RefiID")))
                Return New String() {If(dsRtn.Tables(0).Rows.Count = 0, "0", "-1"), objStrManip.FnDSToXML(dsRtn)}
            Catch
                Throw
            End Try
        End Function

        ''' <summary>Inserts the claim row of the screen under its key; answers the new PKID.</summary>
        Private Function FnWriteClaim(ByVal strUnqID As String, ByVal ds As DataSet, ByVal strCrtdBy As String, ByVal strCrtdDt As String, ByVal strApprvdBy As String, ByVal strApprvdDt As String) As String
            Dim drClaim As DataRow = ds.Tables("SAM_tClaim").Rows(0)
            Dim strKey As String = ds.Tables("TBLCONTROL").Rows(0)("OprBrID") & "|" & drClaim("Brid")
            Return objDA.FuncExecScalar(strUnqID, "INSERT INTO SAM_tClaim (KeyVal, Brid, Fromdate, Todate, Txntype, RefiID, EligiId, RefiAc, ClaimNo, ClaimAmt, CrtdBy, CrtdDt, LstApprvdBy, LstApprvdDt) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, NULLIF(@p9, ''), @p10, @p11, @p12, @p13); SELECT LAST_INSERT_ID()",
                strKey, FnVal(drClaim, "Brid"), FnVal(drClaim, "Fromdate"), FnVal(drClaim, "Todate"), FnVal(drClaim, "Txntype"), FnVal(drClaim, "RefiID"), FnVal(drClaim, "EligiId"), FnVal(drClaim, "RefiAc"), FnVal(drClaim, "ClaimNo"), FnVal(drClaim, "ClaimAmt"), strCrtdBy, strCrtdDt, strApprvdBy, strApprvdDt)
        End Function

        Private Function FnVal(ByVal drRow As DataRow, ByVal strCol As String) As String
            If Not drRow.Table.Columns.Contains(strCol) OrElse IsDBNull(drRow(strCol)) Then Return ""
            Return CStr(drRow(strCol))
        End Function
    End Class
End Namespace
