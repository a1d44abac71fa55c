Namespace DAL_BRS
    ''' <summary>
    ''' Blocking or unblocking the striking of outward clearing instruments: BRS_tOWClrEntrydtl.BlckType
    ''' is "B" for a blocked instrument and "U" for one that is not.
    ''' </summary>
    Public Class DAL_StrikeBlockingOrUnblocking
        Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Private objClr As New DAL_ClrCommon
        Public Property ScrXmlSchema As String

        ''' <summary>
        ''' The instruments lodged at the branch on the date under the clearing type, drawn on the
        ''' bank, whose block type is strBlockType: "-1" with their rows as XML, or "0" where there
        ''' are none.
        ''' </summary>
        Public Function FnBRS_sSelInstDetails(ByVal strUnqID As String, ByVal strBrID As String, ByVal strLodgementDt As String, ByVal strClrType As String, ByVal strBlockType As String, ByVal strBnkID As String) As String()
            Dim dsRtn As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT d.BrID, d.BatchID, d.InstrNo, d.InstrType, d.TxnAmount, d.Drawername, d.IssueDate, d.BlckType FROM BRS_tOWClrEntryHdr h JOIN BRS_tOWClrEntrydtl d ON d.BrID = h.BrID AND d.BatchID = h.BatchID " &
                "WHERE h.BrID = @p0 AND h.Lodgementdate = @p1 AND h.Type = @p2 AND d.BlckType = @p3 AND d.DrawBankCode = @p4 ORDER BY d.BatchID, d.InstrNo", strBrID, strLodgementDt, strClrType, strBlockType, strBnkID)
            If dsRtn.Tables(0).Rows.Count = 0 Then Return New String() {"0", ""}
            Return New String() {"-1", objTDll.FnDSToXML(dsRtn)}
        End Function

        ''' <summary>
        ''' Writes the block type of each instrument of the grid (the rows of DataGrid1, with
        ''' BrID, BatchID, InstrNo and BlckType). "0", writing nothing, where an instrument's issue
        ''' date is more than six months before the lodgement date (BRS_tOWClrEntryHdr.Lodgementdate).
        ''' </summary>
        Public Function FnBRS_sUpdateInstDetails(ByVal strUnqID As String, ByVal strXml As String) As String()
            Dim xmlDoc As XmlDocument = objClr.FnScreenDoc(strXml)
            Dim strLodgementDt As String = objClr.FnVal(xmlDoc, "BRS_tOWClrEntryHdr", "Lodgementdate")
            Dim dtGrid As DataTable = objClr.FnGrid(xmlDoc, "DataGrid1")
            For Each drRow As DataRow In dtGrid.Rows
                If objDA.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM BRS_tOWClrEntrydtl WHERE BrID = @p0 AND BatchID = @p1 AND InstrNo = @p2 AND IssueDate < DATE_SUB(@p3, INTERVAL 6 MONTH)", objClr.FnCol(drRow, "BrID"), objClr.FnCol(drRow, "BatchID"), objClr.FnCol(drRow, "InstrNo"), strLodgementDt) <> "0" Then
                    Return New String() {"0", ""}
                End If
            Next
            For Each drRow As DataRow In dtGrid.Rows
                objDA.FuncExecNonQuery(strUnqID, "UPDATE BRS_tOWClrEntrydtl SET BlckType = @p3 WHERE BrID = @p0 AND BatchID = @p1 AND InstrNo = @p2", objClr.FnCol(drRow, "BrID"), objClr.FnCol(drRow, "BatchID"), objClr.FnCol(drRow, "InstrNo"), objClr.FnCol(drRow, "BlckType"))
            Next
            Return New String() {"-1", ""}
        End Function

        ''' <summary>Removes the screen's entries waiting for approval under the key; "-1".</summary>
        Public Function FndeleteAst(ByVal strUnqID As String, ByVal strScrID As String, ByVal strKey As String, ByVal strDelFlg As String, ByVal AllowOverride As Boolean) As String()
            Return objuna.FnDelUnAuthRecs(strUnqID, strScrID, strKey, "")
        End Function
    End Class
End Namespace
