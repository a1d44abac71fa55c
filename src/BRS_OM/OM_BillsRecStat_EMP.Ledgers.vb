' Builds the HeaderLdgr and DetailLdgr tables of an outgoing dataset for one instrument. The
' instrument is read from row IntHdrCnt of ds and its account link from row j of dsnew, so both
' positions must be set before any call. FnFormHeaderLdgr writes one header row from the account
' link and shared transaction fields. FnFormDetailLdgr writes one detail row per positive amount,
' using a GL head lookup and an amount list that is either fetched through objdal1 or passed in as
' XML. FnFormCommLdgr builds both tables for a commission charge instead, taking most values from
' XML framed by objdal1; because each method adds tables by fixed name, one dataset can hold the
' header and detail pair or the commission pair, not both. Every failure reports InstrNo through
' ProcFailedInstrNo and returns False.
Imports WELNONOFRW.FRW.TTDeveloper
Imports TTDataAccess.DataAccess

Imports WELNONOFRW.FRW


Imports OM_Reports
Imports DAL_LOANS.DAL_Loans
Imports BL_BRS
Imports DAL_BRS


Namespace BRS_OM

    Partial Public Class OM_BillsRecStat_EMP


        ''' <summary>
        ''' Adds a HeaderLdgr table holding a single row to dsxml and fills that row, index 0,
        ''' through FnAssignToDS2. Values come from account-link row j of dsnew and the shared
        ''' transaction fields. Returns True on success. Any exception reports InstrNo and returns
        ''' False, including the DuplicateNameException raised when dsxml already has a HeaderLdgr
        ''' table.
        ''' </summary>
        Private Function FnFormHeaderLdgr(ByRef dsxml As DataSet) As Boolean
            Try


                dsxml.Tables.Add("HeaderLdgr")
                Dim objdrHdr As DataRow
                objdrHdr = dsxml.Tables("HeaderLdgr").NewRow()
                ' The empty row is added first so that it is row 0 of the new table, the index
                ' passed on each call below.
                dsxml.Tables("HeaderLdgr").Rows.Add(objdrHdr)
                With dsxml.Tables("HeaderLdgr").Columns
                    ' BrID and OprBrID both take the branch of the account link, so the operating
                    ' branch is the account's own branch.
                    FnAssignToDS2(dsxml, "BrID", dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), 0)
                    FnAssignToDS2(dsxml, "PrdID", dsnew.Tables(0).Rows(j)("PrdID"), 0)
                    FnAssignToDS2(dsxml, "AcctID", dsnew.Tables(0).Rows(j)("AcctID"), 0)
                    FnAssignToDS2(dsxml, "OprBrID", dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), 0)
                    FnAssignToDS2(dsxml, "TxnID", strTxnID, 0)
                    ' FASTxnID and InsGrpID both carry strInsGrpID.
                    FnAssignToDS2(dsxml, "FASTxnID", strInsGrpID, 0)
                    FnAssignToDS2(dsxml, "InsGrpID", strInsGrpID, 0)
                    FnAssignToDS2(dsxml, "OprType", dsnew.Tables(0).Rows(j)("OprType"), 0)
                    FnAssignToDS2(dsxml, "OprID", dsnew.Tables(0).Rows(j)("OprtnId"), 0)
                    FnAssignToDS2(dsxml, "BusnsDt", strBusnDt, 0)
                    FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                    FnAssignToDS2(dsxml, "CyFK", "INR", 0)
                    FnAssignToDS2(dsxml, "LstApprvdBy", strUsrID, 0)
                    FnAssignToDS2(dsxml, "LstApprvdDt", strCrtdDt, 0)
                    FnAssignToDS2(dsxml, "Approve", "Y", 0)
                    FnAssignToDS2(dsxml, "Reject", "N", 0)
                    FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
                    FnAssignToDS2(dsxml, "HdrUnqID", 1, 0)
                    FnAssignToDS2(dsxml, "MnLdgrInsGrpID", 0, 0)
                    FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", 0, 0)
                    FnAssignToDS2(dsxml, "FrmIDH", "N", 0)
                    ' Ldgr is the product type of the account link.
                    FnAssignToDS2(dsxml, "Ldgr", dsnew.Tables(0).Rows(j)("PrdType"), 0)
                    FnAssignToDS2(dsxml, "TxnSrc", "M", 0)
                    FnAssignToDS2(dsxml, "CrtdDt", strCrtdDt, 0)
                    FnAssignToDS2(dsxml, "CrtdBy", strUsrID, 0)
                    ' RVersion and the four SunRev fields are left as empty strings.
                    FnAssignToDS2(dsxml, "RVersion", "", 0)
                    FnAssignToDS2(dsxml, "SunRevBrId", "", 0)
                    FnAssignToDS2(dsxml, "SunRevBusnsDt", "", 0)
                    FnAssignToDS2(dsxml, "SunRevTxnId", "", 0)
                    FnAssignToDS2(dsxml, "SunReversed", "", 0)
                End With

                FnFormHeaderLdgr = True
            Catch ex As Exception
                ProcFailedInstrNo(InstrNo)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Adds a DetailLdgr table to dsxml and writes one row per positive amount for the current
        ''' account link. It runs a GL head lookup for the operation, then reads an amount list from
        ''' StrApprXML or, when that is empty, from FnGetODAmt. Returns True only when at least one
        ''' row was written.
        ''' </summary>
        Private Function FnFormDetailLdgr(ByRef dsxml As DataSet, ByVal StrApprXML As String) As Boolean
            ' Counts the detail rows written and doubles as the row index passed to FnAssignToDS3.
            ' It is declared outside Try and starts at 0 on each call.
            Dim intDtlCnt As Integer
            Try
                Dim dblRealzAmt As Double
                Dim objColl As DataColumnCollection
                Dim objdrDtl As DataRow
                Dim dsGLHead, dsODAmt As DataSet
                Dim strGLHeadID, strGLHeadName, strOprtnID As String
                Dim dblOptnAmt As Double
                Dim strOptnType, strOptnTypeID, strODXml As String
                Dim strGLHeadDetl() As String
                Dim strTxnType As String
                Dim intRow As Integer

                dsGLHead = New DataSet
                dsODAmt = New DataSet
                ReDim strGLHeadDetl(2)

                ' InsGrpSlNo is a shared counter raised once per call before any check. A failed
                ' call therefore still uses up a number, and every detail row from one call
                ' carries the same value.
                InsGrpSlNo = InsGrpSlNo + 1
                ' Amount sent to the OD lookup is the realised amount less dblPreClose. For
                ' example, 10000 - 2500 = 7500, passed on as the string "7500".
                dblRealzAmt = dblAcctRealzAmt - dblPreClose

                ' Index 0 of the returned array acts as a status and index 1 as XML. Only status
                ' "-1" lets the method go on; any other value falls through to the failure at the
                ' end.
                strGLHeadDetl = objdal1.FnGetGLHeadDetl(strunqid, dsnew.Tables(0).Rows(j)("OprtnId"), "BCHK", dsnew.Tables(0).Rows(j)("PrdID"))

                If strGLHeadDetl(0) = "-1" Then
                    dsGLHead = objthedll.FnXMLToDS(strGLHeadDetl(1), "")
                    ' Settlement option ID and name from the first GL head row are kept in shared
                    ' fields, and the same row is also written onto each detail row below.
                    SetlmntID = dsGLHead.Tables(0).Rows(0)("SetlmntOptnID")
                    SetlmntOptnName = dsGLHead.Tables(0).Rows(0)("SetlmntOptnName")

                    ' DetailLdgr is added only after the GL head check passes. A second call on
                    ' the same dsxml throws here and returns False through the Catch.
                    dsxml.Tables.Add("DetailLdgr")

                    ' An empty StrApprXML makes the method fetch amounts through FnGetODAmt.
                    ' Otherwise the supplied XML is parsed as the amount list and no lookup is
                    ' made.
                    If StrApprXML = "" Then
                        strODXml = objdal1.FnGetODAmt(strunqid, dsnew.Tables(0).Rows(j)("AcctID"), dsnew.Tables(0).Rows(j)("PrdID"), dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), CStr(dblRealzAmt), dsnew.Tables(0).Rows(j)("OprtnId"), strBusnDt, ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), dsnew.Tables(0).Rows(j)("OprType"))
                        dsODAmt = objthedll.FnXMLToDS(strODXml, "")
                    Else
                        dsODAmt = objthedll.FnXMLToDS(StrApprXML, "")
                    End If

                    ' Rows are walked from last to first, and only rows with a positive OptnAmt
                    ' become detail rows. Example: OptnAmt 500, 0, 200 in rows 0 to 2 gives row 2
                    ' as sub-serial 1, skips row 1, and gives row 0 as sub-serial 2, leaving
                    ' intDtlCnt at 2.
                    For intRow = dsODAmt.Tables(0).Rows.Count - 1 To 0 Step -1
                        ' A DBNull OptnAmt cannot convert to Double, so it ends in the Catch and
                        ' fails the instrument.
                        dblOptnAmt = dsODAmt.Tables(0).Rows(intRow)("OptnAmt")
                        If dblOptnAmt > 0 Then
                            strOptnTypeID = dsODAmt.Tables(0).Rows(intRow)("OptnTypeID")
                            strOptnType = dsODAmt.Tables(0).Rows(intRow)("OptnType")
                            strGLHeadName = dsODAmt.Tables(0).Rows(intRow)("GLHeadName")
                            strGLHeadID = dsODAmt.Tables(0).Rows(intRow)("GLHeadID")
                            strTxnType = dsODAmt.Tables(0).Rows(intRow)("GLHeadIDCD")
                            strOprtnID = dsnew.Tables(0).Rows(j)("OprtnId")

                            ' The row is added before FnAssignToDS3 runs, so Rows.Count on the
                            ' TxnIDSubSlNo line is already this row's 1-based position.
                            objdrDtl = dsxml.Tables("DetailLdgr").NewRow()
                            dsxml.Tables("DetailLdgr").Rows.Add(objdrDtl)
                            objColl = dsxml.Tables("DetailLdgr").Columns
                            With objColl
                                FnAssignToDS3(dsxml, "TxnIDSubSlNo", dsxml.Tables("DetailLdgr").Rows.Count, 1, intDtlCnt)
                                FnAssignToDS3(dsxml, "OptnType", strOptnType, 1, intDtlCnt)
                                FnAssignToDS3(dsxml, "OptnTypeID", strOptnTypeID, 1, intDtlCnt)
                                FnAssignToDS3(dsxml, "OptnName", strGLHeadName, 1, intDtlCnt)
                                FnAssignToDS3(dsxml, "OptnID", strGLHeadID, 1, intDtlCnt)

                                ' The settlement columns repeat the first GL head row on every
                                ' detail row.
                                FnAssignToDS3(dsxml, "SetlmntID", dsGLHead.Tables(0).Rows(0)("SetlmntOptnID"), 1, intDtlCnt)
                                FnAssignToDS3(dsxml, "SetlmntOptnName", dsGLHead.Tables(0).Rows(0)("SetlmntOptnName"), 1, intDtlCnt)

                                FnAssignToDS3(dsxml, "Amount", dblOptnAmt, 1, intDtlCnt)
                                FnAssignToDS3(dsxml, "TxnID", strTxnID, 1, intDtlCnt)
                                FnAssignToDS3(dsxml, "FASTxnID", strInsGrpID, 1, intDtlCnt)
                                FnAssignToDS3(dsxml, "ContraOprtnID", dsnew.Tables(0).Rows(j)("OprtnId"), 1, intDtlCnt)
                                ' TxnBrID, TxnPrdID and TxnACNo come from shared fields rather
                                ' than from dsnew.
                                FnAssignToDS3(dsxml, "TxnBrID", strTxnBrID, 1, intDtlCnt)
                                FnAssignToDS3(dsxml, "TxnPrdID", strTxnPrdID, 1, intDtlCnt)
                                FnAssignToDS3(dsxml, "TxnACNo", strTxnAcctID, 1, intDtlCnt)
                                ' Cheque number, drawee bank and branch, and status come from
                                ' instrument row IntHdrCnt of ds. TxnChqDt, ValueDt and RealisedDt
                                ' all use InstrStatDt, while AvailDt uses strInputDate.
                                FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt)("InstrNo"), 1, intDtlCnt)
                                FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, intDtlCnt)
                                FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt)("DrawnBnk"), 1, intDtlCnt)
                                FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt)("DrawnBr"), 1, intDtlCnt)
                                FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, intDtlCnt)
                                FnAssignToDS3(dsxml, "ValueDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, intDtlCnt)
                                FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, intDtlCnt)
                                FnAssignToDS3(dsxml, "Narration", " ", 1, intDtlCnt)
                                FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(IntHdrCnt)("InstrStat"), 1, intDtlCnt)
                                FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, intDtlCnt)
                                FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, intDtlCnt)
                                FnAssignToDS3(dsxml, "HdrUnqID", 2, 1, intDtlCnt)
                                FnAssignToDS3(dsxml, "InsGrpSlNo", InsGrpSlNo, 1, intDtlCnt)
                                FnAssignToDS3(dsxml, "MnLdgrInsGrpID", 0, 1, intDtlCnt)
                                FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", 0, 1, intDtlCnt)
                                FnAssignToDS3(dsxml, "Ldgr", dsnew.Tables(0).Rows(j)("PrdType"), 1, intDtlCnt)
                                FnAssignToDS3(dsxml, "TxnType", strTxnType, 1, intDtlCnt)
                            End With
                            ' Advanced only after a row is written, so it stays equal to the
                            ' number of DetailLdgr rows added.
                            intDtlCnt = intDtlCnt + 1
                        End If
                    Next

                    ' An amount list with no positive OptnAmt leaves DetailLdgr empty, and that
                    ' counts as a failure.
                    If intDtlCnt > 0 Then
                        Return True
                    Else
                        ProcFailedInstrNo(InstrNo)
                        Return False
                    End If
                End If

                ' Reached only when the GL head status is not "-1".
                ProcFailedInstrNo(InstrNo)
                FnFormDetailLdgr = False
            Catch ex As Exception
                ProcFailedInstrNo(InstrNo)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Builds a one-row HeaderLdgr and a one-row DetailLdgr in dsxml for the commission
        ''' dblCommChrg. Nearly all identifiers come from XML returned by FnFrameBRSComm. Returns
        ''' True only when that XML yields at least two rows in its first table, and any exception,
        ''' such as a missing second table, returns False.
        ''' </summary>
        Private Function FnFormCommLdgr(ByRef dsxml As DataSet) As Boolean
            Try

                dsxml.Tables.Add("HeaderLdgr")
                Dim objdrHdr As DataRow
                objdrHdr = dsxml.Tables("HeaderLdgr").NewRow()
                dsxml.Tables("HeaderLdgr").Rows.Add(objdrHdr)
                Dim objColl As DataColumnCollection
                objColl = dsxml.Tables("HeaderLdgr").Columns

                Dim stBRID, StrPrdID As String
                Dim CommLdgrXML(2) As String

                ' The branch is taken from row j of dsnew, the current account link.
                stBRID = dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink")
                ' The product comes from strTxnPrdID, not from the account link.
                StrPrdID = strTxnPrdID

                ' The returned XML is kept in the shared strxml and its parsed form in the shared
                ' dsComm, so both remain set after this call.
                strxml = objdal1.FnFrameBRSComm(strunqid, stBRID, StrPrdID, dblCommChrg, strBusnDt, strUsrID, "BRSComm", strInsGrpID)
                dsComm = objthedll.FnXMLToDS(strxml, "")

                If dsComm.Tables.Count > 0 Then
                    ' Table 0 must hold more than one row even though only row 0 is read. A single
                    ' row is treated as a failure, the same as an empty result.
                    If dsComm.Tables(0).Rows.Count > 1 Then

                        Dim drcomm As DataRow = dsComm.Tables(0).Rows(0)
                        With objColl
                            ' Unlike FnFormHeaderLdgr, the identity and ledger fields here come
                            ' from the framed commission row, while business date, user, creation
                            ' date and status are filled locally.
                            FnAssignToDS2(dsxml, "BrID", drcomm("BrID"), 0)
                            FnAssignToDS2(dsxml, "PrdID", drcomm("PrdID"), 0)
                            FnAssignToDS2(dsxml, "AcctID", drcomm("AcctID"), 0)
                            FnAssignToDS2(dsxml, "OprBrID", drcomm("OprBrID"), 0)

                            FnAssignToDS2(dsxml, "TxnID", drcomm("TxnID"), 0)
                            FnAssignToDS2(dsxml, "FASTxnID", drcomm("FASTxnID"), 0)
                            FnAssignToDS2(dsxml, "InsGrpID", drcomm("InsGrpID"), 0)
                            FnAssignToDS2(dsxml, "OprType", drcomm("OprType"), 0)

                            FnAssignToDS2(dsxml, "OprID", drcomm("OprID"), 0)
                            FnAssignToDS2(dsxml, "BusnsDt", strBusnDt, 0)
                            FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                            FnAssignToDS2(dsxml, "CyFK", "INR", 0)

                            FnAssignToDS2(dsxml, "LstApprvdBy", strUsrID, 0)
                            FnAssignToDS2(dsxml, "LstApprvdDt", strCrtdDt, 0)
                            ' Approve is "0" here, against "Y" in FnFormHeaderLdgr.
                            FnAssignToDS2(dsxml, "Approve", "0", 0)
                            FnAssignToDS2(dsxml, "Reject", "N", 0)
                            FnAssignToDS2(dsxml, "SendToEdit", "N", 0)

                            FnAssignToDS2(dsxml, "HdrUnqID", 1, 0)
                            FnAssignToDS2(dsxml, "MnLdgrInsGrpID", drcomm("MnLdgrInsGrpID"), 0)
                            FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", drcomm("MnLdgrInsGrpSlNo"), 0)
                            FnAssignToDS2(dsxml, "FrmIDH", drcomm("FrmIDH"), 0)

                            FnAssignToDS2(dsxml, "Ldgr", drcomm("Ldgr"), 0)
                            FnAssignToDS2(dsxml, "TxnSrc", drcomm("TxnSrc"), 0)

                            FnAssignToDS2(dsxml, "CrtdDt", strCrtdDt, 0)
                            FnAssignToDS2(dsxml, "CrtdBy", strUsrID, 0)

                            FnAssignToDS2(dsxml, "RVersion", "", 0)
                            FnAssignToDS2(dsxml, "SunRevBrId", "", 0)
                            FnAssignToDS2(dsxml, "SunRevBusnsDt", "", 0)
                            FnAssignToDS2(dsxml, "SunRevTxnId", "", 0)
                            FnAssignToDS2(dsxml, "SunReversed", "", 0)
                        End With


                        ' DetailLdgr gets exactly one row, index 0, filled from row 0 of table 1
                        ' of dsComm. A missing second table throws and ends in the Catch.
                        dsxml.Tables.Add("DetailLdgr")
                        objdrHdr = dsxml.Tables("DetailLdgr").NewRow()
                        dsxml.Tables("DetailLdgr").Rows.Add(objdrHdr)
                        objColl = dsxml.Tables("DetailLdgr").Columns
                        drcomm = dsComm.Tables(1).Rows(0)
                        With objColl
                            FnAssignToDS3(dsxml, "TxnIDSubSlNo", 1, 1, 0)
                            FnAssignToDS3(dsxml, "OptnType", drcomm("OptnType"), 1, 0)
                            FnAssignToDS3(dsxml, "OptnTypeID", drcomm("OptnTypeID"), 1, 0)
                            FnAssignToDS3(dsxml, "OptnName", "", 1, 0)
                            FnAssignToDS3(dsxml, "OptnID", drcomm("GLHeadID"), 1, 0)

                            FnAssignToDS3(dsxml, "SetlmntID", drcomm("SetlmntID"), 1, 0)
                            FnAssignToDS3(dsxml, "SetlmntOptnName", drcomm("SetlmntOptnName"), 1, 0)

                            ' The amount is dblCommChrg itself, the same value passed to
                            ' FnFrameBRSComm.
                            FnAssignToDS3(dsxml, "Amount", dblCommChrg, 1, 0)
                            FnAssignToDS3(dsxml, "TxnID", drcomm("TxnID"), 1, 0)
                            FnAssignToDS3(dsxml, "FASTxnID", drcomm("FASTxnID"), 1, 0)
                            FnAssignToDS3(dsxml, "ContraOprtnID", drcomm("ContraOprtnID"), 1, 0)
                            FnAssignToDS3(dsxml, "TxnBrID", drcomm("TxnBrID"), 1, 0)
                            FnAssignToDS3(dsxml, "TxnPrdID", drcomm("TxnPrdID"), 1, 0)
                            FnAssignToDS3(dsxml, "TxnACNo", drcomm("TxnACNo"), 1, 0)
                            ' Instrument details still come from row IntHdrCnt of ds. ValueDt
                            ' here, however, is strInputDate rather than InstrStatDt.
                            FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt)("InstrNo"), 1, 0)
                            FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, 0)
                            FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt)("DrawnBnk"), 1, 0)
                            FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt)("DrawnBr"), 1, 0)
                            FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, 0)
                            FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, 0)
                            FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, 0)
                            FnAssignToDS3(dsxml, "Narration", " ", 1, 0)
                            FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(IntHdrCnt)("InstrStat"), 1, 0)
                            FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, 0)
                            FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, 0)
                            FnAssignToDS3(dsxml, "HdrUnqID", drcomm("HdrUnqID"), 1, 0)
                            FnAssignToDS3(dsxml, "InsGrpSlNo", drcomm("InsGrpSlNo"), 1, 0)
                            FnAssignToDS3(dsxml, "MnLdgrInsGrpID", drcomm("MnLdgrInsGrpID"), 1, 0)
                            FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", drcomm("MnLdgrInsGrpSlNo"), 1, 0)

                            FnAssignToDS3(dsxml, "Ldgr", drcomm("Ldgr"), 1, 0)
                            ' BRDID is written only on this commission detail row.
                            FnAssignToDS3(dsxml, "BRDID", ds.Tables(0).Rows(IntHdrCnt)("BRDID"), 1, 0)
                            FnAssignToDS3(dsxml, "TxnType", drcomm("TxnType"), 1, 0)
                        End With
                        ' Exit Function returns True at once; every other path reports InstrNo and
                        ' returns False.
                        FnFormCommLdgr = True
                        Exit Function

                    Else
                        ' dsComm has a first table with zero or one row.
                        ProcFailedInstrNo(InstrNo)
                        Return False
                    End If
                Else
                    ' dsComm came back with no tables at all.
                    ProcFailedInstrNo(InstrNo)
                    Return False
                End If
            Catch ex As Exception
                ProcFailedInstrNo(InstrNo)
                Return False
            End Try
        End Function

    End Class
End Namespace
