Namespace BRS_DAL
    ''' <summary>Bills payable items (BRS_tBillsPayableDet) and their linked accounts (BRS_tInstrAcctLink).</summary>
    Public Class DAL_BillsPayEntry
        Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip

        ''' <summary>
        ''' The items of a BRS account dated in the period: "-1" with three tables (the items; the
        ''' accounts linked to them; the BRDID of each item that has linked accounts), or "0" with ""
        ''' where there is no item.
        ''' </summary>
        Public Function FnBRS_sSelBillsPayView(ByVal strUnqID As String, ByVal strBrID As String, ByVal strBRSPrdId As String, ByVal strBRSAcctId As String, ByVal strFrmDt As String, ByVal strToDt As String) As String()
            Const strItems As String = " FROM BRS_tBillsPayableDet P WHERE P.BrID = @p0 AND P.BRSPrdID = @p1 AND P.BRSAcctId = @p2 AND P.InstrDt BETWEEN @p3 AND @p4"
            Const strLinks As String = " FROM BRS_tInstrAcctLink L JOIN BRS_tBillsPayableDet P ON L.BRID_BRS_tInstrAcctLink = P.BrID AND L.BRDID_BRS_tInstrAcctLink = P.BRDID WHERE P.BrID = @p0 AND P.BRSPrdID = @p1 AND P.BRSAcctId = @p2 AND P.InstrDt BETWEEN @p3 AND @p4"
            Dim dsRtn As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT P.BrID, P.BRSPrdID, P.BRSAcctId, P.BRDID, P.InstrNo, P.InstrAmt, P.InstrDt" & strItems & " ORDER BY P.InstrDt, P.BRDID; " &
                "SELECT L.BRID_BRS_tInstrAcctLink, L.BRDID_BRS_tInstrAcctLink, L.OprtnID, L.AcctID" & strLinks & "; " &
                "SELECT DISTINCT L.BRDID_BRS_tInstrAcctLink AS BRDID" & strLinks, strBrID, strBRSPrdId, strBRSAcctId, strFrmDt, strToDt)
            If dsRtn.Tables(0).Rows.Count = 0 Then Return New String() {"0", ""}
            Return New String() {"-1", objTDll.FnDSToXML(dsRtn)}
        End Function
    End Class
End Namespace
