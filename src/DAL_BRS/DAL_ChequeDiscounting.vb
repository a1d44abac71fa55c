Namespace DAL_BRS
    ''' <summary>
    ''' Discounting of lodged outward clearing instruments (BRS_tOWClrEntrydtl): DiscountAmt is the
    ''' amount paid out ahead of clearing and DiscStat "U" while the discount waits for approval,
    ''' "A" once approved (and queued for the automatic ledger posting under DISCOUNTPOSTING), "R"
    ''' when rejected. The screen's grid (TBLCONTROLDEF.DataGrid1) holds the instruments.
    ''' </summary>
    Public Class DAL_ChequeDiscounting
        Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objClr As New DAL_ClrCommon

        ''' <summary>
        ''' The instruments lodged at the branch on the date under the clearing type that are not
        ''' discounted or waiting for it, with the number strInstrNo ("" for all): "-1" with their rows
        ''' as XML, or "0" where there are none.
        ''' </summary>
        Public Function FnBRS_sSelOWInstDetails(ByVal strUnqID As String, ByVal strBrID As String, ByVal strLodgementDt As String, ByVal strClrType As String, ByVal strInstrNo As String) As String()
            Dim dsRtn As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT d.BrID, d.BatchID, d.InstrNo, d.InstrType, d.TxnAmount, d.Drawername, d.DrawBankCode, d.IssueDate, d.PrdID, d.AcctID FROM BRS_tOWClrEntryHdr h JOIN BRS_tOWClrEntrydtl d ON d.BrID = h.BrID AND d.BatchID = h.BatchID " &
                "WHERE h.BrID = @p0 AND h.Lodgementdate = @p1 AND h.Type = @p2 AND (@p3 = '' OR d.InstrNo = @p3) AND COALESCE(d.DiscStat, '') NOT IN ('U', 'A') ORDER BY d.BatchID, d.InstrNo", strBrID, strLodgementDt, strClrType, strInstrNo)
            If dsRtn.Tables(0).Rows.Count = 0 Then Return New String() {"0", ""}
            Return New String() {"-1", objTDll.FnDSToXML(dsRtn)}
        End Function

        ''' <summary>
        ''' Marks each instrument of the grid (BrID, BatchID, InstrNo) for discounting by the screen's
        ''' BRS_tOWClrEntrydtl.DiscountAmt (its TxnAmount where that is empty), waiting for approval.
        ''' "0", writing nothing, where an instrument's issue date is more than six months before the
        ''' lodgement date (BRS_tOWClrEntryHdr.Lodgementdate).
        ''' </summary>
        Public Function FnBRS_sUpdateOWInstDetails(ByVal strUnqID As String, ByVal strXml As String, ByVal strMode As String) As String()
            Dim xmlDoc As XmlDocument = objClr.FnScreenDoc(strXml)
            Dim strLodgementDt As String = objClr.FnVal(xmlDoc, "BRS_tOWClrEntryHdr", "Lodgementdate")
            Dim dtGrd As DataTable = objClr.FnGrid(xmlDoc, "DataGrid1")
            For Each drGrd As DataRow In dtGrd.Rows
                Dim strIssueDt As String = objDA.FuncExecScalar(strUnqID, "SELECT IssueDate FROM BRS_tOWClrEntrydtl WHERE BrID = @p0 AND BatchID = @p1 AND InstrNo = @p2", objClr.FnCol(drGrd, "BrID"), objClr.FnCol(drGrd, "BatchID"), objClr.FnCol(drGrd, "InstrNo"))
                If objClr.FnStale(strUnqID, strIssueDt, strLodgementDt) Then Return New String() {"0", ""}
            Next
            For Each drGrd As DataRow In dtGrd.Rows
                objDA.FuncExecNonQuery(strUnqID, "UPDATE BRS_tOWClrEntrydtl SET DiscountAmt = COALESCE(@p3, TxnAmount), DiscStat = 'U' WHERE BrID = @p0 AND BatchID = @p1 AND InstrNo = @p2", objClr.FnCol(drGrd, "BrID"), objClr.FnCol(drGrd, "BatchID"), objClr.FnCol(drGrd, "InstrNo"), objClr.FnNull(objClr.FnVal(xmlDoc, "BRS_tOWClrEntrydtl", "DiscountAmt")))
            Next
            Return New String() {"-1", ""}
        End Function

        ''' <summary>
        ''' Approves (strMode "A") or rejects ("R") the waiting discount of each instrument of the
        ''' grid. An approved discount is queued for the automatic ledger posting (OUTWARD, the
        ''' screen's CLRTYPE, DISCOUNTPOSTING) under the lodgement date. "-1", or "0" where no
        ''' instrument of the grid waits.
        ''' </summary>
        Public Function FnBRS_sApproveOWInstDetails(ByVal strUnqID As String, ByVal strXml As String, ByVal strMode As String) As String()
            Dim xmlDoc As XmlDocument = objClr.FnScreenDoc(strXml)
            Dim intDone As Integer = 0
            For Each drGrd As DataRow In objClr.FnGrid(xmlDoc, "DataGrid1").Rows
                Dim arrKey() As Object = {objClr.FnCol(drGrd, "BrID"), objClr.FnCol(drGrd, "BatchID"), objClr.FnCol(drGrd, "InstrNo")}
                If objDA.FuncExecNonQuery(strUnqID, "UPDATE BRS_tOWClrEntrydtl SET DiscStat = @p3 WHERE BrID = @p0 AND BatchID = @p1 AND InstrNo = @p2 AND DiscStat = 'U'", arrKey(0), arrKey(1), arrKey(2), If(strMode = "R", "R", "A")) = 0 Then Continue For
                intDone += 1
                If strMode = "R" Then Continue For
                Dim drInstr As DataRow = objDA.FuncExecDataset(strUnqID, "SELECT BrID, InstrNo, IssueDate, DiscountAmt, PrdID, AcctID FROM BRS_tOWClrEntrydtl WHERE BrID = @p0 AND BatchID = @p1 AND InstrNo = @p2", arrKey).Tables(0).Rows(0)
                objClr.FnQueueAutoLdgr(strUnqID, drInstr("BrID"), objClr.FnVal(xmlDoc, "BRS_tOWClrEntryHdr", "Lodgementdate"), "OUTWARD", objClr.FnVal(xmlDoc, "TBLCONTROL", "CLRTYPE"), "DISCOUNTPOSTING", drInstr("InstrNo"), drInstr("IssueDate"), drInstr("DiscountAmt"), drInstr("PrdID"), drInstr("AcctID"))
            Next
            Return New String() {If(intDone > 0, "-1", "0"), ""}
        End Function
    End Class
End Namespace
