' Builds ledger posting data for one instrument. Two builders each add a "HeaderLdgr" and a
' "DetailLdgr" table to a caller-supplied DataSet, and a third appends one more row to an existing
' "DetailLdgr". Values come from template rows in the class-level datasets dsComm and dsOBChrg,
' from the instrument row of ds.Tables(0) picked by IntHdrCnt or j, and from shared fields such as
' strBusnDt, strUsrID, strCrtdDt and strInputDate, so these must be filled before any call. Header
' values go through FnAssignToDS2 and detail values through FnAssignToDS3. Every builder reports
' failure by calling ProcFailedInstrNo(InstrNo) and returning False.
Imports WELNONOFRW.ComponentManager
Imports DAL_BRS.BillsRecStat
Imports WELNONO.BL_COMMON
Imports System.Data
Imports System.Data.DataSet
Imports System.Data.SqlClient
Imports WELNONO.THEMECONTROLS
Imports WELNONOFRW
Imports System.String
Imports WELNONO.DAL_RB
Imports WELNONO.BRS_DL
Imports WELNONO.BRS_BL
Namespace BRS_OM
Partial Public Class OM_BillsRecStat

    ''' <summary>
    ''' Builds a one-row header and a one-row detail ledger for the commission charge, with
    ''' dblCommChrg as the detail amount. The DataSet is ByRef and tables go into the caller's
    ''' instance, so a table added before a failure stays there. dsComm.Tables(0) and Tables(1) need
    ''' at least two rows each, and ds.Tables(0) needs a row at IntHdrCnt; otherwise the indexing
    ''' throws and the method returns False.
    ''' </summary>
    Private Function FnFormOppCommLdgr(ByRef dsOppxml As DataSet) As Boolean
        Dim dcR As DataColumnCollection
        Dim drR As DataRow
        Dim drW(2) As String

        Try

            ' DataTableCollection.Add throws DuplicateNameException if a table with this name
            ' already exists. The DataSet passed in must therefore not yet hold HeaderLdgr or
            ' DetailLdgr, and a second call on the same DataSet returns False. The new table
            ' starts with no columns.
            dsOppxml.Tables.Add("HeaderLdgr")

            drR = dsOppxml.Tables("HeaderLdgr").NewRow
            dsOppxml.Tables("HeaderLdgr").Rows.Add(drR)
            dcR = dsOppxml.Tables("HeaderLdgr").Columns
            ' drR is reused here. After the empty header row is added, drR points at the template,
            ' row index 1 (the second row) of dsComm.Tables(0). The header row just added is the
            ' only row, at index 0, which matches the last argument passed to each FnAssignToDS2
            ' call.
            drR = dsComm.Tables(0).Rows(1)
            With dcR
                Call FnAssignToDS2(dsOppxml, "BrID", drR("BrID"), 0)
                Call FnAssignToDS2(dsOppxml, "PrdID", drR("PrdID"), 0)
                Call FnAssignToDS2(dsOppxml, "AcctID", drR("AcctID"), 0)
                Call FnAssignToDS2(dsOppxml, "OprBrID", drR("OprBrID"), 0)
                Call FnAssignToDS2(dsOppxml, "TxnID", drR("TxnID"), 0)
                Call FnAssignToDS2(dsOppxml, "FASTxnID", drR("FASTxnID"), 0)
                Call FnAssignToDS2(dsOppxml, "InsGrpID", drR("InsGrpID"), 0)
                Call FnAssignToDS2(dsOppxml, "OprType", drR("OprType"), 0)
                Call FnAssignToDS2(dsOppxml, "OprID", drR("OprID"), 0)

                ' From here the values are shared fields and literals rather than template data:
                ' the business date, an initial GrdRecStatus of "I", and the currency code "INR".
                ' The current user and creation date serve as both the approval and the creation
                ' audit values.
                Call FnAssignToDS2(dsOppxml, "BusnsDt", strBusnDt, 0)
                Call FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                Call FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                Call FnAssignToDS2(dsOppxml, "LstApprvdBy", strUsrID, 0)
                Call FnAssignToDS2(dsOppxml, "LstApprvdDt", strCrtdDt, 0)
                ' The flags start as not approved, not rejected and not sent back for edit.
                ' HdrUnqID is fixed at 1.
                Call FnAssignToDS2(dsOppxml, "Approve", "0", 0)
                Call FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                Call FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                Call FnAssignToDS2(dsOppxml, "HdrUnqID", 1, 0)
                Call FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", drR("MnLdgrInsGrpID"), 0)
                Call FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", drR("MnLdgrInsGrpSlNo"), 0)
                Call FnAssignToDS2(dsOppxml, "FrmIDH", drR("FrmIDH"), 0)
                Call FnAssignToDS2(dsOppxml, "Ldgr", drR("Ldgr"), 0)
                Call FnAssignToDS2(dsOppxml, "TxnSrc", drR("TxnSrc"), 0)
                Call FnAssignToDS2(dsOppxml, "CrtdDt", strCrtdDt, 0)
                Call FnAssignToDS2(dsOppxml, "CrtdBy", strUsrID, 0)
                ' Version and reversal columns are written as empty strings.
                Call FnAssignToDS2(dsOppxml, "RVersion", "", 0)
                Call FnAssignToDS2(dsOppxml, "SunRevBrId", "", 0)
                Call FnAssignToDS2(dsOppxml, "SunRevBusnsDt", "", 0)
                Call FnAssignToDS2(dsOppxml, "SunRevTxnId", "", 0)
                Call FnAssignToDS2(dsOppxml, "SunReversed", "", 0)

            End With

            ' The same duplicate-name rule applies here. When dsOppxml arrives empty, this is the
            ' second table, index 1, matching the fourth argument of each FnAssignToDS3 call.
            dsOppxml.Tables.Add("DetailLdgr")

            drR = dsOppxml.Tables("DetailLdgr").NewRow
            dsOppxml.Tables("DetailLdgr").Rows.Add(drR)
            dcR = dsOppxml.Tables("DetailLdgr").Columns
            ' The detail template is row index 1 of dsComm.Tables(1). Its GLHeadName and GLHeadID
            ' columns feed OptnName and OptnID.
            drR = dsComm.Tables(1).Rows(1)
            With dcR
                Call FnAssignToDS3(dsOppxml, "TxnIDSubSlNo", 1, 1, 0)
                Call FnAssignToDS3(dsOppxml, "OptnType", drR("OptnType"), 1, 0)
                Call FnAssignToDS3(dsOppxml, "OptnTypeID", drR("OptnTypeID"), 1, 0)
                Call FnAssignToDS3(dsOppxml, "OptnName", drR("GLHeadName"), 1, 0)
                Call FnAssignToDS3(dsOppxml, "OptnID", drR("GLHeadID"), 1, 0)
                Call FnAssignToDS3(dsOppxml, "SetlmntID", drR("SetlmntID"), 1, 0)
                Call FnAssignToDS3(dsOppxml, "SetlmntOptnName", drR("SetlmntOptnName"), 1, 0)
                ' The amount is the only detail value taken from a computed field; the ledger
                ' identifiers around it are copied from the template row.
                Call FnAssignToDS3(dsOppxml, "Amount", dblCommChrg, 1, 0)
                Call FnAssignToDS3(dsOppxml, "TxnID", drR("TxnID"), 1, 0)
                Call FnAssignToDS3(dsOppxml, "FASTxnID", drR("FASTxnID"), 1, 0)
                Call FnAssignToDS3(dsOppxml, "ContraOprtnID", drR("ContraOprtnID"), 1, 0)
                Call FnAssignToDS3(dsOppxml, "TxnBrID", drR("TxnBrID"), 1, 0)
                Call FnAssignToDS3(dsOppxml, "TxnPrdID", drR("TxnPrdID"), 1, 0)
                Call FnAssignToDS3(dsOppxml, "TxnACNo", drR("TxnACNo"), 1, 0)
                ' Cheque fields come from ds.Tables(0).Rows(IntHdrCnt). InstrStatDt serves as both
                ' the cheque date and the realised date, and InstrStat is stored in Realised.
                Call FnAssignToDS3(dsOppxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo"), 1, 0)
                Call FnAssignToDS3(dsOppxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                Call FnAssignToDS3(dsOppxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk"), 1, 0)
                Call FnAssignToDS3(dsOppxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr"), 1, 0)
                ' TxnInFavourof and Narration get a single space, not an empty string, and ValueDt
                ' and AvailDt both take strInputDate.
                Call FnAssignToDS3(dsOppxml, "TxnInFavourof", " ", 1, 0)
                Call FnAssignToDS3(dsOppxml, "ValueDt", strInputDate, 1, 0)
                Call FnAssignToDS3(dsOppxml, "AvailDt", strInputDate, 1, 0)
                Call FnAssignToDS3(dsOppxml, "Narration", " ", 1, 0)
                Call FnAssignToDS3(dsOppxml, "Realised", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat"), 1, 0)
                Call FnAssignToDS3(dsOppxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                Call FnAssignToDS3(dsOppxml, "GrdRecStatus", "I", 1, 0)
                Call FnAssignToDS3(dsOppxml, "HdrUnqID", drR("HdrUnqID"), 1, 0)
                Call FnAssignToDS3(dsOppxml, "InsGrpSlNo", drR("InsGrpSlNo"), 1, 0)
                Call FnAssignToDS3(dsOppxml, "MnLdgrInsGrpID", drR("MnLdgrInsGrpID"), 1, 0)
                Call FnAssignToDS3(dsOppxml, "MnLdgrInsGrpSlNo", drR("MnLdgrInsGrpSlNo"), 1, 0)
                Call FnAssignToDS3(dsOppxml, "Ldgr", drR("Ldgr"), 1, 0)
                ' BRDID is written only by this commission builder; the other two builders leave
                ' it out.
                Call FnAssignToDS3(dsOppxml, "BRDID", ds.Tables(0).Rows(IntHdrCnt).Item("BRDID"), 1, 0)
                Call FnAssignToDS3(dsOppxml, "TxnType", drR("TxnType"), 1, 0)
            End With

            Return True

        Catch ex As Exception
            ' Any exception, such as a missing template row or a duplicate table, ends here: the
            ' instrument is reported to ProcFailedInstrNo and the method returns False.
            ProcFailedInstrNo(InstrNo)
            Return False

        End Try
    End Function
    ''' <summary>
    ''' Mirrors FnFormOppCommLdgr field for field, but copies its templates from dsOBChrg through
    ''' drW1, writes dblOBChrg as the amount, and sets no BRDID. The same preconditions hold: no
    ''' HeaderLdgr or DetailLdgr yet, at least two rows in each template table, and a valid
    ''' IntHdrCnt row in ds.Tables(0).
    ''' </summary>
    Private Function FnFormOppOBChrgLdgr(ByRef dsOppxml As DataSet) As Boolean
        Dim dcR As DataColumnCollection
        Dim drR, drW1 As DataRow
        Dim drW(2) As String

        Try

            dsOppxml.Tables.Add("HeaderLdgr")

            drR = dsOppxml.Tables("HeaderLdgr").NewRow
            dsOppxml.Tables("HeaderLdgr").Rows.Add(drR)
            dcR = dsOppxml.Tables("HeaderLdgr").Columns
            ' drW1 holds the template, index 1 of dsOBChrg.Tables(0), while drR keeps the new
            ' header row.
            drW1 = dsOBChrg.Tables(0).Rows(1)
            With dcR
                Call FnAssignToDS2(dsOppxml, "BrID", drW1("BrID"), 0)
                Call FnAssignToDS2(dsOppxml, "PrdID", drW1("PrdID"), 0)
                Call FnAssignToDS2(dsOppxml, "AcctID", drW1("AcctID"), 0)
                Call FnAssignToDS2(dsOppxml, "OprBrID", drW1("OprBrID"), 0)
                Call FnAssignToDS2(dsOppxml, "TxnID", drW1("TxnID"), 0)
                Call FnAssignToDS2(dsOppxml, "FASTxnID", drW1("FASTxnID"), 0)
                Call FnAssignToDS2(dsOppxml, "InsGrpID", drW1("InsGrpID"), 0)
                Call FnAssignToDS2(dsOppxml, "OprType", drW1("OprType"), 0)
                Call FnAssignToDS2(dsOppxml, "OprID", drW1("OprID"), 0)

                Call FnAssignToDS2(dsOppxml, "BusnsDt", strBusnDt, 0)
                Call FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                Call FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                Call FnAssignToDS2(dsOppxml, "LstApprvdBy", strUsrID, 0)
                Call FnAssignToDS2(dsOppxml, "LstApprvdDt", strCrtdDt, 0)
                Call FnAssignToDS2(dsOppxml, "Approve", "0", 0)
                Call FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                Call FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                Call FnAssignToDS2(dsOppxml, "HdrUnqID", 1, 0)
                Call FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", drW1("MnLdgrInsGrpID"), 0)
                Call FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", drW1("MnLdgrInsGrpSlNo"), 0)
                Call FnAssignToDS2(dsOppxml, "FrmIDH", drW1("FrmIDH"), 0)
                Call FnAssignToDS2(dsOppxml, "Ldgr", drW1("Ldgr"), 0)
                Call FnAssignToDS2(dsOppxml, "TxnSrc", drW1("TxnSrc"), 0)
                Call FnAssignToDS2(dsOppxml, "CrtdDt", strCrtdDt, 0)
                Call FnAssignToDS2(dsOppxml, "CrtdBy", strUsrID, 0)
                Call FnAssignToDS2(dsOppxml, "RVersion", "", 0)
                Call FnAssignToDS2(dsOppxml, "SunRevBrId", "", 0)
                Call FnAssignToDS2(dsOppxml, "SunRevBusnsDt", "", 0)
                Call FnAssignToDS2(dsOppxml, "SunRevTxnId", "", 0)
                Call FnAssignToDS2(dsOppxml, "SunReversed", "", 0)
            End With

            dsOppxml.Tables.Add("DetailLdgr")

            drR = dsOppxml.Tables("DetailLdgr").NewRow
            dsOppxml.Tables("DetailLdgr").Rows.Add(drR)
            dcR = dsOppxml.Tables("DetailLdgr").Columns
            drW1 = dsOBChrg.Tables(1).Rows(1)
            With dcR
                Call FnAssignToDS3(dsOppxml, "TxnIDSubSlNo", 1, 1, 0)
                Call FnAssignToDS3(dsOppxml, "OptnType", drW1("OptnType"), 1, 0)
                Call FnAssignToDS3(dsOppxml, "OptnTypeID", drW1("OptnTypeID"), 1, 0)
                Call FnAssignToDS3(dsOppxml, "OptnName", drW1("GLHeadName"), 1, 0)
                Call FnAssignToDS3(dsOppxml, "OptnID", drW1("GLHeadID"), 1, 0)
                Call FnAssignToDS3(dsOppxml, "SetlmntID", drW1("SetlmntID"), 1, 0)
                Call FnAssignToDS3(dsOppxml, "SetlmntOptnName", drW1("SetlmntOptnName"), 1, 0)
                ' The OB charge amount is the only detail value taken neither from the template
                ' nor from the instrument row.
                Call FnAssignToDS3(dsOppxml, "Amount", dblOBChrg, 1, 0)
                Call FnAssignToDS3(dsOppxml, "TxnID", drW1("TxnID"), 1, 0)
                Call FnAssignToDS3(dsOppxml, "FASTxnID", drW1("FASTxnID"), 1, 0)
                Call FnAssignToDS3(dsOppxml, "ContraOprtnID", drW1("ContraOprtnID"), 1, 0)
                Call FnAssignToDS3(dsOppxml, "TxnBrID", drW1("TxnBrID"), 1, 0)
                Call FnAssignToDS3(dsOppxml, "TxnPrdID", drW1("TxnPrdID"), 1, 0)
                Call FnAssignToDS3(dsOppxml, "TxnACNo", drW1("TxnACNo"), 1, 0)
                Call FnAssignToDS3(dsOppxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo"), 1, 0)
                Call FnAssignToDS3(dsOppxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                Call FnAssignToDS3(dsOppxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk"), 1, 0)
                Call FnAssignToDS3(dsOppxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr"), 1, 0)
                Call FnAssignToDS3(dsOppxml, "TxnInFavourof", " ", 1, 0)
                Call FnAssignToDS3(dsOppxml, "ValueDt", strInputDate, 1, 0)
                Call FnAssignToDS3(dsOppxml, "AvailDt", strInputDate, 1, 0)
                Call FnAssignToDS3(dsOppxml, "Narration", " ", 1, 0)
                Call FnAssignToDS3(dsOppxml, "Realised", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat"), 1, 0)
                Call FnAssignToDS3(dsOppxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                Call FnAssignToDS3(dsOppxml, "GrdRecStatus", "I", 1, 0)
                Call FnAssignToDS3(dsOppxml, "HdrUnqID", drW1("HdrUnqID"), 1, 0)
                Call FnAssignToDS3(dsOppxml, "InsGrpSlNo", drW1("InsGrpSlNo"), 1, 0)
                Call FnAssignToDS3(dsOppxml, "MnLdgrInsGrpID", drW1("MnLdgrInsGrpID"), 1, 0)
                Call FnAssignToDS3(dsOppxml, "MnLdgrInsGrpSlNo", drW1("MnLdgrInsGrpSlNo"), 1, 0)
                Call FnAssignToDS3(dsOppxml, "Ldgr", drW1("Ldgr"), 1, 0)
                Call FnAssignToDS3(dsOppxml, "TxnType", drW1("TxnType"), 1, 0)
            End With


            Return True

        Catch ex As Exception
            ' Failure handling matches the commission builder. Tables added before the exception
            ' remain in the caller's DataSet.
            ProcFailedInstrNo(InstrNo)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Appends one detail row for the charge in drPC to a DataSet that already has a DetailLdgr
    ''' table, and fills no header. Instrument and account fields come from row j of both
    ''' dsnew.Tables(0) and ds.Tables(0), so j must point at the same instrument in each. Ledger
    ''' identifiers are fixed values, not copied from a template.
    ''' </summary>
    Private Function FnFormPreCloseChrgDet(ByRef dsxml As DataSet, ByVal drPC As DataRow) As Boolean
        Dim dcR As DataColumnCollection
        Dim drR As DataRow
        Dim intTotSlNo As Integer
        Try
            ' Rows.Count is read before the row is added, so it equals the new row's zero-based
            ' index. For example, with two detail rows present, intTotSlNo is 2 and the new row is
            ' Rows(2); this value is the last argument of every FnAssignToDS3 call. With no
            ' DetailLdgr table the lookup yields Nothing, and the resulting exception lands in the
            ' Catch.
            intTotSlNo = dsxml.Tables("DetailLdgr").Rows.Count
            drR = dsxml.Tables("DetailLdgr").NewRow
            dsxml.Tables("DetailLdgr").Rows.Add(drR)
            dcR = dsxml.Tables("DetailLdgr").Columns
            With dcR

                Call FnAssignToDS3(dsxml, "OptnType", drPC.Item("OptnType"), 1, intTotSlNo)
                Call FnAssignToDS3(dsxml, "OptnTypeID", drPC.Item("OptnTypeID"), 1, intTotSlNo)
                Call FnAssignToDS3(dsxml, "OptnName", drPC.Item("GlHeadName"), 1, intTotSlNo)
                Call FnAssignToDS3(dsxml, "OptnID", drPC.Item("GLHeadId"), 1, intTotSlNo)
                ' TxnType comes from drPC's GLHeadIDCD column, just as OptnName and OptnID come
                ' from its GlHeadName and GLHeadId columns.
                Call FnAssignToDS3(dsxml, "TxnType", drPC.Item("GLHeadIDCD"), 1, intTotSlNo)
                ' The sub serial number is blank here, where the other builders write 1.
                Call FnAssignToDS3(dsxml, "TxnIDSubSlNo", "", 1, intTotSlNo)
                Call FnAssignToDS3(dsxml, "SetlmntID", SetlmntID, 1, intTotSlNo)
                Call FnAssignToDS3(dsxml, "SetlmntOptnName", SetlmntOptnName, 1, intTotSlNo)
                ' The amount is drPC's OverDueAmt. Settlement ID and name come from the shared
                ' SetlmntID and SetlmntOptnName fields.
                Call FnAssignToDS3(dsxml, "Amount", drPC.Item("OverDueAmt"), 1, intTotSlNo)
                Call FnAssignToDS3(dsxml, "TxnID", strTxnID, 1, intTotSlNo)
                ' strInsGrpID fills both FASTxnID here and MnLdgrInsGrpID below.
                Call FnAssignToDS3(dsxml, "FASTxnID", strInsGrpID, 1, intTotSlNo)
                ' Contra operation, branch, product and account come from dsnew row j, with the
                ' branch read from the BRID_BRS_tInstrAcctLink column.
                Call FnAssignToDS3(dsxml, "ContraOprtnID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 1, intTotSlNo)
                Call FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, intTotSlNo)
                Call FnAssignToDS3(dsxml, "TxnBrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 1, intTotSlNo)
                Call FnAssignToDS3(dsxml, "TxnPrdID", dsnew.Tables(0).Rows(j).Item("PrdID"), 1, intTotSlNo)
                Call FnAssignToDS3(dsxml, "TxnACNo", dsnew.Tables(0).Rows(j).Item("AcctID"), 1, intTotSlNo)
                ' Cheque details come from ds row j, not from IntHdrCnt as in the other builders.
                Call FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(j).Item("InstrNo"), 1, intTotSlNo)
                Call FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(j).Item("InstrStatDt"), 1, intTotSlNo)
                Call FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(j).Item("DrawnBnk"), 1, intTotSlNo)
                Call FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(j).Item("DrawnBr"), 1, intTotSlNo)
                Call FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, intTotSlNo)
                Call FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, intTotSlNo)
                Call FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, intTotSlNo)
                Call FnAssignToDS3(dsxml, "Narration", " ", 1, intTotSlNo)
                Call FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(j).Item("InstrStat"), 1, intTotSlNo)
                Call FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(j).Item("InstrStatDt"), 1, intTotSlNo)
                ' HdrUnqID, InsGrpSlNo and MnLdgrInsGrpSlNo are fixed at 1, 1 and 0, and the
                ' ledger code is the literal "LON".
                Call FnAssignToDS3(dsxml, "HdrUnqID", 1, 1, intTotSlNo)
                Call FnAssignToDS3(dsxml, "InsGrpSlNo", 1, 1, intTotSlNo)
                Call FnAssignToDS3(dsxml, "MnLdgrInsGrpID", strInsGrpID, 1, intTotSlNo)
                Call FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", 0, 1, intTotSlNo)
                Call FnAssignToDS3(dsxml, "Ldgr", "LON", 1, intTotSlNo)
            End With
            Return True
        Catch ex As Exception
            ' The new row was already added to DetailLdgr before the field assignments, so on
            ' failure it stays there, possibly with only some fields set.
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

End Class
End Namespace
