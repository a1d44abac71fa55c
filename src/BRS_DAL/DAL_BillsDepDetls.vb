Namespace BRS_DAL
    ''' <summary>
    ''' The deposit details of bills received (BRS_tBillsReceivDet, keyed by BrID and BRDID): their
    ''' deposit into a BRS account, their realisation and its approval, with the accounts each bill
    ''' is realised to (BRS_tInstrAcctLink, keyed to the bill by BRID_BRS_tInstrAcctLink and
    ''' BRDID_BRS_tInstrAcctLink) and the earlier states of a bill's details (BRS_tBillsDepDetls_H).
    ''' A list of bills answers three tables: the bills (with OprType, the operation type
    ''' (SAM_tOperation) of the bill's first linked account), Table1 their linked accounts and
    ''' Table2 the BRDIDs that have linked accounts.
    ''' </summary>
    Public Class DAL_BillsDepDetls
        Protected objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Protected objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Public Property ScrXmlSchema As String

        ''' <summary>The group of the screen strScrID, as the bills status screens read it.</summary>
        Public Function FnFetchGroupID(ByVal strUnqID As String, ByVal strScrID As String) As String
            Return New DAL_BillsEnty().FnFetchGroupID(strUnqID, strScrID)
        End Function

        Protected Const strBillCols As String = "d.BRDID, d.BrID, d.BRSPrdId, d.BRSAcctID, d.InstrNo, d.InstrDt, d.InstrAmt, d.DrawnBnk, d.DrawnBr, d.InstrDepDt, d.Deposited, d.InstrStat, d.InstrStatDt, COALESCE(d.CommAmt, 0) AS CommAmt, COALESCE(d.OthBnkChrg, 0) AS OthBnkChrg, COALESCE(d.WaiveOthBnkChrg, 'N') AS WaiveOthBnkChrg, " &
            "COALESCE((SELECT o.OprType FROM BRS_tInstrAcctLink l JOIN SAM_tOperation o ON o.OprID = l.OprtnID WHERE l.BRID_BRS_tInstrAcctLink = d.BrID AND l.BRDID_BRS_tInstrAcctLink = d.BRDID ORDER BY l.PKID LIMIT 1), '') AS OprType"

        ''' <summary>The columns of a bill that a save writes from the screen.</summary>
        Private ReadOnly arrDepCols() As String = {"InstrDepDt", "Deposited", "InstrStat", "InstrStatDt", "CommAmt", "OthBnkChrg", "WaiveOthBnkChrg", "RealzApprove", "RealzReject", "RealzSendToEdit", "RealzLstApprvdBy", "RealzLstApprvdDt", "RealzLstModBy", "RealzLstModDt"}

        ''' <summary>
        ''' The bills of BRS account strAcctID in branch strBrID for the deposit of date strDepDt:
        ''' received up to strUptoDt (InstrDt), not yet posted, and not deposited or deposited on
        ''' strDepDt. One table ITEMDET; no row where there are none.
        ''' </summary>
        Public Function FnBRS_sRecStatDetls(ByVal strUnqID As String, ByVal strBrID As String, ByVal strAcctID As String, ByVal strUptoDt As String, ByVal strDepDt As String) As DataSet
            Return FnBillsGrid(strUnqID, "d.BrID = @p0 AND d.BRSAcctID = @p1 AND d.InstrDt <= @p2 AND COALESCE(d.PostStat, 'N') <> 'Y' AND (COALESCE(d.InstrDepDt, '') = '' OR d.InstrDepDt = @p3)", strBrID, strAcctID, strUptoDt, strDepDt)
        End Function

        ''' <summary>
        ''' The bills of the pending entries chosen (strSelXml: rows with PK_ID, the ID of the entry
        ''' in TT_tUnAuth): those of the grid (DataGrid1, rows with BrID and BRDID) of each entry's
        ''' queued screen. One table ITEMDET; none where they name no bill.
        ''' </summary>
        Public Function FnBRS_sfetchRecStatDetls(ByVal strUnqID As String, ByVal strSelXml As String) As DataSet
            Dim strGrids As String = ""
            For Each objPKID As Object In FnColValues(strSelXml, "PK_ID")
                Dim dsScr As DataSet = objTDll.FnXMLToDS(objDA.FuncExecScalar(strUnqID, "SELECT ScrXML FROM TT_tUnAuth WHERE PKID = @p0", objPKID), "")
                If dsScr.Tables.Contains("TBLCONTROL") Then strGrids &= Replace(Replace(FnVal(dsScr.Tables("TBLCONTROL").Rows(0), "DataGrid1"), "<NewDataSet>", ""), "</NewDataSet>", "")
            Next
            Dim lstVal As New List(Of Object)
            Dim strKeys As String = FnKeys("<NewDataSet>" & strGrids & "</NewDataSet>", lstVal)
            If strKeys = "" Then Return New DataSet
            Return FnBillsGrid(strUnqID, "(d.BrID, d.BRDID) IN (" & strKeys & ")", lstVal.ToArray())
        End Function

        ''' <summary>
        ''' The bills of BRS account strAcctID of product strPrdID in branch strBrID received up to
        ''' strUptoDt, whatever their status: "-1" with the three tables, "0" where there are none.
        ''' </summary>
        Public Function FnBRS_sSelBillsView(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strUptoDt As String) As String()
            Return FnBillsXml(strUnqID, "BRS_tBillsReceivDet", "d.BrID = @p0 AND d.BRSPrdId = @p1 AND d.BRSAcctID = @p2 AND d.InstrDt <= @p3", strBrID, strPrdID, strAcctID, strUptoDt)
        End Function

        ''' <summary>
        ''' The earlier state of a bill with the history ID strPKID, in the three tables (its linked
        ''' accounts as they are now): "-1", or "0" with the tables empty where there is none.
        ''' </summary>
        Public Function FnBRS_sBillsStat_Sel_H(ByVal strUnqID As String, ByVal strPKID As String) As String()
            Return FnBillsXml(strUnqID, "BRS_tBillsDepDetls_H", "d.PKID = @p0", strPKID)
        End Function

        ''' <summary>
        ''' The chosen bills (strSelXml: rows with BrID and Brdid) that are not yet posted: "1" with
        ''' the three tables, "0" where there are none.
        ''' </summary>
        Public Function FnBRS_sBillsRecevd_Sel(ByVal strUnqID As String, ByVal strSelXml As String) As String()
            Dim lstVal As New List(Of Object)
            Dim strKeys As String = FnKeys(strSelXml, lstVal)
            If strKeys = "" Then Return New String() {"0", ""}
            Dim StrRet() As String = FnBillsXml(strUnqID, "BRS_tBillsReceivDet", "(d.BrID, d.BRDID) IN (" & strKeys & ") AND COALESCE(d.PostStat, 'N') <> 'Y'", lstVal.ToArray())
            Return New String() {If(StrRet(0) = "-1", "1", "0"), If(StrRet(0) = "-1", StrRet(1), "")}
        End Function

        ''' <summary>
        ''' The cheques of the grid (rows with InstrNo and DrawnBnk) must be distinct: "-1", or "0"
        ''' with the text of V023 for the first cheque listed twice.
        ''' </summary>
        Public Function BRS_sChequedistinct(ByVal strUnqID As String, ByVal strGridXml As String) As String()
            Dim ds As DataSet = objTDll.FnXMLToDS(strGridXml, "")
            Dim lstSeen As New List(Of String)
            If ds.Tables.Count > 0 Then
                For Each drRow As DataRow In ds.Tables(0).Rows
                    Dim strChq As String = FnVal(drRow, "InstrNo") & "|" & FnVal(drRow, "DrawnBnk")
                    If lstSeen.Contains(strChq) Then Return New String() {"0", WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(FnVal(drRow, "InstrNo"), objTDll.FNReadResource("V023", "en-US", "MSG"))}
                    lstSeen.Add(strChq)
                Next
            End If
            Return New String() {"-1", ""}
        End Function

        ''' <summary>
        ''' Writes the bills of the screen's grid (TBLCONTROL.DataGrid1, rows with BrID and BRDID): each
        ''' deposit column (InstrDepDt, Deposited, InstrStat, InstrStatDt, CommAmt, OthBnkChrg,
        ''' WaiveOthBnkChrg and the Realz* approval columns) takes the grid row's value, else the
        ''' value of the screen's first table, and is left as it is where neither has it. The bill's
        ''' old state is kept in the history first. The account rows of GrdActDet_GrdXml
        ''' (BRID_BRS_tInstrAcctLink, BRDID_BRS_tInstrAcctLink, OprtnID, AcctID) take their
        ''' AcctRealzAmt. "-1" where every bill of the grid is stored, else "0".
        ''' </summary>
        Public Function FnBRS_sBillsEntry_Upd(ByVal strUnqID As String, ByVal strXml As String, ByVal strGroupID As String, ByVal AllowOverride As Boolean) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As New DataSet
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, "", ScrXmlSchema)
            Dim drHdr As DataRow = If(ds.Tables(0).Rows.Count > 0, ds.Tables(0).Rows(0), Nothing)
            Dim dsGrid As DataSet = objTDll.FnXMLToDS(FnVal(ds.Tables("TBLCONTROL").Rows(0), "DataGrid1"), "")
            Dim strRet As String = "-1"
            If dsGrid.Tables.Count > 0 Then
                For Each drBill As DataRow In dsGrid.Tables(0).Rows
                    Dim lstSet As New List(Of String), lstVal As New List(Of Object) From {FnVal(drBill, "BRDID"), FnVal(drBill, "BrID")}
                    For Each strCol As String In arrDepCols
                        Dim objVal As String = FnGiven(drBill, strCol)
                        If objVal Is Nothing AndAlso drHdr IsNot Nothing Then objVal = FnGiven(drHdr, strCol)
                        If objVal Is Nothing Then Continue For
                        lstVal.Add(If(objVal = "", Nothing, objVal))
                        lstSet.Add(strCol & " = @p" & (lstVal.Count - 1))
                    Next
                    objDA.FuncExecNonQuery(strUnqID, "INSERT INTO BRS_tBillsDepDetls_H (BRDID, BrID, BRSPrdId, BRSAcctID, InstrNo, InstrDt, InstrAmt, DrawnBnk, DrawnBr, " & String.Join(", ", arrDepCols) & ") SELECT BRDID, BrID, BRSPrdId, BRSAcctID, InstrNo, InstrDt, InstrAmt, DrawnBnk, DrawnBr, " & String.Join(", ", arrDepCols) & " FROM BRS_tBillsReceivDet WHERE BRDID = @p0 AND BrID = @p1", lstVal(0), lstVal(1))
                    Dim intRows As Integer = If(lstSet.Count = 0, CInt(objDA.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM BRS_tBillsReceivDet WHERE BRDID = @p0 AND BrID = @p1", lstVal(0), lstVal(1))), objDA.FuncExecNonQuery(strUnqID, "UPDATE BRS_tBillsReceivDet SET " & String.Join(", ", lstSet) & " WHERE BRDID = @p0 AND BrID = @p1", lstVal.ToArray()))
                    If intRows = 0 Then strRet = "0"
                Next
            End If
            If ds.Tables("TBLCONTROL").Columns.Contains("GrdActDet_GrdXml") Then
                Dim dsAcct As DataSet = objTDll.FnXMLToDS(FnVal(ds.Tables("TBLCONTROL").Rows(0), "GrdActDet_GrdXml"), "")
                If dsAcct.Tables.Count > 0 Then
                    For Each drAcct As DataRow In dsAcct.Tables(0).Rows
                        Dim objAmt As String = FnGiven(drAcct, "AcctRealzAmt")
                        If objAmt Is Nothing Then Continue For
                        objDA.FuncExecNonQuery(strUnqID, "UPDATE BRS_tInstrAcctLink SET AcctRealzAmt = @p4 WHERE BRID_BRS_tInstrAcctLink = @p0 AND BRDID_BRS_tInstrAcctLink = @p1 AND COALESCE(OprtnID, '') = @p2 AND AcctID = @p3", FnVal(drAcct, "BRID_BRS_tInstrAcctLink"), FnVal(drAcct, "BRDID_BRS_tInstrAcctLink"), FnVal(drAcct, "OprtnID"), FnVal(drAcct, "AcctID"), If(objAmt = "", Nothing, objAmt))
                    Next
                End If
            End If
            Return New String() {strRet, ""}
        End Function

        ''' <summary>Puts the bills of the grid (rows with BrID and BRDID) in BRS account strAcctID of product strPrdID.</summary>
        Public Function FnBRS_sUpdateBRSAcctID(ByVal strUnqID As String, ByVal strGridXml As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Dim lstVal As New List(Of Object) From {strPrdID, strAcctID}
            Dim strKeys As String = FnKeys(strGridXml, lstVal)
            If strKeys = "" Then Return New String() {"0", ""}
            objDA.FuncExecNonQuery(strUnqID, "UPDATE BRS_tBillsReceivDet SET BRSPrdId = @p0, BRSAcctID = @p1 WHERE (BrID, BRDID) IN (" & strKeys & ")", lstVal.ToArray())
            Return New String() {"-1", ""}
        End Function

        ''' <summary>
        ''' For the posting: the operation type (OprType, SAM_tOperation) and ledger (PrdType,
        ''' SAM_tProduct) of the first account linked to bill strBRDID of branch strBrID, and the
        ''' bill's branch as OprtngBrID: "-1" with them as XML, "0" where the bill has no account.
        ''' </summary>
        Public Function FnFetchIDS(ByVal strUnqID As String, ByVal strBrID As String, ByVal strBRDID As String) As String()
            Dim dsRtn As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT o.OprType, p.PrdType, d.BrID AS OprtngBrID FROM BRS_tInstrAcctLink l JOIN BRS_tBillsReceivDet d ON d.BrID = l.BRID_BRS_tInstrAcctLink AND d.BRDID = l.BRDID_BRS_tInstrAcctLink LEFT JOIN SAM_tOperation o ON o.OprID = l.OprtnID LEFT JOIN SAM_tProduct p ON p.PrdID = l.PrdID WHERE l.BRID_BRS_tInstrAcctLink = @p0 AND l.BRDID_BRS_tInstrAcctLink = @p1 ORDER BY l.PKID LIMIT 1", strBrID, strBRDID)
            If dsRtn.Tables(0).Rows.Count = 0 Then Return New String() {"0", ""}
            Return New String() {"-1", objTDll.FnDSToXML(dsRtn)}
        End Function

        ''' <summary>The bills (alias d) that meet strWhere, as one table ITEMDET.</summary>
        Protected Function FnBillsGrid(ByVal strUnqID As String, ByVal strWhere As String, ByVal ParamArray arrParam() As Object) As DataSet
            Dim dsRtn As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT " & strBillCols & " FROM BRS_tBillsReceivDet d WHERE " & strWhere & " ORDER BY d.BrID, d.BRDID", arrParam)
            dsRtn.Tables(0).TableName = "ITEMDET"
            Return dsRtn
        End Function

        ''' <summary>The bills of table strSource (alias d) that meet strWhere in the three tables: "-1", or "0" where there are none.</summary>
        Private Function FnBillsXml(ByVal strUnqID As String, ByVal strSource As String, ByVal strWhere As String, ByVal ParamArray arrParam() As Object) As String()
            Dim strIDs As String = "SELECT d.BrID, d.BRDID FROM " & strSource & " d WHERE " & strWhere
            Dim dsRtn As DataSet = objDA.FuncExecDataset(strUnqID,
                "SELECT " & strBillCols & " FROM " & strSource & " d WHERE " & strWhere & " ORDER BY d.BrID, d.BRDID;" &
                "SELECT l.BRDID_BRS_tInstrAcctLink, l.BRID_BRS_tInstrAcctLink, l.PrdID, l.AcctID, l.OprtnID, l.AcctRealzAmt FROM BRS_tInstrAcctLink l WHERE (l.BRID_BRS_tInstrAcctLink, l.BRDID_BRS_tInstrAcctLink) IN (" & strIDs & ") ORDER BY l.BRID_BRS_tInstrAcctLink, l.BRDID_BRS_tInstrAcctLink, l.PKID;" &
                "SELECT DISTINCT l.BRDID_BRS_tInstrAcctLink AS BRDID FROM BRS_tInstrAcctLink l WHERE (l.BRID_BRS_tInstrAcctLink, l.BRDID_BRS_tInstrAcctLink) IN (" & strIDs & ") ORDER BY l.BRDID_BRS_tInstrAcctLink", arrParam)
            Return New String() {If(dsRtn.Tables(0).Rows.Count = 0, "0", "-1"), objTDll.FnDSToXML(dsRtn)}
        End Function

        ''' <summary>The values of a column (any case) of the first table of strXml.</summary>
        Protected Function FnColValues(ByVal strXml As String, ByVal strCol As String) As Object()
            Dim ds As DataSet = objTDll.FnXMLToDS(strXml, "")
            Dim lstVal As New List(Of Object)
            If ds.Tables.Count > 0 AndAlso ds.Tables(0).Columns.Contains(strCol) Then
                For Each drRow As DataRow In ds.Tables(0).Rows
                    lstVal.Add(FnVal(drRow, strCol))
                Next
            End If
            Return lstVal.ToArray()
        End Function

        ''' <summary>
        ''' The bills' keys of the first table of strXml (rows with BrID and BRDID, any case) as
        ''' "(@pN, @pN+1), ...", their values added to lstVal; "" where it names none.
        ''' </summary>
        Protected Function FnKeys(ByVal strXml As String, ByVal lstVal As List(Of Object)) As String
            Dim arrIDs() As Object = FnColValues(strXml, "BRDID"), arrBrs() As Object = FnColValues(strXml, "BrID")
            If arrIDs.Length = 0 OrElse arrBrs.Length = 0 Then Return ""
            Dim lstKeys As New List(Of String)
            For IT As Integer = 0 To arrIDs.Length - 1
                lstKeys.Add("(@p" & lstVal.Count & ", @p" & (lstVal.Count + 1) & ")")
                lstVal.Add(arrBrs(IT))
                lstVal.Add(arrIDs(IT))
            Next
            Return String.Join(", ", lstKeys)
        End Function

        Private Function FnVal(ByVal drRow As DataRow, ByVal strCol As String) As String
            Return If(FnGiven(drRow, strCol), "")
        End Function

        ''' <summary>The value of a column (any case) of the row, or Nothing where the row has none.</summary>
        Private Function FnGiven(ByVal drRow As DataRow, ByVal strCol As String) As String
            If Not drRow.Table.Columns.Contains(strCol) OrElse IsDBNull(drRow(strCol)) Then Return Nothing
            Return CStr(drRow(strCol))
        End Function
    End Class

    ''' <summary>
    ''' The deposit details of the BRS variant screen: the same, and its bills come from a range
    ''' of branches.
    ''' </summary>
    Public Class DAL_BillsDepDetls_BRS
        Inherits DAL_BillsDepDetls

        ''' <summary>
        ''' The bills of BRS account strAcctID from the branches strFrmBrID to strToBrID for the
        ''' deposit of date strDepDt, as FnBRS_sRecStatDetls of one branch chooses them (strBrID,
        ''' the screen's branch, does not narrow them).
        ''' </summary>
        Public Overloads Function FnBRS_sRecStatDetls(ByVal strUnqID As String, ByVal strBrID As String, ByVal strAcctID As String, ByVal strFrmBrID As String, ByVal strToBrID As String, ByVal strUptoDt As String, ByVal strDepDt As String) As DataSet
            Return FnBillsGrid(strUnqID, "d.BrID BETWEEN @p0 AND @p1 AND d.BRSAcctID = @p2 AND d.InstrDt <= @p3 AND COALESCE(d.PostStat, 'N') <> 'Y' AND (COALESCE(d.InstrDepDt, '') = '' OR d.InstrDepDt = @p4)", strFrmBrID, strToBrID, strAcctID, strUptoDt, strDepDt)
        End Function
    End Class
End Namespace
