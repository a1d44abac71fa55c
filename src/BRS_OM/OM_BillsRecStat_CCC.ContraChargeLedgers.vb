' Builds the ledger data sets that post the contra side of a bill's charges: a commission entry,
' an other-charge entry, and extra detail lines for a pre-close. The two contra builders follow
' the same order. Each adds a one-row "HeaderLdgr" table, then a one-row "DetailLdgr" table, and
' fills both from a prepared source data set, class-level values (user, dates, amount) and the
' instrument row at index IntHdrCnt in ds. The pre-close builder does not create tables. It
' appends a row to a "DetailLdgr" table that must already be in the data set. All three report
' failure by logging the instrument number through ProcFailedInstrNo and returning False instead
' of throwing.
Imports System.Data.OleDb
Imports WELNONOFRW.BDCHelpers
Imports DAL.BRS_DAL.BRSDAL


Namespace BRS_OM

    Partial Public Class OM_BillsRecStat_CCC
        Inherits OM_BillsRecStatPD

#Region "              Form Common Opposite Entries "
#End Region

#Region " Form Opposite XML for Commission  "

        ''' <summary>
        ''' Fills dsOppxml with the commission contra entry and returns True when both tables are
        ''' complete. Because DataTableCollection.Add(name) throws on a duplicate name, dsOppxml
        ''' must not already hold a "HeaderLdgr" or "DetailLdgr" table, or the call goes straight to
        ''' the failure path.
        ''' </summary>
        Private Function FnFormOppCommLdgr(ByRef dsOppxml As DataSet) As Boolean

            Dim dcCol, dcColOppDet As DataColumnCollection
            Dim drHdr, drOppDet As DataRow
            Dim strArr(2) As String

            Try

                'Table for Ldgr Main Header
                dsOppxml.Tables.Add("HeaderLdgr")
                ' The single header row is created and attached before any values are assigned, so
                ' the index 0 passed to every FnAssignToDS2 call below refers to this row.
                drHdr = dsOppxml.Tables("HeaderLdgr").NewRow()
                dsOppxml.Tables("HeaderLdgr").Rows.Add(drHdr)
                dcCol = dsOppxml.Tables("HeaderLdgr").Columns
                ' Header values come from the row at index 1 of dsComm's first table, not index 0.
                ' That table needs at least two rows, or the lookup throws and the method returns
                ' False.
                drOppDet = dsComm.Tables(0).Rows(1)
                With dcCol
                    FnAssignToDS2(dsOppxml, "BrID", CStr(drOppDet("BrID")), 0)
                    FnAssignToDS2(dsOppxml, "PrdID", CStr(drOppDet("PrdID")), 0)
                    FnAssignToDS2(dsOppxml, "AcctID", CStr(drOppDet("AcctID")), 0)
                    FnAssignToDS2(dsOppxml, "OprBrID", CStr(drOppDet("OprBrID")), 0)
                    FnAssignToDS2(dsOppxml, "TxnID", CStr(drOppDet("TxnID")), 0)
                    FnAssignToDS2(dsOppxml, "FASTxnID", CStr(drOppDet("FASTxnID")), 0)
                    FnAssignToDS2(dsOppxml, "InsGrpID", CStr(drOppDet("InsGrpID")), 0)
                    FnAssignToDS2(dsOppxml, "OprType", CStr(drOppDet("OprType")), 0)
                    FnAssignToDS2(dsOppxml, "OprID", CStr(drOppDet("OprID")), 0)
                    ' CStr on a DBNull field throws InvalidCastException, so a missing value in
                    ' any source column ends the method with False. The partly built tables stay
                    ' in dsOppxml.
                    FnAssignToDS2(dsOppxml, "BusnsDt", CStr(strBusnDt), 0)
                    ' The status, currency, approval and edit flags are fixed literals here, not
                    ' values read from the source row.
                    FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                    FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                    ' The current user and creation date fill both the approval and creation
                    ' fields, so the approver and creator recorded in the header are always the
                    ' same.
                    FnAssignToDS2(dsOppxml, "LstApprvdBy", CStr(strUsrID), 0)
                    FnAssignToDS2(dsOppxml, "LstApprvdDt", CStr(strCrtdDt), 0)
                    FnAssignToDS2(dsOppxml, "Approve", "0", 0)
                    FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                    FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                    ' The header's unique id is fixed at 1, while the detail row below copies its
                    ' HdrUnqID from the source data.
                    FnAssignToDS2(dsOppxml, "HdrUnqID", CStr(1), 0)
                    FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", CStr(drOppDet("MnLdgrInsGrpID")), 0)
                    FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", CStr(drOppDet("MnLdgrInsGrpSlNo")), 0)
                    FnAssignToDS2(dsOppxml, "FrmIDH", CStr(drOppDet("FrmIDH")), 0)
                    FnAssignToDS2(dsOppxml, "Ldgr", CStr(drOppDet("Ldgr")), 0)
                    FnAssignToDS2(dsOppxml, "TxnSrc", CStr(drOppDet("TxnSrc")), 0)
                    FnAssignToDS2(dsOppxml, "CrtdDt", CStr(strCrtdDt), 0)
                    FnAssignToDS2(dsOppxml, "CrtdBy", CStr(strUsrID), 0)
                    ' The reversal and version fields are written as empty strings, not left
                    ' unset.
                    FnAssignToDS2(dsOppxml, "RVersion", "", 0)
                    FnAssignToDS2(dsOppxml, "SunRevBrId", "", 0)
                    FnAssignToDS2(dsOppxml, "SunRevBusnsDt", "", 0)
                    FnAssignToDS2(dsOppxml, "SunRevTxnId", "", 0)
                    FnAssignToDS2(dsOppxml, "SunReversed", "", 0)

                End With

                'Table for Ldgr Detail Header
                dsOppxml.Tables.Add("DetailLdgr")
                ' DetailLdgr is the second table added here, at index 1, the same number passed as
                ' the table argument to every FnAssignToDS3 call below. Its row is at index 0.
                drHdr = dsOppxml.Tables("DetailLdgr").NewRow()
                dsOppxml.Tables("DetailLdgr").Rows.Add(drHdr)
                dcCol = dsOppxml.Tables("DetailLdgr").Columns
                ' Detail values come from the row at index 1 of dsComm's second table, so that
                ' table also needs at least two rows.
                drOppDet = dsComm.Tables(1).Rows(1)
                With dcCol
                    FnAssignToDS3(dsOppxml, "TxnIDSubSlNo", CStr(1), 1, 0)
                    FnAssignToDS3(dsOppxml, "OptnType", CStr(drOppDet("OptnType")), 1, 0)
                    FnAssignToDS3(dsOppxml, "OptnTypeID", CStr(drOppDet("OptnTypeID")), 1, 0)
                    FnAssignToDS3(dsOppxml, "OptnName", CStr(drOppDet("GLHeadName")), 1, 0)
                    FnAssignToDS3(dsOppxml, "OptnID", CStr(drOppDet("GLHeadID")), 1, 0)
                    FnAssignToDS3(dsOppxml, "SetlmntID", CStr(drOppDet("SetlmntID")), 1, 0)
                    FnAssignToDS3(dsOppxml, "SetlmntOptnName", CStr(drOppDet("SetlmntOptnName")), 1, 0)
                    ' The amount is the commission held in dblCommChrg, not a column of the source
                    ' row, so dblCommChrg must be set before this method runs.
                    FnAssignToDS3(dsOppxml, "Amount", CStr(dblCommChrg), 1, 0)
                    FnAssignToDS3(dsOppxml, "TxnID", CStr(drOppDet("TxnID")), 1, 0)
                    FnAssignToDS3(dsOppxml, "FASTxnID", CStr(drOppDet("FASTxnID")), 1, 0)
                    FnAssignToDS3(dsOppxml, "ContraOprtnID", CStr(drOppDet("ContraOprtnID")), 1, 0)
                    FnAssignToDS3(dsOppxml, "TxnBrID", CStr(drOppDet("TxnBrID")), 1, 0)
                    FnAssignToDS3(dsOppxml, "TxnPrdID", CStr(drOppDet("TxnPrdID")), 1, 0)
                    FnAssignToDS3(dsOppxml, "TxnACNo", CStr(drOppDet("TxnACNo")), 1, 0)
                    ' Instrument details come from ds.Tables(0) at the row IntHdrCnt. The caller
                    ' must point IntHdrCnt at the instrument being processed, or the entry will
                    ' carry another instrument's cheque data.
                    FnAssignToDS3(dsOppxml, "TxnChqNo", CStr(ds.Tables(0).Rows(CInt(IntHdrCnt))("InstrNo")), 1, 0)
                    ' The cheque date and the realised date below are both taken from InstrStatDt.
                    FnAssignToDS3(dsOppxml, "TxnChqDt", CStr(ds.Tables(0).Rows(CInt(IntHdrCnt))("InstrStatDt")), 1, 0)
                    FnAssignToDS3(dsOppxml, "TxnDraweeBnk", CStr(ds.Tables(0).Rows(CInt(IntHdrCnt))("DrawnBnk")), 1, 0)
                    FnAssignToDS3(dsOppxml, "TxnDraweeBrn", CStr(ds.Tables(0).Rows(CInt(IntHdrCnt))("DrawnBr")), 1, 0)
                    FnAssignToDS3(dsOppxml, "TxnInFavourof", " ", 1, 0)
                    ' Value and availability dates are both the input date, not the business date
                    ' used in the header.
                    FnAssignToDS3(dsOppxml, "ValueDt", CStr(strInputDate), 1, 0)
                    FnAssignToDS3(dsOppxml, "AvailDt", CStr(strInputDate), 1, 0)
                    FnAssignToDS3(dsOppxml, "Narration", " ", 1, 0)
                    FnAssignToDS3(dsOppxml, "Realised", CStr(ds.Tables(0).Rows(CInt(IntHdrCnt))("InstrStat")), 1, 0)
                    FnAssignToDS3(dsOppxml, "RealisedDt", CStr(ds.Tables(0).Rows(CInt(IntHdrCnt))("InstrStatDt")), 1, 0)
                    FnAssignToDS3(dsOppxml, "GrdRecStatus", "I", 1, 0)
                    ' OptnName and OptnID above come from the GLHeadName and GLHeadID columns, so
                    ' the source table must use those column names.
                    FnAssignToDS3(dsOppxml, "HdrUnqID", CStr(drOppDet("HdrUnqID")), 1, 0)
                    FnAssignToDS3(dsOppxml, "InsGrpSlNo", CStr(drOppDet("InsGrpSlNo")), 1, 0)
                    FnAssignToDS3(dsOppxml, "MnLdgrInsGrpID", CStr(drOppDet("MnLdgrInsGrpID")), 1, 0)
                    FnAssignToDS3(dsOppxml, "MnLdgrInsGrpSlNo", CStr(drOppDet("MnLdgrInsGrpSlNo")), 1, 0)
                    FnAssignToDS3(dsOppxml, "Ldgr", CStr(drOppDet("Ldgr")), 1, 0)
                    ' BRDID is written only in the commission detail; the other-charge builder
                    ' leaves this column unassigned.
                    FnAssignToDS3(dsOppxml, "BRDID", CStr(ds.Tables(0).Rows(CInt(IntHdrCnt))("BRDID")), 1, 0)
                    FnAssignToDS3(dsOppxml, "TxnType", CStr(drOppDet("TxnType")), 1, 0)
                End With
                ' True is returned only after every field of both tables has been assigned.
                Return True
            Catch ex As Exception
                ' The exception itself is discarded. The caller learns of the failure only through
                ' the False result and whatever ProcFailedInstrNo records for InstrNo.
                ProcFailedInstrNo(InstrNo)
                Return False
            End Try

        End Function

#End Region

#Region " Form Opposite XML for Other Charge "

        ''' <summary>
        ''' Same layout as the commission builder, but it reads from dsOBChrg and posts dblOBChrg.
        ''' It has the same rule that dsOppxml must not already hold tables of these names.
        ''' </summary>
        Private Function FnFormOppOBChrgLdgr(ByRef dsOppxml As DataSet) As Boolean

            Dim dcCol, dcColOppDet As DataColumnCollection
            Dim drHdr, drOppDet As DataRow
            Dim strArr(2) As String

            Try
                'Table for Ldgr Main Header
                dsOppxml.Tables.Add("HeaderLdgr")
                drHdr = dsOppxml.Tables("HeaderLdgr").NewRow()
                dsOppxml.Tables("HeaderLdgr").Rows.Add(drHdr)
                dcCol = dsOppxml.Tables("HeaderLdgr").Columns
                ' As with the commission entry, the header is taken from the row at index 1 of
                ' dsOBChrg's first table, so that table needs two or more rows.
                drOppDet = dsOBChrg.Tables(0).Rows(1)
                With dcCol
                    FnAssignToDS2(dsOppxml, "BrID", CStr(drOppDet("BrID")), 0)
                    FnAssignToDS2(dsOppxml, "PrdID", CStr(drOppDet("PrdID")), 0)
                    FnAssignToDS2(dsOppxml, "AcctID", CStr(drOppDet("AcctID")), 0)
                    FnAssignToDS2(dsOppxml, "OprBrID", CStr(drOppDet("OprBrID")), 0)
                    FnAssignToDS2(dsOppxml, "TxnID", CStr(drOppDet("TxnID")), 0)
                    FnAssignToDS2(dsOppxml, "FASTxnID", CStr(drOppDet("FASTxnID")), 0)
                    FnAssignToDS2(dsOppxml, "InsGrpID", CStr(drOppDet("InsGrpID")), 0)
                    FnAssignToDS2(dsOppxml, "OprType", CStr(drOppDet("OprType")), 0)
                    FnAssignToDS2(dsOppxml, "OprID", CStr(drOppDet("OprID")), 0)
                    FnAssignToDS2(dsOppxml, "BusnsDt", CStr(strBusnDt), 0)
                    FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                    FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                    FnAssignToDS2(dsOppxml, "LstApprvdBy", CStr(strUsrID), 0)
                    FnAssignToDS2(dsOppxml, "LstApprvdDt", CStr(strCrtdDt), 0)
                    FnAssignToDS2(dsOppxml, "Approve", "0", 0)
                    FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                    FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                    FnAssignToDS2(dsOppxml, "HdrUnqID", CStr(1), 0)
                    FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", CStr(drOppDet("MnLdgrInsGrpID")), 0)
                    FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", CStr(drOppDet("MnLdgrInsGrpSlNo")), 0)
                    FnAssignToDS2(dsOppxml, "FrmIDH", CStr(drOppDet("FrmIDH")), 0)
                    FnAssignToDS2(dsOppxml, "Ldgr", CStr(drOppDet("Ldgr")), 0)
                    FnAssignToDS2(dsOppxml, "TxnSrc", CStr(drOppDet("TxnSrc")), 0)
                    FnAssignToDS2(dsOppxml, "CrtdDt", CStr(strCrtdDt), 0)
                    FnAssignToDS2(dsOppxml, "CrtdBy", CStr(strUsrID), 0)
                    FnAssignToDS2(dsOppxml, "RVersion", "", 0)
                    FnAssignToDS2(dsOppxml, "SunRevBrId", "", 0)
                    FnAssignToDS2(dsOppxml, "SunRevBusnsDt", "", 0)
                    FnAssignToDS2(dsOppxml, "SunRevTxnId", "", 0)
                    FnAssignToDS2(dsOppxml, "SunReversed", "", 0)
                End With

                'Table for Ldgr Detail Header
                dsOppxml.Tables.Add("DetailLdgr")
                drHdr = dsOppxml.Tables("DetailLdgr").NewRow()
                dsOppxml.Tables("DetailLdgr").Rows.Add(drHdr)
                dcCol = dsOppxml.Tables("DetailLdgr").Columns
                ' The detail source is the row at index 1 of dsOBChrg's second table.
                drOppDet = dsOBChrg.Tables(1).Rows(1)
                With dcCol
                    FnAssignToDS3(dsOppxml, "TxnIDSubSlNo", CStr(1), 1, 0)
                    FnAssignToDS3(dsOppxml, "OptnType", CStr(drOppDet("OptnType")), 1, 0)
                    FnAssignToDS3(dsOppxml, "OptnTypeID", CStr(drOppDet("OptnTypeID")), 1, 0)
                    FnAssignToDS3(dsOppxml, "OptnName", CStr(drOppDet("GLHeadName")), 1, 0)
                    FnAssignToDS3(dsOppxml, "OptnID", CStr(drOppDet("GLHeadID")), 1, 0)
                    FnAssignToDS3(dsOppxml, "SetlmntID", CStr(drOppDet("SetlmntID")), 1, 0)
                    FnAssignToDS3(dsOppxml, "SetlmntOptnName", CStr(drOppDet("SetlmntOptnName")), 1, 0)
                    ' The posted amount is the class-level dblOBChrg, which must be computed
                    ' before this call.
                    FnAssignToDS3(dsOppxml, "Amount", CStr(dblOBChrg), 1, 0)
                    FnAssignToDS3(dsOppxml, "TxnID", CStr(drOppDet("TxnID")), 1, 0)
                    FnAssignToDS3(dsOppxml, "FASTxnID", CStr(drOppDet("FASTxnID")), 1, 0)
                    FnAssignToDS3(dsOppxml, "ContraOprtnID", CStr(drOppDet("ContraOprtnID")), 1, 0)
                    FnAssignToDS3(dsOppxml, "TxnBrID", CStr(drOppDet("TxnBrID")), 1, 0)
                    FnAssignToDS3(dsOppxml, "TxnPrdID", CStr(drOppDet("TxnPrdID")), 1, 0)
                    FnAssignToDS3(dsOppxml, "TxnACNo", CStr(drOppDet("TxnACNo")), 1, 0)
                    ' Instrument fields again come from ds.Tables(0) at IntHdrCnt, so this builder
                    ' and the commission one describe the same instrument when called for the same
                    ' IntHdrCnt.
                    FnAssignToDS3(dsOppxml, "TxnChqNo", CStr(ds.Tables(0).Rows(CInt(IntHdrCnt))("InstrNo")), 1, 0)
                    FnAssignToDS3(dsOppxml, "TxnChqDt", CStr(ds.Tables(0).Rows(CInt(IntHdrCnt))("InstrStatDt")), 1, 0)
                    FnAssignToDS3(dsOppxml, "TxnDraweeBnk", CStr(ds.Tables(0).Rows(CInt(IntHdrCnt))("DrawnBnk")), 1, 0)
                    FnAssignToDS3(dsOppxml, "TxnDraweeBrn", CStr(ds.Tables(0).Rows(CInt(IntHdrCnt))("DrawnBr")), 1, 0)
                    FnAssignToDS3(dsOppxml, "TxnInFavourof", " ", 1, 0)
                    FnAssignToDS3(dsOppxml, "ValueDt", CStr(strInputDate), 1, 0)
                    FnAssignToDS3(dsOppxml, "AvailDt", CStr(strInputDate), 1, 0)
                    FnAssignToDS3(dsOppxml, "Narration", " ", 1, 0)
                    FnAssignToDS3(dsOppxml, "Realised", CStr(ds.Tables(0).Rows(CInt(IntHdrCnt))("InstrStat")), 1, 0)
                    FnAssignToDS3(dsOppxml, "RealisedDt", CStr(ds.Tables(0).Rows(CInt(IntHdrCnt))("InstrStatDt")), 1, 0)
                    FnAssignToDS3(dsOppxml, "GrdRecStatus", "I", 1, 0)
                    FnAssignToDS3(dsOppxml, "HdrUnqID", CStr(drOppDet("HdrUnqID")), 1, 0)
                    FnAssignToDS3(dsOppxml, "InsGrpSlNo", CStr(drOppDet("InsGrpSlNo")), 1, 0)
                    FnAssignToDS3(dsOppxml, "MnLdgrInsGrpID", CStr(drOppDet("MnLdgrInsGrpID")), 1, 0)
                    FnAssignToDS3(dsOppxml, "MnLdgrInsGrpSlNo", CStr(drOppDet("MnLdgrInsGrpSlNo")), 1, 0)
                    FnAssignToDS3(dsOppxml, "Ldgr", CStr(drOppDet("Ldgr")), 1, 0)
                    ' Unlike the commission detail, no BRDID is assigned before TxnType.
                    FnAssignToDS3(dsOppxml, "TxnType", CStr(drOppDet("TxnType")), 1, 0)
                End With
                Return True
            Catch ex As Exception
                ' Failures are handled as in the commission builder: log InstrNo and return False.
                ProcFailedInstrNo(InstrNo)
                Return False
            End Try

        End Function

#End Region

#Region "Form XML for Doc Accrual Charge "


#End Region

#Region " Form XML for PreClose "
        ''' <summary>
        ''' Appends one detail line for a pre-close charge described by drPC to an existing
        ''' "DetailLdgr" table. If that table is missing, the Nothing lookup throws and the method
        ''' returns False. Several calls build up one entry, one row per charge.
        ''' </summary>
        Private Function FnFormPreCloseChrgDet(ByRef dsxml As DataSet, ByVal drPC As DataRow) As Boolean

            Dim dcCol As DataColumnCollection
            Dim drTxn As DataRow
            Dim intCountDet As Integer
            Try
                ' The count is read before the new row is added, so it equals the new row's index.
                ' For example, with 2 existing rows, intCountDet is 2 and the appended row sits at
                ' index 2.
                intCountDet = dsxml.Tables("DetailLdgr").Rows.Count
                drTxn = dsxml.Tables("DetailLdgr").NewRow()
                dsxml.Tables("DetailLdgr").Rows.Add(drTxn)
                dcCol = dsxml.Tables("DetailLdgr").Columns
                With dcCol
                    FnAssignToDS3(dsxml, "OptnType", CStr(drPC("OptnType")), 1, intCountDet)
                    FnAssignToDS3(dsxml, "OptnTypeID", CStr(drPC("OptnTypeID")), 1, intCountDet)
                    FnAssignToDS3(dsxml, "OptnName", CStr(drPC("GlHeadName")), 1, intCountDet)
                    FnAssignToDS3(dsxml, "OptnID", CStr(drPC("GLHeadId")), 1, intCountDet)
                    FnAssignToDS3(dsxml, "TxnType", CStr(drPC("GLHeadIDCD")), 1, intCountDet)
                    FnAssignToDS3(dsxml, "TxnIDSubSlNo", "", 1, intCountDet)
                    ' The settlement id and name come from class-level fields, not from drPC, so
                    ' every pre-close line in one entry shares them.
                    FnAssignToDS3(dsxml, "SetlmntID", CStr(SetlmntID), 1, intCountDet)
                    FnAssignToDS3(dsxml, "SetlmntOptnName", CStr(SetlmntOptnName), 1, intCountDet)
                    ' The amount is the overdue amount of the charge row. TxnType above is taken
                    ' from its GLHeadIDCD column.
                    FnAssignToDS3(dsxml, "Amount", CStr(drPC("OverDueAmt")), 1, intCountDet)
                    ' The transaction id comes from strTxnID, while both FASTxnID here and
                    ' MnLdgrInsGrpID below use strInsGrpID.
                    FnAssignToDS3(dsxml, "TxnID", CStr(strTxnID), 1, intCountDet)
                    FnAssignToDS3(dsxml, "FASTxnID", CStr(strInsGrpID), 1, intCountDet)
                    ' The class-level index j selects rows in both dsnew.Tables(0) and
                    ' ds.Tables(0). Those two tables must list the same instruments in the same
                    ' order for the account and cheque fields to match.
                    FnAssignToDS3(dsxml, "ContraOprtnID", CStr(dsnew.Tables(0).Rows(j)("OprtnId")), 1, intCountDet)
                    FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, intCountDet)

                    FnAssignToDS3(dsxml, "TxnBrID", CStr(dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink")), 1, intCountDet)
                    FnAssignToDS3(dsxml, "TxnPrdID", CStr(dsnew.Tables(0).Rows(j)("PrdID")), 1, intCountDet)
                    FnAssignToDS3(dsxml, "TxnACNo", CStr(dsnew.Tables(0).Rows(j)("AcctID")), 1, intCountDet)
                    ' Cheque number, dates, drawee bank and branch, and realisation status are all
                    ' read from ds.Tables(0) at row j, not at IntHdrCnt as in the contra builders.
                    FnAssignToDS3(dsxml, "TxnChqNo", CStr(ds.Tables(0).Rows(j)("InstrNo")), 1, intCountDet)
                    FnAssignToDS3(dsxml, "TxnChqDt", CStr(ds.Tables(0).Rows(j)("InstrStatDt")), 1, intCountDet)
                    FnAssignToDS3(dsxml, "TxnDraweeBnk", CStr(ds.Tables(0).Rows(j)("DrawnBnk")), 1, intCountDet)
                    FnAssignToDS3(dsxml, "TxnDraweeBrn", CStr(ds.Tables(0).Rows(j)("DrawnBr")), 1, intCountDet)
                    FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, intCountDet)
                    FnAssignToDS3(dsxml, "ValueDt", CStr(strInputDate), 1, intCountDet)
                    FnAssignToDS3(dsxml, "AvailDt", CStr(strInputDate), 1, intCountDet)
                    FnAssignToDS3(dsxml, "Narration", " ", 1, intCountDet)
                    FnAssignToDS3(dsxml, "Realised", CStr(ds.Tables(0).Rows(j)("InstrStat")), 1, intCountDet)
                    FnAssignToDS3(dsxml, "RealisedDt", CStr(ds.Tables(0).Rows(j)("InstrStatDt")), 1, intCountDet)
                    ' Header link, group serial numbers and the ledger code are fixed literals for
                    ' every pre-close line, and TxnIDSubSlNo above is left empty.
                    FnAssignToDS3(dsxml, "HdrUnqID", CStr(1), 1, intCountDet)
                    FnAssignToDS3(dsxml, "InsGrpSlNo", CStr(1), 1, intCountDet)
                    FnAssignToDS3(dsxml, "MnLdgrInsGrpID", strInsGrpID, 1, intCountDet)
                    FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", CStr(0), 1, intCountDet)
                    FnAssignToDS3(dsxml, "Ldgr", "LON", 1, intCountDet)
                End With
                ' Returns True once the appended row is fully filled.
                Return True
            Catch ex As Exception
                ' On any exception the appended row stays in the table, possibly half filled,
                ' while the failure is logged for InstrNo and False is returned.
                ProcFailedInstrNo(InstrNo)
                Return False
            End Try

        End Function

#End Region



    End Class

End Namespace
