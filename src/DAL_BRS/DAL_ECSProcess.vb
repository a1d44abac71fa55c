Namespace DAL_BRS
    ''' <summary>
    ''' ECS file generation. The accounts collected by ECS (BRS_tECSAcct, each under a sponsor bank)
    ''' and their instruments (BRS_tBillsReceivDet) make an ECS process of a branch under an ECS ID
    ''' (BRS_tECSProcess, its accounts in BRS_tECSProcessDet, earlier headers in BRS_tECSProcess_H);
    ''' the file's records are the process's accounts.
    ''' </summary>
    Public Class DAL_ECSProcess
        Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Public Property ScrXmlSchema As String

        ''' <summary>
        ''' The sponsor bank's accounts of the branch with instruments dated from strFromChqDt to
        ''' strToChqDt: "-1" with each account's number of instruments (NoOfChq) and their total
        ''' (Amount), or "0" where there are none.
        ''' </summary>
        Public Function FnFtchECSAcct(ByVal strUnqID As String, ByVal strBrID As String, ByVal strSpncrBnkNme As String, ByVal strFromChqDt As String, ByVal strToChqDt As String) As String()
            Try
                Return FnRows(objDA.FuncExecDataset(strUnqID, "SELECT a.PrdID AS BRSPrdId, a.AcctID AS BRSAcctID, COUNT(*) AS NoOfChq, SUM(b.InstrAmt) AS Amount FROM BRS_tECSAcct a JOIN BRS_tBillsReceivDet b ON b.BrID = a.BrID AND b.BRSPrdId = a.PrdID AND b.BRSAcctID = a.AcctID " &
                    "WHERE a.BrID = @p0 AND a.SpncrBnkNme = @p1 AND b.InstrDt BETWEEN @p2 AND @p3 GROUP BY a.PrdID, a.AcctID ORDER BY a.PrdID, a.AcctID", strBrID, strSpncrBnkNme, strFromChqDt, strToChqDt), "0")
            Catch
                Throw
            End Try
        End Function

        ''' <summary>The stored process: "-1" with its header (Table) and its accounts (Table1), or "0" where it is not stored.</summary>
        Public Function FnFtchECSPrcs(ByVal strUnqID As String, ByVal strBrID As String, ByVal strECSID As String) As String()
            Try
                Return FnRows(objDA.FuncExecDataset(strUnqID, "SELECT BrID, ECSID, SpncrBnkNme, EcsFrmDt, EcsToDt, ProcessDt FROM BRS_tECSProcess WHERE BrID = @p0 AND ECSID = @p1; " & strDetSel & " ORDER BY PKID", strBrID, strECSID), "0")
            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' The instruments of the account in the branch dated up to strToChqDt: "-1" with them
        ''' (Table) and their total (Table1, column Amount), or "0" where there are none.
        ''' </summary>
        Public Function FnBRS_sSelBillsView(ByVal strUnqID As String, ByVal strBrID As String, ByVal strToChqDt As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Try
                Const strWhere As String = " FROM BRS_tBillsReceivDet WHERE BrID = @p0 AND InstrDt <= @p1 AND BRSPrdId = @p2 AND BRSAcctID = @p3"
                Return FnRows(objDA.FuncExecDataset(strUnqID, "SELECT BRDID, InstrNo, InstrDt, InstrAmt, DrawnBnk, DrawnBr" & strWhere & " ORDER BY InstrDt, BRDID; SELECT SUM(InstrAmt) AS Amount" & strWhere, strBrID, strToChqDt, strPrdID, strAcctID), "0")
            Catch
                Throw
            End Try
        End Function

        ''' <summary>The earlier header strPKID: "-1" with it, or "1" where there is none.</summary>
        Public Function FnGetHist(ByVal strUnqID As String, ByVal strPKID As String) As String()
            Try
                Return FnRows(objDA.FuncExecDataset(strUnqID, "SELECT BrID, ECSID, SpncrBnkNme, EcsFrmDt, EcsToDt, ProcessDt, LstModBy FROM BRS_tECSProcess_H WHERE PKID = @p0", strPKID), "1")
            Catch
                Throw
            End Try
        End Function

        ''' <summary>The account's rows in the branch's processes: "-1" with them, or "1" where there are none.</summary>
        Public Function Fngetdata(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Try
                Return FnRows(objDA.FuncExecDataset(strUnqID, "SELECT BrID, ECSID, BRSPrdId, BRSAcctID, NoOfChq, Amount FROM BRS_tECSProcessDet WHERE BrID = @p0 AND BRSPrdId = @p1 AND BRSAcctID = @p2 ORDER BY PKID", strBrID, strPrdID, strAcctID), "1")
            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Writes the process strECSID of the branch from the screen XML strXml (TBLCONTROL:
        ''' SpncrBnkNme or SpcrBnkNme, FromChqDt, ToChqDt, ProcessDt, and the accounts as ITEMDET rows
        ''' in DataGrid1), keeping a stored header in the history first and replacing its accounts.
        ''' Answers "-1".
        ''' </summary>
        Public Function FnUpdECSProcess(ByVal strUnqID As String, ByVal strBrID As String, ByVal strStatus As String, ByVal strPrcsDtTime As String, ByVal strECSStatus As String, ByVal strDraft As String, ByVal strECSID As String, ByVal strXml As String, ByVal strUsrID As String) As String()
            Try
                Dim drCtl As DataRow = objTDll.FnXMLToDS(strXml).Tables("TBLCONTROL").Rows(0)
                Dim strBank As String = FnCol(drCtl, "SpncrBnkNme")
                If strBank = "" Then strBank = FnCol(drCtl, "SpcrBnkNme")
                objDA.FuncExecNonQuery(strUnqID, "INSERT INTO BRS_tECSProcess_H (BrID, ECSID, SpncrBnkNme, EcsFrmDt, EcsToDt, ProcessDt, Status, PrcsDtTime, ECSStatus, Draft, LstModBy) SELECT BrID, ECSID, SpncrBnkNme, EcsFrmDt, EcsToDt, ProcessDt, Status, PrcsDtTime, ECSStatus, Draft, LstModBy FROM BRS_tECSProcess WHERE BrID = @p0 AND ECSID = @p1", strBrID, strECSID)
                objDA.FuncExecNonQuery(strUnqID, "REPLACE INTO BRS_tECSProcess (BrID, ECSID, SpncrBnkNme, EcsFrmDt, EcsToDt, ProcessDt, Status, PrcsDtTime, ECSStatus, Draft, LstModBy) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10)",
                    strBrID, strECSID, strBank, FnCol(drCtl, "FromChqDt"), FnCol(drCtl, "ToChqDt"), FnCol(drCtl, "ProcessDt"), strStatus, strPrcsDtTime, strECSStatus, strDraft, strUsrID)
                objDA.FuncExecNonQuery(strUnqID, "DELETE FROM BRS_tECSProcessDet WHERE BrID = @p0 AND ECSID = @p1", strBrID, strECSID)
                Dim dsGrid As DataSet = objTDll.FnXMLToDS(FnCol(drCtl, "DataGrid1"))
                If dsGrid.Tables.Count > 0 Then
                    For Each drItem As DataRow In dsGrid.Tables(0).Rows
                        objDA.FuncExecNonQuery(strUnqID, "INSERT INTO BRS_tECSProcessDet (BrID, ECSID, BRSPrdId, BRSAcctID, NoOfChq, Amount) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)", strBrID, strECSID, FnCol(drItem, "BRSPrdId"), FnCol(drItem, "BRSAcctID"), FnCol(drItem, "NoOfChq"), FnCol(drItem, "Amount"))
                    Next
                End If
                Return New String() {"-1", ""}
            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' The ECS file's records of the process: one per account, with the process's ECS ID,
        ''' branch, sponsor bank and process date: "-1" with them, or "0" where the process has none.
        ''' </summary>
        Public Function FnECSFileGeneration(ByVal strUnqID As String, ByVal strBrID As String, ByVal strECSID As String) As String()
            Try
                Return FnRows(objDA.FuncExecDataset(strUnqID, "SELECT p.ECSID, p.BrID, p.SpncrBnkNme, p.ProcessDt, d.BRSPrdId, d.BRSAcctID, d.NoOfChq, d.Amount FROM BRS_tECSProcess p JOIN BRS_tECSProcessDet d ON d.BrID = p.BrID AND d.ECSID = p.ECSID WHERE p.BrID = @p0 AND p.ECSID = @p1 ORDER BY d.PKID", strBrID, strECSID), "0")
            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Deletes the process strScrMVal ("BrID|ECSID") with its accounts and the screen's entries
        ''' waiting for approval under that key: "-1", or "0" where the process is not stored.
        ''' </summary>
        Public Function FndeleteAst(ByVal strUnqID As String, ByVal strScrID As String, ByVal strScrMVal As String, ByVal strDelFlg As String, ByVal AllowOverride As Boolean) As String()
            Try
                Dim arrKey() As String = Split(strScrMVal, "|")
                objuna.FnDelUnAuthRecs(strUnqID, strScrID, strScrMVal, "")
                objDA.FuncExecNonQuery(strUnqID, "DELETE FROM BRS_tECSProcessDet WHERE BrID = @p0 AND ECSID = @p1", arrKey(0), arrKey(1))
                Dim intRows As Integer = objDA.FuncExecNonQuery(strUnqID, "DELETE FROM BRS_tECSProcess WHERE BrID = @p0 AND ECSID = @p1", arrKey(0), arrKey(1))
                Return New String() {If(intRows > 0, "-1", "0"), ""}
            Catch
                Throw
            End Try
        End Function

        Private Const strDetSel As String = "SELECT BRSPrdId, BRSAcctID, NoOfChq, Amount FROM BRS_tECSProcessDet WHERE BrID = @p0 AND ECSID = @p1"

        ''' <summary>A cell as text, "" where the column is missing or empty.</summary>
        Private Function FnCol(ByVal dr As DataRow, ByVal strCol As String) As String
            If Not dr.Table.Columns.Contains(strCol) OrElse IsDBNull(dr(strCol)) Then Return ""
            Return CStr(dr(strCol))
        End Function

        ''' <summary>"-1" with the rows as XML, or strNone where the first table has none.</summary>
        Private Function FnRows(ByVal ds As DataSet, ByVal strNone As String) As String()
            If ds.Tables(0).Rows.Count = 0 Then Return New String() {strNone, ""}
            Return New String() {"-1", objTDll.FnDSToXML(ds)}
        End Function
    End Class
End Namespace
