' Builds the ledger posting data for a bill or instrument as two tables, HeaderLdgr and
' DetailLdgr, inside the caller's DataSet. FnFormHeaderLdgr fills a one-row header from row j of
' dsnew. FnFormDetailLdgr adds one detail row per option with a positive amount, taken either from
' a fresh overdue-amount lookup or from supplied approval XML. FnFormCommLdgr builds both tables
' for the commission charge from XML returned by FnFrameBRSComm. All three read shared class state
' (j, IntHdrCnt, ds, dsnew, strTxnID, strInsGrpID, strBusnDt, strUsrID). On any failure each one
' calls ProcFailedInstrNo(InstrNo) and returns False.
Imports WELNONOFRW
Imports WELNONO.DAL_BRS
Namespace BRS_OM
Partial Public Class OM_BillsDepDetls
    ''' <summary>
    ''' Written into both CrtdDt and LstApprvdDt of every header row built here, so those two fields
    ''' always carry the same value.
    ''' </summary>
    Private strCrtdDt As String
    ''' <summary>
    ''' Returns True once every header field is written into row 0 of the new HeaderLdgr table. It
    ''' passes the values through FnAssignToDS2, whose last argument is that row index.
    ''' </summary>
    Private Function FnFormHeaderLdgr(ByRef dsxml As DataSet) As Boolean
        Try
            Dim dataCol As Data.DataColumnCollection
            Dim Row As DataRow
            ' Tables.Add throws if dsxml already has a HeaderLdgr table. That exception is caught
            ' below and the call returns False, so each DataSet can take this header only once.
            dsxml.Tables.Add("HeaderLdgr")
            Row = dsxml.Tables("HeaderLdgr").NewRow()
            dsxml.Tables("HeaderLdgr").Rows.Add(Row)

            dataCol = dsxml.Tables("HeaderLdgr").Columns
            With dataCol
                ' The account values come from row j of dsnew. BrID and OprBrID are both taken
                ' from the same BRID_BRS_tInstrAcctLink column.
                Call FnAssignToDS2(dsxml, "BrID", CStr(dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink")), 0)
                Call FnAssignToDS2(dsxml, "PrdID", CStr(dsnew.Tables(0).Rows(j).Item("PrdID")), 0)
                Call FnAssignToDS2(dsxml, "AcctID", CStr(dsnew.Tables(0).Rows(j).Item("AcctID")), 0)
                Call FnAssignToDS2(dsxml, "OprBrID", CStr(dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink")), 0)
                Call FnAssignToDS2(dsxml, "TxnID", strTxnID, 0)
                ' FASTxnID and InsGrpID both receive strInsGrpID.
                Call FnAssignToDS2(dsxml, "FASTxnID", strInsGrpID, 0)
                Call FnAssignToDS2(dsxml, "InsGrpID", strInsGrpID, 0)
                Call FnAssignToDS2(dsxml, "OprType", CStr(dsnew.Tables(0).Rows(j).Item("OprType")), 0)
                Call FnAssignToDS2(dsxml, "OprID", CStr(dsnew.Tables(0).Rows(j).Item("OprtnId")), 0)
                Call FnAssignToDS2(dsxml, "BusnsDt", strBusnDt, 0)
                ' Fixed values for a new, approved entry: record status I, currency INR, Approve Y
                ' with Reject and SendToEdit N.
                Call FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                Call FnAssignToDS2(dsxml, "CyFK", "INR", 0)
                Call FnAssignToDS2(dsxml, "LstApprvdBy", strUsrID, 0)
                Call FnAssignToDS2(dsxml, "LstApprvdDt", strCrtdDt, 0)
                Call FnAssignToDS2(dsxml, "Approve", "Y", 0)
                Call FnAssignToDS2(dsxml, "Reject", "N", 0)
                Call FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
                ' The header is tagged HdrUnqID 1, while the detail rows built by FnFormDetailLdgr
                ' use 2. The main-ledger group fields are zeroed.
                Call FnAssignToDS2(dsxml, "HdrUnqID", 1, 0)
                Call FnAssignToDS2(dsxml, "MnLdgrInsGrpID", 0, 0)
                Call FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", 0, 0)
                Call FnAssignToDS2(dsxml, "FrmIDH", "N", 0)
                Call FnAssignToDS2(dsxml, "Ldgr", CStr(dsnew.Tables(0).Rows(j).Item("PrdType")), 0)
                Call FnAssignToDS2(dsxml, "TxnSrc", "M", 0)
                Call FnAssignToDS2(dsxml, "CrtdDt", strCrtdDt, 0)
                Call FnAssignToDS2(dsxml, "CrtdBy", strUsrID, 0)
                ' The version and reversal fields are left as empty strings.
                Call FnAssignToDS2(dsxml, "RVersion", "", 0)
                Call FnAssignToDS2(dsxml, "SunRevBrId", "", 0)
                Call FnAssignToDS2(dsxml, "SunRevBusnsDt", "", 0)
                Call FnAssignToDS2(dsxml, "SunRevTxnId", "", 0)
                Call FnAssignToDS2(dsxml, "SunReversed", "", 0)
            End With
            Return (True)
        Catch error_variable As Exception
            ' Any exception, such as a missing column in dsnew, marks the current instrument as
            ' failed.
            Call ProcFailedInstrNo(InstrNo)
            Return (False)
        End Try
    End Function
    ''' <summary>
    ''' Adds DetailLdgr rows only when the GL head lookup reports "-1". Returns True only if at
    ''' least one option produced a row.
    ''' </summary>
    Private Function FnFormDetailLdgr(ByRef dsxml As DataSet, ByVal StrApprXML As String) As Boolean
        Try

            Dim DataCol As Data.DataColumnCollection
            Dim dtRow As DataRow
            Dim dsTempSetlOptn, dsTempOptn As New DataSet
            Dim strGLHeadID, strGLHeadName, strODChrgsID, strBypassStat As String
            Dim dblUnPaidODIntAmt As Double
            Dim strOptionTypeID, strOprtnTypID, strODXml As String
            Dim strGLHeadDetlsArr(2) As String
            Dim strResult, strFlowID As String
            Dim i, k As Int32
            ' Incremented once per call, so every detail row from this call shares the same
            ' InsGrpSlNo.
            InsGrpSlNo = InsGrpSlNo + 1
            ' The unpaid amount starts as the realised amount minus the pre-close amount, for
            ' example 1000 - 250 = 750. That value goes to FnGetODAmt, and then the variable is
            ' reused for each option's amount in the loop.
            dblUnPaidODIntAmt = dblAcctRealzAmt - dblPreClose
            ' The lookup uses code "BCHK". Element 0 equal to "-1" is the success case, and
            ' element 1 then holds XML whose first row gives the settlement option.
            strGLHeadDetlsArr = objdal1.FnGetGLHeadDetl(strunqid, dsnew.Tables(0).Rows(j).Item("OprtnId"), "BCHK", dsnew.Tables(0).Rows(j).Item("PrdID"))
            If strGLHeadDetlsArr(0) = "-1" Then
                dsTempSetlOptn = objthedll.FnXMLToDS(strGLHeadDetlsArr(1), "")
                ' Stores the settlement option in class-level fields as well as writing it to
                ' every detail row below.
                SetlmntID = dsTempSetlOptn.Tables(0).Rows(0).Item("SetlmntOptnID")
                SetlmntOptnName = dsTempSetlOptn.Tables(0).Rows(0).Item("SetlmntOptnName")
                ' The DetailLdgr table is added only on the success branch. As with the header, a
                ' second add to the same DataSet throws and is caught.
                dsxml.Tables.Add("DetailLdgr")
                ' With no approval XML, the option amounts are fetched fresh for the account.
                ' Otherwise the supplied XML is parsed directly.
                If StrApprXML = "" Then
                    strODXml = objdal1.FnGetODAmt(strunqid, dsnew.Tables(0).Rows(j).Item("AcctID"), dsnew.Tables(0).Rows(j).Item("PrdID"), dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), _
                    dblUnPaidODIntAmt, dsnew.Tables(0).Rows(j).Item("OprtnId"), strBusnDt, ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), dsnew.Tables(0).Rows(j).Item("OprType"))
                    dsTempOptn = objthedll.FnXMLToDS(strODXml, "")
                Else
                    dsTempOptn = objthedll.FnXMLToDS(StrApprXML, "")
                End If


                ' k starts at 0 on each call and counts the rows added. Rows are appended to an
                ' initially empty table, so k is also the index of the row just added, which
                ' FnAssignToDS3 writes to.
                For i = 0 To dsTempOptn.Tables(0).Rows.Count - 1
                    dblUnPaidODIntAmt = dsTempOptn.Tables(0).Rows(i).Item("OptnAmt")
                    ' Options with zero or negative amounts are skipped. For amounts 500, 0 and
                    ' 200, two rows are created, with k values 0 and 1.
                    If dblUnPaidODIntAmt > 0 Then

                        strOptionTypeID = dsTempOptn.Tables(0).Rows(i).Item("OptnTypeID")
                        strOprtnTypID = dsTempOptn.Tables(0).Rows(i).Item("OptnType")
                        strGLHeadName = dsTempOptn.Tables(0).Rows(i).Item("GLHeadName")
                        strGLHeadID = dsTempOptn.Tables(0).Rows(i).Item("GLHeadID")
                        strBypassStat = dsTempOptn.Tables(0).Rows(i).Item("GLHeadIDCD")
                        strFlowID = dsnew.Tables(0).Rows(j).Item("OprtnId")
                        dtRow = dsxml.Tables("DetailLdgr").NewRow()
                        dsxml.Tables("DetailLdgr").Rows.Add(dtRow)
                        DataCol = dsxml.Tables("DetailLdgr").Columns
                        With DataCol
                            ' TxnIDSubSlNo is the row count after the add, so it is 1-based. In
                            ' the example above the rows get sub-serials 1 and 2.
                            Call FnAssignToDS3(dsxml, "TxnIDSubSlNo", dsxml.Tables("DetailLdgr").Rows.Count, 1, k)
                            Call FnAssignToDS3(dsxml, "OptnType", strOprtnTypID, 1, k)
                            Call FnAssignToDS3(dsxml, "OptnTypeID", strOptionTypeID, 1, k)
                            Call FnAssignToDS3(dsxml, "OptnName", strGLHeadName, 1, k)
                            Call FnAssignToDS3(dsxml, "OptnID", strGLHeadID, 1, k)
                            ' Every detail row takes its settlement option from the first row of
                            ' the GL head XML.
                            Call FnAssignToDS3(dsxml, "SetlmntID", CStr(dsTempSetlOptn.Tables(0).Rows(0).Item("SetlmntOptnID")), 1, k)
                            Call FnAssignToDS3(dsxml, "SetlmntOptnName", CStr(dsTempSetlOptn.Tables(0).Rows(0).Item("SetlmntOptnName")), 1, k)
                            Call FnAssignToDS3(dsxml, "Amount", dblUnPaidODIntAmt, 1, k)
                            Call FnAssignToDS3(dsxml, "TxnID", strTxnID, 1, k)
                            Call FnAssignToDS3(dsxml, "FASTxnID", strInsGrpID, 1, k)
                            ' ContraOprtnID is the operation ID of the current dsnew row j, the
                            ' same value stored in strFlowID.
                            Call FnAssignToDS3(dsxml, "ContraOprtnID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 1, k)
                            Call FnAssignToDS3(dsxml, "TxnBrID", strTxnBrID, 1, k)
                            Call FnAssignToDS3(dsxml, "TxnPrdID", strTxnPrdID, 1, k)
                            Call FnAssignToDS3(dsxml, "TxnACNo", strTxnAcctID, 1, k)
                            ' The instrument fields come from row IntHdrCnt of ds.
                            Call FnAssignToDS3(dsxml, "TxnChqNo", CStr(ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo")), 1, k)
                            Call FnAssignToDS3(dsxml, "TxnChqDt", CStr(ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt")), 1, k)
                            Call FnAssignToDS3(dsxml, "TxnDraweeBnk", CStr(ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk")), 1, k)
                            Call FnAssignToDS3(dsxml, "TxnDraweeBrn", CStr(ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr")), 1, k)
                            Call FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, k)
                            ' ValueDt is the instrument status date here. In the commission detail
                            ' it is strInputDate instead.
                            Call FnAssignToDS3(dsxml, "ValueDt", CStr(ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt")), 1, k)
                            Call FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, k)
                            Call FnAssignToDS3(dsxml, "Narration", " ", 1, k)
                            Call FnAssignToDS3(dsxml, "Realised", CStr(ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat")), 1, k)
                            Call FnAssignToDS3(dsxml, "RealisedDt", CStr(ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt")), 1, k)
                            Call FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, k)
                            Call FnAssignToDS3(dsxml, "HdrUnqID", 2, 1, k)
                            Call FnAssignToDS3(dsxml, "InsGrpSlNo", InsGrpSlNo, 1, k)
                            Call FnAssignToDS3(dsxml, "MnLdgrInsGrpID", 0, 1, k)
                            Call FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", 0, 1, k)
                            Call FnAssignToDS3(dsxml, "Ldgr", CStr(dsnew.Tables(0).Rows(j).Item("PrdType")), 1, k)
                            ' TxnType comes from the option's GLHeadIDCD column.
                            Call FnAssignToDS3(dsxml, "TxnType", strBypassStat, 1, k)
                            k = k + 1
                        End With
                    End If
                Next
                ' If every option amount was zero or less, no row was added, and the instrument is
                ' marked failed.
                If k > 0 Then
                    Return (True)
                Else
                    Call ProcFailedInstrNo(InstrNo)
                    Return (False)
                End If

            Else
                ' Any GL head result other than "-1" fails the instrument without creating
                ' DetailLdgr.
                Call ProcFailedInstrNo(InstrNo)
                Return (False)
            End If
        Catch error_variable As Exception
            Call ProcFailedInstrNo(InstrNo)
            Return (False)
        End Try
    End Function
    ''' <summary>
    ''' Builds a complete header and single-row detail for the commission charge. The header is
    ''' filled from table 0 row 0 of the XML returned by FnFrameBRSComm, and the detail from table 1
    ''' row 0.
    ''' </summary>
    Private Function FnFormCommLdgr(ByRef dsxml As DataSet) As Boolean
        Try
            Dim dataCol As Data.DataColumnCollection
            Dim strTempBrId, strPrdId As String
            Dim strResult(2) As String
            Dim commRow As DataRow
            Dim Row As DataRow
            Dim SCBrId, SCPrdId, SCTypId, strSrc As String

            ' HeaderLdgr is added before the commission lookup. On a False return dsxml may
            ' already hold an empty one-row header.
            dsxml.Tables.Add("HeaderLdgr")
            Row = dsxml.Tables("HeaderLdgr").NewRow()
            dsxml.Tables("HeaderLdgr").Rows.Add(Row)

            dataCol = dsxml.Tables("HeaderLdgr").Columns
            ' The branch comes from row 0 of dsnew, not row j, and the product comes from
            ' strTxnPrdID.
            strTempBrId = dsnew.Tables(0).Rows(0).Item("BRID_BRS_tInstrAcctLink")
            strPrdId = strTxnPrdID
            strSrc = "BRSComm"
            ' strxml and dsComm are class-level, so each call overwrites the previous commission
            ' result.
            strxml = objdal1.FnFrameBRSComm(strunqid, strTempBrId, strPrdId, dblCommChrg, strBusnDt, strUsrID, strSrc, strInsGrpID)
            dsComm = objthedll.FnXMLToDS(strxml, "")
            If dsComm.Tables.Count > 0 Then
                ' At least two rows are required in the first table, yet only row 0 is read.
                ' Exactly one row returns False.
                If dsComm.Tables(0).Rows.Count > 1 Then
                    commRow = dsComm.Tables(0).Rows(0)
                    With dataCol
                        Call FnAssignToDS2(dsxml, "BrID", commRow.Item("BrID"), 0)
                        Call FnAssignToDS2(dsxml, "PrdID", commRow.Item("PrdID"), 0)
                        Call FnAssignToDS2(dsxml, "AcctID", commRow.Item("AcctID"), 0)
                        Call FnAssignToDS2(dsxml, "OprBrID", commRow.Item("OprBrID"), 0)
                        Call FnAssignToDS2(dsxml, "TxnID", commRow.Item("TxnID"), 0)
                        Call FnAssignToDS2(dsxml, "FASTxnID", commRow.Item("FASTxnID"), 0)
                        Call FnAssignToDS2(dsxml, "InsGrpID", commRow.Item("InsGrpID"), 0)
                        Call FnAssignToDS2(dsxml, "OprType", commRow.Item("OprType"), 0)
                        Call FnAssignToDS2(dsxml, "OprID", commRow.Item("OprID"), 0)
                        Call FnAssignToDS2(dsxml, "BusnsDt", strBusnDt, 0)
                        Call FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                        Call FnAssignToDS2(dsxml, "CyFK", "INR", 0)
                        Call FnAssignToDS2(dsxml, "LstApprvdBy", strUsrID, 0)
                        Call FnAssignToDS2(dsxml, "LstApprvdDt", strCrtdDt, 0)
                        ' The commission header sets Approve to "0", where FnFormHeaderLdgr uses
                        ' "Y".
                        Call FnAssignToDS2(dsxml, "Approve", "0", 0)
                        Call FnAssignToDS2(dsxml, "Reject", "N", 0)
                        Call FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
                        Call FnAssignToDS2(dsxml, "HdrUnqID", 1, 0)
                        ' Unlike the plain header, the main-ledger group IDs, FrmIDH, Ldgr and
                        ' TxnSrc come from the commission XML rather than constants.
                        Call FnAssignToDS2(dsxml, "MnLdgrInsGrpID", commRow.Item("MnLdgrInsGrpID"), 0)
                        Call FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", commRow.Item("MnLdgrInsGrpSlNo"), 0)
                        Call FnAssignToDS2(dsxml, "FrmIDH", commRow.Item("FrmIDH"), 0)
                        Call FnAssignToDS2(dsxml, "Ldgr", commRow.Item("Ldgr"), 0)
                        Call FnAssignToDS2(dsxml, "TxnSrc", commRow.Item("TxnSrc"), 0)
                        Call FnAssignToDS2(dsxml, "CrtdDt", strCrtdDt, 0)
                        Call FnAssignToDS2(dsxml, "CrtdBy", strUsrID, 0)
                        Call FnAssignToDS2(dsxml, "RVersion", "", 0)
                        Call FnAssignToDS2(dsxml, "SunRevBrId", "", 0)
                        Call FnAssignToDS2(dsxml, "SunRevBusnsDt", "", 0)
                        Call FnAssignToDS2(dsxml, "SunRevTxnId", "", 0)
                        Call FnAssignToDS2(dsxml, "SunReversed", "", 0)

                    End With

                    ' The detail table gets exactly one row, so every FnAssignToDS3 call here
                    ' targets row index 0.
                    dsxml.Tables.Add("DetailLdgr")
                    Row = dsxml.Tables("DetailLdgr").NewRow()
                    dsxml.Tables("DetailLdgr").Rows.Add(Row)
                    dataCol = dsxml.Tables("DetailLdgr").Columns
                    ' If the XML yields only one table, Tables(1) throws, and the catch returns
                    ' False.
                    commRow = dsComm.Tables(1).Rows(0)
                    With dataCol
                        ' The single commission detail row always has sub-serial 1.
                        Call FnAssignToDS3(dsxml, "TxnIDSubSlNo", 1, 1, 0)
                        Call FnAssignToDS3(dsxml, "OptnType", commRow.Item("OptnType"), 1, 0)
                        Call FnAssignToDS3(dsxml, "OptnTypeID", commRow.Item("OptnTypeID"), 1, 0)
                        Call FnAssignToDS3(dsxml, "OptnName", "", 1, 0)
                        Call FnAssignToDS3(dsxml, "OptnID", commRow.Item("GLHeadID"), 1, 0)
                        Call FnAssignToDS3(dsxml, "SetlmntID", commRow.Item("SetlmntID"), 1, 0)
                        Call FnAssignToDS3(dsxml, "SetlmntOptnName", commRow.Item("SetlmntOptnName"), 1, 0)
                        ' The amount is dblCommChrg, the same value sent to FnFrameBRSComm.
                        Call FnAssignToDS3(dsxml, "Amount", dblCommChrg, 1, 0)
                        Call FnAssignToDS3(dsxml, "TxnID", commRow.Item("TxnID"), 1, 0)
                        Call FnAssignToDS3(dsxml, "FASTxnID", commRow.Item("FASTxnID"), 1, 0)
                        Call FnAssignToDS3(dsxml, "ContraOprtnID", commRow.Item("ContraOprtnID"), 1, 0)
                        Call FnAssignToDS3(dsxml, "TxnBrID", commRow.Item("TxnBrID"), 1, 0)
                        Call FnAssignToDS3(dsxml, "TxnPrdID", commRow.Item("TxnPrdID"), 1, 0)
                        Call FnAssignToDS3(dsxml, "TxnACNo", commRow.Item("TxnACNo"), 1, 0)
                        Call FnAssignToDS3(dsxml, "TxnChqNo", CStr(ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo")), 1, 0)
                        Call FnAssignToDS3(dsxml, "TxnChqDt", CStr(ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt")), 1, 0)
                        Call FnAssignToDS3(dsxml, "TxnDraweeBnk", CStr(ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk")), 1, 0)
                        Call FnAssignToDS3(dsxml, "TxnDraweeBrn", CStr(ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr")), 1, 0)
                        Call FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, 0)
                        ' ValueDt and AvailDt both use strInputDate for the commission row.
                        Call FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, 0)
                        Call FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, 0)
                        Call FnAssignToDS3(dsxml, "Narration", " ", 1, 0)
                        Call FnAssignToDS3(dsxml, "Realised", CStr(ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat")), 1, 0)
                        Call FnAssignToDS3(dsxml, "RealisedDt", CStr(ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt")), 1, 0)
                        Call FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, 0)
                        Call FnAssignToDS3(dsxml, "HdrUnqID", commRow.Item("HdrUnqID"), 1, 0)
                        Call FnAssignToDS3(dsxml, "InsGrpSlNo", commRow.Item("InsGrpSlNo"), 1, 0)
                        Call FnAssignToDS3(dsxml, "MnLdgrInsGrpID", commRow.Item("MnLdgrInsGrpID"), 1, 0)
                        Call FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", commRow.Item("MnLdgrInsGrpSlNo"), 1, 0)
                        Call FnAssignToDS3(dsxml, "Ldgr", commRow.Item("Ldgr"), 1, 0)
                        ' BRDID is written only in the commission detail, taken from the
                        ' instrument row IntHdrCnt.
                        Call FnAssignToDS3(dsxml, "BRDID", ds.Tables(0).Rows(IntHdrCnt).Item("BRDID"), 1, 0)
                        Call FnAssignToDS3(dsxml, "TxnType", commRow.Item("TxnType"), 1, 0)
                    End With
                    Return (True)
                Else
                    Call ProcFailedInstrNo(InstrNo)
                    Return (False)
                End If
            Else
                ' No tables in the parsed commission XML means the instrument is marked failed.
                Call ProcFailedInstrNo(InstrNo)
                Return (False)
            End If
        Catch error_variable As Exception
            Call ProcFailedInstrNo(InstrNo)
            Return (False)
        End Try
    End Function
End Class

End Namespace
