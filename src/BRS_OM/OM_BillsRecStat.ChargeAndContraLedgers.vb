' Builds ledger datasets for an instrument: a header and detail pair for the other-bank commission
' charge, and a header and detail pair for the opposite entry. Each builder adds a single-row
' HeaderLdgr or DetailLdgr table and fills its columns through FnAssignToDS2 or FnAssignToDS3. The
' values come from class-level state such as dsnew and ds (at row j or IntHdrCnt), strTxnPrdID,
' strInsGrpID, strBusnDt, strUsrID and the amounts. The calls depend on each other's output:
' FnFormOppHeaderLdgr reads the DetailLdgr of the class-level dsxml, and FnFormOppDetailLedger
' reads OprID from the opposite header. Every failure path calls ProcFailedInstrNo with InstrNo
' and returns False instead of raising.
Imports System.Data.OleDb
Imports BL_BRS
Imports WELNONO.DAL_BRS
Imports TTDataAccess
Imports WELNONO.BRS_OM
Imports WELNONOFRW.FRW.TTDeveloper

Namespace BRS_OM
    Partial Public Class OM_BillsRecStat

#Region "Member Variables"
#End Region 'Member variables

#Region "Form OB charges ledger"
        ''' <summary>
        ''' Builds the charge header and detail for the other-bank commission in the given dataset.
        ''' HeaderLdgr is added before the data-layer call, so on any failure the dataset keeps that
        ''' table with its blank row. Adding a table name the dataset already holds throws, and the
        ''' catch turns that into a False result.
        ''' </summary>
        Private Function FnFormOBChrgLdgr(ByRef dsxml As DataSet) As Boolean
            Try
                Dim colHeader As DataColumnCollection
                Dim drHeader, drDetail As DataRow
                dsxml.Tables.Add("HeaderLdgr")
                drHeader = dsxml.Tables("HeaderLdgr").NewRow
                dsxml.Tables("HeaderLdgr").Rows.Add(drHeader)
                colHeader = dsxml.Tables("HeaderLdgr").Columns

                ' Takes the operating branch from row j of dsnew, the current account link.
                Dim strOprBrID As String = dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink")
                Dim strPrdID As String = strTxnPrdID
                ' Commission type passed to FnFrameBRSComm, which returns the XML describing the
                ' charge postings.
                Dim strCommType As String = "BRSOthBnkCom"
                ' Combines class-level state (strunqid, dblCommChrg, strBusnDt, strUsrID,
                ' strInsGrpID) with the branch and product above; the result is an XML string, not
                ' a dataset.
                strxml = objdal1.FnFrameBRSComm(strunqid, strOprBrID, strPrdID, _
                                                dblCommChrg, strBusnDt, strUsrID, strCommType, strInsGrpID)

                ' The XML is parsed with an empty second argument. The first table supplies the
                ' header values and the second table the detail values.
                dsOBChrg = objthedll.FnXMLToDS(strxml, "")
                If dsOBChrg.Tables.Count > 0 Then
                    ' Proceeds only when the first table has at least two rows; a single row or
                    ' none takes the failure branch, although only row 0 is read here.
                    If dsOBChrg.Tables(0).Rows.Count > 1 Then
                        drDetail = dsOBChrg.Tables(0).Rows(0)
                        With colHeader
                            ' The trailing 0 in these calls, and 1 in the detail calls below,
                            ' follow the order in which the two tables were added. Ids, ledger and
                            ' group values come from the returned row, while business date, user
                            ' and created date come from class fields.
                            FnAssignToDS2(dsxml, "BrID", drDetail("BrID"), 0)
                            FnAssignToDS2(dsxml, "PrdID", drDetail("PrdID"), 0)
                            FnAssignToDS2(dsxml, "AcctID", drDetail("AcctID"), 0)
                            FnAssignToDS2(dsxml, "OprBrID", drDetail("OprBrID"), 0)
                            FnAssignToDS2(dsxml, "TxnID", drDetail("TxnID"), 0)
                            FnAssignToDS2(dsxml, "FASTxnID", drDetail("FASTxnID"), 0)
                            FnAssignToDS2(dsxml, "InsGrpID", drDetail("InsGrpID"), 0)
                            FnAssignToDS2(dsxml, "OprType", drDetail("OprType"), 0)
                            FnAssignToDS2(dsxml, "OprID", drDetail("OprID"), 0)
                            FnAssignToDS2(dsxml, "BusnsDt", strBusnDt, 0)
                            ' Fixed values for a new record: status I, currency INR, Approve 0 and
                            ' HdrUnqID 1. The opposite header instead uses Approve Y and HdrUnqID
                            ' 2.
                            FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                            FnAssignToDS2(dsxml, "CyFK", "INR", 0)
                            FnAssignToDS2(dsxml, "LstApprvdBy", strUsrID, 0)
                            FnAssignToDS2(dsxml, "LstApprvdDt", strCrtdDt, 0)
                            FnAssignToDS2(dsxml, "Approve", "0", 0)
                            FnAssignToDS2(dsxml, "Reject", "N", 0)
                            FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
                            FnAssignToDS2(dsxml, "HdrUnqID", 1, 0)
                            FnAssignToDS2(dsxml, "MnLdgrInsGrpID", drDetail("MnLdgrInsGrpID"), 0)
                            FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", drDetail("MnLdgrInsGrpSlNo"), 0)
                            FnAssignToDS2(dsxml, "FrmIDH", drDetail("FrmIDH"), 0)
                            FnAssignToDS2(dsxml, "Ldgr", drDetail("Ldgr"), 0)
                            FnAssignToDS2(dsxml, "TxnSrc", drDetail("TxnSrc"), 0)
                            FnAssignToDS2(dsxml, "CrtdDt", strCrtdDt, 0)
                            FnAssignToDS2(dsxml, "CrtdBy", strUsrID, 0)
                            ' The reversal fields all start empty.
                            FnAssignToDS2(dsxml, "RVersion", "", 0)
                            FnAssignToDS2(dsxml, "SunRevBrId", "", 0)
                            FnAssignToDS2(dsxml, "SunRevBusnsDt", "", 0)
                            FnAssignToDS2(dsxml, "SunRevTxnId", "", 0)
                            FnAssignToDS2(dsxml, "SunReversed", "", 0)
                        End With

                        'Form Detail Ledger for other bank commission
                        '------------------------------------------------
                        dsxml.Tables.Add("DetailLdgr")
                        drHeader = dsxml.Tables("DetailLdgr").NewRow
                        dsxml.Tables("DetailLdgr").Rows.Add(drHeader)
                        colHeader = dsxml.Tables("DetailLdgr").Columns
                        ' Reads the second table of the parsed result; if FnFrameBRSComm returned
                        ' only one table, this throws and the catch reports the instrument as
                        ' failed.
                        drDetail = dsOBChrg.Tables(1).Rows(0)
                        With colHeader
                            ' FnAssignToDS3 takes one more argument than FnAssignToDS2, and the
                            ' pair 1, 0 is used for every detail column. TxnIDSubSlNo is fixed at
                            ' 1, and this single-row table is later counted by the opposite
                            ' detail.
                            FnAssignToDS3(dsxml, "TxnIDSubSlNo", 1, 1, 0)
                            FnAssignToDS3(dsxml, "OptnType", drDetail("OptnType"), 1, 0)
                            FnAssignToDS3(dsxml, "OptnTypeID", drDetail("OptnTypeID"), 1, 0)
                            FnAssignToDS3(dsxml, "OptnName", "", 1, 0)
                            ' OptnID is taken from the GLHeadID column, and OptnName is left
                            ' empty.
                            FnAssignToDS3(dsxml, "OptnID", drDetail("GLHeadID"), 1, 0)
                            FnAssignToDS3(dsxml, "SetlmntID", drDetail("SetlmntID"), 1, 0)
                            FnAssignToDS3(dsxml, "SetlmntOptnName", drDetail("SetlmntOptnName"), 1, 0)
                            ' Amount is dblOBChrg, a separate class field from the dblCommChrg
                            ' passed to FnFrameBRSComm.
                            FnAssignToDS3(dsxml, "Amount", dblOBChrg, 1, 0)
                            FnAssignToDS3(dsxml, "TxnID", drDetail("TxnID"), 1, 0)
                            FnAssignToDS3(dsxml, "FASTxnID", drDetail("FASTxnID"), 1, 0)
                            FnAssignToDS3(dsxml, "ContraOprtnID", drDetail("ContraOprtnID"), 1, 0)
                            FnAssignToDS3(dsxml, "TxnBrID", drDetail("TxnBrID"), 1, 0)
                            FnAssignToDS3(dsxml, "TxnPrdID", drDetail("TxnPrdID"), 1, 0)
                            FnAssignToDS3(dsxml, "TxnACNo", drDetail("TxnACNo"), 1, 0)
                            ' Cheque number, dates, drawee bank and branch, and realisation status
                            ' come from the instrument row at IntHdrCnt in ds, not from the row at
                            ' j used for the branch.
                            FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt)("InstrNo"), 1, 0)
                            FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, 0)
                            FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt)("DrawnBnk"), 1, 0)
                            FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt)("DrawnBr"), 1, 0)
                            FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, 0)
                            ' Value and available dates are both the input date here, while the
                            ' opposite detail uses the instrument status date as its value date.
                            FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, 0)
                            FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, 0)
                            FnAssignToDS3(dsxml, "Narration", " ", 1, 0)
                            FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(IntHdrCnt)("InstrStat"), 1, 0)
                            FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, 0)
                            FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, 0)
                            FnAssignToDS3(dsxml, "HdrUnqID", drDetail("HdrUnqID"), 1, 0)
                            FnAssignToDS3(dsxml, "InsGrpSlNo", drDetail("InsGrpSlNo"), 1, 0)
                            FnAssignToDS3(dsxml, "MnLdgrInsGrpID", drDetail("MnLdgrInsGrpID"), 1, 0)
                            FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", drDetail("MnLdgrInsGrpSlNo"), 1, 0)
                            FnAssignToDS3(dsxml, "Ldgr", drDetail("Ldgr"), 1, 0)
                            FnAssignToDS3(dsxml, "TxnType", drDetail("TxnType"), 1, 0)
                        End With
                        Return True
                    Else
                        ' A single returned row ends here; the instrument number is reported and
                        ' the caller gets False.
                        ProcFailedInstrNo(InstrNo)
                        Return False
                    End If
                Else
                    ' The parsed result had no tables at all.
                    ProcFailedInstrNo(InstrNo)
                    Return False
                End If
            Catch ex As Exception
                ProcFailedInstrNo(InstrNo)
                Return False
            End Try
        End Function

#End Region 'Form OB charges ledger

#Region "Form Opp Header Ledger"

        ''' <summary>
        ''' Builds the single-row opposite header in dsOppxml. It reads TxnBrID from row 0 of
        ''' DetailLdgr in the class-level dsxml, so the charge ledger must already be there;
        ''' otherwise the lookup throws and the catch returns False.
        ''' </summary>
        Private Function FnFormOppHeaderLdgr(ByRef dsOppxml As DataSet) As Boolean
            Dim colHeader As DataColumnCollection
            Dim drHeader As DataRow
            Try
                dsOppxml.Tables.Add("HeaderLdgr")
                drHeader = dsOppxml.Tables("HeaderLdgr").NewRow
                dsOppxml.Tables("HeaderLdgr").Rows.Add(drHeader)
                colHeader = dsOppxml.Tables("HeaderLdgr").Columns
                With colHeader
                    FnAssignToDS2(dsOppxml, "BrID", dsxml.Tables("DetailLdgr").Rows(0)("TxnBrID"), 0)
                    FnAssignToDS2(dsOppxml, "PrdID", strTxnPrdID, 0)
                    FnAssignToDS2(dsOppxml, "AcctID", strTxnAcctID, 0)
                    ' Operating branch, operation type and operation id all come from the account
                    ' link row j of dsnew.
                    FnAssignToDS2(dsOppxml, "OprBrID", dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), 0)  'OprtnBrnchId
                    FnAssignToDS2(dsOppxml, "TxnID", strTxnID, 0)
                    ' strInsGrpID fills FASTxnID, InsGrpID and MnLdgrInsGrpID alike, with a group
                    ' serial of 0.
                    FnAssignToDS2(dsOppxml, "FASTxnID", strInsGrpID, 0)
                    FnAssignToDS2(dsOppxml, "InsGrpID", strInsGrpID, 0)
                    FnAssignToDS2(dsOppxml, "OprType", dsnew.Tables(0).Rows(j)("OprType"), 0)
                    FnAssignToDS2(dsOppxml, "OprID", dsnew.Tables(0).Rows(j)("OprtnId"), 0)
                    FnAssignToDS2(dsOppxml, "BusnsDt", strBusnDt, 0)
                    FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                    FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                    FnAssignToDS2(dsOppxml, "LstApprvdBy", strUsrID, 0)
                    FnAssignToDS2(dsOppxml, "LstApprvdDt", strCrtdDt, 0)
                    ' Unlike the charge header, this header is marked approved (Y) and carries
                    ' HdrUnqID 2.
                    FnAssignToDS2(dsOppxml, "Approve", "Y", 0)
                    FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                    FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                    FnAssignToDS2(dsOppxml, "HdrUnqID", 2, 0)
                    FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", strInsGrpID, 0)
                    FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", 0, 0)
                    ' Fixed source markers: FrmIDH N, ledger BRS, transaction source M.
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

#Region "Form Opp Detail Ledger"

        ''' <summary>
        ''' Adds the single opposite detail row, using the GL head returned for the header's
        ''' operation. FnFormOppHeaderLdgr must have run on the same dataset first, because OprID is
        ''' read from its HeaderLdgr row 0. On success it also advances the shared InsGrpSlNo
        ''' counter.
        ''' </summary>
        Private Function FnFormOppDetailLedger(ByRef dsOppxml As DataSet) As Boolean
            Try
                Dim bln As Boolean
                Dim drDetail As DataRow
                Dim colDetail As DataColumnCollection
                Dim i As Integer
                Dim dsGLHdDet As New DataSet

                dsOppxml.Tables.Add("DetailLdgr")
                drDetail = dsOppxml.Tables("DetailLdgr").NewRow
                dsOppxml.Tables("DetailLdgr").Rows.Add(drDetail)
                colDetail = dsOppxml.Tables("DetailLdgr").Columns
                'Form Detail Ledger other than charges
                '*************************************************
                StrRet = FnGetGLHeadDetl(strunqid, dsOppxml.Tables("HeaderLdgr").Rows(0)("OprID"), "BCHK", strTxnPrdID)
                If StrRet(0) = "-1" Then
                    dsGLHdDet = objthedll.FnXMLToDS(StrRet(1), "")
                    ' A parsed result with no tables makes Tables(0) throw into the catch. A table
                    ' with no rows leaves bln False and takes the failure path.
                    If dsGLHdDet.Tables(0).Rows.Count > 0 Then
                        ' The class-level counter is increased before it is written, so a counter
                        ' at 0 stores InsGrpSlNo 1 in this row, and the increase stays for later
                        ' ledgers.
                        InsGrpSlNo = InsGrpSlNo + 1
                        With colDetail

                            ' i is never assigned, so every GL head value comes from row 0.
                            ' TxnIDSubSlNo is the charge detail's row count, which is 1 after
                            ' FnFormOBChrgLdgr has added its single row.
                            FnAssignToDS2(dsOppxml, "TxnIDSubSlNo", dsxml.Tables("DetailLdgr").Rows.Count, 1)
                            FnAssignToDS2(dsOppxml, "OptnType", dsGLHdDet.Tables(0).Rows(i)("OptnType"), 1)
                            FnAssignToDS2(dsOppxml, "OptnTypeID", dsGLHdDet.Tables(0).Rows(i)("OptnTypeID"), 1)
                            FnAssignToDS2(dsOppxml, "OptnName", dsGLHdDet.Tables(0).Rows(i)("GlHeadName"), 1)
                            FnAssignToDS2(dsOppxml, "OptnID", dsGLHdDet.Tables(0).Rows(i)("GLHeadId"), 1)
                            FnAssignToDS2(dsOppxml, "SetlmntID", dsGLHdDet.Tables(0).Rows(i)("SetlmntOptnID"), 1)
                            FnAssignToDS2(dsOppxml, "SetlmntOptnName", dsGLHdDet.Tables(0).Rows(i)("SetlmntOptnName"), 1)
                            ' Amount is the realised account amount, not the charge.
                            FnAssignToDS2(dsOppxml, "Amount", dblAcctRealzAmt, 1)
                            FnAssignToDS2(dsOppxml, "TxnID", strTxnID, 1)
                            FnAssignToDS2(dsOppxml, "FASTxnID", strInsGrpID, 1)
                            ' The contra operation and the transaction branch, product and account
                            ' come from dsnew row j, and the instrument details and BRDID from ds
                            ' row j, so both datasets are read at the same index.
                            FnAssignToDS2(dsOppxml, "ContraOprtnID", dsnew.Tables(0).Rows(j)("OprtnId"), 1)
                            FnAssignToDS2(dsOppxml, "BRDID", ds.Tables(0).Rows(j)("BRDID"), 1)
                            FnAssignToDS2(dsOppxml, "TxnBrID", dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), 1)
                            FnAssignToDS2(dsOppxml, "TxnPrdID", dsnew.Tables(0).Rows(j)("PrdID"), 1)
                            FnAssignToDS2(dsOppxml, "TxnACNo", dsnew.Tables(0).Rows(j)("AcctID"), 1)
                            FnAssignToDS2(dsOppxml, "TxnChqNo", ds.Tables(0).Rows(j)("InstrNo"), 1)
                            FnAssignToDS2(dsOppxml, "TxnChqDt", ds.Tables(0).Rows(j)("InstrStatDt"), 1)
                            FnAssignToDS2(dsOppxml, "TxnDraweeBnk", ds.Tables(0).Rows(j)("DrawnBnk"), 1)
                            FnAssignToDS2(dsOppxml, "TxnDraweeBrn", ds.Tables(0).Rows(j)("DrawnBr"), 1)
                            FnAssignToDS2(dsOppxml, "TxnInFavourof", " ", 1)
                            ' Value date is the instrument status date; available date is the
                            ' input date.
                            FnAssignToDS2(dsOppxml, "ValueDt", ds.Tables(0).Rows(j)("InstrStatDt"), 1)
                            FnAssignToDS2(dsOppxml, "AvailDt", strInputDate, 1)
                            FnAssignToDS2(dsOppxml, "Narration", " ", 1)
                            FnAssignToDS2(dsOppxml, "Realised", ds.Tables(0).Rows(j)("InstrStat"), 1)
                            FnAssignToDS2(dsOppxml, "RealisedDt", ds.Tables(0).Rows(j)("InstrStatDt"), 1)
                            FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 1)
                            ' The detail carries HdrUnqID 1, while the opposite header written
                            ' above carries 2.
                            FnAssignToDS2(dsOppxml, "HdrUnqID", 1, 1)
                            FnAssignToDS2(dsOppxml, "InsGrpSlNo", InsGrpSlNo, 1)
                            FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", strInsGrpID, 1)
                            FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", 0, 1)
                            FnAssignToDS2(dsOppxml, "Ldgr", "BRS", 1)
                            ' TxnType is taken from the GL head's GlHeadIdCD column.
                            FnAssignToDS2(dsOppxml, "TxnType", dsGLHdDet.Tables(0).Rows(i)("GlHeadIdCD"), 1)
                        End With
                        bln = True
                    End If
                    If bln = True Then
                        Return True
                    Else
                        ' Reached only when the GL head table had no rows.
                        ProcFailedInstrNo(InstrNo)
                        Return False
                    End If
                Else
                    ' Any StrRet(0) other than -1 ends here without parsing StrRet(1).
                    ProcFailedInstrNo(InstrNo)
                    Return False
                End If
            Catch ex As Exception
                ProcFailedInstrNo(InstrNo)
                Return False
            End Try
        End Function
#End Region

    End Class
End Namespace
