Namespace Global.WELNONOFRW.FRW.TTUnAuthorized
    ''' <summary>
    ''' The maker-checker queue. A change that a menu's approval setting (TT_tMnuApprv) holds back
    ''' is kept in TT_tUnAuth under its menu, key and branch, with the whole screen XML, until a
    ''' checker approves or rejects it. Every member runs on the connection of strUnqID.
    ''' </summary>
    Public Class TTUnAuthorized
        Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objStrManip As New WELNONOFRW.FRW.TTDeveloper.StrManip

        Public Function FuncInitComp() As Boolean
            Return True
        End Function

        ''' <summary>"-1" where the menu's changes wait for approval, "0" where they are written at once.</summary>
        Public Function FnChkApprv(ByVal strUnqID As String, ByVal strMnuID As String) As String()
            Dim strApprv As String = objDA.FuncExecScalar(strUnqID, "SELECT ApprvReq FROM TT_tMnuApprv WHERE MnuID = @p0", strMnuID)
            Return New String() {If(strApprv = "Y", "-1", "0"), ""}
        End Function

        ''' <summary>
        ''' The pending entry of a key: "-1" with its screen XML in the first cell, "6" where it
        ''' waits under another branch, "0" where there is none.
        ''' </summary>
        Public Function FnFetchFrmUnAuth(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strKey As String, ByVal strBrID As String) As String()
            Dim dsUna As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT ScrXML, BrID FROM TT_tUnAuth WHERE MnuID = @p0 AND KeyVal = @p1", strMnuID, strKey)
            If dsUna.Tables(0).Rows.Count = 0 Then Return New String() {"0", ""}
            Dim dsRtn As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT ScrXML FROM TT_tUnAuth WHERE MnuID = @p0 AND KeyVal = @p1 AND BrID = @p2", strMnuID, strKey, strBrID)
            If dsRtn.Tables(0).Rows.Count = 0 Then Return New String() {"6", ""}
            Return New String() {"-1", objStrManip.FnDSToXML(dsRtn)}
        End Function

        ''' <summary>The pending entry with the ID strPKID: "-1" with its screen XML in the first cell, else "0".</summary>
        Public Function FnGETUnAuth(ByVal strUnqID As String, ByVal strPKID As String) As String()
            Dim dsRtn As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT ScrXML FROM TT_tUnAuth WHERE PKID = @p0", strPKID)
            Return New String() {If(dsRtn.Tables(0).Rows.Count = 0, "0", "-1"), objStrManip.FnDSToXML(dsRtn)}
        End Function

        ''' <summary>Queues a change, which takes the place of one of its key that was rejected back to its maker; answers "-1" and the ID of the entry.</summary>
        Public Function FnInsertUnAuth(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strKey As String, ByVal strBrID As String, ByVal strDispFields As String, ByVal strCrtdBy As String, ByVal strCrtdDt As String, ByVal strScrXml As String) As String()
            Dim strPKID As String = objDA.FuncExecScalar(strUnqID, "DELETE FROM TT_tUnAuth WHERE MnuID = @p0 AND KeyVal = @p1 AND BrID = @p2 AND Status = 'R'; INSERT INTO TT_tUnAuth (MnuID, KeyVal, BrID, DispFields, ScrXML, CrtdBy, CrtdDt, Status) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, 'P'); SELECT LAST_INSERT_ID()", strMnuID, strKey, strBrID, strDispFields, strScrXml, strCrtdBy, strCrtdDt)
            Return New String() {"-1", strPKID}
        End Function

        ''' <summary>Replaces the queued change of a key, which waits for approval again; "0" where none is queued.</summary>
        Public Function FnUpdateUnAuth(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strKey As String, ByVal strBrID As String, ByVal strDispFields As String, ByVal strScrXml As String, ByVal strModBy As String, ByVal strModDt As String) As String()
            Dim intRows As Integer = objDA.FuncExecNonQuery(strUnqID, "UPDATE TT_tUnAuth SET DispFields = @p3, ScrXML = @p4, ModBy = @p5, ModDt = @p6, Status = 'P' WHERE MnuID = @p0 AND KeyVal = @p1 AND BrID = @p2", strMnuID, strKey, strBrID, strDispFields, strScrXml, strModBy, strModDt)
            Return New String() {If(intRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>
        ''' Approves the queued change of a key. "1" answers its screen XML in the first cell with
        ''' LSTAPPRVDBY and LSTAPPRVDDT beside it; "3" where the approver made the change, "4" where
        ''' it was rejected and waits for the maker, "5" where nothing is queued.
        ''' </summary>
        Public Function FnApprove(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strKey As String, ByVal strBrID As String, ByVal strUsrID As String, ByVal strDt As String) As String()
            Dim dsUna As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT ScrXML, CrtdBy, ModBy, Status FROM TT_tUnAuth WHERE MnuID = @p0 AND KeyVal = @p1 AND BrID = @p2", strMnuID, strKey, strBrID)
            If dsUna.Tables(0).Rows.Count = 0 Then Return New String() {"5", ""}
            Dim drUna As DataRow = dsUna.Tables(0).Rows(0)
            If drUna("Status") = "R" Then Return New String() {"4", ""}
            If If(drUna("ModBy") = "", drUna("CrtdBy"), drUna("ModBy")) = strUsrID Then Return New String() {"3", ""}
            Dim dsRtn As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT @p0 AS ScrXML, @p1 AS LSTAPPRVDBY, @p2 AS LSTAPPRVDDT", drUna("ScrXML"), strUsrID, strDt)
            Return New String() {"1", objStrManip.FnDSToXML(dsRtn)}
        End Function

        ''' <summary>Sends the queued change of a key back to its maker; "0" where none is queued.</summary>
        Public Function FnReject(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strKey As String, ByVal strBrID As String) As String()
            Dim intRows As Integer = objDA.FuncExecNonQuery(strUnqID, "UPDATE TT_tUnAuth SET Status = 'R' WHERE MnuID = @p0 AND KeyVal = @p1 AND BrID = @p2", strMnuID, strKey, strBrID)
            Return New String() {If(intRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>Removes the queued change of a key in one branch; "0" where none is queued.</summary>
        Public Function FnDeleteUnAuth(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strKey As String, ByVal strBrID As String) As String()
            Dim intRows As Integer = objDA.FuncExecNonQuery(strUnqID, "DELETE FROM TT_tUnAuth WHERE MnuID = @p0 AND KeyVal = @p1 AND BrID = @p2", strMnuID, strKey, strBrID)
            Return New String() {If(intRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>Removes every queued change of a key, in any branch.</summary>
        Public Function FnDelUnAuthRecs(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strKey As String, ByVal strLang As String) As String()
            objDA.FuncExecNonQuery(strUnqID, "DELETE FROM TT_tUnAuth WHERE MnuID = @p0 AND KeyVal = @p1", strMnuID, strKey)
            Return New String() {"-1", ""}
        End Function

        ''' <summary>
        ''' Transactions use the same queue. A transaction is the HeaderDetail row of strTxnXml (ScrID,
        ''' BrID, InsGrpID, BusnDt, CrtdBy, CrtdDt, ...), kept under the menu ScrID, the branch BrID and
        ''' the key "InsGrpID|BusnDt". "-1" where the menu's transactions wait for approval, "0" where
        ''' they are posted at once.
        ''' </summary>
        Public Function FnChkApprvTXN(ByVal strUnqID As String, ByVal strTxnXml As String) As String()
            Return FnChkApprv(strUnqID, FnTxnRow(strTxnXml)("ScrID"))
        End Function

        ''' <summary>Queues a transaction with its XML; answers "-1" and the ID of the entry.</summary>
        Public Function FnInsertUnauthTxn(ByVal strUnqID As String, ByVal strTxnXml As String) As String()
            Dim drTxn As DataRow = FnTxnRow(strTxnXml)
            Return FnInsertUnAuth(strUnqID, drTxn("ScrID"), drTxn("InsGrpID") & "|" & drTxn("BusnDt"), drTxn("BrID"), "", drTxn("CrtdBy"), drTxn("CrtdDt"), strTxnXml)
        End Function

        ''' <summary>Sends a queued transaction back to its maker; "0" where it is not queued.</summary>
        Public Function FnRejectTXN(ByVal strUnqID As String, ByVal strTxnXml As String) As String()
            Dim drTxn As DataRow = FnTxnRow(strTxnXml)
            Return FnReject(strUnqID, drTxn("ScrID"), drTxn("InsGrpID") & "|" & drTxn("BusnDt"), drTxn("BrID"))
        End Function

        Private Function FnTxnRow(ByVal strTxnXml As String) As DataRow
            Return objStrManip.FnXMLToDS(strTxnXml).Tables("HeaderDetail").Rows(0)
        End Function
    End Class
End Namespace
