' Builds the ledger data sets for a charge posted against an instrument. These hold a header row
' and a detail row for the charge, plus a matching header and detail row for the opposite side.
' FnFormOBChrgLdgr fills its tables from the XML that objdal1.FnFrameBRSComm returns. The two
' opposite-side functions fill theirs from class-level state (dsnew row j, ds row i, the strTxn*
' and strInsGrpID values) and from the charge detail already held in dsxml. They must run in this
' order, because FnFormOppDetailLedger reads the OprID that FnFormOppHeaderLdgr wrote. Each
' function passes InstrNo to ProcFailedInstrNo and returns False on failure or exception, and may
' leave its tables partly filled.
Imports System
Imports BL_BRS.BRS
Imports WELNONO.DAL_BRS
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTDeveloper
Imports TTDataAccess.TTDataAccess
Imports WELNONO.COMMON
Namespace BRS_OM
    Partial Public Class OM_BillsDepDetls

#Region "Fields"

#End Region

        ''' <summary>
        ''' Adds HeaderLdgr and then DetailLdgr to the passed data set, one row each. Header values
        ''' come from row 0 of framed table 0, detail values from row 0 of framed table 1, and
        ''' cheque details from ds row IntHdrCnt. Returns True only after both rows are written.
        ''' </summary>
        Private Function FnFormOBChrgLdgr(ByRef dsxml As DataSet) As Boolean
            Try
                Dim strComChrgRowid As String
                ' Tables.Add throws if a HeaderLdgr table already exists; the catch turns that
                ' into a failed instrument and a False return, so each call needs a data set
                ' without these tables.
                dsxml.Tables.Add("HeaderLdgr")
                Dim row As DataRow = dsxml.Tables("HeaderLdgr").NewRow()
                dsxml.Tables("HeaderLdgr").Rows.Add(row)
                Dim cols As DataColumnCollection = dsxml.Tables("HeaderLdgr").Columns

                ' The branch id comes from row j of dsnew, as the opposite-side entry reads it.
                strComChrgRowid = dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink")
                ' The commission is framed under the "BRSOthBnkCom" key and parsed into the
                ' class-level dsOBChrg, replacing whatever an earlier instrument left there.
                strxml = objdal1.FnFrameBRSComm(strunqid, strComChrgRowid, strTxnPrdID, dblCommChrg, strBusnDt, strUsrID, "BRSOthBnkCom", strInsGrpID)
                dsOBChrg = objthedll.FnXMLToDS(strxml, "")

                If dsOBChrg.Tables.Count > 0 Then
                    ' Table 0 needs at least two rows to continue, so a single returned row is
                    ' handled like an empty result; only row 0 is read.
                    If dsOBChrg.Tables(0).Rows.Count > 1 Then
                        Dim rowOB As DataRow = dsOBChrg.Tables(0).Rows(0)
                        With cols
                            FnAssignToDS2(dsxml, "BrID", rowOB("BrID"), 0)
                            FnAssignToDS2(dsxml, "PrdID", rowOB("PrdID"), 0)

                            FnAssignToDS2(dsxml, "AcctID", rowOB("AcctID"), 0)
                            FnAssignToDS2(dsxml, "OprBrID", rowOB("OprBrID"), 0)
                            FnAssignToDS2(dsxml, "TxnID", rowOB("TxnID"), 0)

                            FnAssignToDS2(dsxml, "FASTxnID", rowOB("FASTxnID"), 0)
                            FnAssignToDS2(dsxml, "InsGrpID", rowOB("InsGrpID"), 0)

                            FnAssignToDS2(dsxml, "OprType", rowOB("OprType"), 0)
                            FnAssignToDS2(dsxml, "OprID", rowOB("OprID"), 0)

                            ' Business date, user and created date come from class-level state
                            ' rather than the framed row, while status "I", currency "INR" and
                            ' Approve "0" are fixed.
                            FnAssignToDS2(dsxml, "BusnsDt", strBusnDt, 0)
                            FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                            FnAssignToDS2(dsxml, "CyFK", "INR", 0)
                            FnAssignToDS2(dsxml, "LstApprvdBy", strUsrID, 0)
                            FnAssignToDS2(dsxml, "LstApprvdDt", strCrtdDt, 0)

                            FnAssignToDS2(dsxml, "Approve", "0", 0)
                            FnAssignToDS2(dsxml, "Reject", "N", 0)
                            FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
                            ' The charge header is numbered 1; the opposite header built in
                            ' FnFormOppHeaderLdgr uses 2.
                            FnAssignToDS2(dsxml, "HdrUnqID", 1, 0)
                            FnAssignToDS2(dsxml, "MnLdgrInsGrpID", rowOB("MnLdgrInsGrpID"), 0)
                            FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", rowOB("MnLdgrInsGrpSlNo"), 0)

                            FnAssignToDS2(dsxml, "FrmIDH", rowOB("FrmIDH"), 0)
                            FnAssignToDS2(dsxml, "Ldgr", rowOB("Ldgr"), 0)

                            FnAssignToDS2(dsxml, "TxnSrc", rowOB("TxnSrc"), 0)
                            FnAssignToDS2(dsxml, "CrtdDt", strCrtdDt, 0)

                            FnAssignToDS2(dsxml, "CrtdBy", strUsrID, 0)

                            ' The version and the four Sun reversal fields are written as empty
                            ' strings, as in the opposite header.
                            FnAssignToDS2(dsxml, "RVersion", "", 0)
                            FnAssignToDS2(dsxml, "SunRevBrId", "", 0)

                            FnAssignToDS2(dsxml, "SunRevBusnsDt", "", 0)


                            FnAssignToDS2(dsxml, "SunRevTxnId", "", 0)

                            FnAssignToDS2(dsxml, "SunReversed", "", 0)


                        End With


                        'Code to form fields for DetailLdgr Table in the dsXML

                        dsxml.Tables.Add("DetailLdgr")
                        ' DetailLdgr is only added once the header is filled, so the False paths
                        ' below leave a header without a detail table.
                        row = dsxml.Tables("DetailLdgr").NewRow()
                        dsxml.Tables("DetailLdgr").Rows.Add(row)
                        cols = dsxml.Tables("DetailLdgr").Columns

                        ' If the framed XML has no second table, the index error is caught and the
                        ' method returns False with the header already built.
                        rowOB = dsOBChrg.Tables(1).Rows(0)

                        With cols

                            ' The sub-serial number is fixed at 1. FnFormOppDetailLedger later
                            ' uses this table's row count as its own sub-serial number.
                            FnAssignToDS3(dsxml, "TxnIDSubSlNo", 1, 1, 0)
                            FnAssignToDS3(dsxml, "OptnType", rowOB("OptnType"), 1, 0)
                            FnAssignToDS3(dsxml, "OptnTypeID", rowOB("OptnTypeID"), 1, 0)
                            FnAssignToDS3(dsxml, "OptnName", "", 1, 0)
                            ' OptnID is taken from the framed GLHeadID column.
                            FnAssignToDS3(dsxml, "OptnID", rowOB("GLHeadID"), 1, 0)
                            FnAssignToDS3(dsxml, "SetlmntID", rowOB("SetlmntID"), 1, 0)
                            FnAssignToDS3(dsxml, "SetlmntOptnName", rowOB("SetlmntOptnName"), 1, 0)
                            ' The amount is the class-level dblOBChrg, not a column of the framed
                            ' row.
                            FnAssignToDS3(dsxml, "Amount", dblOBChrg, 1, 0)
                            FnAssignToDS3(dsxml, "TxnID", rowOB("TxnID"), 1, 0)
                            FnAssignToDS3(dsxml, "FASTxnID", rowOB("FASTxnID"), 1, 0)
                            FnAssignToDS3(dsxml, "ContraOprtnID", rowOB("ContraOprtnID"), 1, 0)
                            FnAssignToDS3(dsxml, "TxnBrID", rowOB("TxnBrID"), 1, 0)
                            FnAssignToDS3(dsxml, "TxnPrdID", rowOB("TxnPrdID"), 1, 0)
                            FnAssignToDS3(dsxml, "TxnACNo", rowOB("TxnACNo"), 1, 0)
                            ' The cheque number, date, drawee bank, drawee branch and status come
                            ' from ds table 0 at row IntHdrCnt. An out-of-range IntHdrCnt ends in
                            ' the catch.
                            FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt)("InstrNo"), 1, 0)
                            FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, 0)
                            FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt)("DrawnBnk"), 1, 0)
                            FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt)("DrawnBr"), 1, 0)
                            FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, 0)
                            ' Value date and available date both take strInputDate.
                            FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, 0)
                            FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, 0)
                            FnAssignToDS3(dsxml, "Narration", " ", 1, 0)
                            FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(IntHdrCnt)("InstrStat"), 1, 0)
                            FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, 0)
                            FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, 0)
                            FnAssignToDS3(dsxml, "HdrUnqID", rowOB("HdrUnqID"), 1, 0)
                            FnAssignToDS3(dsxml, "InsGrpSlNo", rowOB("InsGrpSlNo"), 1, 0)
                            FnAssignToDS3(dsxml, "MnLdgrInsGrpID", rowOB("MnLdgrInsGrpID"), 1, 0)
                            FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", rowOB("MnLdgrInsGrpSlNo"), 1, 0)
                            FnAssignToDS3(dsxml, "Ldgr", rowOB("Ldgr"), 1, 0)
                            FnAssignToDS3(dsxml, "TxnType", rowOB("TxnType"), 1, 0)
                        End With
                        Return True
                    Else
                        ' Reached when framed table 0 has zero or one row.
                        ProcFailedInstrNo(InstrNo)
                        Return False
                    End If
                Else
                    ' Reached when the framed XML produced no tables.
                    ProcFailedInstrNo(InstrNo)
                    Return False
                End If
            Catch ex As Exception
                ProcFailedInstrNo(InstrNo)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Builds the opposite-side header row in dsOppxml. Only the branch comes from the charge
        ''' ledger; every other value comes from class-level state or constants. Unlike the charge
        ''' version, no result is checked, so it returns True whenever nothing throws.
        ''' </summary>
        Private Function FnFormOppHeaderLdgr(ByRef dsOppxml As DataSet) As Boolean
            Try
                dsOppxml.Tables.Add("HeaderLdgr")
                Dim row As DataRow = dsOppxml.Tables("HeaderLdgr").NewRow()
                dsOppxml.Tables("HeaderLdgr").Rows.Add(row)
                Dim cols As DataColumnCollection = dsOppxml.Tables("HeaderLdgr").Columns

                With cols
                    ' The branch is read from the first DetailLdgr row of the class-level dsxml,
                    ' so the charge detail must already exist; otherwise the exception path
                    ' returns False.
                    FnAssignToDS2(dsOppxml, "BrID", dsxml.Tables("DetailLdgr").Rows(0)("TxnBrID"), 0)
                    FnAssignToDS2(dsOppxml, "PrdID", strTxnPrdID, 0)

                    FnAssignToDS2(dsOppxml, "AcctID", strTxnAcctID, 0)
                    ' OprBrID, OprType and OprID come from dsnew row j, the same row the charge
                    ' side used for its branch id.
                    FnAssignToDS2(dsOppxml, "OprBrID", dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), 0)
                    FnAssignToDS2(dsOppxml, "TxnID", strTxnID, 0)

                    ' FASTxnID, InsGrpID and MnLdgrInsGrpID below all take strInsGrpID.
                    FnAssignToDS2(dsOppxml, "FASTxnID", strInsGrpID, 0)
                    FnAssignToDS2(dsOppxml, "InsGrpID", strInsGrpID, 0)

                    FnAssignToDS2(dsOppxml, "OprType", dsnew.Tables(0).Rows(j)("OprType"), 0)
                    FnAssignToDS2(dsOppxml, "OprID", dsnew.Tables(0).Rows(j)("OprtnId"), 0)

                    FnAssignToDS2(dsOppxml, "BusnsDt", strBusnDt, 0)
                    FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                    FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                    FnAssignToDS2(dsOppxml, "LstApprvdBy", strUsrID, 0)
                    FnAssignToDS2(dsOppxml, "LstApprvdDt", strCrtdDt, 0)

                    ' Approve is "Y" here, whereas the charge header writes "0".
                    FnAssignToDS2(dsOppxml, "Approve", "Y", 0)
                    FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                    FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                    FnAssignToDS2(dsOppxml, "HdrUnqID", 2, 0)
                    FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", strInsGrpID, 0)
                    FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", 0, 0)

                    ' FrmIDH, Ldgr and TxnSrc are fixed at "N", "BRS" and "M" instead of being
                    ' copied from a framed row.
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

        ''' <summary>
        ''' Adds DetailLdgr to dsOppxml and fills one row from the GL head details fetched for the
        ''' header's OprID under "BCHK". It needs FnFormOppHeaderLdgr to have run first. Returns
        ''' True only when the lookup signals "-1" and yields at least one row.
        ''' </summary>
        Private Function FnFormOppDetailLedger(ByRef dsOppxml As DataSet) As Boolean
            Try

                ' IntIndex is never assigned, so it stays 0 and every lookup below reads the first
                ' GL head row.
                Dim IntIndex As Integer

                Dim blnExecuted As Boolean
                Dim dsres As New DataSet
                dsOppxml.Tables.Add("DetailLdgr")
                Dim row As DataRow = dsOppxml.Tables("DetailLdgr").NewRow()
                dsOppxml.Tables("DetailLdgr").Rows.Add(row)
                Dim cols As DataColumnCollection = dsOppxml.Tables("DetailLdgr").Columns

                ' The OprID comes from the header row FnFormOppHeaderLdgr wrote; a missing header
                ' row ends in the catch. StrRet is class-level and is overwritten here.
                StrRet = FnGetGLHeadDetl(strunqid, dsOppxml.Tables("HeaderLdgr").Rows(0)("OprID"), "BCHK", strTxnPrdID)

                ' Only "-1" in the first element lets the method go on; any other value marks the
                ' instrument failed without parsing StrRet(1).
                If StrRet(0) = "-1" Then
                    dsres = objthedll.FnXMLToDS(StrRet(1), "")
                    If dsres.Tables(0).Rows.Count > 0 Then
                        ' InsGrpSlNo is class-level and is bumped before the row is written, so it
                        ' rises by one per successful lookup across calls. For example, 3 becomes
                        ' 4 and 4 is written. It stays bumped even if a later assignment throws.
                        InsGrpSlNo = InsGrpSlNo + 1
                        With cols
                            ' The sub-serial number is the row count of the charge DetailLdgr in
                            ' dsxml, which is 1 after FnFormOBChrgLdgr adds its single row.
                            FnAssignToDS2(dsOppxml, "TxnIDSubSlNo", dsxml.Tables("DetailLdgr").Rows.Count, 1)
                            FnAssignToDS2(dsOppxml, "OptnType", dsres.Tables(0).Rows(IntIndex)("OptnType"), 1)
                            FnAssignToDS2(dsOppxml, "OptnTypeID", dsres.Tables(0).Rows(IntIndex)("OptnTypeID"), 1)
                            FnAssignToDS2(dsOppxml, "OptnName", dsres.Tables(0).Rows(IntIndex)("GlHeadName"), 1)
                            FnAssignToDS2(dsOppxml, "OptnID", dsres.Tables(0).Rows(IntIndex)("GLHeadId"), 1)

                            FnAssignToDS2(dsOppxml, "SetlmntID", dsres.Tables(0).Rows(IntIndex)("SetlmntOptnID"), 1)

                            FnAssignToDS2(dsOppxml, "SetlmntOptnName", dsres.Tables(0).Rows(IntIndex)("SetlmntOptnName"), 1)

                            ' The amount is the class-level dblAcctRealzAmt, not the charge
                            ' amount.
                            FnAssignToDS2(dsOppxml, "Amount", dblAcctRealzAmt, 1)
                            FnAssignToDS2(dsOppxml, "TxnID", strTxnID, 1)

                            FnAssignToDS2(dsOppxml, "FASTxnID", strInsGrpID, 1)

                            FnAssignToDS2(dsOppxml, "ContraOprtnID", dsnew.Tables(0).Rows(j)("OprtnId"), 1)

                            ' BRDID and the cheque fields read ds row i, whereas the charge detail
                            ' reads row IntHdrCnt; both indexes must be valid in ds table 0.
                            FnAssignToDS2(dsOppxml, "BRDID", ds.Tables(0).Rows(i)("BRDID"), 1)

                            FnAssignToDS2(dsOppxml, "TxnBrID", dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), 1)

                            FnAssignToDS2(dsOppxml, "TxnPrdID", dsnew.Tables(0).Rows(j)("PrdID"), 1)
                            FnAssignToDS2(dsOppxml, "TxnACNo", dsnew.Tables(0).Rows(j)("AcctID"), 1)


                            FnAssignToDS2(dsOppxml, "TxnChqNo", ds.Tables(0).Rows(i)("InstrNo"), 1)
                            FnAssignToDS2(dsOppxml, "TxnChqDt", ds.Tables(0).Rows(i)("InstrStatDt"), 1)
                            FnAssignToDS2(dsOppxml, "TxnDraweeBnk", ds.Tables(0).Rows(i)("DrawnBnk"), 1)
                            FnAssignToDS2(dsOppxml, "TxnDraweeBrn", ds.Tables(0).Rows(i)("DrawnBr"), 1)
                            FnAssignToDS2(dsOppxml, "TxnInFavourof", " ", 1)
                            ' The value date here is the instrument status date, while the charge
                            ' detail uses strInputDate for both dates.
                            FnAssignToDS2(dsOppxml, "ValueDt", ds.Tables(0).Rows(i)("InstrStatDt"), 1)
                            FnAssignToDS2(dsOppxml, "AvailDt", strInputDate, 1)
                            FnAssignToDS2(dsOppxml, "Narration", " ", 1)
                            FnAssignToDS2(dsOppxml, "Realised", ds.Tables(0).Rows(i)("InstrStat"), 1)
                            FnAssignToDS2(dsOppxml, "RealisedDt", ds.Tables(0).Rows(i)("InstrStatDt"), 1)
                            FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 1)
                            FnAssignToDS2(dsOppxml, "HdrUnqID", 1, 1)
                            FnAssignToDS2(dsOppxml, "InsGrpSlNo", InsGrpSlNo, 1)
                            FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", strInsGrpID, 1)
                            FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", 0, 1)
                            FnAssignToDS2(dsOppxml, "Ldgr", "BRS", 1)
                            ' TxnType takes the GlHeadIdCD column of the GL head row.
                            FnAssignToDS2(dsOppxml, "TxnType", dsres.Tables(0).Rows(IntIndex)("GlHeadIdCD"), 1)
                        End With
                        blnExecuted = True
                    End If
                    ' blnExecuted stays False only when the GL head table has no rows.
                    If blnExecuted = True Then
                        Return True
                    Else
                        ProcFailedInstrNo(InstrNo)
                        Return False
                    End If
                Else
                    ' Reached when the GL head lookup did not return "-1".
                    ProcFailedInstrNo(InstrNo)
                    Return False
                End If

            Catch ex As Exception
                ' Catches index errors, missing tables and duplicate table names alike, reporting
                ' each as a failed instrument.
                ProcFailedInstrNo(InstrNo)
                Return False
            End Try
        End Function

    End Class
End Namespace
