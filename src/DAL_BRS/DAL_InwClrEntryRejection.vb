Namespace DAL_BRS
    ''' <summary>
    ''' Rejection of approved inward clearing instruments (BRS_tIWClrEntry, found by branch, business
    ''' or lodgement date and cheque number): the rejection type (TBLCONTROL.Type, e.g. Forcepassed),
    ''' reason (TBLCONTROL.ReturnReason) and charge (TBLCONTROL.returncharge) are kept with RetStat
    ''' "U" while they wait for approval and "A" once approved; an approved rejection is queued for
    ''' the automatic ledger posting (INWARD, GeneralClearing as the screen posts it, the rejection type).
    ''' </summary>
    Public Class DAL_InwClrEntryRejection
        Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objClr As New DAL_ClrCommon
        Public Property ScrXmlSchema As String

        Private Const strWhere As String = " WHERE e.BrID = @p0 AND (e.BusnsDt = @p1 OR e.LodgementDate = @p1) AND e.InstrNo = @p2 AND COALESCE(e.Status, 'A') = 'A' AND COALESCE(e.RetType, '') IN ('', @p3) AND COALESCE(e.RetStat, '') <> 'A'"

        ''' <summary>
        ''' The approved inward instrument of the branch, date and cheque number whose rejection is
        ''' not approved yet and that no other rejection type holds, with its file batch and serial number, presenting bank and branch,
        ''' amount, product, account and holder: "-1" with it as XML, or "0" where there is none.
        ''' </summary>
        Public Function FnBRS_sChqretdet(ByVal strUnqID As String, ByVal strType As String, ByVal strBrID As String, ByVal strDate As String, ByVal strChqNo As String) As String()
            Dim dsRtn As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT e.FileBatchNo AS filebatchno, e.FileSNo AS filesno, COALESCE(b.BnkName, '') AS bnkname, e.TxnAmount AS txnamount, COALESCE(o.OBBrName, '') AS brname, COALESCE(p.PrdName, '') AS PrdName, " &
                "CONCAT_WS('/', e.AcctBrID, e.AcctPrID, e.AcctID) AS details, COALESCE(a.AccountName, '') AS ApplntLName, e.InstrNo FROM BRS_tIWClrEntry e LEFT JOIN BRS_tOBanks b ON b.BnkID = e.DrawBankCode " &
                "LEFT JOIN BRS_tOBBranches o ON o.OBnkID = e.DrawBankCode AND o.OBBrID = e.DrawBankBranchCode LEFT JOIN SAM_tProduct p ON p.PrdID = e.AcctPrID " &
                "LEFT JOIN SAM_tAccount a ON a.BrID = e.AcctBrID AND a.PrdID = e.AcctPrID AND a.AcctID = e.AcctID" & strWhere, strBrID, strDate, strChqNo, strType)
            If dsRtn.Tables(0).Rows.Count = 0 Then Return New String() {"0", ""}
            Return New String() {"-1", objTDll.FnDSToXML(dsRtn)}
        End Function

        ''' <summary>
        ''' Writes the screen's rejection onto its instrument: strMode "A" approves it (by strUsrID)
        ''' and queues it for the automatic ledger posting under TBLCONTROL.Date; any other mode
        ''' keeps it waiting. "-1", or "0" where the instrument is not found (or its rejection is
        ''' already approved).
        ''' </summary>
        Public Function FnBRS_sUpdChqRetReason(ByVal strUnqID As String, ByVal strXml As String, ByVal strDtTime As String, ByVal strUsrID As String, ByVal strMode As String) As String()
            Dim xmlDoc As XmlDocument = objClr.FnScreenDoc(strXml)
            Dim arrKey() As Object = {objClr.FnVal(xmlDoc, "BRS_tIWClrEntry", "BRID"), objClr.FnVal(xmlDoc, "TBLCONTROL", "Date"), objClr.FnVal(xmlDoc, "TBLCONTROL", "CheqNo"), objClr.FnVal(xmlDoc, "TBLCONTROL", "Type")}
            Dim dsEnt As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT e.BrID, e.InstrNo, e.InstrDate, e.TxnAmount, e.AcctPrID, e.AcctID FROM BRS_tIWClrEntry e" & strWhere, arrKey)
            If dsEnt.Tables(0).Rows.Count = 0 Then Return New String() {"0", ""}
            Dim strSet As String = "RetType = @p3, ReturnReason = @p4, ReturnCharge = @p5, " & If(strMode = "A", "RetStat = 'A', RetApprvdBy = @p6, RetApprvdDt = @p7", "RetStat = 'U', RetBy = @p6, RetDt = @p7")
            objDA.FuncExecNonQuery(strUnqID, "UPDATE BRS_tIWClrEntry e SET " & strSet & strWhere, arrKey(0), arrKey(1), arrKey(2), arrKey(3), objClr.FnVal(xmlDoc, "TBLCONTROL", "ReturnReason"), objClr.FnNull(objClr.FnVal(xmlDoc, "TBLCONTROL", "returncharge")), strUsrID, strDtTime)
            If strMode = "A" Then
                For Each drEnt As DataRow In dsEnt.Tables(0).Rows
                    objClr.FnQueueAutoLdgr(strUnqID, drEnt("BrID"), arrKey(1), "INWARD", "GeneralClearing", arrKey(3), drEnt("InstrNo"), drEnt("InstrDate"), drEnt("TxnAmount"), drEnt("AcctPrID"), drEnt("AcctID"))
                Next
            End If
            Return New String() {"-1", ""}
        End Function
    End Class
End Namespace
