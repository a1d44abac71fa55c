' Builds the ledger posting datasets for a bill collection: a charge ledger whose header and
' detail come from a commission frame returned by the data layer, and an opposite ledger filled
' from class state and a GL head lookup. Each builder adds a HeaderLdgr or DetailLdgr table with
' one row to the dataset it is given, then fills the columns through FnAssignToDS2 or
' FnAssignToDS3. The methods share class fields such as row index j, dsnew, ds, strInsGrpID and
' InsGrpSlNo. The opposite builders also read the class-level dsxml, so the charge detail must
' exist before the opposite header, and the opposite header before the opposite detail. Every
' failure path reports InstrNo through ProcFailedInstrNo and returns False instead of throwing.
Imports WELNONO.DAL_BRS
Imports DAL_LOANS
Imports System.Data.SqlClient
Imports System.Data
Imports WELNONOFRW.FRW
Namespace BRS_OM
Partial Public Class OM_BillsRecStat_CCC
#Region "Variables"
#End Region
    ''' <summary>
    ''' Fills the charge ledger in the dataset passed in. That dataset must not already hold
    ''' HeaderLdgr or DetailLdgr tables, because DataTableCollection.Add throws on a duplicate name
    ''' and the catch turns that into a failure. Returns True only when the commission frame yields
    ''' more than one row in its first table, plus a second table with a row for the detail.
    ''' </summary>
    Private Function FnFormOBChrgLdgr(ByRef dsxml As DataSet) As Boolean
        Try
            Dim dr As DataRow
            Dim BrIDOfOpt(2) As String
            Dim colHeaderLdgr As DataColumnCollection
            ' The table and its blank row are added before the data layer is called, so after any
            ' later failure dsxml still holds this HeaderLdgr table.
            dsxml.Tables.Add("HeaderLdgr")
            dr = dsxml.Tables("HeaderLdgr").NewRow
            dsxml.Tables("HeaderLdgr").Rows.Add(dr)
            colHeaderLdgr = dsxml.Tables("HeaderLdgr").Columns
            
            ' The commission branch is taken from row j of dsnew, as the contra header and
            ' detail read it.
            Dim BRBrID As String = dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink")
            Dim PrdID As String = strTxnPrdID
            Dim Oprtype As String = "BRSOthBnkCom"
            ' The frame is requested with operation type BRSOthBnkCom and the commission amount
            ' dblCommChrg. dsOBChrg is not declared here, so the parsed result stays as shared
            ' state after the call.
            strxml = objdal1.FnFrameBRSComm(strunqid, BRBrID, PrdID, dblCommChrg, strBusnDt, strUsrID, Oprtype, strInsGrpID)
            dsOBChrg = objthedll.FnXMLToDS(strxml, "")
            If dsOBChrg.Tables.Count > 0 Then
                ' A frame with exactly one row fails here; two rows are needed, though only row 0
                ' is read for the header.
                If dsOBChrg.Tables(0).Rows.Count > 1 Then
                    Dim drvOBChrg As DataRow = dsOBChrg.Tables(0).Rows(0)
                    With colHeaderLdgr
                        ' Frame fields are copied as they come, and the rest are fixed for a new
                        ' record: status I, currency INR, approval 0, not rejected, header unique
                        ' ID 1, and created/approved stamps from strUsrID and strCrtdDt. Every
                        ' header call passes 0 as the last argument, while the detail block passes
                        ' 1, 0 to FnAssignToDS3.
                        Call FnAssignToDS2(dsxml, "BrID", drvOBChrg.Item("BrID"), 0)
                        Call FnAssignToDS2(dsxml, "PrdID", drvOBChrg.Item("PrdID"), 0)
                        Call FnAssignToDS2(dsxml, "AcctID", drvOBChrg.Item("AcctID"), 0)
                        Call FnAssignToDS2(dsxml, "OprBrID", drvOBChrg.Item("OprBrID"), 0)
                        Call FnAssignToDS2(dsxml, "TxnID", drvOBChrg.Item("TxnID"), 0)
                        Call FnAssignToDS2(dsxml, "FASTxnID", drvOBChrg.Item("FASTxnID"), 0)
                        Call FnAssignToDS2(dsxml, "InsGrpID", drvOBChrg.Item("InsGrpID"), 0)
                        Call FnAssignToDS2(dsxml, "OprType", drvOBChrg.Item("OprType"), 0)
                        Call FnAssignToDS2(dsxml, "OprID", drvOBChrg.Item("OprID"), 0)
                        Call FnAssignToDS2(dsxml, "BusnsDt", strBusnDt, 0)
                        Call FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                        Call FnAssignToDS2(dsxml, "CyFK", "INR", 0)
                        Call FnAssignToDS2(dsxml, "LstApprvdBy", strUsrID, 0)
                        Call FnAssignToDS2(dsxml, "LstApprvdDt", strCrtdDt, 0)
                        Call FnAssignToDS2(dsxml, "Approve", "0", 0)
                        Call FnAssignToDS2(dsxml, "Reject", "N", 0)
                        Call FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
                        Call FnAssignToDS2(dsxml, "HdrUnqID", CStr(1), 0)
                        Call FnAssignToDS2(dsxml, "MnLdgrInsGrpID", drvOBChrg.Item("MnLdgrInsGrpID"), 0)
                        Call FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", drvOBChrg.Item("MnLdgrInsGrpSlNo"), 0)
                        Call FnAssignToDS2(dsxml, "FrmIDH", drvOBChrg.Item("FrmIDH"), 0)
                        Call FnAssignToDS2(dsxml, "Ldgr", drvOBChrg.Item("Ldgr"), 0)
                        Call FnAssignToDS2(dsxml, "TxnSrc", drvOBChrg.Item("TxnSrc"), 0)
                        Call FnAssignToDS2(dsxml, "CrtdDt", strCrtdDt, 0)
                        Call FnAssignToDS2(dsxml, "CrtdBy", strUsrID, 0)
                        Call FnAssignToDS2(dsxml, "RVersion", "", 0)
                        Call FnAssignToDS2(dsxml, "SunRevBrId", "", 0)
                        Call FnAssignToDS2(dsxml, "SunRevBusnsDt", "", 0)
                        Call FnAssignToDS2(dsxml, "SunRevTxnId", "", 0)
                        Call FnAssignToDS2(dsxml, "SunReversed", "", 0)
                    End With

                    'Detail Ldgr
                    dsxml.Tables.Add("DetailLdgr")
                    dr = dsxml.Tables("DetailLdgr").NewRow
                    dsxml.Tables("DetailLdgr").Rows.Add(dr)
                    Dim colDetailledgr As DataColumnCollection = dsxml.Tables("DetailLdgr").Columns

                    ' The detail reads row 0 of the frame's second table; if the frame has only
                    ' one table, the lookup throws and the catch fails the method.
                    Dim dropt2 As DataRow = dsOBChrg.Tables(1).Rows(0)
                    With colDetailledgr
                        Call FnAssignToDS3(dsxml, "TxnIDSubSlNo", CStr(1), 1, 0)
                        Call FnAssignToDS3(dsxml, "OptnType", dropt2.Item("OptnType"), 1, 0)
                        Call FnAssignToDS3(dsxml, "OptnTypeID", dropt2.Item("OptnTypeID"), 1, 0)
                        Call FnAssignToDS3(dsxml, "OptnName", "", 1, 0)
                        ' OptnID is filled from the frame's GLHeadID column, and OptnName is left
                        ' blank.
                        Call FnAssignToDS3(dsxml, "OptnID", dropt2.Item("GLHeadID"), 1, 0)
                        Call FnAssignToDS3(dsxml, "SetlmntID", dropt2.Item("SetlmntID"), 1, 0)
                        Call FnAssignToDS3(dsxml, "SetlmntOptnName", dropt2.Item("SetlmntOptnName"), 1, 0)
                        ' The amount posted is dblOBChrg, a separate field from the dblCommChrg
                        ' sent with the frame request.
                        Call FnAssignToDS3(dsxml, "Amount", dblOBChrg, 1, 0)
                        Call FnAssignToDS3(dsxml, "TxnID", dropt2.Item("TxnID"), 1, 0)
                        Call FnAssignToDS3(dsxml, "FASTxnID", dropt2.Item("FASTxnID"), 1, 0)
                        Call FnAssignToDS3(dsxml, "ContraOprtnID", dropt2.Item("ContraOprtnID"), 1, 0)
                        Call FnAssignToDS3(dsxml, "TxnBrID", dropt2.Item("TxnBrID"), 1, 0)
                        Call FnAssignToDS3(dsxml, "TxnPrdID", dropt2.Item("TxnPrdID"), 1, 0)
                        Call FnAssignToDS3(dsxml, "TxnACNo", dropt2.Item("TxnACNo"), 1, 0)
                        ' Cheque number, dates, drawee bank and branch, and realisation status
                        ' come from row IntHdrCnt of ds, while the branch above came from row j of
                        ' dsnew, so the caller has to set both indexes before this runs.
                        Call FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo"), 1, 0)
                        Call FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                        Call FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk"), 1, 0)
                        Call FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr"), 1, 0)
                        Call FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, 0)
                        ' ValueDt and AvailDt both take strInputDate in the charge detail.
                        Call FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, 0)
                        Call FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, 0)
                        Call FnAssignToDS3(dsxml, "Narration", " ", 1, 0)
                        Call FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat"), 1, 0)
                        Call FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                        Call FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, 0)
                        Call FnAssignToDS3(dsxml, "HdrUnqID", dropt2.Item("HdrUnqID"), 1, 0)
                        Call FnAssignToDS3(dsxml, "InsGrpSlNo", dropt2.Item("InsGrpSlNo"), 1, 0)
                        Call FnAssignToDS3(dsxml, "MnLdgrInsGrpID", dropt2.Item("MnLdgrInsGrpID"), 1, 0)
                        Call FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", dropt2.Item("MnLdgrInsGrpSlNo"), 1, 0)
                        Call FnAssignToDS3(dsxml, "Ldgr", dropt2.Item("Ldgr"), 1, 0)
                        Call FnAssignToDS3(dsxml, "TxnType", dropt2.Item("TxnType"), 1, 0)
                    End With
                    Return True
                Else
                    ' Reached when the frame's first table has zero or one row.
                    Call ProcFailedInstrNo(InstrNo)
                    Return False
                End If
            Else
                ' Reached when the frame XML produced no tables at all.
                Call ProcFailedInstrNo(InstrNo)
                Return False
            End If
        Catch ex As Exception
            Call ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Fills the opposite ledger header in dsOppxml from class state rather than from a lookup.
    ''' BrID comes from row 0 of the class-level dsxml's DetailLdgr table, so that table must
    ''' already be filled. The operating branch, operation type and operation ID come from row j of
    ''' dsnew.
    ''' </summary>
    Private Function FnFormOppHeaderLdgr(ByRef dsOppxml As DataSet) As Boolean
        Try
            Dim drHeaderLdgr As DataRow
            Dim colHeaderLdgr As DataColumnCollection
            dsOppxml.Tables.Add("HeaderLdgr")
            drHeaderLdgr = dsOppxml.Tables("HeaderLdgr").NewRow
            dsOppxml.Tables("HeaderLdgr").Rows.Add(drHeaderLdgr)
            colHeaderLdgr = dsOppxml.Tables("HeaderLdgr").Columns

            With colHeaderLdgr
                Call FnAssignToDS2(dsOppxml, "BrID", dsxml.Tables("DetailLdgr").Rows(0).Item("TxnBrID"), 0)
                Call FnAssignToDS2(dsOppxml, "PrdID", strTxnPrdID, 0)
                Call FnAssignToDS2(dsOppxml, "AcctID", strTxnAcctID, 0)
                Call FnAssignToDS2(dsOppxml, "OprBrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 0)
                Call FnAssignToDS2(dsOppxml, "TxnID", strTxnID, 0)
                ' FASTxnID, InsGrpID and MnLdgrInsGrpID all carry strInsGrpID, the same group
                ' value the commission frame was requested with.
                Call FnAssignToDS2(dsOppxml, "FASTxnID", strInsGrpID, 0)
                Call FnAssignToDS2(dsOppxml, "InsGrpID", strInsGrpID, 0)
                Call FnAssignToDS2(dsOppxml, "OprType", dsnew.Tables(0).Rows(j).Item("OprType"), 0)
                Call FnAssignToDS2(dsOppxml, "OprID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 0)
                Call FnAssignToDS2(dsOppxml, "BusnsDt", strBusnDt, 0)
                Call FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                Call FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                Call FnAssignToDS2(dsOppxml, "LstApprvdBy", strUsrID, 0)
                Call FnAssignToDS2(dsOppxml, "LstApprvdDt", strCrtdDt, 0)
                ' Unlike the charge header, this one is marked approved (Y) with header unique ID
                ' 2. It also carries fixed values: FrmIDH N, ledger BRS, source M and main ledger
                ' serial 0.
                Call FnAssignToDS2(dsOppxml, "Approve", "Y", 0)
                Call FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                Call FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                Call FnAssignToDS2(dsOppxml, "HdrUnqID", CStr(2), 0)
                Call FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", strInsGrpID, 0)
                Call FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", CStr(0), 0)
                Call FnAssignToDS2(dsOppxml, "FrmIDH", "N", 0)
                Call FnAssignToDS2(dsOppxml, "Ldgr", "BRS", 0)
                Call FnAssignToDS2(dsOppxml, "TxnSrc", "M", 0)
                Call FnAssignToDS2(dsOppxml, "CrtdDt", strCrtdDt, 0)
                Call FnAssignToDS2(dsOppxml, "CrtdBy", strUsrID, 0)
                Call FnAssignToDS2(dsOppxml, "RVersion", "", 0)
                Call FnAssignToDS2(dsOppxml, "SunRevBrId", "", 0)
                Call FnAssignToDS2(dsOppxml, "SunRevBusnsDt", "", 0)
                Call FnAssignToDS2(dsOppxml, "SunRevTxnId", "", 0)
                Call FnAssignToDS2(dsOppxml, "SunReversed", "", 0)
            End With
            Return True
        Catch ex As Exception
            ' Only an exception fails this method, for example when dsxml has no DetailLdgr row,
            ' when row j is out of range, or when dsOppxml already has a HeaderLdgr table.
            Call ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Fills the opposite detail row in dsOppxml from the GL head found for the header's operation
    ''' ID, under code BCHK and product strTxnPrdID, so FnFormOppHeaderLdgr must have filled
    ''' HeaderLdgr row 0 first. Returns True only when the lookup reports -1 in its first element
    ''' and its XML yields at least one row.
    ''' </summary>
    Private Function FnFormOppDetailLedger(ByRef dsOppxml As DataSet) As Boolean
        Try
            Dim dsOppAcGlHead As New DataSet
            Dim drDetailLdgr As DataRow
            Dim colDetailLdgr As DataColumnCollection
            Dim z As Integer
            Dim FlgSuccessfull As Boolean
            dsOppxml.Tables.Add("DetailLdgr")
            drDetailLdgr = dsOppxml.Tables("DetailLdgr").NewRow
            dsOppxml.Tables("DetailLdgr").Rows.Add(drDetailLdgr)
            colDetailLdgr = dsOppxml.Tables("DetailLdgr").Columns

            ' StrRet is not declared here, so the lookup result is shared state. Element 0 is the
            ' status, and element 1 is the XML that is parsed on success.
            StrRet = FnGetGLHeadDetl(strunqid, dsOppxml.Tables("HeaderLdgr").Rows(0).Item("OprID"), "BCHK", strTxnPrdID)
            If StrRet(0) = "-1" Then
                dsOppAcGlHead = objthedll.FnXMLToDS(StrRet(1), "")
                ' If the XML gives no tables, Tables(0) throws and the catch fails the method.
                If dsOppAcGlHead.Tables(0).Rows.Count > 0 Then
                    ' InsGrpSlNo is a running counter kept across calls and is bumped before any
                    ' field is written, so an exception in the assignments below still uses up a
                    ' number. For example, starting at 0, two successful calls write serials 1 and
                    ' 2.
                    InsGrpSlNo += 1
                    With colDetailLdgr
                        ' TxnIDSubSlNo is the row count of the class-level dsxml's charge detail,
                        ' so one charge detail row gives 1. Every call in this block passes 1 as
                        ' the last argument, against 0 for the header fields.
                        Call FnAssignToDS2(dsOppxml, "TxnIDSubSlNo", dsxml.Tables("DetailLdgr").Rows.Count, 1)
                        ' z is never assigned, so it keeps its default 0 and every GL head field
                        ' comes from the first returned row.
                        Call FnAssignToDS2(dsOppxml, "OptnType", dsOppAcGlHead.Tables(0).Rows(z).Item("OptnType"), 1)
                        Call FnAssignToDS2(dsOppxml, "OptnTypeID", dsOppAcGlHead.Tables(0).Rows(z).Item("OptnTypeID"), 1)
                        Call FnAssignToDS2(dsOppxml, "OptnName", dsOppAcGlHead.Tables(0).Rows(z).Item("GlHeadName"), 1)
                        Call FnAssignToDS2(dsOppxml, "OptnID", dsOppAcGlHead.Tables(0).Rows(z).Item("GLHeadId"), 1)
                        Call FnAssignToDS2(dsOppxml, "SetlmntID", dsOppAcGlHead.Tables(0).Rows(z).Item("SetlmntOptnID"), 1)
                        Call FnAssignToDS2(dsOppxml, "SetlmntOptnName", dsOppAcGlHead.Tables(0).Rows(z).Item("SetlmntOptnName"), 1)
                        ' The amount is the realised account amount dblAcctRealzAmt, not the
                        ' charge.
                        Call FnAssignToDS2(dsOppxml, "Amount", dblAcctRealzAmt, 1)
                        Call FnAssignToDS2(dsOppxml, "TxnID", strTxnID, 1)
                        Call FnAssignToDS2(dsOppxml, "FASTxnID", strInsGrpID, 1)
                        Call FnAssignToDS2(dsOppxml, "ContraOprtnID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 1)
                        ' Instrument fields here come from row j of ds, whereas the charge detail
                        ' used row IntHdrCnt.
                        Call FnAssignToDS2(dsOppxml, "BRDID", ds.Tables(0).Rows(j).Item("BRDID"), 1)
                        Call FnAssignToDS2(dsOppxml, "TxnBrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 1)
                        Call FnAssignToDS2(dsOppxml, "TxnPrdID", dsnew.Tables(0).Rows(j).Item("PrdID"), 1)
                        Call FnAssignToDS2(dsOppxml, "TxnACNo", dsnew.Tables(0).Rows(j).Item("AcctID"), 1)
                        Call FnAssignToDS2(dsOppxml, "TxnChqNo", ds.Tables(0).Rows(j).Item("InstrNo"), 1)
                        Call FnAssignToDS2(dsOppxml, "TxnChqDt", ds.Tables(0).Rows(j).Item("InstrStatDt"), 1)
                        Call FnAssignToDS2(dsOppxml, "TxnDraweeBnk", ds.Tables(0).Rows(j).Item("DrawnBnk"), 1)
                        Call FnAssignToDS2(dsOppxml, "TxnDraweeBrn", ds.Tables(0).Rows(j).Item("DrawnBr"), 1)
                        Call FnAssignToDS2(dsOppxml, "TxnInFavourof", " ", 1)
                        ' ValueDt takes the instrument status date here, while AvailDt still uses
                        ' strInputDate.
                        Call FnAssignToDS2(dsOppxml, "ValueDt", ds.Tables(0).Rows(j).Item("InstrStatDt"), 1)
                        Call FnAssignToDS2(dsOppxml, "AvailDt", strInputDate, 1)
                        Call FnAssignToDS2(dsOppxml, "Narration", " ", 1)
                        Call FnAssignToDS2(dsOppxml, "Realised", ds.Tables(0).Rows(j).Item("InstrStat"), 1)
                        Call FnAssignToDS2(dsOppxml, "RealisedDt", ds.Tables(0).Rows(j).Item("InstrStatDt"), 1)
                        Call FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 1)
                        Call FnAssignToDS2(dsOppxml, "HdrUnqID", CStr(1), 1)
                        Call FnAssignToDS2(dsOppxml, "InsGrpSlNo", CStr(InsGrpSlNo), 1)
                        Call FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", strInsGrpID, 1)
                        Call FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", CStr(0), 1)
                        Call FnAssignToDS2(dsOppxml, "Ldgr", "BRS", 1)
                        ' TxnType comes from the GlHeadIdCD column of the GL head row.
                        Call FnAssignToDS2(dsOppxml, "TxnType", dsOppAcGlHead.Tables(0).Rows(z).Item("GlHeadIdCD"), 1)
                    End With
                    FlgSuccessfull = True
                End If
                ' FlgSuccessfull starts False, so an empty first table falls through to the
                ' failure branch.
                If FlgSuccessfull = True Then
                    Return True
                Else
                    Call ProcFailedInstrNo(InstrNo)
                    Return False
                End If
            Else
                ' Any lookup status other than -1 fails without parsing the XML.
                Call ProcFailedInstrNo(InstrNo)
                Return False
            End If
        Catch ex As Exception
            Call ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function
End Class
End Namespace
