Namespace BRS_DAL
    ''' <summary>
    ''' Bills receivable (BRS_tBillsReceivDet, keyed by BrID and BRDID), their history
    ''' (BRS_tBillsReceivDet_H) and the customer accounts linked to each bill (BRS_tInstrAcctLink).
    ''' The status columns (Approve, Reject, SendToEdit, CrtdBy ... LstApprvdDt) are written where
    ''' the screen adds them to the bill's row.
    ''' </summary>
    Public Class DAL_BillsReceivableEntry
        Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objGen As New WELNONOGEN.clsWELNONOGEN
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        Private Shared ReadOnly arrBillCols() As String = {"InstrNo", "InstrAmt", "InstrDt", "InstrDepDt", "DrawnBnk", "DrawnBr", "BRSPrdId", "BRSAcctID", "CrtdBy", "CrtdDt", "LstModBy", "LstModDt", "LstApprvdBy", "LstApprvdDt", "Approve", "Reject", "SendToEdit"}
        Private Const strSelBill As String = "SELECT BrID, BRDID, InstrNo, InstrAmt, InstrDt, InstrDepDt, DrawnBnk, DrawnBr, BRSPrdId, BRSAcctID FROM "
        Private Const strSelLinks As String = "SELECT BRID_BRS_tInstrAcctLink, OprtnID, AcctID FROM BRS_tInstrAcctLink WHERE BRID_BRS_tInstrAcctLink = @p0 AND BRDID_BRS_tInstrAcctLink = @p1"

        ''' <summary>"-1" where the bill is stored approved; else "0".</summary>
        Public Function FnAcctEntApprvdChk(ByVal strUnqID As String, ByVal strBrID As String, ByVal strBRDID As String) As String
            Return If(objDA.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM BRS_tBillsReceivDet WHERE BrID = @p0 AND BRDID = @p1 AND Approve = 'Y'", strBrID, strBRDID) = "0", "0", "-1")
        End Function

        ''' <summary>"-1" where the bill is stored and sent for editing (SendToEdit "Y"); else "0".</summary>
        Public Function FnAcctEntSendToEditChk(ByVal strUnqID As String, ByVal strBrID As String, ByVal strBRDID As String) As String
            Return If(objDA.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM BRS_tBillsReceivDet WHERE BrID = @p0 AND BRDID = @p1 AND SendToEdit = 'Y'", strBrID, strBRDID) = "0", "0", "-1")
        End Function

        ''' <summary>
        ''' Inserts the request's bill with the status columns it carries, and its linked accounts
        ''' (the rows of BRS_tInstrAcctLink with an account). Answers "-1" with the request's
        ''' messages and P001, or P006 where the bill waits for approval (Approve not "Y").
        ''' </summary>
        Public Function FnBRS_sBillsEntry_Ins(ByVal strUnqID As String, ByVal strXml As String, ByVal AllowOverride As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim strErrMsg As String = ""
            Dim ds As DataSet = FnRequest(strXml, ColnEntVar, strErrMsg)
            Dim drBill As DataRow = ds.Tables("BRS_tBillsReceivDet").Rows(0)
            Dim lstCols As New List(Of String) From {"BrID", "BRDID"}
            Dim lstVals As New List(Of Object) From {drBill("BrID"), drBill("BRDID")}
            For Each strCol As String In arrBillCols
                If drBill.Table.Columns.Contains(strCol) Then
                    lstCols.Add(strCol)
                    lstVals.Add(FnCol(drBill, strCol))
                End If
            Next
            Dim arrPrm(lstCols.Count - 1) As String
            For IT As Integer = 0 To lstCols.Count - 1
                arrPrm(IT) = "@p" & IT
            Next
            objDA.FuncExecNonQuery(strUnqID, "INSERT INTO BRS_tBillsReceivDet (" & String.Join(", ", lstCols) & ") VALUES (" & String.Join(", ", arrPrm) & ")", lstVals.ToArray())
            FnSetLinks(strUnqID, ds, drBill)
            Return New String() {"-1", FnAddMsg(strErrMsg, If(FnCol(drBill, "Approve") = "Y", "P001", "P006"))}
        End Function

        ''' <summary>
        ''' Changes the request's bill after keeping its old row in the history. evOprtnTag "D"
        ''' deletes the bill and its links; any other action writes the bill's columns and status
        ''' columns that the row carries, and replaces the links where the request carries
        ''' BRS_tInstrAcctLink. A change (MC) answers P001, or P006 where it waits for approval.
        ''' "0" with V017 where the bill is not stored.
        ''' </summary>
        Public Function FnBRS_sBillsEntry_UPD(ByVal strUnqID As String, ByVal strXml As String, ByVal AllowOverride As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim strErrMsg As String = ""
            Dim ds As DataSet = FnRequest(strXml, ColnEntVar, strErrMsg)
            Dim drBill As DataRow = ds.Tables("BRS_tBillsReceivDet").Rows(0)
            Dim strOprtn As String = objGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            objDA.FuncExecNonQuery(strUnqID, "INSERT INTO BRS_tBillsReceivDet_H (BrID, BRDID, " & String.Join(", ", arrBillCols) & ") SELECT BrID, BRDID, " & String.Join(", ", arrBillCols) & " FROM BRS_tBillsReceivDet WHERE BrID = @p0 AND BRDID = @p1", drBill("BrID"), drBill("BRDID"))
            Dim intRows As Integer
            If strOprtn = "D" Then
                objDA.FuncExecNonQuery(strUnqID, "DELETE FROM BRS_tInstrAcctLink WHERE BRID_BRS_tInstrAcctLink = @p0 AND BRDID_BRS_tInstrAcctLink = @p1", drBill("BrID"), drBill("BRDID"))
                intRows = objDA.FuncExecNonQuery(strUnqID, "DELETE FROM BRS_tBillsReceivDet WHERE BrID = @p0 AND BRDID = @p1", drBill("BrID"), drBill("BRDID"))
            Else
                Dim lstSet As New List(Of String)
                Dim lstVals As New List(Of Object) From {drBill("BrID"), drBill("BRDID")}
                For Each strCol As String In arrBillCols
                    If drBill.Table.Columns.Contains(strCol) Then
                        lstSet.Add(strCol & " = @p" & lstVals.Count)
                        lstVals.Add(FnCol(drBill, strCol))
                    End If
                Next
                intRows = objDA.FuncExecNonQuery(strUnqID, "UPDATE BRS_tBillsReceivDet SET " & String.Join(", ", lstSet) & " WHERE BrID = @p0 AND BRDID = @p1", lstVals.ToArray())
                If intRows > 0 AndAlso ds.Tables.Contains("BRS_tInstrAcctLink") Then
                    objDA.FuncExecNonQuery(strUnqID, "DELETE FROM BRS_tInstrAcctLink WHERE BRID_BRS_tInstrAcctLink = @p0 AND BRDID_BRS_tInstrAcctLink = @p1", drBill("BrID"), drBill("BRDID"))
                    FnSetLinks(strUnqID, ds, drBill)
                End If
            End If
            If intRows = 0 Then Return New String() {"0", FnAddMsg(strErrMsg, "V017")}
            If strOprtn = "MC" Then strErrMsg = FnAddMsg(strErrMsg, If(FnCol(drBill, "Approve") = "Y", "P001", "P006"))
            Return New String() {"-1", strErrMsg}
        End Function

        ''' <summary>The names of the linked account's branch, operation and customer ("" where unknown), in one row; the account is found by its product, which is the operation's code.</summary>
        Public Function FnBRS_sGetOprCusName(ByVal strUnqID As String, ByVal strBrID As String, ByVal strOprtnID As String, ByVal strAcctID As String) As DataSet
            Return objDA.FuncExecDataset(strUnqID, "SELECT IFNULL((SELECT BrName FROM SAM_tBrMst WHERE BrID = @p0), '') AS BrName, IFNULL((SELECT OprName FROM SAM_tOperation WHERE OprID = @p1), '') AS OprtnName, IFNULL((SELECT AccountName FROM SAM_tAccount WHERE BrID = @p0 AND PrdID = @p1 AND AcctID = @p2), '') AS CusName", strBrID, strOprtnID, strAcctID)
        End Function

        ''' <summary>The names of the bill's branch, BRS product, BRS account and drawee bank ("" where unknown), in one row.</summary>
        Public Function FnBRS_sRecEntryDetls(ByVal strUnqID As String, ByVal strBrID As String, ByVal strBRSPrdId As String, ByVal strBRSAcctID As String, ByVal strDrawnBnk As String) As DataSet
            Return objDA.FuncExecDataset(strUnqID, "SELECT IFNULL((SELECT BrName FROM SAM_tBrMst WHERE BrID = @p0), '') AS BrName, IFNULL((SELECT PrdName FROM SAM_tProduct WHERE PrdID = @p1), '') AS BRSPrdDesc, IFNULL((SELECT AcctName FROM BRS_tInstEnt WHERE BrID = @p0 AND PrdID = @p1 AND AcctID = @p2), '') AS BRSAcctName, IFNULL((SELECT BnkName FROM BRS_tOBanks WHERE BnkID = @p3), '') AS BankName", strBrID, strBRSPrdId, strBRSAcctID, strDrawnBnk)
        End Function

        ''' <summary>
        ''' The bill (table "Table") and its linked accounts (the next table): the stored bill by
        ''' BrID and BRDID, or for "H" the history row strPKID. "-1" with their XML, else "0".
        ''' </summary>
        Public Function FnSELBRSDetl(ByVal strUnqID As String, ByVal strOprtn As String, ByVal strMnuID As String, ByVal strBrID As String, ByVal strBRDID As String, ByVal strPKID As String) As String()
            Dim dsRtn As DataSet
            If strOprtn = "H" Then
                dsRtn = objDA.FuncExecDataset(strUnqID, "SELECT BrID, BRDID FROM BRS_tBillsReceivDet_H WHERE PKID = @p0", strPKID)
                If dsRtn.Tables(0).Rows.Count = 0 Then Return New String() {"0", ""}
                strBrID = dsRtn.Tables(0).Rows(0)("BrID")
                strBRDID = dsRtn.Tables(0).Rows(0)("BRDID")
            End If
            dsRtn = objDA.FuncExecDataset(strUnqID, If(strOprtn = "H", strSelBill & "BRS_tBillsReceivDet_H WHERE PKID = @p2; ", strSelBill & "BRS_tBillsReceivDet WHERE BrID = @p0 AND BRDID = @p1; ") & strSelLinks, strBrID, strBRDID, strPKID)
            If dsRtn.Tables(0).Rows.Count = 0 Then Return New String() {"0", ""}
            Return New String() {"-1", objTDll.FnDSToXML(dsRtn)}
        End Function

        ''' <summary>"0" where the bill is stored but not approved, so it cannot be modified; else "-1".</summary>
        Public Function FnchkBRSDetl(ByVal strUnqID As String, ByVal strOprtn As String, ByVal strMnuID As String, ByVal strBrID As String, ByVal strBRDID As String, ByVal strPKID As String) As String()
            Dim strCount As String = objDA.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM BRS_tBillsReceivDet WHERE BrID = @p0 AND BRDID = @p1 AND IFNULL(Approve, 'N') <> 'Y'", strBrID, strBRDID)
            Return New String() {If(strCount = "0", "-1", "0"), ""}
        End Function

        ''' <summary>"-1" with SendToEdit, LstModBy and LstModDt of the bill, or "0" where it is not stored.</summary>
        Public Function Func_BRS_sBRSRecdStat(ByVal strUnqID As String, ByVal strBrID As String, ByVal strBRDID As String) As String()
            Dim dsStat As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT SendToEdit, LstModBy, LstModDt FROM BRS_tBillsReceivDet WHERE BrID = @p0 AND BRDID = @p1", strBrID, strBRDID)
            Return New String() {If(dsStat.Tables(0).Rows.Count > 0, "-1", "0"), objTDll.FnDSToXML(dsStat)}
        End Function

        Private Function FnRequest(ByVal strXml As String, ByRef ColnEntVar() As Collection, ByRef strErrMsg As String) As DataSet
            Dim ds As New DataSet
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, ScrXmlSchema)
            Return ds
        End Function

        ''' <summary>Links the bill to the accounts in the rows of BRS_tInstrAcctLink that name one.</summary>
        Private Sub FnSetLinks(ByVal strUnqID As String, ByVal ds As DataSet, ByVal drBill As DataRow)
            If Not ds.Tables.Contains("BRS_tInstrAcctLink") Then Return
            For Each drLink As DataRow In ds.Tables("BRS_tInstrAcctLink").Rows
                If FnCol(drLink, "AcctID") IsNot Nothing Then
                    objDA.FuncExecNonQuery(strUnqID, "INSERT INTO BRS_tInstrAcctLink (BRID_BRS_tInstrAcctLink, BRDID_BRS_tInstrAcctLink, OprtnID, AcctID) VALUES (@p0, @p1, @p2, @p3)", drBill("BrID"), drBill("BRDID"), FnCol(drLink, "OprtnID"), drLink("AcctID"))
                End If
            Next
        End Sub

        Private Function FnAddMsg(ByVal strErrMsg As String, ByVal strMsgID As String) As String
            Return objXMLMsg.FuncAppendMessage(strErrMsg, strMsgID, "PROCESS", objTDll.FNReadResource(strMsgID, "en-US", "MSG"))
        End Function

        ''' <summary>The column's value, or Nothing where the row lacks it or it is empty.</summary>
        Private Function FnCol(ByVal drRow As DataRow, ByVal strCol As String) As Object
            If Not drRow.Table.Columns.Contains(strCol) OrElse IsDBNull(drRow(strCol)) OrElse CStr(drRow(strCol)) = "" Then Return Nothing
            Return drRow(strCol)
        End Function
    End Class
End Namespace
