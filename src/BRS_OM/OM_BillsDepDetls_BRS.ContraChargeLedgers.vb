' Builds in-memory ledger postings as DataSets with a one-row HeaderLdgr table and a DetailLdgr
' table, filled from prepared source DataSets and class-level state. Two builders each create both
' tables in the DataSet they are given, taking their template rows from dsComm or dsOBChrg and
' their amount from dblCommChrg or dblOBChrg. The third builder appends one more detail row to a
' DetailLdgr table that must already exist, so a table-creating step has to run first. The callers
' must set the shared instrument row indices (IntHdrCnt, i, j), the dates and strUsrID beforehand.
' Any failure is reported through ProcFailedInstrNo(InstrNo) and a False return instead of an
' exception.
Imports System.Data.SqlClient
Imports TTDataAccess
Imports DAL_LOANS
Imports WELNONOFRW.Common


Namespace BRS_OM
Partial Public Class OM_BillsDepDetls_BRS

#Region "Function to Form OppLdgr for Commission Charge"
    ''' <summary>
    ''' Fills dsOppxml with a header row and one detail row for the amount in dblCommChrg, and
    ''' returns True. It returns False if any step throws. Because Tables.Add throws for a name that
    ''' is already in the set, dsOppxml must not already hold HeaderLdgr or DetailLdgr. On failure
    ''' the tables added so far stay in dsOppxml.
    ''' </summary>
    Private Function FnFormOppCommLdgr(ByRef dsOppxml As DataSet) As Boolean
        Dim clm As DataColumnCollection
        Dim row As DataRow
        Dim TmpRow As DataRow
        Dim strDbCr(2) As String

        Try
            ' The new table starts with no rows, so a blank row is added first; the FnAssignToDS2
            ' calls below all target table index 0 at row 0, which is this row.
            dsOppxml.Tables.Add("HeaderLdgr")
            TmpRow = dsOppxml.Tables("HeaderLdgr").NewRow
            dsOppxml.Tables("HeaderLdgr").Rows.Add(TmpRow)
            clm = dsOppxml.Tables("HeaderLdgr").Columns

            ' Rows(1) is the second row because DataRowCollection is zero-based, so
            ' dsComm.Tables(0) needs at least two rows or the call throws and the Catch branch
            ' runs.
            row = dsComm.Tables(0).Rows(1)
            With clm
                FnAssignToDS2(dsOppxml, "BrID", row("BrID"), 0)
                FnAssignToDS2(dsOppxml, "PrdID", row("PrdID"), 0)
                FnAssignToDS2(dsOppxml, "AcctID", row("AcctID"), 0)
                FnAssignToDS2(dsOppxml, "OprBrID", row("OprBrID"), 0)
                FnAssignToDS2(dsOppxml, "TxnID", row("TxnID"), 0)
                FnAssignToDS2(dsOppxml, "FASTxnID", row("FASTxnID"), 0)
                FnAssignToDS2(dsOppxml, "InsGrpID", row("InsGrpID"), 0)
                FnAssignToDS2(dsOppxml, "OprType", row("OprType"), 0)
                FnAssignToDS2(dsOppxml, "OprID", row("OprID"), 0)
                ' The business date comes from shared state rather than the template row, so it
                ' reflects the current run and not the value stored on the template.
                FnAssignToDS2(dsOppxml, "BusnsDt", strBusnDt, 0)
                FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                ' Currency, approval and edit flags are fixed literals, so every header built here
                ' is marked for insert ("I"), in INR, not approved and not rejected.
                FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                FnAssignToDS2(dsOppxml, "LstApprvdBy", strUsrID, 0)
                ' The approval date and the creation date both use strCrtdDt, so they are always
                ' equal on these rows.
                FnAssignToDS2(dsOppxml, "LstApprvdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "Approve", "0", 0)
                FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                ' The header is always given unique id "1"; the detail row's HdrUnqID is copied
                ' from the template and is not linked to this value.
                FnAssignToDS2(dsOppxml, "HdrUnqID", "1", 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", row("MnLdgrInsGrpID"), 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", row("MnLdgrInsGrpSlNo"), 0)
                FnAssignToDS2(dsOppxml, "FrmIDH", row("FrmIDH"), 0)
                FnAssignToDS2(dsOppxml, "Ldgr", row("Ldgr"), 0)
                FnAssignToDS2(dsOppxml, "TxnSrc", row("TxnSrc"), 0)
                FnAssignToDS2(dsOppxml, "CrtdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "CrtdBy", strUsrID, 0)
                ' The version and Sun reversal fields are written as empty strings rather than
                ' left null.
                FnAssignToDS2(dsOppxml, "RVersion", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBrId", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBusnsDt", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevTxnId", "", 0)
                FnAssignToDS2(dsOppxml, "SunReversed", "", 0)
            End With

            ' The detail table is built the same way as the header: it starts empty, and the later
            ' FnAssignToDS3 calls target table index 1 at row 0.
            dsOppxml.Tables.Add("DetailLdgr")
            TmpRow = dsOppxml.Tables("DetailLdgr").NewRow
            dsOppxml.Tables("DetailLdgr").Rows.Add(TmpRow)
            clm = dsOppxml.Tables("DetailLdgr").Columns

            ' Again this is the second row, so dsComm.Tables(1) also needs at least two rows.
            row = dsComm.Tables(1).Rows(1)
            With clm
                ' The sub-serial is fixed at "1" because this builder only ever creates one detail
                ' row.
                FnAssignToDS3(dsOppxml, "TxnIDSubSlNo", "1", 1, 0)
                FnAssignToDS3(dsOppxml, "OptnType", row("OptnType"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnTypeID", row("OptnTypeID"), 1, 0)
                ' The GL head name and id from the template are stored in the generic OptnName and
                ' OptnID columns.
                FnAssignToDS3(dsOppxml, "OptnName", row("GLHeadName"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnID", row("GLHeadID"), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntID", row("SetlmntID"), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntOptnName", row("SetlmntOptnName"), 1, 0)
                ' Only the amount comes from the shared charge value; every other detail field is
                ' copied from the template row or the instrument row.
                FnAssignToDS3(dsOppxml, "Amount", dblCommChrg, 1, 0)
                FnAssignToDS3(dsOppxml, "TxnID", row("TxnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "FASTxnID", row("FASTxnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "ContraOprtnID", row("ContraOprtnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnBrID", row("TxnBrID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnPrdID", row("TxnPrdID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnACNo", row("TxnACNo"), 1, 0)
                ' Instrument details come from row IntHdrCnt of ds.Tables(0), so IntHdrCnt must
                ' point at the instrument that is currently being processed.
                FnAssignToDS3(dsOppxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo"), 1, 0)
                ' Both the cheque date and, below, the realised date take InstrStatDt, so the two
                ' always match.
                FnAssignToDS3(dsOppxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnInFavourof", " ", 1, 0)
                ' The value and availability dates are both strInputDate.
                FnAssignToDS3(dsOppxml, "ValueDt", strInputDate, 1, 0)
                FnAssignToDS3(dsOppxml, "AvailDt", strInputDate, 1, 0)
                ' Narration and in-favour-of are set to a single space rather than an empty
                ' string.
                FnAssignToDS3(dsOppxml, "Narration", " ", 1, 0)
                FnAssignToDS3(dsOppxml, "Realised", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat"), 1, 0)
                FnAssignToDS3(dsOppxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                FnAssignToDS3(dsOppxml, "GrdRecStatus", "I", 1, 0)
                FnAssignToDS3(dsOppxml, "HdrUnqID", row("HdrUnqID"), 1, 0)
                FnAssignToDS3(dsOppxml, "InsGrpSlNo", row("InsGrpSlNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpID", row("MnLdgrInsGrpID"), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpSlNo", row("MnLdgrInsGrpSlNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "Ldgr", row("Ldgr"), 1, 0)
                FnAssignToDS3(dsOppxml, "BRDID", ds.Tables(0).Rows(IntHdrCnt).Item("BRDID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnType", row("TxnType"), 1, 0)

            End With
            ' Exit Function makes the normal path return True without falling into the Catch
            ' handler.
            FnFormOppCommLdgr = True
            Exit Function
        Catch ex As Exception
            ' The failed instrument is recorded by InstrNo from shared state, not by anything in
            ' dsOppxml.
            ProcFailedInstrNo(InstrNo)
            FnFormOppCommLdgr = False
        End Try
    End Function
#End Region

#Region "Function to Form Del Opp for Out Behavious Charge Detail"
    ''' <summary>
    ''' Follows the same steps as the commission builder, but reads its templates from dsOBChrg and
    ''' its amount from dblOBChrg. The same preconditions apply: the named tables must be absent and
    ''' each source table must have at least two rows.
    ''' </summary>
    Private Function FnFormOppOBChrgLdgr(ByRef dsOppxml As DataSet) As Boolean
        Dim clm As DataColumnCollection
        Dim rowDetl As DataRow
        Dim TmpRow As DataRow
        Dim strDbCr(2) As String

        Try
            dsOppxml.Tables.Add("HeaderLdgr")
            TmpRow = dsOppxml.Tables("HeaderLdgr").NewRow
            dsOppxml.Tables("HeaderLdgr").Rows.Add(TmpRow)
            clm = dsOppxml.Tables("HeaderLdgr").Columns

            ' Zero-based index, so this is the second row of dsOBChrg.Tables(0).
            rowDetl = dsOBChrg.Tables(0).Rows(1)
            With clm
                FnAssignToDS2(dsOppxml, "BrID", rowDetl("BrID"), 0)
                FnAssignToDS2(dsOppxml, "PrdID", rowDetl("PrdID"), 0)
                FnAssignToDS2(dsOppxml, "AcctID", rowDetl("AcctID"), 0)
                FnAssignToDS2(dsOppxml, "OprBrID", rowDetl("OprBrID"), 0)
                FnAssignToDS2(dsOppxml, "TxnID", rowDetl("TxnID"), 0)
                FnAssignToDS2(dsOppxml, "FASTxnID", rowDetl("FASTxnID"), 0)
                FnAssignToDS2(dsOppxml, "InsGrpID", rowDetl("InsGrpID"), 0)
                FnAssignToDS2(dsOppxml, "OprType", rowDetl("OprType"), 0)
                FnAssignToDS2(dsOppxml, "OprID", rowDetl("OprID"), 0)
                FnAssignToDS2(dsOppxml, "BusnsDt", strBusnDt, 0)
                FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                FnAssignToDS2(dsOppxml, "LstApprvdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "LstApprvdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "Approve", "0", 0)
                FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                FnAssignToDS2(dsOppxml, "HdrUnqID", "1", 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", rowDetl("MnLdgrInsGrpID"), 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", rowDetl("MnLdgrInsGrpSlNo"), 0)
                FnAssignToDS2(dsOppxml, "FrmIDH", rowDetl("FrmIDH"), 0)
                FnAssignToDS2(dsOppxml, "Ldgr", rowDetl("Ldgr"), 0)
                FnAssignToDS2(dsOppxml, "TxnSrc", rowDetl("TxnSrc"), 0)
                FnAssignToDS2(dsOppxml, "CrtdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "CrtdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "RVersion", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBrId", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBusnsDt", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevTxnId", "", 0)
                FnAssignToDS2(dsOppxml, "SunReversed", "", 0)
            End With

            dsOppxml.Tables.Add("DetailLdgr")
            TmpRow = dsOppxml.Tables("DetailLdgr").NewRow
            dsOppxml.Tables("DetailLdgr").Rows.Add(TmpRow)
            clm = dsOppxml.Tables("DetailLdgr").Columns
            ' This is the second row of dsOBChrg.Tables(1); the detail template is separate from
            ' the header template.
            rowDetl = dsOBChrg.Tables(1).Rows(1)
            With clm
                FnAssignToDS3(dsOppxml, "TxnIDSubSlNo", "1", 1, 0)
                FnAssignToDS3(dsOppxml, "OptnType", rowDetl("OptnType"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnTypeID", rowDetl("OptnTypeID"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnName", rowDetl("GLHeadName"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnID", rowDetl("GLHeadID"), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntID", rowDetl("SetlmntID"), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntOptnName", rowDetl("SetlmntOptnName"), 1, 0)
                ' The amount is the only value taken from shared state instead of the template.
                FnAssignToDS3(dsOppxml, "Amount", dblOBChrg, 1, 0)
                FnAssignToDS3(dsOppxml, "TxnID", rowDetl("TxnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "FASTxnID", rowDetl("FASTxnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "ContraOprtnID", rowDetl("ContraOprtnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnBrID", rowDetl("TxnBrID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnPrdID", rowDetl("TxnPrdID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnACNo", rowDetl("TxnACNo"), 1, 0)
                ' These instrument fields also come from row IntHdrCnt of ds.Tables(0).
                FnAssignToDS3(dsOppxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnInFavourof", " ", 1, 0)
                FnAssignToDS3(dsOppxml, "ValueDt", strInputDate, 1, 0)
                FnAssignToDS3(dsOppxml, "AvailDt", strInputDate, 1, 0)
                FnAssignToDS3(dsOppxml, "Narration", " ", 1, 0)
                FnAssignToDS3(dsOppxml, "Realised", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat"), 1, 0)
                FnAssignToDS3(dsOppxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                FnAssignToDS3(dsOppxml, "GrdRecStatus", "I", 1, 0)
                FnAssignToDS3(dsOppxml, "HdrUnqID", rowDetl("HdrUnqID"), 1, 0)
                FnAssignToDS3(dsOppxml, "InsGrpSlNo", rowDetl("InsGrpSlNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpID", rowDetl("MnLdgrInsGrpID"), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpSlNo", rowDetl("MnLdgrInsGrpSlNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "Ldgr", rowDetl("Ldgr"), 1, 0)
                ' Unlike the commission builder, no BRDID column is written on this detail row.
                FnAssignToDS3(dsOppxml, "TxnType", rowDetl("TxnType"), 1, 0)

            End With

            FnFormOppOBChrgLdgr = True
            Exit Function
        Catch ex As Exception
            ' Reports the same InstrNo as the commission builder and returns False.
            ProcFailedInstrNo(InstrNo)
            FnFormOppOBChrgLdgr = False
        End Try
    End Function
#End Region

#Region "Function to Form Opp Ledger for Pre-Close Charge Detail"
    ''' <summary>
    ''' Appends one detail row to the existing DetailLdgr table in dsxml, with its amount taken from
    ''' drPC("OverDueAmt"), and returns True. If DetailLdgr does not exist, the name lookup returns
    ''' Nothing, the call throws, and the function returns False. Calling it once for each charge
    ''' row adds one row per call.
    ''' </summary>
    Private Function FnFormPreCloseChrgDet(ByRef dsxml As DataSet, ByVal drPC As DataRow) As Boolean
        Dim clm As DataColumnCollection
        Dim row As DataRow
        Dim cnt As Integer

        Try
            ' The count is read before the add, so cnt is the index of the new row. For example,
            ' with 2 existing rows cnt is 2 and the new row lands at index 2, which is the row the
            ' FnAssignToDS3 calls target.
            cnt = dsxml.Tables("DetailLdgr").Rows.Count

            row = dsxml.Tables("DetailLdgr").NewRow
            dsxml.Tables("DetailLdgr").Rows.Add(row)
            clm = dsxml.Tables("DetailLdgr").Columns
            With clm
                FnAssignToDS3(dsxml, "OptnType", drPC("OptnType"), 1, cnt)
                FnAssignToDS3(dsxml, "OptnTypeID", drPC("OptnTypeID"), 1, cnt)
                FnAssignToDS3(dsxml, "OptnName", drPC("GlHeadName"), 1, cnt)
                FnAssignToDS3(dsxml, "OptnID", drPC("GLHeadId"), 1, cnt)
                ' The debit or credit indicator in GLHeadIDCD on the charge row becomes the
                ' transaction type.
                FnAssignToDS3(dsxml, "TxnType", drPC("GLHeadIDCD"), 1, cnt)
                ' The sub-serial is left empty here, whereas the one-row builders set it to "1".
                FnAssignToDS3(dsxml, "TxnIDSubSlNo", "", 1, cnt)
                ' The settlement values come from class-level fields, not from drPC, so they are
                ' the same for every row appended in a run.
                FnAssignToDS3(dsxml, "SetlmntID", SetlmntID, 1, cnt)
                FnAssignToDS3(dsxml, "SetlmntOptnName", SetlmntOptnName, 1, cnt)
                FnAssignToDS3(dsxml, "Amount", drPC("OverDueAmt"), 1, cnt)
                FnAssignToDS3(dsxml, "TxnID", strTxnID, 1, cnt)
                ' FASTxnID and, below, MnLdgrInsGrpID both take strInsGrpID.
                FnAssignToDS3(dsxml, "FASTxnID", strInsGrpID, 1, cnt)
                ' The contra operation and the transaction account fields come from row j of
                ' dsnew.Tables(0), so j must be set to the matching account link row before the
                ' call.
                FnAssignToDS3(dsxml, "ContraOprtnID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 1, cnt)
                FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, cnt)
                FnAssignToDS3(dsxml, "TxnBrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 1, cnt)
                FnAssignToDS3(dsxml, "TxnPrdID", dsnew.Tables(0).Rows(j).Item("PrdID"), 1, cnt)
                FnAssignToDS3(dsxml, "TxnACNo", dsnew.Tables(0).Rows(j).Item("AcctID"), 1, cnt)
                ' The instrument fields use row i of ds.Tables(0) rather than IntHdrCnt, so the
                ' caller's i must point at the current instrument.
                FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(i).Item("InstrNo"), 1, cnt)
                FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(i).Item("InstrStatDt"), 1, cnt)
                FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(i).Item("DrawnBnk"), 1, cnt)
                FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(i).Item("DrawnBr"), 1, cnt)
                FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, cnt)
                FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, cnt)
                FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, cnt)
                FnAssignToDS3(dsxml, "Narration", " ", 1, cnt)
                FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(i).Item("InstrStat"), 1, cnt)
                FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(i).Item("InstrStatDt"), 1, cnt)
                ' The header link, group serial, main-ledger serial and ledger code are fixed
                ' literals ("1", "1", "0", "LON") and are not read from the charge row.
                FnAssignToDS3(dsxml, "HdrUnqID", "1", 1, cnt)
                FnAssignToDS3(dsxml, "InsGrpSlNo", "1", 1, cnt)
                FnAssignToDS3(dsxml, "MnLdgrInsGrpID", strInsGrpID, 1, cnt)
                FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", "0", 1, cnt)
                FnAssignToDS3(dsxml, "Ldgr", "LON", 1, cnt)

            End With
            FnFormPreCloseChrgDet = True
            Exit Function
        Catch ex As Exception
            ' Partial values already written to the appended row stay in DetailLdgr when this path
            ' runs.
            ProcFailedInstrNo(InstrNo)
            FnFormPreCloseChrgDet = False
        End Try
    End Function
#End Region

End Class
End Namespace
