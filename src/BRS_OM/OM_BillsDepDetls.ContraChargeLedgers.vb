' Builds in-memory ledger postings for bill deposits as DataSet tables. The first two functions
' each add a HeaderLdgr table and a DetailLdgr table to an empty DataSet and fill one row in each.
' The commission function copies from template voucher rows in dsComm and the other from dsOBChrg,
' with the amount taken from dblCommChrg or dblOBChrg. The pre-closure function instead appends
' one more detail row to a DetailLdgr table that must already exist. All three read shared class
' state for the current instrument, dates and user, and on any exception report InstrNo through
' ProcFailedInstrNo and return False.
Imports WELNONO.BRS_OM
Imports WELNONOFRW.BatchProcs
Imports System.Data.SqlClient
Imports DAL_BRS.DAL
Imports DAL_BRS
Imports WELNONOFRW.GenProcs
Imports WELNONO.BRS_MasterBR.EODBRS
Imports WELNONO.BRS_MasterBR
Imports DAL_LOANS
Imports BL_BRS


Namespace BRS_OM
    Partial Public Class OM_BillsDepDetls

#Region "Deposit Creation"
        ''' <summary>
        ''' Fills dsOppxml with one header row and one detail row for the commission charge. Header
        ''' fields come from the second row of dsComm.Tables(0) and detail fields from the second
        ''' row of dsComm.Tables(1). Instrument details come from the row of ds.Tables(0) selected
        ''' by IntHdrCnt. Returns True when every assignment succeeds.
        ''' </summary>
        Private Function FnFormOppCommLdgr(ByRef dsOppxml As DataSet) As Boolean
            Dim dcols As DataColumnCollection
            Dim drnewrow As DataRow
            Dim drvoucher As DataRow


            Dim strary(2) As String
            Try

                ' DataTableCollection.Add throws if dsOppxml already holds a table named
                ' HeaderLdgr, so the caller must pass a DataSet without these tables. The new
                ' table starts with no columns.
                dsOppxml.Tables.Add("HeaderLdgr")
                ' Exactly one row is added, and each FnAssignToDS2 call below passes 0 as its last
                ' argument, the index of that row.
                drnewrow = dsOppxml.Tables("HeaderLdgr").NewRow()
                dsOppxml.Tables("HeaderLdgr").Rows.Add(drnewrow)
                dcols = dsOppxml.Tables("HeaderLdgr").Columns
                ' Rows(1) is the second row, so dsComm.Tables(0) needs at least two rows. With
                ' fewer, the index throws and the catch path returns False.
                drvoucher = dsComm.Tables(0).Rows(1)
                With dcols
                    FnAssignToDS2(dsOppxml, "BrID", drvoucher("BrID"), 0)
                    FnAssignToDS2(dsOppxml, "PrdID", drvoucher("PrdID"), 0)
                    FnAssignToDS2(dsOppxml, "AcctID", drvoucher("AcctID"), 0)
                    FnAssignToDS2(dsOppxml, "OprBrID", drvoucher("OprBrID"), 0)
                    FnAssignToDS2(dsOppxml, "TxnID", drvoucher("TxnID"), 0)
                    FnAssignToDS2(dsOppxml, "FASTxnID", drvoucher("FASTxnID"), 0)
                    FnAssignToDS2(dsOppxml, "InsGrpID", drvoucher("InsGrpID"), 0)
                    FnAssignToDS2(dsOppxml, "OprType", drvoucher("OprType"), 0)
                    FnAssignToDS2(dsOppxml, "OprID", drvoucher("OprID"), 0)
                    ' The business date, creator and approval stamps come from class fields, not
                    ' from the voucher. They must be set before this runs.
                    FnAssignToDS2(dsOppxml, "BusnsDt", strBusnDt, 0)
                    ' The status, currency, approval flags and HdrUnqID of 1 are fixed constants.
                    ' The four reversal fields and RVersion are left as empty strings.
                    FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                    FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                    FnAssignToDS2(dsOppxml, "LstApprvdBy", strUsrID, 0)
                    FnAssignToDS2(dsOppxml, "LstApprvdDt", strCrtdDt, 0)
                    FnAssignToDS2(dsOppxml, "Approve", "0", 0)
                    FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                    FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                    FnAssignToDS2(dsOppxml, "HdrUnqID", 1, 0)
                    FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", drvoucher("MnLdgrInsGrpID"), 0)
                    FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", drvoucher("MnLdgrInsGrpSlNo"), 0)
                    FnAssignToDS2(dsOppxml, "FrmIDH", drvoucher("FrmIDH"), 0)
                    FnAssignToDS2(dsOppxml, "Ldgr", drvoucher("Ldgr"), 0)
                    FnAssignToDS2(dsOppxml, "TxnSrc", drvoucher("TxnSrc"), 0)
                    FnAssignToDS2(dsOppxml, "CrtdDt", strCrtdDt, 0)
                    FnAssignToDS2(dsOppxml, "CrtdBy", strUsrID, 0)
                    FnAssignToDS2(dsOppxml, "RVersion", "", 0)
                    FnAssignToDS2(dsOppxml, "SunRevBrId", "", 0)
                    FnAssignToDS2(dsOppxml, "SunRevBusnsDt", "", 0)
                    FnAssignToDS2(dsOppxml, "SunRevTxnId", "", 0)
                    FnAssignToDS2(dsOppxml, "SunReversed", "", 0)
                End With
                ' DetailLdgr is added after HeaderLdgr. If the detail step fails, HeaderLdgr stays
                ' in dsOppxml already filled, so a False result can leave a partly built DataSet.
                dsOppxml.Tables.Add("DetailLdgr")
                drnewrow = dsOppxml.Tables("DetailLdgr").NewRow()
                dsOppxml.Tables("DetailLdgr").Rows.Add(drnewrow)
                dcols = dsOppxml.Tables("DetailLdgr").Columns
                ' The second row of dsComm.Tables(1) is the detail template and must exist, just
                ' as for the header.
                drvoucher = dsComm.Tables(1).Rows(1)
                With dcols
                    ' TxnIDSubSlNo is fixed at 1 because this ledger holds a single detail line.
                    FnAssignToDS3(dsOppxml, "TxnIDSubSlNo", 1, 1, 0)
                    FnAssignToDS3(dsOppxml, "OptnType", drvoucher("OptnType"), 1, 0)
                    FnAssignToDS3(dsOppxml, "OptnTypeID", drvoucher("OptnTypeID"), 1, 0)
                    ' The voucher's GLHeadName and GLHeadID columns become OptnName and OptnID.
                    FnAssignToDS3(dsOppxml, "OptnName", drvoucher("GLHeadName"), 1, 0)
                    FnAssignToDS3(dsOppxml, "OptnID", drvoucher("GLHeadID"), 1, 0)
                    FnAssignToDS3(dsOppxml, "SetlmntID", drvoucher("SetlmntID"), 1, 0)
                    FnAssignToDS3(dsOppxml, "SetlmntOptnName", drvoucher("SetlmntOptnName"), 1, 0)
                    ' The amount comes from the class field dblCommChrg, not from the template
                    ' row, so it must hold the computed commission before this call.
                    FnAssignToDS3(dsOppxml, "Amount", dblCommChrg, 1, 0)
                    FnAssignToDS3(dsOppxml, "TxnID", drvoucher("TxnID"), 1, 0)
                    FnAssignToDS3(dsOppxml, "FASTxnID", drvoucher("FASTxnID"), 1, 0)
                    FnAssignToDS3(dsOppxml, "ContraOprtnID", drvoucher("ContraOprtnID"), 1, 0)
                    FnAssignToDS3(dsOppxml, "TxnBrID", drvoucher("TxnBrID"), 1, 0)
                    FnAssignToDS3(dsOppxml, "TxnPrdID", drvoucher("TxnPrdID"), 1, 0)
                    FnAssignToDS3(dsOppxml, "TxnACNo", drvoucher("TxnACNo"), 1, 0)
                    ' Cheque number, drawee bank and branch, and realisation status come from the
                    ' current instrument row ds.Tables(0).Rows(IntHdrCnt). IntHdrCnt must point at
                    ' the instrument being processed.
                    FnAssignToDS3(dsOppxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt)("InstrNo"), 1, 0)
                    ' InstrStatDt serves as both the cheque date here and RealisedDt below.
                    FnAssignToDS3(dsOppxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, 0)
                    FnAssignToDS3(dsOppxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt)("DrawnBnk"), 1, 0)
                    FnAssignToDS3(dsOppxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt)("DrawnBr"), 1, 0)
                    FnAssignToDS3(dsOppxml, "TxnInFavourof", " ", 1, 0)
                    ' ValueDt and AvailDt are both set to strInputDate.
                    FnAssignToDS3(dsOppxml, "ValueDt", strInputDate, 1, 0)
                    FnAssignToDS3(dsOppxml, "AvailDt", strInputDate, 1, 0)
                    FnAssignToDS3(dsOppxml, "Narration", " ", 1, 0)
                    FnAssignToDS3(dsOppxml, "Realised", ds.Tables(0).Rows(IntHdrCnt)("InstrStat"), 1, 0)
                    FnAssignToDS3(dsOppxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, 0)
                    FnAssignToDS3(dsOppxml, "GrdRecStatus", "I", 1, 0)
                    FnAssignToDS3(dsOppxml, "HdrUnqID", drvoucher("HdrUnqID"), 1, 0)
                    FnAssignToDS3(dsOppxml, "InsGrpSlNo", drvoucher("InsGrpSlNo"), 1, 0)
                    FnAssignToDS3(dsOppxml, "MnLdgrInsGrpID", drvoucher("MnLdgrInsGrpID"), 1, 0)
                    FnAssignToDS3(dsOppxml, "MnLdgrInsGrpSlNo", drvoucher("MnLdgrInsGrpSlNo"), 1, 0)
                    FnAssignToDS3(dsOppxml, "Ldgr", drvoucher("Ldgr"), 1, 0)
                    ' BRDID is copied from the instrument row. Only this commission version
                    ' assigns it.
                    FnAssignToDS3(dsOppxml, "BRDID", ds.Tables(0).Rows(IntHdrCnt)("BRDID"), 1, 0)
                    FnAssignToDS3(dsOppxml, "TxnType", drvoucher("TxnType"), 1, 0)
                End With
                Return True
            Catch ex As Exception
                ' Any failure, including a missing template row or a duplicate table, is reported
                ' against the current InstrNo before returning False.
                ProcFailedInstrNo(InstrNo)
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Same layout as FnFormOppCommLdgr, but the template rows come from dsOBChrg and the
        ''' detail amount from dblOBChrg. Its detail row omits BRDID. The same preconditions apply:
        ''' dsOppxml must lack both tables, and each dsOBChrg table must have at least two rows.
        ''' </summary>
        Private Function FnFormOppOBChrgLdgr(ByRef dsOppxml As DataSet) As Boolean
            Dim dcols As DataColumnCollection
            Dim drnewrow As DataRow
            Dim drvoucher As DataRow

            Dim strary(2) As String
            Try

                dsOppxml.Tables.Add("HeaderLdgr")
                drnewrow = dsOppxml.Tables("HeaderLdgr").NewRow()
                dsOppxml.Tables("HeaderLdgr").Rows.Add(drnewrow)
                dcols = dsOppxml.Tables("HeaderLdgr").Columns
                ' Second row of dsOBChrg.Tables(0). An index failure here ends in the catch block
                ' with nothing added except the empty HeaderLdgr row.
                drvoucher = dsOBChrg.Tables(0).Rows(1)
                With dcols
                    FnAssignToDS2(dsOppxml, "BrID", drvoucher("BrID"), 0)
                    FnAssignToDS2(dsOppxml, "PrdID", drvoucher("PrdID"), 0)
                    FnAssignToDS2(dsOppxml, "AcctID", drvoucher("AcctID"), 0)
                    FnAssignToDS2(dsOppxml, "OprBrID", drvoucher("OprBrID"), 0)
                    FnAssignToDS2(dsOppxml, "TxnID", drvoucher("TxnID"), 0)
                    FnAssignToDS2(dsOppxml, "FASTxnID", drvoucher("FASTxnID"), 0)
                    FnAssignToDS2(dsOppxml, "InsGrpID", drvoucher("InsGrpID"), 0)
                    FnAssignToDS2(dsOppxml, "OprType", drvoucher("OprType"), 0)
                    FnAssignToDS2(dsOppxml, "OprID", drvoucher("OprID"), 0)
                    FnAssignToDS2(dsOppxml, "BusnsDt", strBusnDt, 0)
                    FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                    FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                    FnAssignToDS2(dsOppxml, "LstApprvdBy", strUsrID, 0)
                    FnAssignToDS2(dsOppxml, "LstApprvdDt", strCrtdDt, 0)
                    FnAssignToDS2(dsOppxml, "Approve", "0", 0)
                    FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                    FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                    FnAssignToDS2(dsOppxml, "HdrUnqID", 1, 0)
                    FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", drvoucher("MnLdgrInsGrpID"), 0)
                    FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", drvoucher("MnLdgrInsGrpSlNo"), 0)
                    FnAssignToDS2(dsOppxml, "FrmIDH", drvoucher("FrmIDH"), 0)
                    FnAssignToDS2(dsOppxml, "Ldgr", drvoucher("Ldgr"), 0)
                    FnAssignToDS2(dsOppxml, "TxnSrc", drvoucher("TxnSrc"), 0)
                    FnAssignToDS2(dsOppxml, "CrtdDt", strCrtdDt, 0)
                    FnAssignToDS2(dsOppxml, "CrtdBy", strUsrID, 0)
                    FnAssignToDS2(dsOppxml, "RVersion", "", 0)
                    FnAssignToDS2(dsOppxml, "SunRevBrId", "", 0)
                    FnAssignToDS2(dsOppxml, "SunRevBusnsDt", "", 0)
                    FnAssignToDS2(dsOppxml, "SunRevTxnId", "", 0)
                    FnAssignToDS2(dsOppxml, "SunReversed", "", 0)
                End With
                dsOppxml.Tables.Add("DetailLdgr")
                drnewrow = dsOppxml.Tables("DetailLdgr").NewRow()
                dsOppxml.Tables("DetailLdgr").Rows.Add(drnewrow)
                dcols = dsOppxml.Tables("DetailLdgr").Columns
                ' Second row of dsOBChrg.Tables(1) supplies the detail fields. HeaderLdgr is
                ' already filled at this point.
                drvoucher = dsOBChrg.Tables(1).Rows(1)
                With dcols
                    FnAssignToDS3(dsOppxml, "TxnIDSubSlNo", 1, 1, 0)
                    FnAssignToDS3(dsOppxml, "OptnType", drvoucher("OptnType"), 1, 0)
                    FnAssignToDS3(dsOppxml, "OptnTypeID", drvoucher("OptnTypeID"), 1, 0)
                    FnAssignToDS3(dsOppxml, "OptnName", drvoucher("GLHeadName"), 1, 0)
                    FnAssignToDS3(dsOppxml, "OptnID", drvoucher("GLHeadID"), 1, 0)
                    FnAssignToDS3(dsOppxml, "SetlmntID", drvoucher("SetlmntID"), 1, 0)
                    FnAssignToDS3(dsOppxml, "SetlmntOptnName", drvoucher("SetlmntOptnName"), 1, 0)
                    ' The amount is the class field dblOBChrg, so the charge must be computed
                    ' before this call.
                    FnAssignToDS3(dsOppxml, "Amount", dblOBChrg, 1, 0)
                    FnAssignToDS3(dsOppxml, "TxnID", drvoucher("TxnID"), 1, 0)
                    FnAssignToDS3(dsOppxml, "FASTxnID", drvoucher("FASTxnID"), 1, 0)
                    FnAssignToDS3(dsOppxml, "ContraOprtnID", drvoucher("ContraOprtnID"), 1, 0)
                    FnAssignToDS3(dsOppxml, "TxnBrID", drvoucher("TxnBrID"), 1, 0)
                    FnAssignToDS3(dsOppxml, "TxnPrdID", drvoucher("TxnPrdID"), 1, 0)
                    FnAssignToDS3(dsOppxml, "TxnACNo", drvoucher("TxnACNo"), 1, 0)
                    ' Instrument fields again come from ds.Tables(0).Rows(IntHdrCnt), the same row
                    ' the commission ledger uses.
                    FnAssignToDS3(dsOppxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt)("InstrNo"), 1, 0)
                    FnAssignToDS3(dsOppxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, 0)
                    FnAssignToDS3(dsOppxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt)("DrawnBnk"), 1, 0)
                    FnAssignToDS3(dsOppxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt)("DrawnBr"), 1, 0)
                    FnAssignToDS3(dsOppxml, "TxnInFavourof", " ", 1, 0)
                    FnAssignToDS3(dsOppxml, "ValueDt", strInputDate, 1, 0)
                    FnAssignToDS3(dsOppxml, "AvailDt", strInputDate, 1, 0)
                    FnAssignToDS3(dsOppxml, "Narration", " ", 1, 0)
                    FnAssignToDS3(dsOppxml, "Realised", ds.Tables(0).Rows(IntHdrCnt)("InstrStat"), 1, 0)
                    FnAssignToDS3(dsOppxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, 0)
                    FnAssignToDS3(dsOppxml, "GrdRecStatus", "I", 1, 0)
                    FnAssignToDS3(dsOppxml, "HdrUnqID", drvoucher("HdrUnqID"), 1, 0)
                    FnAssignToDS3(dsOppxml, "InsGrpSlNo", drvoucher("InsGrpSlNo"), 1, 0)
                    FnAssignToDS3(dsOppxml, "MnLdgrInsGrpID", drvoucher("MnLdgrInsGrpID"), 1, 0)
                    FnAssignToDS3(dsOppxml, "MnLdgrInsGrpSlNo", drvoucher("MnLdgrInsGrpSlNo"), 1, 0)
                    FnAssignToDS3(dsOppxml, "Ldgr", drvoucher("Ldgr"), 1, 0)
                    FnAssignToDS3(dsOppxml, "TxnType", drvoucher("TxnType"), 1, 0)
                End With
                Return True
            Catch ex As Exception
                ' Failures are recorded against InstrNo and signalled to the caller only through
                ' the False result.
                ProcFailedInstrNo(InstrNo)
                Return False
            End Try
        End Function
#End Region

#Region "FormPreCloseChrgDet"
        ''' <summary>
        ''' Appends one pre-closure charge line to the existing DetailLdgr table of dsxml. GL head
        ''' fields and the overdue amount come from drPC. Account fields come from
        ''' dsnew.Tables(0).Rows(j) and instrument fields from ds.Tables(0).Rows(i), so j and i must
        ''' point at the current link and instrument. If DetailLdgr is absent, the lookup returns
        ''' Nothing and the catch path returns False.
        ''' </summary>
        Private Function FnFormPreCloseChrgDet(ByRef dsxml As DataSet, ByVal drPC As DataRow) As Boolean
            Dim dcols As DataColumnCollection
            Dim drnewrow As DataRow
            Dim cnt As Integer
            Try
                'Adding record in Detailed level for Charges Pre Closure
                cnt = dsxml.Tables("DetailLdgr").Rows.Count
                ' cnt was read before this add, so it equals the new row's zero-based index. For
                ' example, two existing rows give cnt = 2, the index the new row receives. Every
                ' assignment below passes cnt as its last argument.
                drnewrow = dsxml.Tables("DetailLdgr").NewRow()
                dsxml.Tables("DetailLdgr").Rows.Add(drnewrow)
                dcols = dsxml.Tables("DetailLdgr").Columns

                With dcols
                    FnAssignToDS3(dsxml, "OptnType", drPC("OptnType"), 1, cnt)
                    FnAssignToDS3(dsxml, "OptnTypeID", drPC("OptnTypeID"), 1, cnt)
                    FnAssignToDS3(dsxml, "OptnName", drPC("GlHeadName"), 1, cnt)
                    FnAssignToDS3(dsxml, "OptnID", drPC("GLHeadId"), 1, cnt)
                    ' The transaction type is taken from the charge row's GLHeadIDCD column.
                    FnAssignToDS3(dsxml, "TxnType", drPC("GLHeadIDCD"), 1, cnt)
                    ' TxnIDSubSlNo is left as an empty string, unlike the fixed 1 in the
                    ' single-line ledgers above.
                    FnAssignToDS3(dsxml, "TxnIDSubSlNo", "", 1, cnt)
                    ' Settlement values come from the class fields SetlmntID and SetlmntOptnName,
                    ' not from drPC.
                    FnAssignToDS3(dsxml, "SetlmntID", SetlmntID, 1, cnt)
                    FnAssignToDS3(dsxml, "SetlmntOptnName", SetlmntOptnName, 1, cnt)
                    ' The amount posted is the charge's OverDueAmt.
                    FnAssignToDS3(dsxml, "Amount", drPC("OverDueAmt"), 1, cnt)
                    FnAssignToDS3(dsxml, "TxnID", strTxnID, 1, cnt)
                    ' strInsGrpID fills both FASTxnID and MnLdgrInsGrpID below.
                    FnAssignToDS3(dsxml, "FASTxnID", strInsGrpID, 1, cnt)
                    ' The contra operation, branch, product and account all come from row j of
                    ' dsnew.Tables(0).
                    FnAssignToDS3(dsxml, "ContraOprtnID", dsnew.Tables(0).Rows(j)("OprtnId"), 1, cnt)
                    FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, cnt)
                    FnAssignToDS3(dsxml, "TxnBrID", dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), 1, cnt)
                    FnAssignToDS3(dsxml, "TxnPrdID", dsnew.Tables(0).Rows(j)("PrdID"), 1, cnt)
                    FnAssignToDS3(dsxml, "TxnACNo", dsnew.Tables(0).Rows(j)("AcctID"), 1, cnt)
                    ' Instrument details use index i, not IntHdrCnt as the other two functions do.
                    FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(i)("InstrNo"), 1, cnt)
                    FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(i)("InstrStatDt"), 1, cnt)
                    FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(i)("DrawnBnk"), 1, cnt)
                    FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(i)("DrawnBr"), 1, cnt)
                    FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, cnt)
                    FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, cnt)
                    FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, cnt)
                    FnAssignToDS3(dsxml, "Narration", " ", 1, cnt)
                    FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(i)("InstrStat"), 1, cnt)
                    FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(i)("InstrStatDt"), 1, cnt)
                    ' HdrUnqID and InsGrpSlNo are fixed at 1, and MnLdgrInsGrpSlNo at 0.
                    FnAssignToDS3(dsxml, "HdrUnqID", 1, 1, cnt)
                    FnAssignToDS3(dsxml, "InsGrpSlNo", 1, 1, cnt)
                    FnAssignToDS3(dsxml, "MnLdgrInsGrpID", strInsGrpID, 1, cnt)
                    FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", 0, 1, cnt)
                    ' The ledger code is the constant "LON" rather than a value copied from a
                    ' template row.
                    FnAssignToDS3(dsxml, "Ldgr", "LON", 1, cnt)
                End With
                Return True
            Catch ex As Exception
                ' On failure, the new row may already be in DetailLdgr with only some fields set
                ' when False is returned.
                ProcFailedInstrNo(InstrNo)
                Return False
            End Try
        End Function
#End Region

    End Class
End Namespace
