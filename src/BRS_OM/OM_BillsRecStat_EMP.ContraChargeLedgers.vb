' Builds ledger posting data for a bills instrument by filling caller-supplied DataSets with
' HeaderLdgr and DetailLdgr tables. FnFormOppCommLdgr and FnFormOppOBChrgLdgr each create both
' tables with a single row, and copy ledger identifiers from the second row of a template DataSet
' (dsComm or dsOBChrg). FnFormPreCloseChrgDet adds one more detail row to a DetailLdgr table that
' must already exist. Instrument details come from ds.Tables(0) at the shared IntHdrCnt or j
' index, and dates, user and amounts come from class fields, so those fields must be set before
' any call. Failures are not thrown: each method calls ProcFailedInstrNo with the current InstrNo
' and returns False.
Imports System.Data.SqlClient
Imports DL = DAL_BRS.DAL_BRS
Imports TT = TTDataAccess.DataAccess
Imports WELNONOFRW.DAL
Imports TTTransactions = WELNONOFRW.Transactions
Imports BL = BL_BRS.BL_BRS
Imports OMREP = OM_Reports.OM_REPORTS
Imports WELNONOFRW

Namespace BRS_OM
Partial Public Class OM_BillsRecStat_EMP
    ''' <summary>
    ''' Fills dsOppxml with a one-row header and a one-row detail for the dsComm contra entry and
    ''' returns True. Header values go through FnAssignToDS2 with 0 as the last argument. Detail
    ''' values go through FnAssignToDS3 with 1, 0 as the last arguments.
    ''' </summary>
    Private Function FnFormOppCommLdgr(ByRef dsOppxml As DataSet) As Boolean
        Dim msg As String() = New String(2) {}
        Try
            ' DataTableCollection.Add throws DuplicateNameException if dsOppxml already holds a
            ' HeaderLdgr table, so the method only works on a DataSet that has not been filled
            ' yet, and a retry on the same DataSet fails the same way.
            dsOppxml.Tables.Add("HeaderLdgr")
            Dim drHdrLdgr As DataRow
            drHdrLdgr = dsOppxml.Tables("HeaderLdgr").NewRow()
            ' The empty row is attached before any value is written. If a later step throws, the
            ' caller is left with a DataSet that has some tables, rows or values filled and others
            ' not, so the Boolean result must be checked before using dsOppxml.
            dsOppxml.Tables("HeaderLdgr").Rows.Add(drHdrLdgr)
            Dim HDrTbl As DataColumnCollection
            HDrTbl = dsOppxml.Tables("HeaderLdgr").Columns
            ' Index 1 is the second row of the first table. A template with fewer than two rows
            ' throws IndexOutOfRangeException, which leads to the failure path below.
            Dim drHDrCommLdgr As DataRow = dsComm.Tables(0).Rows(1)
            With HDrTbl
                FnAssignToDS2(dsOppxml, "BrID", drHDrCommLdgr("BrID"), 0)
                FnAssignToDS2(dsOppxml, "PrdID", drHDrCommLdgr("PrdID"), 0)
                FnAssignToDS2(dsOppxml, "AcctID", drHDrCommLdgr("AcctID"), 0)
                FnAssignToDS2(dsOppxml, "OprBrID", drHDrCommLdgr("OprBrID"), 0)
                FnAssignToDS2(dsOppxml, "TxnID", drHDrCommLdgr("TxnID"), 0)
                FnAssignToDS2(dsOppxml, "FASTxnID", drHDrCommLdgr("FASTxnID"), 0)
                FnAssignToDS2(dsOppxml, "InsGrpID", drHDrCommLdgr("InsGrpID"), 0)
                FnAssignToDS2(dsOppxml, "OprType", drHDrCommLdgr("OprType"), 0)
                FnAssignToDS2(dsOppxml, "OprID", drHDrCommLdgr("OprID"), 0)
                ' Business date, creation date and user come from class fields, not from the
                ' template row. The same strCrtdDt and strUsrID are used for both the approval and
                ' the creation columns.
                FnAssignToDS2(dsOppxml, "BusnsDt", strBusnDt, 0)
                ' These header flags and the INR currency are fixed literals. They do not depend
                ' on either source row.
                FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                FnAssignToDS2(dsOppxml, "LstApprvdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "LstApprvdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "Approve", "0", 0)
                FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                FnAssignToDS2(dsOppxml, "HdrUnqID", CStr(1), 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", drHDrCommLdgr("MnLdgrInsGrpID"), 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", drHDrCommLdgr("MnLdgrInsGrpSlNo"), 0)
                FnAssignToDS2(dsOppxml, "FrmIDH", drHDrCommLdgr("FrmIDH"), 0)
                FnAssignToDS2(dsOppxml, "Ldgr", drHDrCommLdgr("Ldgr"), 0)
                FnAssignToDS2(dsOppxml, "TxnSrc", drHDrCommLdgr("TxnSrc"), 0)
                FnAssignToDS2(dsOppxml, "CrtdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "CrtdBy", strUsrID, 0)
                ' The four Sun columns and RVersion are written as empty strings.
                FnAssignToDS2(dsOppxml, "RVersion", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBrId", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBusnsDt", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevTxnId", "", 0)
                FnAssignToDS2(dsOppxml, "SunReversed", "", 0)
            End With

            ' Built the same way as the header: an empty table, then one row attached before any
            ' values are assigned.
            dsOppxml.Tables.Add("DetailLdgr")

            Dim drDetailLdgr As DataRow
            drDetailLdgr = dsOppxml.Tables("DetailLdgr").NewRow()
            dsOppxml.Tables("DetailLdgr").Rows.Add(drDetailLdgr)
            Dim DetailTbl As DataColumnCollection
            DetailTbl = dsOppxml.Tables("DetailLdgr").Columns
            ' The detail template is the second row of the second table in dsComm, so dsComm needs
            ' at least two tables, each with at least two rows.
            Dim drDtlCommLdgr As DataRow = dsComm.Tables(1).Rows(1)
            With DetailTbl
                FnAssignToDS3(dsOppxml, "TxnIDSubSlNo", CStr(1), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnType", drDtlCommLdgr("OptnType"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnTypeID", drDtlCommLdgr("OptnTypeID"), 1, 0)
                ' The template's GLHeadName and GLHeadID columns are written under the OptnName
                ' and OptnID columns.
                FnAssignToDS3(dsOppxml, "OptnName", drDtlCommLdgr("GLHeadName"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnID", drDtlCommLdgr("GLHeadID"), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntID", drDtlCommLdgr("SetlmntID"), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntOptnName", drDtlCommLdgr("SetlmntOptnName"), 1, 0)
                ' The amount comes from the class field dblCommChrg, not from the template row.
                FnAssignToDS3(dsOppxml, "Amount", dblCommChrg, 1, 0)
                FnAssignToDS3(dsOppxml, "TxnID", drDtlCommLdgr("TxnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "FASTxnID", drDtlCommLdgr("FASTxnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "ContraOprtnID", drDtlCommLdgr("ContraOprtnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnBrID", drDtlCommLdgr("TxnBrID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnPrdID", drDtlCommLdgr("TxnPrdID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnACNo", drDtlCommLdgr("TxnACNo"), 1, 0)
                ' Cheque details come from the current instrument row,
                ' ds.Tables(0).Rows(IntHdrCnt). IntHdrCnt must therefore point at the instrument
                ' being processed when this method is called.
                FnAssignToDS3(dsOppxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt)("InstrNo"), 1, 0)
                ' InstrStatDt feeds both TxnChqDt here and RealisedDt further down.
                FnAssignToDS3(dsOppxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt)("DrawnBnk"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt)("DrawnBr"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnInFavourof", " ", 1, 0)
                ' Value date and availability date are both set to strInputDate.
                FnAssignToDS3(dsOppxml, "ValueDt", strInputDate, 1, 0)
                FnAssignToDS3(dsOppxml, "AvailDt", strInputDate, 1, 0)
                FnAssignToDS3(dsOppxml, "Narration", " ", 1, 0)
                FnAssignToDS3(dsOppxml, "Realised", ds.Tables(0).Rows(IntHdrCnt)("InstrStat"), 1, 0)
                FnAssignToDS3(dsOppxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, 0)
                FnAssignToDS3(dsOppxml, "GrdRecStatus", "I", 1, 0)
                FnAssignToDS3(dsOppxml, "HdrUnqID", drDtlCommLdgr("HdrUnqID"), 1, 0)
                FnAssignToDS3(dsOppxml, "InsGrpSlNo", drDtlCommLdgr("InsGrpSlNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpID", drDtlCommLdgr("MnLdgrInsGrpID"), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpSlNo", drDtlCommLdgr("MnLdgrInsGrpSlNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "Ldgr", drDtlCommLdgr("Ldgr"), 1, 0)
                ' BRDID is copied from the instrument row only in this method. The
                ' FnFormOppOBChrgLdgr detail does not set it.
                FnAssignToDS3(dsOppxml, "BRDID", ds.Tables(0).Rows(IntHdrCnt)("BRDID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnType", drDtlCommLdgr("TxnType"), 1, 0)
            End With

            Return True

        Catch Exp As Exception
            ' Any exception, such as a duplicate table, a missing template row or a missing
            ' column, is reported by calling ProcFailedInstrNo with the current InstrNo and
            ' returning False.
            ProcFailedInstrNo(Me.InstrNo)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same header and detail layout as FnFormOppCommLdgr, but it reads its templates from
    ''' dsOBChrg, takes its amount from dblOBChrg, and sets no BRDID. The same precondition applies:
    ''' dsOppxml must not already contain either table.
    ''' </summary>
    Private Function FnFormOppOBChrgLdgr(ByRef dsOppxml As DataSet) As Boolean
        Dim msg As String() = New String(2) {}
        Try
            dsOppxml.Tables.Add("HeaderLdgr")
            Dim drHdrLdgr As DataRow
            drHdrLdgr = dsOppxml.Tables("HeaderLdgr").NewRow()
            dsOppxml.Tables("HeaderLdgr").Rows.Add(drHdrLdgr)
            Dim HDrTbl As DataColumnCollection
            HDrTbl = dsOppxml.Tables("HeaderLdgr").Columns
            ' Second row of dsOBChrg's first table. Fewer than two rows makes the method return
            ' False.
            Dim drHDrOBChrgLdgr As DataRow = dsOBChrg.Tables(0).Rows(1)
            With HDrTbl
                FnAssignToDS2(dsOppxml, "BrID", drHDrOBChrgLdgr("BrID"), 0)
                FnAssignToDS2(dsOppxml, "PrdID", drHDrOBChrgLdgr("PrdID"), 0)
                FnAssignToDS2(dsOppxml, "AcctID", drHDrOBChrgLdgr("AcctID"), 0)
                FnAssignToDS2(dsOppxml, "OprBrID", drHDrOBChrgLdgr("OprBrID"), 0)
                FnAssignToDS2(dsOppxml, "TxnID", drHDrOBChrgLdgr("TxnID"), 0)
                FnAssignToDS2(dsOppxml, "FASTxnID", drHDrOBChrgLdgr("FASTxnID"), 0)
                FnAssignToDS2(dsOppxml, "InsGrpID", drHDrOBChrgLdgr("InsGrpID"), 0)
                FnAssignToDS2(dsOppxml, "OprType", drHDrOBChrgLdgr("OprType"), 0)
                FnAssignToDS2(dsOppxml, "OprID", drHDrOBChrgLdgr("OprID"), 0)
                FnAssignToDS2(dsOppxml, "BusnsDt", strBusnDt, 0)
                FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                FnAssignToDS2(dsOppxml, "LstApprvdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "LstApprvdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "Approve", "0", 0)
                FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                FnAssignToDS2(dsOppxml, "HdrUnqID", CStr(1), 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", drHDrOBChrgLdgr("MnLdgrInsGrpID"), 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", drHDrOBChrgLdgr("MnLdgrInsGrpSlNo"), 0)
                FnAssignToDS2(dsOppxml, "FrmIDH", drHDrOBChrgLdgr("FrmIDH"), 0)
                FnAssignToDS2(dsOppxml, "Ldgr", drHDrOBChrgLdgr("Ldgr"), 0)
                FnAssignToDS2(dsOppxml, "TxnSrc", drHDrOBChrgLdgr("TxnSrc"), 0)
                FnAssignToDS2(dsOppxml, "CrtdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "CrtdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "RVersion", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBrId", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBusnsDt", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevTxnId", "", 0)
                FnAssignToDS2(dsOppxml, "SunReversed", "", 0)
            End With

            dsOppxml.Tables.Add("DetailLdgr")

            Dim drDetailLdgr As DataRow
            drDetailLdgr = dsOppxml.Tables("DetailLdgr").NewRow()
            dsOppxml.Tables("DetailLdgr").Rows.Add(drDetailLdgr)
            Dim DetailTbl As DataColumnCollection
            DetailTbl = dsOppxml.Tables("DetailLdgr").Columns
            ' Second row of dsOBChrg's second table, which supplies the detail ledger identifiers.
            Dim drDtlOBChrgLdgr As DataRow = dsOBChrg.Tables(1).Rows(1)
            With DetailTbl
                FnAssignToDS3(dsOppxml, "TxnIDSubSlNo", CStr(1), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnType", drDtlOBChrgLdgr("OptnType"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnTypeID", drDtlOBChrgLdgr("OptnTypeID"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnName", drDtlOBChrgLdgr("GLHeadName"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnID", drDtlOBChrgLdgr("GLHeadID"), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntID", drDtlOBChrgLdgr("SetlmntID"), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntOptnName", drDtlOBChrgLdgr("SetlmntOptnName"), 1, 0)
                ' The amount comes from the class field dblOBChrg.
                FnAssignToDS3(dsOppxml, "Amount", dblOBChrg, 1, 0)
                FnAssignToDS3(dsOppxml, "TxnID", drDtlOBChrgLdgr("TxnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "FASTxnID", drDtlOBChrgLdgr("FASTxnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "ContraOprtnID", drDtlOBChrgLdgr("ContraOprtnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnBrID", drDtlOBChrgLdgr("TxnBrID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnPrdID", drDtlOBChrgLdgr("TxnPrdID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnACNo", drDtlOBChrgLdgr("TxnACNo"), 1, 0)
                ' Instrument columns come from the row at IntHdrCnt, exactly as in
                ' FnFormOppCommLdgr.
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
                FnAssignToDS3(dsOppxml, "HdrUnqID", drDtlOBChrgLdgr("HdrUnqID"), 1, 0)
                FnAssignToDS3(dsOppxml, "InsGrpSlNo", drDtlOBChrgLdgr("InsGrpSlNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpID", drDtlOBChrgLdgr("MnLdgrInsGrpID"), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpSlNo", drDtlOBChrgLdgr("MnLdgrInsGrpSlNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "Ldgr", drDtlOBChrgLdgr("Ldgr"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnType", drDtlOBChrgLdgr("TxnType"), 1, 0)
            End With

            Return True

        Catch Exp As Exception
            ' Failure is handled the same way: the instrument number is reported and False is
            ' returned.
            ProcFailedInstrNo(Me.InstrNo)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Adds one detail row for the charge in drPC to a DetailLdgr table that dsxml already holds.
    ''' If that table is absent, Tables("DetailLdgr") yields Nothing, and the resulting
    ''' NullReferenceException makes the method return False.
    ''' </summary>
    Private Function FnFormPreCloseChrgDet(ByRef dsxml As DataSet, ByVal drPC As DataRow) As Boolean
        Try
            Dim intRowCnt As Integer
            ' The count is read before the new row is added, so it equals the new row's index. For
            ' example, with 2 existing rows intRowCnt is 2, the index of the third row. It is
            ' passed where the single-row builders pass 0.
            intRowCnt = dsxml.Tables("DetailLdgr").Rows.Count
            Dim drDtl3 As DataRow
            drDtl3 = dsxml.Tables("DetailLdgr").NewRow()
            ' Each call adds one more row, so calling the method once per charge row adds one
            ' detail row per charge.
            dsxml.Tables("DetailLdgr").Rows.Add(drDtl3)
            Dim Dtl3Tbl As DataColumnCollection
            Dtl3Tbl = dsxml.Tables("DetailLdgr").Columns
            With Dtl3Tbl
                FnAssignToDS3(dsxml, "OptnType", drPC.Item("OptnType"), 1, intRowCnt)
                FnAssignToDS3(dsxml, "OptnTypeID", drPC.Item("OptnTypeID"), 1, intRowCnt)
                FnAssignToDS3(dsxml, "OptnName", drPC.Item("GlHeadName"), 1, intRowCnt)
                FnAssignToDS3(dsxml, "OptnID", drPC.Item("GLHeadId"), 1, intRowCnt)
                ' The transaction type comes from the charge row's GLHeadIDCD column. TxnIDSubSlNo
                ' is left as an empty string.
                FnAssignToDS3(dsxml, "TxnType", drPC.Item("GLHeadIDCD"), 1, intRowCnt)
                FnAssignToDS3(dsxml, "TxnIDSubSlNo", "", 1, intRowCnt)
                ' Settlement values come from the class fields SetlmntID and SetlmntOptnName, not
                ' from drPC.
                FnAssignToDS3(dsxml, "SetlmntID", SetlmntID, 1, intRowCnt)
                FnAssignToDS3(dsxml, "SetlmntOptnName", SetlmntOptnName, 1, intRowCnt)
                ' The amount is the charge row's OverDueAmt.
                FnAssignToDS3(dsxml, "Amount", drPC.Item("OverDueAmt"), 1, intRowCnt)
                FnAssignToDS3(dsxml, "TxnID", strTxnID, 1, intRowCnt)
                ' strInsGrpID is written both as FASTxnID and, below, as MnLdgrInsGrpID.
                FnAssignToDS3(dsxml, "FASTxnID", strInsGrpID, 1, intRowCnt)
                ' Account and operation columns come from dsnew.Tables(0) at index j, not from
                ' IntHdrCnt as in the other two builders.
                FnAssignToDS3(dsxml, "ContraOprtnID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 1, intRowCnt)
                FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, intRowCnt)
                FnAssignToDS3(dsxml, "TxnBrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 1, intRowCnt)
                FnAssignToDS3(dsxml, "TxnPrdID", dsnew.Tables(0).Rows(j).Item("PrdID"), 1, intRowCnt)
                FnAssignToDS3(dsxml, "TxnACNo", dsnew.Tables(0).Rows(j).Item("AcctID"), 1, intRowCnt)
                ' The instrument columns read ds.Tables(0) at the same index j, so row j of ds and
                ' row j of dsnew must describe the same instrument.
                FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(j).Item("InstrNo"), 1, intRowCnt)
                FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(j).Item("InstrStatDt"), 1, intRowCnt)
                FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(j).Item("DrawnBnk"), 1, intRowCnt)
                FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(j).Item("DrawnBr"), 1, intRowCnt)
                FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, intRowCnt)
                FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, intRowCnt)
                FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, intRowCnt)
                FnAssignToDS3(dsxml, "Narration", " ", 1, intRowCnt)
                FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(j).Item("InstrStat"), 1, intRowCnt)
                FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(j).Item("InstrStatDt"), 1, intRowCnt)
                ' HdrUnqID and InsGrpSlNo are both fixed at "1", and MnLdgrInsGrpSlNo at "0".
                FnAssignToDS3(dsxml, "HdrUnqID", CStr(1), 1, intRowCnt)
                FnAssignToDS3(dsxml, "InsGrpSlNo", CStr(1), 1, intRowCnt)
                FnAssignToDS3(dsxml, "MnLdgrInsGrpID", strInsGrpID, 1, intRowCnt)
                FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", CStr(0), 1, intRowCnt)
                ' The ledger is fixed as LON for every pre-close charge row.
                FnAssignToDS3(dsxml, "Ldgr", "LON", 1, intRowCnt)
            End With
            Return True

        Catch Exp As Exception
            ' Reports InstrNo and returns False. The new row has already been added to DetailLdgr
            ' and stays there, possibly only partly filled.
            ProcFailedInstrNo(Me.InstrNo)
            Return False
        End Try
    End Function
End Class
End Namespace
