Namespace BRS_DAL
    ''' <summary>
    ''' Data shared by the bills screens, and the status (realisation) of the bills receivable
    ''' (BRS_tBillsReceivDet, BRS_tBillsReceivDet_H) and payable (BRS_tBillsPayableDet,
    ''' BRS_tBillsPayableDet_H) with their linked accounts (BRS_tInstrAcctLink). A grid row names its
    ''' bill by BRDID (and BrID where it carries one); a row's linked accounts travel in its
    ''' hdnaccdet cell.
    ''' </summary>
    Public Class DAL_BillsEnty
        Protected objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Protected objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Public Property ScrXmlSchema As String

        ''' <summary>The columns of a bill receivable in the status grids (alias d).</summary>
        Protected Const strBillCols As String = "d.BrID, d.BRDID, d.BRSPrdId, d.BRSAcctID, IFNULL((SELECT e.AcctName FROM BRS_tInstEnt e WHERE e.BrID = d.BrID AND e.PrdID = d.BRSPrdId AND e.AcctID = d.BRSAcctID), '') AS AccountName, d.InstrNo, d.InstrDt, d.InstrAmt, d.InstrDepDt, d.DrawnBnk, d.DrawnBr, IFNULL(d.InstrStat, '') AS InstrStat, IFNULL(d.InstrStatDt, '') AS InstrStatDt, COALESCE(d.CommAmt, 0) AS CommAmt, COALESCE(d.OthBnkChrg, 0) AS OthBnkChrg, COALESCE(d.WaiveOthBnkChrg, 'N') AS WaiveOthBnkChrg"
        ''' <summary>The columns of a bill payable in the status grids (alias d).</summary>
        Private Const strPayCols As String = "d.BrID, d.BRDID, d.BRSPrdID, d.BRSAcctId, d.InstrNo, d.InstrDt, d.InstrAmt, IFNULL(d.IssuedBnk, '') AS IssuedBnk, IFNULL(d.IssuedBr, '') AS IssuedBr, IFNULL(d.InstrStat, '') AS InstrStat, IFNULL(d.InstrStatDt, '') AS InstrStatDt"
        ''' <summary>The columns of a linked account (alias l), with its operation type and ledger.</summary>
        Private Const strLinkCols As String = "l.BRDID_BRS_tInstrAcctLink, l.BRID_BRS_tInstrAcctLink, IFNULL(l.OprtnID, '') AS OprtnId, l.AcctID, IFNULL(l.PrdID, '') AS PrdID, COALESCE(l.AcctRealzAmt, 0) AS AcctRealzAmt, IFNULL(o.OprType, '') AS OprType, IFNULL(p.PrdType, '') AS PrdType FROM BRS_tInstrAcctLink l LEFT JOIN SAM_tOperation o ON o.OprID = l.OprtnID LEFT JOIN SAM_tProduct p ON p.PrdID = l.PrdID"
        ''' <summary>The realisation of a bill that its history keeps.</summary>
        Private Const strHistCols As String = "BrID, BRDID, InstrNo, InstrAmt, InstrDt, InstrDepDt, DrawnBnk, DrawnBr, BRSPrdId, BRSAcctID, CrtdBy, CrtdDt, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt, Approve, Reject, SendToEdit, InstrStat, InstrStatDt, CommAmt, OthBnkChrg, WaiveOthBnkChrg, RealzApprove, RealzReject, RealzSendToEdit, RealzLstApprvdBy, RealzLstApprvdDt"
        Private Shared ReadOnly arrRealzCols() As String = {"RealzApprove", "RealzReject", "RealzSendToEdit", "RealzLstApprvdBy", "RealzLstApprvdDt", "RealzLstModBy", "RealzLstModDt"}
        Private Shared ReadOnly arrColltCols() As String = {"ColltApprove", "ColltReject", "ColltSendToEdit", "ColltLstApprvdBy", "ColltLstApprvdDt", "ColltLstModBy", "ColltLstModDt"}

        ''' <summary>The group of the screen strScrID (setting BRS_tScrGrp), or "" where it has none.</summary>
        Public Function FnFetchGroupID(ByVal strUnqID As String, ByVal strScrID As String) As String
            Return objDA.FuncExecScalar(strUnqID, "SELECT GroupID FROM BRS_tScrGrp WHERE ScrID = @p0", strScrID)
        End Function

#Region "Bills receivable: the grids"
        ''' <summary>
        ''' The bills of BRS account strAcctID of product strPrdID in branch strBrID that wait for
        ''' their realisation: approved, deposited up to strUptoDt and not yet posted. One table
        ''' ITEMDET (AccountID is the BRS account); no row where there are none.
        ''' </summary>
        Public Function FnBRS_sRecStatDetls(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strUptoDt As String, Optional ByVal strMnuID As String = "") As DataSet
            Return FnBillsGrid(strUnqID, "d.BrID = @p0 AND d.BRSPrdId = @p1 AND d.BRSAcctID = @p2 AND d.InstrDepDt <= @p3", strBrID, strPrdID, strAcctID, strUptoDt)
        End Function

        ''' <summary>
        ''' The bills of a BRS account received up to strUptoDt (deposit date), whatever their status:
        ''' "-1" with three tables (the bills; their linked accounts; the BRDID of each bill that has
        ''' linked accounts), "0" with the three tables empty where there are none.
        ''' </summary>
        Public Function FnBRS_sSelBillsView(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strUptoDt As String) As String()
            Return FnBillsXml(strUnqID, "BRS_tBillsReceivDet d", "d.BrID = @p0 AND d.BRSPrdId = @p1 AND d.BRSAcctID = @p2 AND d.InstrDepDt <= @p3", strBrID, strPrdID, strAcctID, strUptoDt)
        End Function

        ''' <summary>
        ''' A bill as its history row strPKID keeps it, in the three tables of FnBRS_sSelBillsView
        ''' (its linked accounts as they are now): "-1", or "0" with the tables empty.
        ''' </summary>
        Public Function FnBRS_sBillsStat_Sel_H(ByVal strUnqID As String, ByVal strPKID As String) As String()
            Return FnBillsXml(strUnqID, "BRS_tBillsReceivDet_H d", "d.PKID = @p0", strPKID)
        End Function

        ''' <summary>
        ''' The chosen bills (strSelXml: rows with BRDID, and BrID where given) that are approved
        ''' and not yet posted: "1" with the three tables of FnBRS_sSelBillsView, "0" where none is.
        ''' </summary>
        Public Function FnBRS_sBillsRecevd_Sel(ByVal strUnqID As String, ByVal strSelXml As String) As String()
            Dim lstVal As New List(Of Object)
            Dim strWhere As String = FnChosen(strSelXml, lstVal)
            If lstVal.Count = 0 Then Return New String() {"0", ""}
            Dim StrRet() As String = FnBillsXml(strUnqID, "BRS_tBillsReceivDet d", "(" & strWhere & ") AND d.Approve = 'Y' AND COALESCE(d.PostStat, 'N') <> 'Y'", lstVal.ToArray())
            Return New String() {If(StrRet(0) = "-1", "1", "0"), If(StrRet(0) = "-1", StrRet(1), "")}
        End Function
#End Region

#Region "Bills receivable: the checks before a realisation"
        ''' <summary>
        ''' "-1" where the value date strValueDt is a date (yyyy-MM-dd) not before the deposit date
        ''' (InstrDepDt) of any bill of the grid; else "0".
        ''' </summary>
        Public Function FnBRS_schkValueDate(ByVal strUnqID As String, ByVal strGridXml As String, ByVal strValueDt As String) As String()
            Dim dtValue As Date
            If Not Date.TryParseExact(strValueDt, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dtValue) Then Return New String() {"0", ""}
            For Each drRow As DataRow In FnRows(strGridXml)
                If String.CompareOrdinal(strValueDt, FnVal(drRow, "InstrDepDt")) < 0 Then Return New String() {"0", FnVal(drRow, "InstrNo")}
            Next
            Return New String() {"-1", ""}
        End Function

        ''' <summary>
        ''' The arithmetic of the accounts to post to: the realised amounts (AcctRealzAmt) of the
        ''' accounts of each realised bill of the grid (InstrStat "Realised", accounts in hdnaccdet)
        ''' must add up to the bill's amount. "0" with the bill's instrument number where they do not.
        ''' </summary>
        Public Function BRS_schkpostaccount(ByVal strUnqID As String, ByVal strGridXml As String) As String()
            For Each drRow As DataRow In FnRows(strGridXml)
                If FnVal(drRow, "InstrStat") <> "Realised" Then Continue For
                Dim decSum As Decimal = 0
                For Each drAcct As DataRow In FnRows(FnVal(drRow, "hdnaccdet"))
                    decSum += FnDec(FnVal(drAcct, "AcctRealzAmt"))
                Next
                If decSum <> FnDec(FnVal(drRow, "InstrAmt")) Then Return New String() {"0", FnVal(drRow, "InstrNo")}
            Next
            Return New String() {"-1", ""}
        End Function

        ''' <summary>"0" where the one bill of the grid is already posted (PostStat "Y"), so its status cannot change; else "-1".</summary>
        Public Function FnBRS_schkstatus(ByVal strUnqID As String, ByVal strGridXml As String) As String()
            For Each drRow As DataRow In FnRows(strGridXml)
                If objDA.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM BRS_tBillsReceivDet WHERE BRDID = @p0 AND (@p1 = '' OR BrID = @p1) AND PostStat = 'Y'", FnVal(drRow, "BRDID"), FnVal(drRow, "BrID")) <> "0" Then Return New String() {"0", FnVal(drRow, "InstrNo")}
            Next
            Return New String() {"-1", ""}
        End Function

        ''' <summary>
        ''' Every account of a realised bill of the grid must have the GL heads its posting takes:
        ''' those of its operation (OprtnId) on its product (PrdID) under the settlement option BCHK
        ''' (SAM_tOprsOptions). "0" with the account where one has none.
        ''' </summary>
        Public Function BRS_schkrepaccount(ByVal strUnqID As String, ByVal strGridXml As String) As String()
            For Each drRow As DataRow In FnRows(strGridXml)
                If FnVal(drRow, "InstrStat") <> "Realised" Then Continue For
                For Each drAcct As DataRow In FnRows(FnVal(drRow, "hdnaccdet"))
                    If objDA.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM SAM_tOprsOptions WHERE OprID = @p0 AND PrdID = @p1 AND SetlmntOptnID = 'BCHK'", FnVal(drAcct, "OprtnId"), FnVal(drAcct, "PrdID")) = "0" Then Return New String() {"0", FnVal(drAcct, "AcctID")}
                Next
            Next
            Return New String() {"-1", ""}
        End Function

        ''' <summary>
        ''' The cheques of the grid (InstrNo of a drawee bank, DrawnBnk) must be distinct: "-1", or
        ''' "0" with the text of V023 for the first cheque listed twice.
        ''' </summary>
        Public Function BRS_sChequedistinct(ByVal strUnqID As String, ByVal strGridXml As String) As String()
            Dim lstSeen As New List(Of String)
            For Each drRow As DataRow In FnRows(strGridXml)
                Dim strChq As String = FnVal(drRow, "InstrNo") & "|" & FnVal(drRow, "DrawnBnk")
                If lstSeen.Contains(strChq) Then Return New String() {"0", WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("Instrument No " & FnVal(drRow, "InstrNo"), objTDll.FNReadResource("V023", "en-US", "MSG"))}
                lstSeen.Add(strChq)
            Next
            Return New String() {"-1", ""}
        End Function
#End Region

#Region "Bills receivable: the realisation"
        ''' <summary>
        ''' Posts the realisation of the bills of the grid (rows with BRDID) in BRS account strAcctID
        ''' of product strPrdID in branch strBrID: after keeping each bill's old state in the history,
        ''' its status (InstrStat) and status date (InstrStatDt, else strValueDt), commission
        ''' (CommAmt) and other bank's charge (OthBnkChrg, WaiveOthBnkChrg) take the row's values, and
        ''' its accounts (hdnaccdet: AcctID with PrdID and AcctRealzAmt) their realised amounts.
        ''' "-1" with the instrument numbers posted; "0" with the instrument number of a bill that is
        ''' not stored in that account.
        ''' </summary>
        Public Function FnBRS_sPosting1(ByVal strUnqID As String, ByVal strBrID As String, ByVal strBusnDt As String, ByVal strUsrID As String, ByVal strValueDt As String, ByVal strMnuID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strGridXml As String) As String()
            Try
                Dim lstInstr As New List(Of String)
                For Each drRow As DataRow In FnRows(strGridXml)
                    Dim strBRDID As String = FnVal(drRow, "BRDID")
                    If objDA.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM BRS_tBillsReceivDet WHERE BrID = @p0 AND BRDID = @p1 AND BRSPrdId = @p2 AND BRSAcctID = @p3", strBrID, strBRDID, strPrdID, strAcctID) = "0" Then Return New String() {"0", FnVal(drRow, "InstrNo")}
                    objDA.FuncExecNonQuery(strUnqID, "INSERT INTO BRS_tBillsReceivDet_H (" & strHistCols & ") SELECT " & strHistCols & " FROM BRS_tBillsReceivDet WHERE BrID = @p0 AND BRDID = @p1", strBrID, strBRDID)
                    Dim lstSet As New List(Of String) From {"InstrStat = @p2", "InstrStatDt = @p3"}
                    Dim lstVal As New List(Of Object) From {strBrID, strBRDID, FnVal(drRow, "InstrStat"), If(FnVal(drRow, "InstrStatDt") = "", strValueDt, FnVal(drRow, "InstrStatDt"))}
                    For Each strCol As String In New String() {"CommAmt", "OthBnkChrg", "WaiveOthBnkChrg"}
                        If drRow.Table.Columns.Contains(strCol) Then
                            lstSet.Add(strCol & " = @p" & lstVal.Count)
                            lstVal.Add(If(FnVal(drRow, strCol) = "", Nothing, FnVal(drRow, strCol)))
                        End If
                    Next
                    objDA.FuncExecNonQuery(strUnqID, "UPDATE BRS_tBillsReceivDet SET " & String.Join(", ", lstSet) & " WHERE BrID = @p0 AND BRDID = @p1", lstVal.ToArray())
                    For Each drAcct As DataRow In FnRows(FnVal(drRow, "hdnaccdet"))
                        objDA.FuncExecNonQuery(strUnqID, "UPDATE BRS_tInstrAcctLink SET AcctRealzAmt = @p3, PrdID = COALESCE(NULLIF(@p4, ''), PrdID) WHERE BRID_BRS_tInstrAcctLink = @p0 AND BRDID_BRS_tInstrAcctLink = @p1 AND AcctID = @p2", strBrID, strBRDID, FnVal(drAcct, "AcctID"), If(FnVal(drAcct, "AcctRealzAmt") = "", Nothing, FnVal(drAcct, "AcctRealzAmt")), FnVal(drAcct, "PrdID"))
                    Next
                    lstInstr.Add(FnVal(drRow, "InstrNo"))
                Next
                Return New String() {"-1", String.Join(", ", lstInstr)}
            Catch
                Throw
            End Try
        End Function

        ''' <summary>The posting of the realisation at the approval of a screen that needs none, as FnBRS_sPosting1.</summary>
        Public Function FnBRS_sPosting(ByVal strUnqID As String, ByVal strBrID As String, ByVal strBusnDt As String, ByVal strUsrID As String, ByVal strValueDt As String, ByVal strMnuID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strGridXml As String) As String()
            Return FnBRS_sPosting1(strUnqID, strBrID, strBusnDt, strUsrID, strValueDt, strMnuID, strPrdID, strAcctID, strGridXml)
        End Function

        ''' <summary>
        ''' Records the approval of the realisation of the approved rows of the grid (RealzApprove
        ''' "Y"): the Realz* columns that the row carries. Rows not approved change nothing.
        ''' </summary>
        Public Function FnBRS_sBills_Upd(ByVal strUnqID As String, ByVal strGridXml As String) As String()
            Return FnSetFlags(strUnqID, "BRS_tBillsReceivDet", arrRealzCols, FnRows(strGridXml), Nothing, "")
        End Function
#End Region

#Region "Bills payable"
        ''' <summary>
        ''' The items of a BRS account dated in the period, with their status: "-1" with three tables
        ''' (the items; the accounts linked to them; the BRDID of each item that has linked accounts),
        ''' "0" with the three tables empty where there is none.
        ''' </summary>
        Public Function FnBRS_sSelBillsPayView(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strFrmDt As String, ByVal strToDt As String) As String()
            Return FnPayXml(strUnqID, "BRS_tBillsPayableDet d", "d.BrID = @p0 AND d.BRSPrdID = @p1 AND d.BRSAcctId = @p2 AND d.InstrDt BETWEEN @p3 AND @p4", strBrID, strPrdID, strAcctID, strFrmDt, strToDt)
        End Function

        ''' <summary>An item as its history row strPKID keeps it, in the three tables of FnBRS_sSelBillsPayView: "-1", or "0" with the tables empty.</summary>
        Public Function FnBRS_sBillsPayStat_Sel_H(ByVal strUnqID As String, ByVal strPKID As String) As String()
            Return FnPayXml(strUnqID, "BRS_tBillsPayableDet_H d", "d.PKID = @p0", strPKID)
        End Function

        ''' <summary>The chosen items (strSelXml: rows with BRDID, and BrID where given): "1" with the three tables of FnBRS_sSelBillsPayView, "0" where none is stored.</summary>
        Public Function FnBRS_sBillsPayAcc_sel(ByVal strUnqID As String, ByVal strSelXml As String) As String()
            Dim lstVal As New List(Of Object)
            Dim strWhere As String = FnChosen(strSelXml, lstVal)
            If lstVal.Count = 0 Then Return New String() {"0", ""}
            Dim StrRet() As String = FnPayXml(strUnqID, "BRS_tBillsPayableDet d", strWhere, lstVal.ToArray())
            Return New String() {If(StrRet(0) = "-1", "1", "0"), If(StrRet(0) = "-1", StrRet(1), "")}
        End Function
#End Region

        ''' <summary>
        ''' Writes the approved status of the bills of a status screen. Bills receivable (grid
        ''' TBLCONTROL.DataGrid1): the approval of the realisation as FnBRS_sBills_Upd, the makers
        ''' (RealzLstModBy, RealzLstModDt) from the row of GrdActDet_GrdXml with the same BRDID. Bills
        ''' payable (grid GrdPayDet_GrdXml): for each approved row (ColltApprove "Y"), after keeping
        ''' the item's old state in the history, its status (InstrStat, InstrStatDt) where the row
        ''' gives one and the Collt* columns, and the realised amounts of its accounts in
        ''' GrdAccDet_GrdXml. Rows not approved change nothing. "-1", or "0" where a bill of an
        ''' approved row is not stored.
        ''' </summary>
        Public Function FnBRS_sBillsEntry_Upd(ByVal strUnqID As String, ByVal strXml As String, ByVal strGroupID As String, ByVal AllowOverride As Boolean) As String()
            Try
                Dim ColnEntVar() As Collection = Nothing
                Dim ds As New DataSet
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, "", ScrXmlSchema)
                Dim drCtl As DataRow = ds.Tables("TBLCONTROL").Rows(0)
                Dim strBrID As String = If(ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0, FnVal(ds.Tables(0).Rows(0), "BrID"), "")
                If drCtl.Table.Columns.Contains("GrdPayDet_GrdXml") Then
                    Dim arrRows() As DataRow = FnRows(FnVal(drCtl, "GrdPayDet_GrdXml"))
                    For Each drRow As DataRow In arrRows
                        If FnVal(drRow, "ColltApprove") <> "Y" Then Continue For
                        objDA.FuncExecNonQuery(strUnqID, "INSERT INTO BRS_tBillsPayableDet_H (BrID, BRDID, BRSPrdID, BRSAcctId, InstrNo, InstrAmt, InstrDt, IssuedBnk, IssuedBr, InstrStat, InstrStatDt, ColltApprove, ColltReject, ColltSendToEdit, ColltLstApprvdBy, ColltLstApprvdDt) SELECT BrID, BRDID, BRSPrdID, BRSAcctId, InstrNo, InstrAmt, InstrDt, IssuedBnk, IssuedBr, InstrStat, InstrStatDt, ColltApprove, ColltReject, ColltSendToEdit, ColltLstApprvdBy, ColltLstApprvdDt FROM BRS_tBillsPayableDet WHERE BRDID = @p0 AND BrID = @p1", FnVal(drRow, "BRDID"), FnRowBr(drRow, strBrID))
                    Next
                    Dim StrRet() As String = FnSetFlags(strUnqID, "BRS_tBillsPayableDet", arrColltCols, arrRows, Nothing, strBrID, "InstrStat", "InstrStatDt")
                    For Each drAcct As DataRow In FnRows(FnVal(drCtl, "GrdAccDet_GrdXml"))
                        If FnVal(drAcct, "RealzApprove") <> "Y" Then Continue For
                        objDA.FuncExecNonQuery(strUnqID, "UPDATE BRS_tInstrAcctLink SET AcctRealzAmt = @p3 WHERE BRID_BRS_tInstrAcctLink = @p0 AND BRDID_BRS_tInstrAcctLink = @p1 AND AcctID = @p2", FnRowBr(drAcct, strBrID, "BRID_BRS_tInstrAcctLink"), FnVal(drAcct, "BRDID_BRS_tInstrAcctLink"), FnVal(drAcct, "AcctID"), If(FnVal(drAcct, "AcctRealzAmt") = "", Nothing, FnVal(drAcct, "AcctRealzAmt")))
                    Next
                    Return StrRet
                End If
                Dim colnMod As New Dictionary(Of String, DataRow)
                If drCtl.Table.Columns.Contains("GrdActDet_GrdXml") Then
                    For Each drMod As DataRow In FnRows(FnVal(drCtl, "GrdActDet_GrdXml"))
                        If FnVal(drMod, "RealzLstModBy") <> "" Then colnMod(FnVal(drMod, "BRDID")) = drMod
                    Next
                End If
                Return FnSetFlags(strUnqID, "BRS_tBillsReceivDet", arrRealzCols, FnRows(FnVal(drCtl, "DataGrid1")), colnMod, strBrID)
            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Writes the approval columns arrCols (the first is the approval flag) of each approved row
        ''' on its bill in strTable, and the columns arrStat where the row gives a value; the row of
        ''' colnMod with the same BRDID gives the approval columns the row lacks. "-1", or "0" where a
        ''' bill is not stored.
        ''' </summary>
        Private Function FnSetFlags(ByVal strUnqID As String, ByVal strTable As String, ByVal arrCols() As String, ByVal arrRows() As DataRow, ByVal colnMod As Dictionary(Of String, DataRow), ByVal strBrID As String, ByVal ParamArray arrStat() As String) As String()
            Dim strRet As String = "-1"
            For Each drRow As DataRow In arrRows
                If FnVal(drRow, arrCols(0)) <> "Y" Then Continue For
                Dim lstSet As New List(Of String)
                Dim lstVal As New List(Of Object) From {FnVal(drRow, "BRDID"), FnRowBr(drRow, strBrID)}
                Dim drMod As DataRow = Nothing
                If colnMod IsNot Nothing Then colnMod.TryGetValue(FnVal(drRow, "BRDID"), drMod)
                For Each strCol As String In arrCols
                    Dim strVal As String = FnVal(drRow, strCol)
                    If strVal = "" AndAlso drMod IsNot Nothing Then strVal = FnVal(drMod, strCol)
                    If strVal = "" AndAlso Not drRow.Table.Columns.Contains(strCol) Then Continue For
                    lstSet.Add(strCol & " = @p" & lstVal.Count)
                    lstVal.Add(If(strVal = "", Nothing, strVal))
                Next
                For Each strCol As String In arrStat
                    If FnVal(drRow, strCol) = "" Then Continue For
                    lstSet.Add(strCol & " = @p" & lstVal.Count)
                    lstVal.Add(FnVal(drRow, strCol))
                Next
                If objDA.FuncExecNonQuery(strUnqID, "UPDATE " & strTable & " SET " & String.Join(", ", lstSet) & " WHERE BRDID = @p0 AND BrID = @p1", lstVal.ToArray()) = 0 Then strRet = "0"
            Next
            Return New String() {strRet, ""}
        End Function

        ''' <summary>The bills receivable of strSource (alias d) that meet strWhere, as one table ITEMDET.</summary>
        Protected Function FnBillsGrid(ByVal strUnqID As String, ByVal strWhere As String, ByVal ParamArray arrParam() As Object) As DataSet
            Dim dsRtn As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT " & strBillCols & ", d.BRSAcctID AS AccountID FROM BRS_tBillsReceivDet d WHERE " & strWhere & " AND d.Approve = 'Y' AND COALESCE(d.PostStat, 'N') <> 'Y' ORDER BY d.BrID, d.BRDID", arrParam)
            dsRtn.Tables(0).TableName = "ITEMDET"
            Return dsRtn
        End Function

        ''' <summary>The bills receivable of strSource (alias d) that meet strWhere, in the three tables: "-1", or "0" where there are none.</summary>
        Private Function FnBillsXml(ByVal strUnqID As String, ByVal strSource As String, ByVal strWhere As String, ByVal ParamArray arrParam() As Object) As String()
            Return FnThreeTables(strUnqID, "SELECT " & If(strSource.StartsWith("BRS_tBillsReceivDet_H"), "d.PKID, ", "") & strBillCols & " FROM " & strSource & " WHERE " & strWhere & " ORDER BY d.BrID, d.BRDID", strSource, strWhere, arrParam)
        End Function

        ''' <summary>The bills payable of strSource (alias d) that meet strWhere, in the three tables: "-1", or "0" where there are none.</summary>
        Private Function FnPayXml(ByVal strUnqID As String, ByVal strSource As String, ByVal strWhere As String, ByVal ParamArray arrParam() As Object) As String()
            Return FnThreeTables(strUnqID, "SELECT " & If(strSource.StartsWith("BRS_tBillsPayableDet_H"), "d.PKID, ", "") & strPayCols & " FROM " & strSource & " WHERE " & strWhere & " ORDER BY d.InstrDt, d.BRDID", strSource, strWhere, arrParam)
        End Function

        ''' <summary>The bills of strSql, the accounts linked to them and the BRDID of each bill that has linked accounts.</summary>
        Private Function FnThreeTables(ByVal strUnqID As String, ByVal strSql As String, ByVal strSource As String, ByVal strWhere As String, ByVal arrParam() As Object) As String()
            Dim strLinked As String = " WHERE EXISTS (SELECT 1 FROM " & strSource & " WHERE " & strWhere & " AND d.BrID = l.BRID_BRS_tInstrAcctLink AND d.BRDID = l.BRDID_BRS_tInstrAcctLink)"
            Dim dsRtn As DataSet = objDA.FuncExecDataset(strUnqID, strSql & "; SELECT " & strLinkCols & strLinked & " ORDER BY l.BRDID_BRS_tInstrAcctLink, l.PKID; SELECT DISTINCT l.BRDID_BRS_tInstrAcctLink AS BRDID FROM BRS_tInstrAcctLink l" & strLinked & " ORDER BY l.BRDID_BRS_tInstrAcctLink", arrParam)
            Return New String() {If(dsRtn.Tables(0).Rows.Count = 0, "0", "-1"), objTDll.FnDSToXML(dsRtn)}
        End Function

        ''' <summary>The condition (alias d) that picks the chosen rows of strSelXml (BRDID, and BrID where given), with its values.</summary>
        Protected Function FnChosen(ByVal strSelXml As String, ByVal lstVal As List(Of Object)) As String
            Dim lstOr As New List(Of String)
            For Each drSel As DataRow In FnRows(strSelXml)
                If FnVal(drSel, "BRDID") = "" Then Continue For
                lstOr.Add("(d.BRDID = @p" & lstVal.Count & " AND (@p" & (lstVal.Count + 1) & " = '' OR d.BrID = @p" & (lstVal.Count + 1) & "))")
                lstVal.Add(FnVal(drSel, "BRDID"))
                lstVal.Add(FnVal(drSel, "BrID"))
            Next
            Return String.Join(" OR ", lstOr)
        End Function

        ''' <summary>The rows of the first table of a grid's XML; none where it is empty.</summary>
        Protected Function FnRows(ByVal strXml As String) As DataRow()
            Dim ds As DataSet = objTDll.FnXMLToDS(strXml, "")
            If ds.Tables.Count = 0 Then Return New DataRow() {}
            Return ds.Tables(0).Select()
        End Function

        ''' <summary>The row's branch (column strCol), else strBrID.</summary>
        Private Function FnRowBr(ByVal drRow As DataRow, ByVal strBrID As String, Optional ByVal strCol As String = "BrID") As String
            Return If(FnVal(drRow, strCol) = "", strBrID, FnVal(drRow, strCol))
        End Function

        ''' <summary>The value of a column (any case) of the row, or "" where the row has none.</summary>
        Protected Function FnVal(ByVal drRow As DataRow, ByVal strCol As String) As String
            If Not drRow.Table.Columns.Contains(strCol) OrElse IsDBNull(drRow(strCol)) Then Return ""
            Return CStr(drRow(strCol))
        End Function

        Private Function FnDec(ByVal strVal As String) As Decimal
            Dim decVal As Decimal
            Decimal.TryParse(strVal, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, decVal)
            Return decVal
        End Function
    End Class

    ''' <summary>
    ''' The bills receivable status of the CCC screen: the same, and its bills come from a range of
    ''' branches and deposit dates.
    ''' </summary>
    Public Class DAL_BillsEnty_CCC
        Inherits DAL_BillsEnty

        ''' <summary>
        ''' The bills of BRS account strAcctID of product strPrdID from the branches strFrmBrID to
        ''' strToBrID deposited from strFromDt to strToDt and up to strUptoDt that wait for their
        ''' realisation, as the one-branch FnBRS_sRecStatDetls chooses them (strBrID, the screen's
        ''' branch, does not narrow them).
        ''' </summary>
        Public Overloads Function FnBRS_sRecStatDetls(ByVal strUnqID As String, ByVal strBrID As String, ByVal strFrmBrID As String, ByVal strToBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strUptoDt As String, ByVal strFromDt As String, ByVal strToDt As String, ByVal strMnuID As String) As DataSet
            Return FnBillsGrid(strUnqID, "d.BrID BETWEEN @p0 AND @p1 AND d.BRSPrdId = @p2 AND d.BRSAcctID = @p3 AND d.InstrDepDt <= @p4 AND d.InstrDepDt BETWEEN @p5 AND @p6", strFrmBrID, strToBrID, strPrdID, strAcctID, strUptoDt, strFromDt, strToDt)
        End Function
    End Class

    ''' <summary>The bills receivable status of the EMP screen: the same, with the bills of a company (CMPID).</summary>
    Public Class DAL_BillsEnty_EMP
        Inherits DAL_BillsEnty

        ''' <summary>The bills that FnBRS_sRecStatDetls answers that are of company strCmpID ("" for any).</summary>
        Public Function FnBRS_sRecStatDetls_EMP(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strUptoDt As String, ByVal strCmpID As String, ByVal strMnuID As String) As DataSet
            Return FnBillsGrid(strUnqID, "d.BrID = @p0 AND d.BRSPrdId = @p1 AND d.BRSAcctID = @p2 AND d.InstrDepDt <= @p3 AND (@p4 = '' OR d.CMPID = @p4)", strBrID, strPrdID, strAcctID, strUptoDt, strCmpID)
        End Function

        ''' <summary>The arithmetic of the accounts to post to, as BRS_schkpostaccount.</summary>
        Public Function BRS_schkpostaccount_EMP(ByVal strUnqID As String, ByVal strGridXml As String) As String()
            Return BRS_schkpostaccount(strUnqID, strGridXml)
        End Function

        ''' <summary>The posting of the realisation as FnBRS_sPosting1, with strValueDt (the screen's value date) for the status date.</summary>
        Public Overloads Function FnBRS_sPosting1(ByVal strUnqID As String, ByVal strBrID As String, ByVal strBusnDt As String, ByVal strUsrID As String, ByVal strUptoDt As String, ByVal strMnuID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strValueDt As String, ByVal strGridXml As String) As String()
            Return FnBRS_sPosting1(strUnqID, strBrID, strBusnDt, strUsrID, strValueDt, strMnuID, strPrdID, strAcctID, strGridXml)
        End Function
    End Class
End Namespace
