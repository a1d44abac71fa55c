' Builds the ledger DataSets for one instrument's posting. A commission (charge) ledger comes from
' XML framed by the data layer, and an opposite ledger pairs a header with a general-ledger detail
' line. Each builder adds a one-row "HeaderLdgr" or "DetailLdgr" table and fills its columns from
' class-level state: dsnew row j, ds row j or IntHdrCnt, strTxnPrdID, strInsGrpID, strBusnDt,
' strUsrID and the amount fields. Order matters: the opposite header reads the class-level dsxml's
' DetailLdgr row, and the opposite detail reads the OprID already written to dsOppxml's header.
' Every failure path calls ProcFailedInstrNo(InstrNo) and returns False instead of throwing.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports WELNONO.DAL_BRS
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.BRS_OM

Namespace BRS_OM
Partial Public Class OM_BillsRecStat_EMP


#Region "Form Other BANK Bank Ledger"
    ''' <summary>
    ''' Fills the caller's DataSet with a one-row header and a one-row detail for the other-bank
    ''' commission. Header values come from table 0 of the framed commission XML, detail values from
    ''' table 1, and instrument fields from ds row IntHdrCnt. Returns False after ProcFailedInstrNo
    ''' whenever the framed data is missing or any step throws.
    ''' </summary>
    Private Function FnFormOBChrgLdgr(ByRef dsxml As DataSet) As Boolean
        Try
            ' DataTableCollection.Add(name) throws DuplicateNameException if the DataSet already
            ' holds "HeaderLdgr", so a reused DataSet ends in the Catch and the method returns
            ' False.
            dsxml.Tables.Add("HeaderLdgr")
            Dim dRow As DataRow
            dRow = dsxml.Tables("HeaderLdgr").NewRow
            dsxml.Tables("HeaderLdgr").Rows.Add(dRow)
            Dim col As DataColumnCollection
            col = dsxml.Tables("HeaderLdgr").Columns

            ' The operating branch comes from row j of dsnew, as in the contra ledger.
            Dim OprBrID As String = dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink")
            Dim GrpPrdID As String = strTxnPrdID
            Dim SchemeID As String = "BRSOthBnkCom"

            ' The data layer frames the commission posting under the fixed scheme ID, using
            ' dblCommChrg as the amount. Its XML reply is turned into dsOBChrg, which is kept in
            ' class state rather than a local.
            strxml = objdal1.FnFrameBRSComm(strunqid, OprBrID, GrpPrdID, dblCommChrg, strBusnDt, strUsrID, SchemeID, strInsGrpID)
            dsOBChrg = objthedll.FnXMLToDS(strxml, "")
            If dsOBChrg.Tables.Count > 0 Then
                ' The reply needs at least two rows in table 0 before anything is copied; only row
                ' 0 is read. With exactly one row the instrument is marked failed.
                If dsOBChrg.Tables(0).Rows.Count > 1 Then
                    Dim xRow As DataRow = dsOBChrg.Tables(0).Rows(0)
                    With col
                        ' The final argument is 0 for every header field here and 1 or 0 for every
                        ' detail field below, matching the table each value belongs to.
                        FnAssignToDS2(dsxml, "BrID", xRow.Item("BrID"), 0)
                        FnAssignToDS2(dsxml, "PrdID", xRow.Item("PrdID"), 0)
                        FnAssignToDS2(dsxml, "AcctID", xRow.Item("AcctID"), 0)
                        FnAssignToDS2(dsxml, "OprBrID", xRow.Item("OprBrID"), 0)
                        FnAssignToDS2(dsxml, "TxnID", xRow.Item("TxnID"), 0)
                        FnAssignToDS2(dsxml, "FASTxnID", xRow.Item("FASTxnID"), 0)
                        FnAssignToDS2(dsxml, "InsGrpID", xRow.Item("InsGrpID"), 0)
                        FnAssignToDS2(dsxml, "OprType", xRow.Item("OprType"), 0)
                        FnAssignToDS2(dsxml, "OprID", xRow.Item("OprID"), 0)
                        ' Business date, status "I", currency, approver and the
                        ' Approve/Reject/SendToEdit flags are set locally rather than taken from
                        ' the framed row.
                        FnAssignToDS2(dsxml, "BusnsDt", strBusnDt, 0)
                        FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                        FnAssignToDS2(dsxml, "CyFK", "INR", 0)
                        FnAssignToDS2(dsxml, "LstApprvdBy", strUsrID, 0)
                        FnAssignToDS2(dsxml, "LstApprvdDt", strCrtdDt, 0)
                        FnAssignToDS2(dsxml, "Approve", "0", 0)
                        FnAssignToDS2(dsxml, "Reject", "N", 0)
                        FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
                        ' This commission header is numbered 1; the opposite header below uses 2.
                        FnAssignToDS2(dsxml, "HdrUnqID", CType(1, String), 0)
                        FnAssignToDS2(dsxml, "MnLdgrInsGrpID", xRow.Item("MnLdgrInsGrpID"), 0)
                        FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", xRow.Item("MnLdgrInsGrpSlNo"), 0)
                        FnAssignToDS2(dsxml, "FrmIDH", xRow.Item("FrmIDH"), 0)
                        FnAssignToDS2(dsxml, "Ldgr", xRow.Item("Ldgr"), 0)
                        FnAssignToDS2(dsxml, "TxnSrc", xRow.Item("TxnSrc"), 0)
                        FnAssignToDS2(dsxml, "CrtdDt", strCrtdDt, 0)
                        FnAssignToDS2(dsxml, "CrtdBy", strUsrID, 0)
                        FnAssignToDS2(dsxml, "RVersion", "", 0)
                        FnAssignToDS2(dsxml, "SunRevBrId", "", 0)
                        FnAssignToDS2(dsxml, "SunRevBusnsDt", "", 0)
                        FnAssignToDS2(dsxml, "SunRevTxnId", "", 0)
                        FnAssignToDS2(dsxml, "SunReversed", "", 0)
                    End With


                    ' The header table is added before this point, so a failure below still leaves
                    ' an empty-valued header in the caller's DataSet.
                    dsxml.Tables.Add("DetailLdgr")
                    dRow = dsxml.Tables("DetailLdgr").NewRow
                    dsxml.Tables("DetailLdgr").Rows.Add(dRow)
                    col = dsxml.Tables("DetailLdgr").Columns
                    Dim xRow2 As DataRow
                    ' Detail values come from the second table of the reply; if dsOBChrg has no
                    ' table 1 or it has no rows, the access throws and the Catch returns False.
                    xRow2 = dsOBChrg.Tables(1).Rows(0)
                    With col
                        FnAssignToDS3(dsxml, "TxnIDSubSlNo", CType(1, String), 1, 0)
                        FnAssignToDS3(dsxml, "OptnType", xRow2.Item("OptnType"), 1, 0)
                        FnAssignToDS3(dsxml, "OptnTypeID", xRow2.Item("OptnTypeID"), 1, 0)
                        FnAssignToDS3(dsxml, "OptnName", "", 1, 0)
                        ' OptnID is taken from the reply's GLHeadID column.
                        FnAssignToDS3(dsxml, "OptnID", xRow2.Item("GLHeadID"), 1, 0)
                        FnAssignToDS3(dsxml, "SetlmntID", xRow2.Item("SetlmntID"), 1, 0)
                        FnAssignToDS3(dsxml, "SetlmntOptnName", xRow2.Item("SetlmntOptnName"), 1, 0)
                        ' The detail amount is dblOBChrg, which is a different field from the
                        ' dblCommChrg passed to the framing call.
                        FnAssignToDS3(dsxml, "Amount", dblOBChrg, 1, 0)
                        FnAssignToDS3(dsxml, "TxnID", xRow2.Item("TxnID"), 1, 0)
                        FnAssignToDS3(dsxml, "FASTxnID", xRow2.Item("FASTxnID"), 1, 0)
                        FnAssignToDS3(dsxml, "ContraOprtnID", xRow2.Item("ContraOprtnID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnBrID", xRow2.Item("TxnBrID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnPrdID", xRow2.Item("TxnPrdID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnACNo", xRow2.Item("TxnACNo"), 1, 0)
                        ' Cheque number, dates, drawee bank and branch come from ds row IntHdrCnt,
                        ' unlike the opposite detail, which reads ds row j.
                        FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, 0)
                        ' Value and availability dates both take strInputDate.
                        FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, 0)
                        FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, 0)
                        FnAssignToDS3(dsxml, "Narration", " ", 1, 0)
                        FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat"), 1, 0)
                        FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                        FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, 0)
                        FnAssignToDS3(dsxml, "HdrUnqID", xRow2.Item("HdrUnqID"), 1, 0)
                        FnAssignToDS3(dsxml, "InsGrpSlNo", xRow2.Item("InsGrpSlNo"), 1, 0)
                        FnAssignToDS3(dsxml, "MnLdgrInsGrpID", xRow2.Item("MnLdgrInsGrpID"), 1, 0)
                        FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", xRow2.Item("MnLdgrInsGrpSlNo"), 1, 0)
                        FnAssignToDS3(dsxml, "Ldgr", xRow2.Item("Ldgr"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnType", xRow2.Item("TxnType"), 1, 0)
                    End With

                    ' Reaching here means both tables were filled from row 0 of each reply table.
                    Return True
                Else
                    ' Table 0 came back with one row or none.
                    ProcFailedInstrNo(InstrNo)
                    Return False
                End If
            Else
                ' The XML produced no tables at all.
                ProcFailedInstrNo(InstrNo)
                Return False
            End If

        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try

    End Function
#End Region

#Region "Form the opp Header Ledger"
    ''' <summary>
    ''' Builds the opposite ledger's header, numbered 2, entirely from class-level state rather than
    ''' from a data-layer reply. It assumes the class-level dsxml already has a DetailLdgr row,
    ''' normally produced by the commission builder. The Approve flag here is "Y" where the
    ''' commission header uses "0".
    ''' </summary>
    Private Function FnFormOppHeaderLdgr(ByRef dsOppxml As DataSet) As Boolean
        Dim col As DataColumnCollection
        Try
            dsOppxml.Tables.Add("HeaderLdgr")

            Dim dRow As DataRow
            dRow = dsOppxml.Tables("HeaderLdgr").NewRow
            dsOppxml.Tables("HeaderLdgr").Rows.Add(dRow)
            col = dsOppxml.Tables("HeaderLdgr").Columns
            With col
                ' Taking BrID from dsxml's first DetailLdgr row ties this header to the commission
                ' detail. If that table or row is absent, the access throws and the instrument is
                ' marked failed.
                FnAssignToDS2(dsOppxml, "BrID", dsxml.Tables("DetailLdgr").Rows(0).Item("TxnBrID"), 0)
                FnAssignToDS2(dsOppxml, "PrdID", strTxnPrdID, 0)
                FnAssignToDS2(dsOppxml, "AcctID", strTxnAcctID, 0)
                FnAssignToDS2(dsOppxml, "OprBrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 0)
                FnAssignToDS2(dsOppxml, "TxnID", strTxnID, 0)
                ' FASTxnID, InsGrpID and MnLdgrInsGrpID all carry strInsGrpID, so this header and
                ' its detail share one instruction-group ID with MnLdgrInsGrpSlNo fixed at 0.
                FnAssignToDS2(dsOppxml, "FASTxnID", strInsGrpID, 0)
                FnAssignToDS2(dsOppxml, "InsGrpID", strInsGrpID, 0)
                ' OprType and OprID come from dsnew row j; FnFormOppDetailLedger later reads this
                ' OprID back to look up the GL head.
                FnAssignToDS2(dsOppxml, "OprType", dsnew.Tables(0).Rows(j).Item("OprType"), 0)
                FnAssignToDS2(dsOppxml, "OprID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 0)
                FnAssignToDS2(dsOppxml, "BusnsDt", strBusnDt, 0)
                FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                FnAssignToDS2(dsOppxml, "LstApprvdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "LstApprvdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "Approve", "Y", 0)
                FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                FnAssignToDS2(dsOppxml, "HdrUnqID", CType(2, String), 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", strInsGrpID, 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", CType(0, String), 0)
                FnAssignToDS2(dsOppxml, "FrmIDH", "N", 0)
                FnAssignToDS2(dsOppxml, "Ldgr", "BRS", 0)
                FnAssignToDS2(dsOppxml, "TxnSrc", "M", 0)
                FnAssignToDS2(dsOppxml, "CrtdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "CrtdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "RVersion", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBrId", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBusnsDt", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevTxnId", "", 0)
                FnAssignToDS2(dsOppxml, "SunReversed", "", 0)
            End With

            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try

    End Function
#End Region

#Region "Form the opp Detail Ledger"
    ''' <summary>
    ''' Builds the opposite ledger's single detail line. It takes the GL head from FnGetGLHeadDetl,
    ''' using the OprID stored in dsOppxml's header, so FnFormOppHeaderLdgr must run first on the
    ''' same DataSet. It posts dblAcctRealzAmt against that head, using instrument data from ds and
    ''' dsnew row j.
    ''' </summary>
    Private Function FnFormOppDetailLedger(ByRef dsOppxml As DataSet) As Boolean
        Dim i As Integer
        Dim blnSuccessDetl As Boolean
        Dim col As DataColumnCollection
        Try
            Dim dsGLHead As New DataSet
            dsOppxml.Tables.Add("DetailLdgr")

            Dim dRow As DataRow
            dRow = dsOppxml.Tables("DetailLdgr").NewRow
            dsOppxml.Tables("DetailLdgr").Rows.Add(dRow)
            col = dsOppxml.Tables("DetailLdgr").Columns

            ' The lookup is keyed by the header's OprID, the fixed code "BCHK" and the transaction
            ' product. If dsOppxml has no HeaderLdgr row, this throws into the Catch.
            StrRet = FnGetGLHeadDetl(strunqid, dsOppxml.Tables("HeaderLdgr").Rows(0).Item("OprID"), "BCHK", strTxnPrdID)
            ' StrRet(0) = "-1" is the only reply treated as success; StrRet(1) then holds the GL
            ' head XML.
            If StrRet(0) = "-1" Then
                dsGLHead = objthedll.FnXMLToDS(StrRet(1), "")
                ' An empty GL head table leaves blnSuccessDetl False, so the method reports
                ' failure even though the DetailLdgr table was already added.
                If dsGLHead.Tables(0).Rows.Count > 0 Then
                    ' InsGrpSlNo is a shared counter that increases once per successful detail.
                    ' For example, 3 before the call gives InsGrpSlNo "4" on this line.
                    InsGrpSlNo = InsGrpSlNo + 1
                    With col
                        ' The sub serial number is the count of detail rows in the class-level
                        ' dsxml. With the single commission detail row it is 1.
                        FnAssignToDS2(dsOppxml, "TxnIDSubSlNo", dsxml.Tables("DetailLdgr").Rows.Count, 1)
                        ' i is never assigned, so it stays 0 and every GL head value comes from
                        ' the first row of the lookup.
                        FnAssignToDS2(dsOppxml, "OptnType", dsGLHead.Tables(0).Rows(i).Item("OptnType"), 1)
                        FnAssignToDS2(dsOppxml, "OptnTypeID", dsGLHead.Tables(0).Rows(i).Item("OptnTypeID"), 1)
                        FnAssignToDS2(dsOppxml, "OptnName", dsGLHead.Tables(0).Rows(i).Item("GlHeadName"), 1)
                        FnAssignToDS2(dsOppxml, "OptnID", dsGLHead.Tables(0).Rows(i).Item("GLHeadId"), 1)
                        FnAssignToDS2(dsOppxml, "SetlmntID", dsGLHead.Tables(0).Rows(i).Item("SetlmntOptnID"), 1)
                        FnAssignToDS2(dsOppxml, "SetlmntOptnName", dsGLHead.Tables(0).Rows(i).Item("SetlmntOptnName"), 1)
                        ' The opposite detail posts the account's realised amount, not the
                        ' commission amount.
                        FnAssignToDS2(dsOppxml, "Amount", dblAcctRealzAmt, 1)
                        FnAssignToDS2(dsOppxml, "TxnID", strTxnID, 1)
                        FnAssignToDS2(dsOppxml, "FASTxnID", strInsGrpID, 1)
                        FnAssignToDS2(dsOppxml, "ContraOprtnID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 1)
                        ' ds row j is used for all instrument fields here, while the commission
                        ' detail uses row IntHdrCnt; both indexes must point at the same
                        ' instrument for the pair to match.
                        FnAssignToDS2(dsOppxml, "BRDID", ds.Tables(0).Rows(j).Item("BRDID"), 1)
                        FnAssignToDS2(dsOppxml, "TxnBrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 1)
                        FnAssignToDS2(dsOppxml, "TxnPrdID", dsnew.Tables(0).Rows(j).Item("PrdID"), 1)
                        FnAssignToDS2(dsOppxml, "TxnACNo", dsnew.Tables(0).Rows(j).Item("AcctID"), 1)
                        FnAssignToDS2(dsOppxml, "TxnChqNo", ds.Tables(0).Rows(j).Item("InstrNo"), 1)
                        FnAssignToDS2(dsOppxml, "TxnChqDt", ds.Tables(0).Rows(j).Item("InstrStatDt"), 1)
                        FnAssignToDS2(dsOppxml, "TxnDraweeBnk", ds.Tables(0).Rows(j).Item("DrawnBnk"), 1)
                        FnAssignToDS2(dsOppxml, "TxnDraweeBrn", ds.Tables(0).Rows(j).Item("DrawnBr"), 1)
                        FnAssignToDS2(dsOppxml, "TxnInFavourof", " ", 1)
                        ' ValueDt is the instrument status date, while AvailDt is strInputDate.
                        FnAssignToDS2(dsOppxml, "ValueDt", ds.Tables(0).Rows(j).Item("InstrStatDt"), 1)
                        FnAssignToDS2(dsOppxml, "AvailDt", strInputDate, 1)
                        FnAssignToDS2(dsOppxml, "Narration", " ", 1)
                        FnAssignToDS2(dsOppxml, "Realised", ds.Tables(0).Rows(j).Item("InstrStat"), 1)
                        FnAssignToDS2(dsOppxml, "RealisedDt", ds.Tables(0).Rows(j).Item("InstrStatDt"), 1)
                        FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 1)
                        ' Detail HdrUnqID is "1" even though this dataset's header is numbered
                        ' "2".
                        FnAssignToDS2(dsOppxml, "HdrUnqID", CType(1, String), 1)
                        FnAssignToDS2(dsOppxml, "InsGrpSlNo", CType(InsGrpSlNo, String), 1)
                        FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", strInsGrpID, 1)
                        FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", CType(0, String), 1)
                        FnAssignToDS2(dsOppxml, "Ldgr", "BRS", 1)
                        ' TxnType takes the GL head's GlHeadIdCD value.
                        FnAssignToDS2(dsOppxml, "TxnType", dsGLHead.Tables(0).Rows(i).Item("GlHeadIdCD"), 1)
                    End With

                    blnSuccessDetl = True
                End If

                ' True only when the GL head lookup succeeded and returned at least one row.
                If blnSuccessDetl Then
                    Return True
                Else
                    ProcFailedInstrNo(InstrNo)
                    Return False
                End If
            Else
                ProcFailedInstrNo(InstrNo)
                Return False
            End If

        Catch ex As Exception
            ' Any exception, including missing tables or rows in dsxml, dsOppxml, ds or dsnew,
            ' marks the instrument failed.
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try

    End Function
#End Region

End Class
End Namespace
