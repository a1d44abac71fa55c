Namespace DAL_BRS
    ''' <summary>
    ''' Data access of the posting of realised instruments to the ledger (the BRS posting screens
    ''' and the bills screens that post): the instruments and their linked accounts, the GL heads
    ''' and overdue split of an account, the framing of commission and other-bank charge entries,
    ''' and the instrument's posted status.
    ''' </summary>
    Public Class DAL_BRSPosting
        Protected objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Protected objStrManip As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Protected objBnkSys As New DAL_WELNONO.clsWELNONO

        ''' <summary>
        ''' The selected instruments. strMultiselect is XML whose rows carry the BRDID of each chosen
        ''' bill (BRS_tBillsReceivDet, keyed by BrID and BRDID, as the bills receivable entry writes
        ''' it); a row that carries no BrID takes strBrID, the branch the posting screen works in.
        ''' Answers "1" with three tables: the bills that are not yet posted (their BRDID as
        ''' BRDID_BRS_tBillsReceivDet), Table1 their linked accounts (BRS_tInstrAcctLink, with the
        ''' bill's BRDID as BRDID, the operation's OprType and the product's PrdType), Table2 the
        ''' BRDIDs that have linked accounts; "0" where none of the chosen bills waits for posting.
        ''' </summary>
        Public Function FnBRS_sBillsRecevdpost_Sel(ByVal strUnqID As String, ByVal strMultiselect As String, ByVal strBrID As String) As String()
            Try
                Dim dsSel As DataSet = objStrManip.FnXMLToDS(strMultiselect)
                Dim lstKeys As New List(Of String)
                If dsSel.Tables.Count > 0 AndAlso dsSel.Tables(0).Columns.Contains("BRDID") Then
                    For Each drSel As DataRow In dsSel.Tables(0).Rows
                        Dim strRowBrID As String = If(dsSel.Tables(0).Columns.Contains("BrID"), Convert.ToString(drSel("BrID")), "")
                        lstKeys.Add(If(strRowBrID = "", strBrID, strRowBrID))
                        lstKeys.Add(CStr(drSel("BRDID")))
                    Next
                End If
                If lstKeys.Count = 0 Then Return New String() {"0", ""}
                Dim strKeys As String = String.Join(",", Enumerable.Range(0, lstKeys.Count \ 2).Select(Function(IT) "(@p" & 2 * IT & ", @p" & 2 * IT + 1 & ")"))
                Dim strPend As String = "SELECT BrID, BRDID FROM BRS_tBillsReceivDet WHERE (BrID, BRDID) IN (" & strKeys & ") AND COALESCE(PostStat, 'N') <> 'Y'"
                Dim dsRtn As DataSet = objDA.FuncExecDataset(strUnqID,
                    "SELECT d.BRDID AS BRDID_BRS_tBillsReceivDet, d.BrID, d.BRSPrdId, d.BRSAcctID, d.InstrNo, d.InstrDt, d.InstrAmt, d.DrawnBnk, d.DrawnBr, d.JVNo, d.InstrStat, d.InstrStatDt, COALESCE(d.CommAmt, 0) AS CommAmt, COALESCE(d.OthBnkChrg, 0) AS OthBnkChrg, COALESCE(d.WaiveOthBnkChrg, 'N') AS WaiveOthBnkChrg FROM BRS_tBillsReceivDet d WHERE (d.BrID, d.BRDID) IN (" & strPend & ") ORDER BY d.BrID, d.BRDID;" &
                    "SELECT l.BRDID_BRS_tInstrAcctLink AS BRDID, l.BRID_BRS_tInstrAcctLink, l.PrdID, l.AcctID, l.OprtnID AS OprtnId, o.OprType, p.PrdType, l.AcctRealzAmt FROM BRS_tInstrAcctLink l LEFT JOIN SAM_tOperation o ON o.OprID = l.OprtnID LEFT JOIN SAM_tProduct p ON p.PrdID = l.PrdID WHERE (l.BRID_BRS_tInstrAcctLink, l.BRDID_BRS_tInstrAcctLink) IN (" & strPend & ") ORDER BY l.BRDID_BRS_tInstrAcctLink, l.PKID;" &
                    "SELECT DISTINCT BRDID_BRS_tInstrAcctLink AS BRDID FROM BRS_tInstrAcctLink WHERE (BRID_BRS_tInstrAcctLink, BRDID_BRS_tInstrAcctLink) IN (" & strPend & ") ORDER BY BRDID", lstKeys.ToArray())
                If dsRtn.Tables(0).Rows.Count = 0 Then Return New String() {"0", ""}
                Return New String() {"1", objStrManip.FnDSToXML(dsRtn)}
            Catch
                Throw
            End Try
        End Function

        ''' <summary>Marks bill strBRDID of branch strBrID and its linked accounts as posted (PostStat "Y").</summary>
        Public Function FnBRS_sUpdInstrStatus(ByVal strUnqID As String, ByVal strBrID As String, ByVal strBRDID As String) As String()
            Try
                objDA.FuncExecNonQuery(strUnqID, "UPDATE BRS_tInstrAcctLink SET PostStat = 'Y' WHERE BRDID_BRS_tInstrAcctLink = @p0 AND BRID_BRS_tInstrAcctLink = @p1", strBRDID, strBrID)
                Dim intRows As Integer = objDA.FuncExecNonQuery(strUnqID, "UPDATE BRS_tBillsReceivDet SET PostStat = 'Y' WHERE BRDID = @p0 AND BrID = @p1", strBRDID, strBrID)
                Return New String() {If(intRows > 0, "-1", "0"), ""}
            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' The GL heads of an operation on a product under a settlement option (SAM_tOprsOptions),
        ''' main head first: "-1" with SetlmntOptnID, SetlmntOptnName, OptnTypeID, OptnType,
        ''' GLHeadID, GLHeadName, GLHeadIDCD (D or C) and MainHead; "0" where there are none.
        ''' </summary>
        Public Function FnGetGLHeadDetl(ByVal strUnqID As String, ByVal strOprID As String, ByVal strSetlmntOptnID As String, ByVal strPrdID As String) As String()
            Try
                Dim dsRtn As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT SetlmntOptnID, SetlmntOptnName, OptnTypeID, OptnType, GLHeadID, GLHeadName, GLHeadIDCD, MainHead FROM SAM_tOprsOptions WHERE OprID = @p0 AND SetlmntOptnID = @p1 AND PrdID = @p2 ORDER BY MainHead DESC, SeqOrder", strOprID, strSetlmntOptnID, strPrdID)
                If dsRtn.Tables(0).Rows.Count = 0 Then Return New String() {"0", ""}
                Return New String() {"-1", objStrManip.FnDSToXML(dsRtn)}
            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Splits dblAmt over the heads of the operation on the account's product (SAM_tOprsOptions),
        ''' as XML Apprptn/ApprRec rows. Each head other than the main one takes what the account owes
        ''' under it (SAM_tAcctDue; OverDueAmt), as far as the amount reaches (OptnAmt; PendAmt is the
        ''' rest owed); the main head takes what is left. Example: 10000 on an account owing 300
        ''' interest gives interest 300 and principal 9700.
        ''' </summary>
        Public Function FnGetODAmt(ByVal strUnqID As String, ByVal strAcctID As String, ByVal strPrdID As String, ByVal strBrID As String, ByVal dblAmt As Double, ByVal strOprID As String, ByVal strBusnDt As String, ByVal strValueDt As String, ByVal strOprType As String) As String
            Try
                Dim dsRtn As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT o.OptnTypeID, MIN(o.OptnType) AS OptnType, '0' AS OptnAmt, CAST(COALESCE((SELECT SUM(a.DueAmt) FROM SAM_tAcctDue a WHERE a.BrID = @p2 AND a.PrdID = @p1 AND a.AcctID = @p3 AND a.OptnTypeID = o.OptnTypeID), 0) AS CHAR) AS OverDueAmt, '0' AS PendAmt, MIN(o.GLHeadID) AS GLHeadID, MIN(o.GLHeadName) AS GLHeadName, MIN(o.GLHeadIDCD) AS GLHeadIDCD, MAX(o.MainHead) AS MainHead, @p3 AS AcctID, @p2 AS BrID, @p1 AS PrdID FROM SAM_tOprsOptions o WHERE o.OprID = @p0 AND o.PrdID = @p1 GROUP BY o.OptnTypeID ORDER BY MAX(o.MainHead), MIN(o.SeqOrder)", strOprID, strPrdID, strBrID, strAcctID)
                Dim decLeft As Decimal = CDec(dblAmt)
                For Each drAppr As DataRow In dsRtn.Tables(0).Rows
                    If drAppr("MainHead") = "Y" Then
                        drAppr("OverDueAmt") = "0"
                        drAppr("OptnAmt") = decLeft.ToString(Globalization.CultureInfo.InvariantCulture)
                        decLeft = 0
                    Else
                        Dim decDue As Decimal = Decimal.Parse(drAppr("OverDueAmt"), Globalization.CultureInfo.InvariantCulture)
                        Dim decTake As Decimal = Math.Max(0D, Math.Min(decLeft, decDue))
                        drAppr("OptnAmt") = decTake.ToString(Globalization.CultureInfo.InvariantCulture)
                        drAppr("PendAmt") = (decDue - decTake).ToString(Globalization.CultureInfo.InvariantCulture)
                        decLeft -= decTake
                    End If
                Next
                dsRtn.DataSetName = "Apprptn"
                dsRtn.Tables(0).TableName = "ApprRec"
                Return objStrManip.FnDSToXML(dsRtn)
            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' The category of a product (SAM_tProduct): "-1", its PrdCatgy and its PrdType (the ledger,
        ''' e.g. SB, CA, LON, BRS); "0" where the product is unknown.
        ''' </summary>
        Public Function FnSAM_sGetPrdCatgy(ByVal strUnqID As String, ByVal strPrdID As String) As String()
            Try
                Dim dsRtn As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT PrdCatgy, PrdType FROM SAM_tProduct WHERE PrdID = @p0", strPrdID)
                If dsRtn.Tables(0).Rows.Count = 0 Then Return New String() {"0", "", ""}
                Return New String() {"-1", dsRtn.Tables(0).Rows(0)("PrdCatgy"), dsRtn.Tables(0).Rows(0)("PrdType")}
            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Frames the two sides of a commission or charge entry from its setup (BRS_tCommSetup, two
        ''' rows per purpose: SlNo 1 the side charged, SlNo 2 the side credited), in branch strBrID
        ''' under group strInsGrpID. A setup row without a product or account takes strPrdID or "".
        ''' Answers XML with three tables of two rows each: the headers (Table), the details
        ''' (Table1, each naming the other side as its contra) and the voucher lines (Table2); the
        ''' callers put the amount in. Each side gets a transaction ID of its ledger. "" where the
        ''' purpose has no setup.
        ''' </summary>
        Public Function FnFrameBRSComm(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal dblAmt As Double, ByVal strBusnDt As String, ByVal strUsrID As String, ByVal strPurpose As String, ByVal strInsGrpID As String) As String
            Try
                Dim dsSetup As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT SlNo, COALESCE(NULLIF(PrdID, ''), @p1) AS PrdID, COALESCE(AcctID, '') AS AcctID, OprID, OprType, Ldgr, OptnTypeID, OptnType, GLHeadID, GLHeadName, SetlmntID, SetlmntOptnName, TxnType, VchType, Narration FROM BRS_tCommSetup WHERE Purpose = @p0 ORDER BY SlNo", strPurpose, strPrdID)
                If dsSetup.Tables(0).Rows.Count < 2 Then Return ""
                Dim dsRtn As New DataSet
                Dim dtHdr As DataTable = dsRtn.Tables.Add("Table"), dtDet As DataTable = dsRtn.Tables.Add("Table1"), dtVch As DataTable = dsRtn.Tables.Add("Table2")
                For Each strCol As String In Split("BrID,PrdID,AcctID,OprBrID,TxnID,FASTxnID,InsGrpID,JVNo,OprType,OprID,BusnsDt,CyFK,HdrUnqID,MnLdgrInsGrpID,MnLdgrInsGrpSlNo,FrmIDH,Ldgr,TxnSrc", ",")
                    dtHdr.Columns.Add(strCol)
                Next
                For Each strCol As String In Split("OptnType,OptnTypeID,GLHeadName,GLHeadID,SetlmntID,SetlmntOptnName,TxnID,FASTxnID,ContraOprtnID,TxnBrID,TxnPrdID,TxnACNo,TxnJVNo,HdrUnqID,InsGrpSlNo,MnLdgrInsGrpID,MnLdgrInsGrpSlNo,Ldgr,TxnType", ",")
                    dtDet.Columns.Add(strCol)
                Next
                For Each strCol As String In Split("BrID,VchType,VchNo,PrdID,GLHeadID,AcctID,AcctBrID,TxnType,CyID,Narration,InitFrom", ",")
                    dtVch.Columns.Add(strCol)
                Next
                For IT As Integer = 0 To 1
                    Dim drSide As DataRow = dsSetup.Tables(0).Rows(IT), drOther As DataRow = dsSetup.Tables(0).Rows(1 - IT)
                    Dim strTxnID As String = FnTakeTxnID(strUnqID, drSide("Ldgr") & "TXN", strBrID, strBusnDt)
                    dtHdr.Rows.Add(strBrID, drSide("PrdID"), drSide("AcctID"), strBrID, strTxnID, strInsGrpID, strInsGrpID, "", drSide("OprType"), drSide("OprID"), strBusnDt, "INR", IT + 1, strInsGrpID, "0", "N", drSide("Ldgr"), "M")
                    dtDet.Rows.Add(drSide("OptnType"), drSide("OptnTypeID"), drSide("GLHeadName"), drSide("GLHeadID"), drSide("SetlmntID"), drSide("SetlmntOptnName"), strTxnID, strInsGrpID, drOther("OprID"), strBrID, drOther("PrdID"), drOther("AcctID"), "", IT + 1, IT + 1, strInsGrpID, "0", drSide("Ldgr"), drSide("TxnType"))
                    dtVch.Rows.Add(strBrID, drSide("VchType"), "", drSide("PrdID"), drSide("GLHeadID"), drSide("AcctID"), strBrID, drSide("TxnType"), "INR", drSide("Narration"), drSide("Ldgr"))
                Next
                Return objStrManip.FnDSToXML(dsRtn)
            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' The closure check of an account that a realised amount closes: "-1" where the amount
        ''' covers all the account owes (SAM_tAcctDue), "0" where it does not.
        ''' </summary>
        Public Function FnBRS_sBillsStat_Chk_Closure(ByVal strUnqID As String, ByVal strOprID As String, ByVal strAcctID As String, ByVal strPrdID As String, ByVal strBrID As String, ByVal strBusnDt As String, ByVal strValueDt As String, ByVal strOprType As String, ByVal dblAmt As Double, ByVal strMnuID As String) As String()
            Try
                Dim strDue As String = objDA.FuncExecScalar(strUnqID, "SELECT COALESCE(SUM(DueAmt), 0) FROM SAM_tAcctDue WHERE BrID = @p0 AND PrdID = @p1 AND AcctID = @p2", strBrID, strPrdID, strAcctID)
                Return New String() {If(CDec(dblAmt) >= Decimal.Parse(strDue, Globalization.CultureInfo.InvariantCulture), "-1", "0"), ""}
            Catch
                Throw
            End Try
        End Function

        ''' <summary>Takes the next transaction ID of a purpose in a branch.</summary>
        Private Function FnTakeTxnID(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String, ByVal strBusnDt As String) As String
            Dim StrRet() As String = objBnkSys.FuncGetTxnID(strUnqID, strPurpose, strBrID, strBusnDt)
            Return objBnkSys.FuncSetTxnID(strUnqID, strPurpose, strBrID, StrRet(1), strBusnDt)(1)
        End Function
    End Class

    ''' <summary>The posting of the BRS variant screens: the same data access.</summary>
    Public Class DAL_BRSPosting_BRS
        Inherits DAL_BRSPosting
    End Class

    ''' <summary>The posting of the CCC variant screens: the same data access.</summary>
    Public Class DAL_BRSPosting_CCC
        Inherits DAL_BRSPosting
    End Class
End Namespace
