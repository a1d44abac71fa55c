Namespace IBT.DAL
    ''' <summary>
    ''' The IBT register (IBT_tRegister) and the ledger entries (INT_tInstLdgrHdr, INT_tInstLdgrDet)
    ''' that a branch posts in response to an IBT. Every member runs on the connection and open
    ''' transaction of strUnqID.
    ''' </summary>
    Public Class DAL_IBTRegister
        Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip

        ''' <summary>The IBT's register row: "-1" with its XML, "0" where the number is not registered.</summary>
        Public Function FnGetRecs(ByVal strUnqID As String, ByVal strIBTNo As String) As String()
            Return FnRowsRtn(objDA.FuncExecDataset(strUnqID, "SELECT IBTNo, OprtnName, OptionType, MainBrId, MainPrdId, MainAcctId, TxnAmt, ValueDt, Remarks FROM IBT_tRegister WHERE IBTNo = @p0", strIBTNo))
        End Function

        ''' <summary>
        ''' The operation, product and account (MainBOID, MainPrdID, MainAcctID) that the branch
        ''' responds to an IBT with under the BO name strBO (IBT_tAutoBO); "0" where none is set.
        ''' </summary>
        Public Function FnGetAutoBODetls_IBT(ByVal strUnqID As String, ByVal strBrID As String, ByVal strBO As String, ByVal strIBTNo As String) As String()
            Return FnRowsRtn(objDA.FuncExecDataset(strUnqID, "SELECT MainBOID, MainPrdID, MainAcctID FROM IBT_tAutoBO WHERE BrID = @p0 AND BOName = @p1", strBrID, strBO))
        End Function

        ''' <summary>
        ''' "-1" where the BO rows' TxnAmount add up to the IBT's amount, or where there are no BO
        ''' rows yet; "0" where they differ or the IBT is not registered.
        ''' </summary>
        Public Function FnChkTxnAmount(ByVal strUnqID As String, ByVal strIBTNo As String, ByVal strBOXml As String) As String()
            Dim dsBO As DataSet = objTDll.FnXMLToDS(strBOXml)
            If dsBO.Tables.Count = 0 OrElse dsBO.Tables(0).Rows.Count = 0 Then Return New String() {"-1", ""}
            Dim strAmt As String = objDA.FuncExecScalar(strUnqID, "SELECT TxnAmt FROM IBT_tRegister WHERE IBTNo = @p0", strIBTNo)
            If strAmt = "" Then Return New String() {"0", ""}
            Dim decTotal As Decimal
            For Each drBO As DataRow In dsBO.Tables(0).Rows
                decTotal += CDec(Val(FnCol(drBO, "TxnAmount")))
            Next
            Return New String() {If(decTotal = CDec(Val(strAmt)), "-1", "0"), ""}
        End Function

        ''' <summary>The type of an operation (OPENING, RECEIPTS, CLOSURE, PRECLOSURE, ...), or "".</summary>
        Public Function Fn_SAM_sSelOprtnType(ByVal strUnqID As String, ByVal strOprID As String) As String
            Return objDA.FuncExecScalar(strUnqID, "SELECT OprType FROM SAM_tOperation WHERE OprID = @p0", strOprID)
        End Function

        ''' <summary>
        ''' The account must be kept in the branch and product and not be closed: "-1" with its deposit
        ''' amount ("" where it has none), else "0" with the error rows (ERRORNO, CTRL, VALUE).
        ''' </summary>
        Public Function Fn_Dep_sValdAcctStat(ByVal strUnqID As String, ByVal strOprID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Dim dsAcct As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT DepAmt FROM SAM_tAccount WHERE BrID = @p0 AND PrdID = @p1 AND AcctID = @p2 AND COALESCE(AcctStatus, '') <> 'C'", strBrID, strPrdID, strAcctID)
            If dsAcct.Tables(0).Rows.Count = 0 Then Return New String() {"0", FnErrRow("V002", "AcctID", strAcctID)}
            Return New String() {"-1", dsAcct.Tables(0).Rows(0)("DepAmt")}
        End Function

        ''' <summary>The account's customer ID as XML (CusID), or "" where the account is not kept.</summary>
        Public Function FnGetCusID(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return New String() {"-1", FnRowsXml(objDA.FuncExecDataset(strUnqID, "SELECT CusID FROM SAM_tAccount WHERE BrID = @p0 AND PrdID = @p1 AND AcctID = @p2", strBrID, strPrdID, strAcctID))}
        End Function

        ''' <summary>The branch name and account name (BrName, AccountName) as XML, or "" where the account is not kept.</summary>
        Public Function FnGetDescFld(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
            Return New String() {"-1", FnRowsXml(objDA.FuncExecDataset(strUnqID, "SELECT COALESCE(b.BrName, '') AS BrName, a.AccountName FROM SAM_tAccount a LEFT JOIN SAM_tBrMst b ON b.BrID = a.BrID WHERE a.BrID = @p0 AND a.PrdID = @p1 AND a.AcctID = @p2", strBrID, strPrdID, strAcctID))}
        End Function

        ''' <summary>Whether the product needs a DDC number (IsDDCReq "Y"): "-1" with the row, "0" where the product is not kept.</summary>
        Public Function Fn_SAM_sSelIsDDCReq(ByVal strUnqID As String, ByVal strPrdID As String) As String()
            Return FnRowsRtn(objDA.FuncExecDataset(strUnqID, "SELECT COALESCE(IsDDCReq, 'N') AS IsDDCReq FROM SAM_tProduct WHERE PrdID = @p0", strPrdID))
        End Function

        ''' <summary>
        ''' The GL heads of an operation (one row per GLHeadName, main head first), always as XML
        ''' with its table: "-1", or "0" where the operation has none.
        ''' </summary>
        Public Function Func_SAM_sSelOprsOptions(ByVal strUnqID As String, ByVal strOprID As String) As String()
            Dim dsRtn As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT GLHeadName, MAX(MainHead) AS MainHead FROM SAM_tOprsOptions WHERE OprID = @p0 GROUP BY GLHeadName ORDER BY MAX(MainHead) DESC, MIN(SeqOrder)", strOprID)
            Return New String() {If(dsRtn.Tables(0).Rows.Count = 0, "0", "-1"), objTDll.FnDSToXML(dsRtn)}
        End Function

        ''' <summary>
        ''' Checks the BO rows before they are posted: each TxnAmount must be a number above 0. "-1",
        ''' or "0" with the error rows (ERRORNO, CTRL, VALUE).
        ''' </summary>
        Public Function Fn_SAM_sBusnsValdn(ByVal strUnqID As String, ByVal strBOXml As String, ByVal strMnuID As String, ByVal strOprBrID As String) As String()
            Dim dsBO As DataSet = objTDll.FnXMLToDS(strBOXml)
            Dim dtErr As DataTable = FnErrTable()
            If dsBO.Tables.Count > 0 Then
                For Each drBO As DataRow In dsBO.Tables(0).Rows
                    Dim strAmt As String = FnCol(drBO, "TxnAmount")
                    If Not IsNumeric(strAmt) OrElse Val(strAmt) <= 0 Then dtErr.Rows.Add("V002", "TxnAmount", strAmt)
                Next
            End If
            If dtErr.Rows.Count = 0 Then Return New String() {"-1", ""}
            Return New String() {"0", objTDll.FnDSToXML(dtErr.DataSet)}
        End Function

        ''' <summary>
        ''' Records the branch's response to the IBT: the ledger group just posted by strUsrID
        ''' (its operation, product, branch and business date) with strAppTag. Where the menu needs no
        ''' approval (strAppTag "Y") the response is approved at once; else it waits (RespStat "U") as an
        ''' unauthorised record with its BO rows. "0" where the IBT or the group is not found.
        ''' </summary>
        Public Function FnUpdateRegister(ByVal strUnqID As String, ByVal strIBTNo As String, ByVal strBOXml As String, ByVal intInsGrp As Integer, ByVal strAppTag As String, ByVal strUsrID As String) As String()
            Dim dsHdr As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT OprID, PrdID, AcctID, BrID, BusnsDt FROM INT_tInstLdgrHdr WHERE InsGrpID = @p0 AND Ldgr = 'INT' AND CrtdBy = @p1 ORDER BY PKID DESC LIMIT 1", intInsGrp, strUsrID)
            If dsHdr.Tables(0).Rows.Count = 0 Then Return New String() {"0", ""}
            Dim drHdr As DataRow = dsHdr.Tables(0).Rows(0)
            Dim strStat As String = If(strAppTag = "Y", "A", "U")
            Dim intRows As Integer = objDA.FuncExecNonQuery(strUnqID, "UPDATE IBT_tRegister SET RestTxnId = @p1, OppBOOprId = @p2, OppBOPrdId = @p3, OprBrId = @p4, BusnsDt = @p5, AppTag = @p6, RespStat = @p7, RespBy = @p8 WHERE IBTNo = @p0", strIBTNo, intInsGrp, drHdr("OprID"), drHdr("PrdID"), drHdr("BrID"), drHdr("BusnsDt"), strAppTag, strStat, strUsrID)
            If intRows = 0 Then Return New String() {"0", ""}
            objDA.FuncExecNonQuery(strUnqID, "DELETE FROM IBT_tRegisterUnAuth WHERE IBTNo = @p0", strIBTNo)
            If strStat = "U" Then
                objDA.FuncExecNonQuery(strUnqID, "INSERT INTO IBT_tRegisterUnAuth (IBTNo, OprBrId, OrgOprID, OrgTxnId, BusnsDt, MainPrdId, MainAcctId, BOXML, CrtdBy) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)", strIBTNo, drHdr("BrID"), drHdr("OprID"), intInsGrp, drHdr("BusnsDt"), drHdr("PrdID"), drHdr("AcctID"), strBOXml, strUsrID)
            End If
            Return New String() {"-1", ""}
        End Function

        ''' <summary>Approves the IBT's response that waits: "-1", or "0" where the IBT has none waiting.</summary>
        Public Function FnApproveRegister(ByVal strUnqID As String, ByVal strIBTNo As String, ByVal strUsrID As String) As String()
            Dim intRows As Integer = objDA.FuncExecNonQuery(strUnqID, "UPDATE IBT_tRegister SET RespStat = 'A', ApprvdBy = @p1 WHERE IBTNo = @p0 AND COALESCE(RestTxnId, '') <> '' AND COALESCE(RespStat, '') <> 'A'", strIBTNo, strUsrID)
            If intRows = 0 Then Return New String() {"0", ""}
            objDA.FuncExecNonQuery(strUnqID, "DELETE FROM IBT_tRegisterUnAuth WHERE IBTNo = @p0", strIBTNo)
            Return New String() {"-1", ""}
        End Function

        ''' <summary>
        ''' Records in IBT_tJLPostingDIV1 the amount of an approved response on products 1115 to 1129
        ''' for their DIV1 journal.
        ''' </summary>
        Public Function FnJLPosting_DIV1(ByVal strUnqID As String, ByVal strUsrID As String, ByVal strBusnDt As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strTxnAmt As String, ByVal strAcctID As String, ByVal strXml As String) As String()
            objDA.FuncExecNonQuery(strUnqID, "INSERT INTO IBT_tJLPostingDIV1 (BrID, BusnDt, PrdID, AcctID, TxnAmt, CrtdBy) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)", strBrID, strBusnDt, strPrdID, strAcctID, Val(strTxnAmt), strUsrID)
            Return New String() {"-1", ""}
        End Function

        ''' <summary>
        ''' Keeps a copy of the ledger entry of a group (its headers and detail rows) in the history:
        ''' "-1", or "0" where the branch holds no such group on the date. The arguments come in the
        ''' callers' order: branch, group, date, then the unique ID.
        ''' </summary>
        Public Function Func_DEP_sINSInstLdgr_H(ByVal strBrID As String, ByVal intInsGrp As Integer, ByVal strBusnDt As String, ByVal strUnqID As String) As String()
            Dim dsHdr As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT PKID FROM INT_tInstLdgrHdr WHERE BrID = @p0 AND InsGrpID = @p1 AND BusnsDt = @p2 AND Ldgr = 'INT'", strBrID, intInsGrp, strBusnDt)
            If dsHdr.Tables(0).Rows.Count = 0 Then Return New String() {"0", ""}
            Dim strHdrCols As String = FnHstCols(strUnqID, "INT_tInstLdgrHdr_H")
            Dim strDetCols As String = FnHstCols(strUnqID, "INT_tInstLdgrDet_H")
            For Each drHdr As DataRow In dsHdr.Tables(0).Rows
                Dim strHPKID As String = objDA.FuncExecScalar(strUnqID, "INSERT INTO INT_tInstLdgrHdr_H (" & strHdrCols & ") SELECT " & strHdrCols & " FROM INT_tInstLdgrHdr WHERE PKID = @p0; SELECT LAST_INSERT_ID()", drHdr("PKID"))
                objDA.FuncExecNonQuery(strUnqID, "INSERT INTO INT_tInstLdgrDet_H (HdrHPKID, " & strDetCols & ") SELECT @p1, " & strDetCols & " FROM INT_tInstLdgrDet WHERE HdrPKID = @p0", drHdr("PKID"), strHPKID)
            Next
            Return New String() {"-1", ""}
        End Function

        ''' <summary>Rejects the ledger entry of a group (Reject and SendToEdit "Y"): "-1", or "0" where there is none.</summary>
        Public Function Func_DEP_sInstLdgr_RJT(ByVal strUnqID As String, ByVal strBrID As String, ByVal intInsGrp As Integer, ByVal strBusnDt As String, ByVal AllowOverride As Boolean) As String()
            Dim intRows As Integer = objDA.FuncExecNonQuery(strUnqID, "UPDATE INT_tInstLdgrHdr SET Reject = 'Y', SendToEdit = 'Y' WHERE BrID = @p0 AND InsGrpID = @p1 AND BusnsDt = @p2 AND Ldgr = 'INT'", strBrID, intInsGrp, strBusnDt)
            Return New String() {If(intRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>
        ''' Rejects the response to an IBT: its ledger entry as Func_DEP_sInstLdgr_RJT does, and the
        ''' register's response (RespStat "R"), which goes back to its maker.
        ''' </summary>
        Public Function Func_DEP_sInstLdgr_IBT(ByVal strUnqID As String, ByVal strBrID As String, ByVal intInsGrp As Integer, ByVal strBusnDt As String, ByVal AllowOverride As Boolean) As String()
            Dim StrRtn() As String = Func_DEP_sInstLdgr_RJT(strUnqID, strBrID, intInsGrp, strBusnDt, AllowOverride)
            If StrRtn(0) = "-1" Then
                objDA.FuncExecNonQuery(strUnqID, "UPDATE IBT_tRegister SET RespStat = 'R' WHERE OprBrId = @p0 AND RestTxnId = @p1 AND BusnsDt = @p2", strBrID, intInsGrp, strBusnDt)
            End If
            Return StrRtn
        End Function

        ''' <summary>
        ''' The ledger lines of a group for the edit grid. strStatus "Y" reads the latest copy in the
        ''' history of each header that the entry holds now (a change stores the entry under new
        ''' headers), else the live entry; strBrID limits the branch where it is given. The answer
        ''' holds two tables: the lines (one per detail row, its amount under the main GL head of its
        ''' option) and the slots (InsGrpSlNo). Where there are no lines, "V" answers "" and the others
        ''' a table with the column Msg; "N" also answers "" where the entry is approved already.
        ''' </summary>
        Public Function Func_DEP_sInstLdgr_SEL(ByVal strUnqID As String, ByVal strIBTNo As String, ByVal strBrID As String, ByVal strOprID As String, ByVal strBusnDt As String, ByVal intInsGrp As Integer, ByVal strStatus As String, ByVal strJVNo As String, ByVal strIDHFetch As String, ByVal strPrdID As String) As String()
            Dim strFrom As String = "INT_tInstLdgrDet d JOIN INT_tInstLdgrHdr h ON h.PKID = d.HdrPKID"
            If strStatus = "Y" Then strFrom = "INT_tInstLdgrDet_H d JOIN INT_tInstLdgrHdr_H h ON h.HPKID = d.HdrHPKID AND h.HPKID IN (SELECT MAX(HPKID) FROM INT_tInstLdgrHdr_H WHERE PKID IN (SELECT PKID FROM INT_tInstLdgrHdr) GROUP BY PKID)"
            Dim dsRtn As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT d.HeadName AS SetlmntName, d.BrID, d.PrdID, d.AcctID, d.TxnBranch AS TxnBrID, d.TxnProduct AS TxnPrdID, d.TxnACNo AS TxnAcctNo, d.TxnJVNo, d.TxnChqNo AS InstrNo, d.TxnDraweeBnk AS DrawnBnk, d.TxnDraweeBrn AS DrawnBr, d.TxnInFavour AS InFavourof, d.GLType AS GLHeadIdCD, d.GLHead, d.TxnChqDt AS InstrDt, d.ValueDt, d.AvailDt, d.Narration, d.`Option` AS SetGLHeadID, d.PKID AS PK_ID, d.IDHID, d.AutoCr, d.GLHeadGrp, d.VchType, COALESCE(NULLIF(d.InsGrpSlNo, ''), d.PKID) AS InsGrpSlNo, d.AOprtnID, d.IsIDH, d.GrdRecStatus, d.TokenNo, COALESCE(d.OprID, h.OprID) AS OprID, d.DDCID, d.TxnID, d.FASTxnID, COALESCE(d.CyID, h.CyID) AS CyID, d.TmpVch, d.TxnAmount AS TxnAmt, " &
                "COALESCE((SELECT o.GLHeadName FROM SAM_tOprsOptions o WHERE o.OprID = h.OprID AND o.SetlmntOptnID = d.`Option` ORDER BY o.MainHead DESC, o.SeqOrder LIMIT 1), (SELECT o.GLHeadName FROM SAM_tOprsOptions o WHERE o.OprID = h.OprID ORDER BY o.MainHead DESC, o.SeqOrder LIMIT 1), '') AS GLHeadName, COALESCE(h.Approve, 'N') AS Approve, COALESCE(h.Reject, 'N') AS Reject " &
                "FROM " & strFrom & " WHERE h.Ldgr = 'INT' AND h.InsGrpID = @p0 AND h.BusnsDt = @p1 AND (COALESCE(@p2, '') = '' OR h.BrID = @p2) ORDER BY CAST(COALESCE(NULLIF(d.InsGrpSlNo, ''), d.PKID) AS SIGNED), d.PKID", intInsGrp, strBusnDt, strBrID)
            If dsRtn.Tables(0).Rows.Count = 0 Then
                If strStatus = "V" Then Return New String() {"-1", ""}
                Return New String() {"-1", objTDll.FnDSToXML(objDA.FuncExecDataset(strUnqID, "SELECT 'V017' AS Msg"))}
            End If
            If strStatus = "N" AndAlso dsRtn.Tables(0).Rows(0)("Approve") = "Y" Then Return New String() {"-1", ""}
            dsRtn.Tables.Add(dsRtn.Tables(0).DefaultView.ToTable("Table1", True, "InsGrpSlNo"))
            Return New String() {"-1", objTDll.FnDSToXML(dsRtn)}
        End Function

        ''' <summary>The number of ledger headers of a group in a branch on a date: "-1" and the count.</summary>
        Public Function Func_DEP_sSelHdrCntForInsGrpID(ByVal strUnqID As String, ByVal strBrID As String, ByVal intInsGrp As Integer, ByVal strBusnDt As String, ByVal strPrdID As String, ByVal strIBTNo As String) As String()
            Return New String() {"-1", objDA.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM INT_tInstLdgrHdr WHERE BrID = @p0 AND InsGrpID = @p1 AND BusnsDt = @p2 AND Ldgr = 'INT'", strBrID, intInsGrp, strBusnDt)}
        End Function

        ''' <summary>The IBT's response as the register keeps it: "-1" with its XML, "0" where the IBT is not registered.</summary>
        Public Function Func_DEP_sSelRec(ByVal strUnqID As String, ByVal strIBTNo As String) As String()
            Return FnRowsRtn(objDA.FuncExecDataset(strUnqID, "SELECT IBTNo, RestTxnId, OppBOOprId, OppBOPrdId, OprBrId, BusnsDt FROM IBT_tRegister WHERE IBTNo = @p0", strIBTNo))
        End Function

        ''' <summary>The branch, product and account (BrId, PrdID, AcctID) of the group's ledger header: "-1" with its XML, else "0".</summary>
        Public Function FnGetKeyRecs(ByVal strUnqID As String, ByVal strOprID As String, ByVal strBrID As String, ByVal intInsGrp As Integer, ByVal strBusnDt As String, ByVal strPrdID As String, ByVal strIBTNo As String, ByVal strOprtn As String) As String()
            Return FnRowsRtn(objDA.FuncExecDataset(strUnqID, "SELECT BrID AS BrId, PrdID, AcctID FROM INT_tInstLdgrHdr WHERE BrID = @p0 AND InsGrpID = @p1 AND BusnsDt = @p2 AND Ldgr = 'INT' ORDER BY PKID LIMIT 1", strBrID, intInsGrp, strBusnDt))
        End Function

        ''' <summary>The response waiting for approval with the ID strPKID: "-1" with its XML, "0" where there is none.</summary>
        Public Function Func_DEP_sSelUNAuthorisedRec(ByVal strUnqID As String, ByVal strPKID As String) As String()
            Return FnRowsRtn(objDA.FuncExecDataset(strUnqID, "SELECT IBTNo, OprBrId, OrgOprID, OrgTxnId, BusnsDt, MainPrdId, MainAcctId FROM IBT_tRegisterUnAuth WHERE PKID = @p0", strPKID))
        End Function

        ''' <summary>The BO rows the waiting response strPKID was posted with: "-1" and the XML, "0" where there is none.</summary>
        Public Function Func_DEP_sSelBOXML(ByVal strUnqID As String, ByVal strPKID As String) As String()
            Dim dsRtn As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT BOXML FROM IBT_tRegisterUnAuth WHERE PKID = @p0", strPKID)
            If dsRtn.Tables(0).Rows.Count = 0 Then Return New String() {"0", ""}
            Return New String() {"-1", dsRtn.Tables(0).Rows(0)("BOXML")}
        End Function

        Private Function FnRowsRtn(ByVal ds As DataSet) As String()
            If ds.Tables(0).Rows.Count = 0 Then Return New String() {"0", ""}
            Return New String() {"-1", objTDll.FnDSToXML(ds)}
        End Function

        Private Function FnRowsXml(ByVal ds As DataSet) As String
            If ds.Tables(0).Rows.Count = 0 Then Return ""
            Return objTDll.FnDSToXML(ds)
        End Function

        ''' <summary>The error rows that the screen turns into messages, with one row.</summary>
        Private Function FnErrRow(ByVal strErrNo As String, ByVal strCtrl As String, ByVal strValue As String) As String
            Dim dtErr As DataTable = FnErrTable()
            dtErr.Rows.Add(strErrNo, strCtrl, strValue)
            Return objTDll.FnDSToXML(dtErr.DataSet)
        End Function

        Private Function FnErrTable() As DataTable
            Dim dsErr As New DataSet
            Dim dtErr As DataTable = dsErr.Tables.Add("ERROR")
            dtErr.Columns.Add("ERRORNO")
            dtErr.Columns.Add("CTRL")
            dtErr.Columns.Add("VALUE")
            Return dtErr
        End Function

        ''' <summary>The columns a history table copies from its live table (all but its own keys).</summary>
        Private Function FnHstCols(ByVal strUnqID As String, ByVal strTable As String) As String
            Dim lstCols As New List(Of String)
            For Each drCol As DataRow In objDA.FuncExecDataset(strUnqID, "SHOW COLUMNS FROM " & strTable).Tables(0).Rows
                If drCol("Field") <> "HPKID" AndAlso drCol("Field") <> "HdrHPKID" Then lstCols.Add("`" & drCol("Field") & "`")
            Next
            Return String.Join(", ", lstCols)
        End Function

        Private Function FnCol(ByVal drRow As DataRow, ByVal strCol As String) As String
            If Not drRow.Table.Columns.Contains(strCol) OrElse IsDBNull(drRow(strCol)) Then Return ""
            Return drRow(strCol)
        End Function
    End Class
End Namespace
