' Builds the ledger posting DataSets for bill realisation and collection charges: each function
' adds a "HeaderLdgr" table and, where it applies, a "DetailLdgr" table to the caller's DataSet,
' one column value at a time, through FnAssignToDS2 and FnAssignToDS3. Inputs come from
' class-level state: the account-link row dsnew.Tables(0).Rows(j), the instrument row
' ds.Tables(0).Rows(IntHdrCnt), and shared fields such as strTxnID, strInsGrpID, strBusnDt and
' InsGrpSlNo, so the caller must set these before each call. Every function reports failure the
' same way, by calling ProcFailedInstrNo(InstrNo) and returning False.
Imports System.Data.SqlClient
Imports System.Data.OleDb

Imports WELNONOFRW
Imports WELNONO.DAL_BRS.DAL_BRSPosting_CCC
Imports WELNONO.SELVETOUtilities.clsCBSUtilities
Imports BL_BRS

Namespace BRS_OM
Partial Public Class OM_BillsRecStat_CCC


#Region "UnapprovedPostingBill"
    'Added on 08/06/2011

    Private Function FnFormHeaderLdgr(ByRef dsxml As DataSet) As Boolean
        ' Builds a single header row for the realisation posting from the current account-link row
        ' and the shared transaction fields. DataTableCollection.Add throws if dsxml already has a
        ' "HeaderLdgr" table, which lands in the Catch, so each posting needs its own DataSet.
        Try
            Dim tblColl As DataColumnCollection
            Dim dsrow As DataRow
            ' The row is added before any values are assigned, so the values are written into a
            ' row that already sits in the table.
            dsxml.Tables.Add("HeaderLdgr")
            dsrow = dsxml.Tables("HeaderLdgr").NewRow
            dsxml.Tables("HeaderLdgr").Rows.Add(dsrow)
            tblColl = dsxml.Tables("HeaderLdgr").Columns
            With tblColl
                ' The With block qualifies nothing here; each call names dsxml itself, and the
                ' trailing 0 goes with the header table, which is the first table added to a fresh
                ' dsxml.
                FnAssignToDS2(dsxml, "BrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 0)
                FnAssignToDS2(dsxml, "PrdID", dsnew.Tables(0).Rows(j).Item("PrdID"), 0)
                FnAssignToDS2(dsxml, "AcctID", dsnew.Tables(0).Rows(j).Item("AcctID"), 0)
                ' OprBrID repeats BrID because both read the same link column.
                FnAssignToDS2(dsxml, "OprBrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 0)
                FnAssignToDS2(dsxml, "TxnID", strTxnID, 0)
                ' FASTxnID and InsGrpID both take strInsGrpID, so the two header columns always
                ' hold the same value.
                FnAssignToDS2(dsxml, "FASTxnID", strInsGrpID, 0)
                FnAssignToDS2(dsxml, "InsGrpID", strInsGrpID, 0)

                FnAssignToDS2(dsxml, "OprType", dsnew.Tables(0).Rows(j).Item("OprType"), 0)
                FnAssignToDS2(dsxml, "OprID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 0)

                FnAssignToDS2(dsxml, "BusnsDt", strBusnDt, 0)
                FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                FnAssignToDS2(dsxml, "CyFK", "INR", 0)
                FnAssignToDS2(dsxml, "LstApprvdBy", strUsrID, 0)
                FnAssignToDS2(dsxml, "LstApprvdDt", strCrtdDt, 0)
                FnAssignToDS2(dsxml, "Approve", "Y", 0)
                FnAssignToDS2(dsxml, "Reject", "N", 0)
                FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
                ' HdrUnqID is "1" for the header, and the detail rows built by FnFormDetailLdgr
                ' carry "2".
                FnAssignToDS2(dsxml, "HdrUnqID", CStr(1), 0)
                FnAssignToDS2(dsxml, "MnLdgrInsGrpID", CStr(0), 0)
                FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", CStr(0), 0)

                FnAssignToDS2(dsxml, "FrmIDH", "N", 0)
                FnAssignToDS2(dsxml, "Ldgr", dsnew.Tables(0).Rows(j).Item("PrdType"), 0)
                FnAssignToDS2(dsxml, "TxnSrc", "M", 0)
                FnAssignToDS2(dsxml, "CrtdDt", strCrtdDt, 0)
                FnAssignToDS2(dsxml, "CrtdBy", strUsrID, 0)
                FnAssignToDS2(dsxml, "RVersion", "", 0)
                FnAssignToDS2(dsxml, "SunRevBrId", "", 0)
                FnAssignToDS2(dsxml, "SunRevBusnsDt", "", 0)
                FnAssignToDS2(dsxml, "SunRevTxnId", "", 0)
                FnAssignToDS2(dsxml, "SunReversed", "", 0)
            End With

            Return True
        Catch ex As Exception
            ' Any exception, such as a missing column in dsnew or an out-of-range j, marks the
            ' instrument as failed instead of propagating.
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    Private Function FnFormDetailLdgr(ByRef dsxml As DataSet, ByVal StrApprXML As String) As Boolean
        ' Builds the realisation detail rows: it resolves the settlement option from the GL head
        ' lookup, gets the per-option amounts (fetched, or parsed from StrApprXML when one is
        ' passed), and adds one "DetailLdgr" row for each amount above zero. It succeeds only if
        ' at least one row was written.
        Try
            Dim intcnt As Integer
            Dim intDtlCnt As Integer

            Dim dsrow As DataRow
            Dim ds1 As New DataSet
            Dim dsODAmt As New DataSet


            Dim strGLHeadName As String
            Dim strGLHeadID As String

            Dim dblODAmt As Double
            Dim dblRealzAmt As Double
            Dim strODXml As String
            Dim strOprtn As String
            Dim strOptnTypeID As String
            Dim strOptnType As String
            Dim tblColl As DataColumnCollection

            Dim arrGLHead(2) As String
            Dim WHich As String

            ' InsGrpSlNo is class-level and goes up on every call, failed calls included, and
            ' every detail row written by one call shares the new value. For example, 3 becomes 4
            ' for all rows of this posting.
            InsGrpSlNo = InsGrpSlNo + 1
            '---------------------------------
            dblRealzAmt = dblAcctRealzAmt - dblPreClose

            '1)Cr For Account Realisation

            arrGLHead = objdal1.FnGetGLHeadDetl(strunqid, dsnew.Tables(0).Rows(j).Item("OprtnId"), "BCHK", dsnew.Tables(0).Rows(j).Item("PrdID"))
            ' Only the value "-1" in the first element lets the posting go on, and the second
            ' element then holds the XML with the settlement option.
            If arrGLHead(0) = "-1" Then
                ds1 = objthedll.FnXMLToDS(arrGLHead(1), "")
                ' These class-level fields are set here for use elsewhere. The detail rows below
                ' read the same two values again straight from ds1.
                SetlmntID = ds1.Tables(0).Rows(0).Item("SetlmntOptnID")
                SetlmntOptnName = ds1.Tables(0).Rows(0).Item("SetlmntOptnName")

                ' This table must be added after "HeaderLdgr" so that it sits at index 1, the
                ' table index passed to every FnAssignToDS3 call below.
                dsxml.Tables.Add("DetailLdgr")
                ' An empty StrApprXML means the amounts are fetched now for the current account,
                ' branch, operation and instrument date. Otherwise the supplied XML is used as is
                ' and no lookup is made.
                If StrApprXML = "" Then

                    '----------------gets the OD Amt of the Account---------------
                    strODXml = objdal1.FnGetODAmt(strunqid, dsnew.Tables(0).Rows(j).Item("AcctID"), dsnew.Tables(0).Rows(j).Item("PrdID"), dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), dblRealzAmt, dsnew.Tables(0).Rows(j).Item("OprtnId"), strBusnDt, ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), dsnew.Tables(0).Rows(j).Item("OprType"))


                    dsODAmt = objthedll.FnXMLToDS(strODXml, "")

                Else
                    dsODAmt = objthedll.FnXMLToDS(StrApprXML, "")

                End If
                '-------------------------------------------------------------------
                For intcnt = dsODAmt.Tables(0).Rows.Count - 1 To 0 Step -1
                    ' A DBNull OptnAmt cannot convert to Double. It throws, and the Catch marks
                    ' the instrument failed.
                    dblODAmt = dsODAmt.Tables(0).Rows(intcnt).Item("OptnAmt")

                    ' Zero or negative amounts are skipped and leave no gap: intDtlCnt and the
                    ' sub-serial advance only for rows that are written.
                    If dblODAmt > 0 Then

                        strOptnTypeID = dsODAmt.Tables(0).Rows(intcnt).Item("OptnTypeID")
                        strOptnType = dsODAmt.Tables(0).Rows(intcnt).Item("OptnType")

                        strGLHeadName = dsODAmt.Tables(0).Rows(intcnt).Item("GLHeadName")
                        strGLHeadID = dsODAmt.Tables(0).Rows(intcnt).Item("GLHeadID")
                        ' GLHeadIDCD is stored below as TxnType for this row.
                        WHich = dsODAmt.Tables(0).Rows(intcnt).Item("GLHeadIDCD")

                        strOprtn = dsnew.Tables(0).Rows(j).Item("OprtnId")
                        '--------------------------Cr for Account Realisation---------------------------------
                        dsrow = dsxml.Tables("DetailLdgr").NewRow

                        ' As in the header, the row is added first and then filled. intDtlCnt is
                        ' its zero-based index, because it counts only the rows this loop has
                        ' added.
                        dsxml.Tables("DetailLdgr").Rows.Add(dsrow)
                        tblColl = dsxml.Tables("DetailLdgr").Columns
                        With tblColl

                            ' The sub-serial is the table's row count after the add, so it is
                            ' one-based. The first written row gets 1 while intDtlCnt is 0, and
                            ' the second gets 2 while intDtlCnt is 1.
                            FnAssignToDS3(dsxml, "TxnIDSubSlNo", dsxml.Tables("DetailLdgr").Rows.Count, 1, intDtlCnt)
                            FnAssignToDS3(dsxml, "OptnType", strOptnType, 1, intDtlCnt)
                            FnAssignToDS3(dsxml, "OptnTypeID", strOptnTypeID, 1, intDtlCnt)

                            FnAssignToDS3(dsxml, "OptnName", strGLHeadName, 1, intDtlCnt)
                            FnAssignToDS3(dsxml, "OptnID", strGLHeadID, 1, intDtlCnt)

                            ' Settlement values are the same on every detail row, because they
                            ' come from the first row of the GL head XML.
                            FnAssignToDS3(dsxml, "SetlmntID", ds1.Tables(0).Rows(0).Item("SetlmntOptnID"), 1, intDtlCnt)
                            FnAssignToDS3(dsxml, "SetlmntOptnName", ds1.Tables(0).Rows(0).Item("SetlmntOptnName"), 1, intDtlCnt)
                            FnAssignToDS3(dsxml, "Amount", dblODAmt, 1, intDtlCnt)
                            FnAssignToDS3(dsxml, "TxnID", strTxnID, 1, intDtlCnt)
                            FnAssignToDS3(dsxml, "FASTxnID", strInsGrpID, 1, intDtlCnt)

                            FnAssignToDS3(dsxml, "ContraOprtnID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 1, intDtlCnt)
                            FnAssignToDS3(dsxml, "TxnBrID", strTxnBrID, 1, intDtlCnt)
                            FnAssignToDS3(dsxml, "TxnPrdID", strTxnPrdID, 1, intDtlCnt)
                            FnAssignToDS3(dsxml, "TxnACNo", strTxnAcctID, 1, intDtlCnt)
                            FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo"), 1, intDtlCnt)
                            FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, intDtlCnt)
                            FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk"), 1, intDtlCnt)
                            FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr"), 1, intDtlCnt)
                            FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, intDtlCnt)
                            ' ValueDt and RealisedDt both use the instrument's status date, while
                            ' AvailDt takes the input date.
                            FnAssignToDS3(dsxml, "ValueDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, intDtlCnt)

                            FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, intDtlCnt)

                            FnAssignToDS3(dsxml, "Narration", " ", 1, intDtlCnt)
                            FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat"), 1, intDtlCnt)
                            FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, intDtlCnt)
                            FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, intDtlCnt)

                            FnAssignToDS3(dsxml, "HdrUnqID", CStr(2), 1, intDtlCnt)
                            FnAssignToDS3(dsxml, "InsGrpSlNo", InsGrpSlNo, 1, intDtlCnt)
                            FnAssignToDS3(dsxml, "MnLdgrInsGrpID", CStr(0), 1, intDtlCnt)
                            FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", CStr(0), 1, intDtlCnt)
                            FnAssignToDS3(dsxml, "Ldgr", dsnew.Tables(0).Rows(j).Item("PrdType"), 1, intDtlCnt)
                            FnAssignToDS3(dsxml, "TxnType", WHich, 1, intDtlCnt)
                            '--------------------------------------------------------------------------------
                        End With
                        ' intDtlCnt starts at 0 because an Integer local is zero by default, so
                        ' after the loop it equals the number of detail rows written.
                        intDtlCnt = intDtlCnt + 1

                    End If

                Next

                ' When every amount was zero or the amount table was empty, nothing was posted.
                ' The instrument is marked failed, though the empty "DetailLdgr" table stays in
                ' dsxml.
                If intDtlCnt > 0 Then
                    Return True
                Else
                    ProcFailedInstrNo(InstrNo)
                    Return False
                End If
            Else
                ' Any GL head result other than "-1" fails before "DetailLdgr" is added.
                ProcFailedInstrNo(InstrNo)
                Return False

            End If

        Catch ex As Exception
            ' This also covers an amount XML with no tables and a missing column in any amount
            ' row.
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds a header and a single detail row for the collection charge of dblCommChrg. The row
    ''' values come from the XML that FnFrameBRSComm returns for the current branch and strTxnPrdID,
    ''' with only the dates, user and instrument fields filled locally.
    ''' </summary>
    Private Function FnFormCommLdgr(ByRef dsxml As DataSet) As Boolean ' Posts the collection charges
        Try
            Dim tblColl As DataColumnCollection
            Dim dsrow As DataRow
            Dim dsrow1 As DataRow
            Dim arrGLHead(2) As String
            ' The header row is added before the charge XML is fetched, so on the failure paths
            ' below dsxml keeps an empty header row.
            dsxml.Tables.Add("HeaderLdgr")
            dsrow = dsxml.Tables("HeaderLdgr").NewRow
            dsxml.Tables("HeaderLdgr").Rows.Add(dsrow)
            tblColl = dsxml.Tables("HeaderLdgr").Columns
            Dim strBrnID, strPrdID, strOprType As String
            ' The branch comes from row j of dsnew, the current account link.
            strBrnID = dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink")
            strPrdID = strTxnPrdID
            strOprType = "BRSComm"
            ' strxml and dsComm are class-level fields, so this call overwrites whatever they held
            ' from earlier postings.
            strxml = objdal1.FnFrameBRSComm(strunqid, strBrnID, strPrdID, dblCommChrg, strBusnDt, strUsrID, strOprType, strInsGrpID)

            dsComm = objthedll.FnXMLToDS(strxml, "")
            ' The XML must yield table 0 for the header values and table 1 for the detail values.
            ' A missing table 1 throws at the Rows(0) read and ends in the Catch.
            If dsComm.Tables.Count > 0 Then
                ' The check needs more than one row in table 0, yet only its first row is read. A
                ' single-row result is treated as a failure.
                If dsComm.Tables(0).Rows.Count > 1 Then
                    dsrow1 = dsComm.Tables(0).Rows(0)
                    With tblColl
                        FnAssignToDS2(dsxml, "BrID", dsrow1.Item("BrID"), 0)
                        FnAssignToDS2(dsxml, "PrdID", dsrow1.Item("PrdID"), 0)
                        FnAssignToDS2(dsxml, "AcctID", dsrow1.Item("AcctID"), 0)
                        FnAssignToDS2(dsxml, "OprBrID", dsrow1.Item("OprBrID"), 0)
                        FnAssignToDS2(dsxml, "TxnID", dsrow1.Item("TxnID"), 0)
                        FnAssignToDS2(dsxml, "FASTxnID", dsrow1.Item("FASTxnID"), 0)
                        FnAssignToDS2(dsxml, "InsGrpID", dsrow1.Item("InsGrpID"), 0)

                        FnAssignToDS2(dsxml, "OprType", dsrow1.Item("OprType"), 0)
                        FnAssignToDS2(dsxml, "OprID", dsrow1.Item("OprID"), 0)

                        FnAssignToDS2(dsxml, "BusnsDt", strBusnDt, 0)
                        FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                        FnAssignToDS2(dsxml, "CyFK", "INR", 0)
                        FnAssignToDS2(dsxml, "LstApprvdBy", strUsrID, 0)
                        FnAssignToDS2(dsxml, "LstApprvdDt", strCrtdDt, 0)
                        ' Approve is "0" here, while the realisation header uses "Y".
                        FnAssignToDS2(dsxml, "Approve", "0", 0)
                        FnAssignToDS2(dsxml, "Reject", "N", 0)
                        FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
                        FnAssignToDS2(dsxml, "HdrUnqID", CStr(1), 0)
                        FnAssignToDS2(dsxml, "MnLdgrInsGrpID", dsrow1.Item("MnLdgrInsGrpID"), 0)

                        FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", dsrow1.Item("MnLdgrInsGrpSlNo"), 0)

                        FnAssignToDS2(dsxml, "FrmIDH", dsrow1.Item("FrmIDH"), 0)
                        FnAssignToDS2(dsxml, "Ldgr", dsrow1.Item("Ldgr"), 0)
                        FnAssignToDS2(dsxml, "TxnSrc", dsrow1.Item("TxnSrc"), 0)
                        FnAssignToDS2(dsxml, "CrtdDt", strCrtdDt, 0)
                        FnAssignToDS2(dsxml, "CrtdBy", strUsrID, 0)
                        FnAssignToDS2(dsxml, "RVersion", "", 0)
                        FnAssignToDS2(dsxml, "SunRevBrId", "", 0)
                        FnAssignToDS2(dsxml, "SunRevBusnsDt", "", 0)
                        FnAssignToDS2(dsxml, "SunRevTxnId", "", 0)
                        FnAssignToDS2(dsxml, "SunReversed", "", 0)
                    End With

                    ' "DetailLdgr" is added only after the header is filled, so it is the second
                    ' table and matches the table index 1 passed below.
                    dsxml.Tables.Add("DetailLdgr")

                    dsrow = dsxml.Tables("DetailLdgr").NewRow

                    dsxml.Tables("DetailLdgr").Rows.Add(dsrow)
                    tblColl = dsxml.Tables("DetailLdgr").Columns
                    ' The detail values come from the first row of the second table in the charge
                    ' XML.
                    dsrow1 = dsComm.Tables(1).Rows(0)

                    With tblColl
                        ' A single detail row is written, so the sub-serial is a fixed "1" and the
                        ' row index a fixed 0.
                        FnAssignToDS3(dsxml, "TxnIDSubSlNo", CStr(1), 1, 0)
                        FnAssignToDS3(dsxml, "OptnType", dsrow1.Item("OptnType"), 1, 0)
                        FnAssignToDS3(dsxml, "OptnTypeID", dsrow1.Item("OptnTypeID"), 1, 0)
                        FnAssignToDS3(dsxml, "OptnName", "", 1, 0)
                        FnAssignToDS3(dsxml, "OptnID", dsrow1.Item("GLHeadID"), 1, 0)

                        FnAssignToDS3(dsxml, "SetlmntID", dsrow1.Item("SetlmntID"), 1, 0)
                        FnAssignToDS3(dsxml, "SetlmntOptnName", dsrow1.Item("SetlmntOptnName"), 1, 0)
                        ' The amount is taken from dblCommChrg, the same figure passed to
                        ' FnFrameBRSComm, not from the XML row.
                        FnAssignToDS3(dsxml, "Amount", dblCommChrg, 1, 0)
                        FnAssignToDS3(dsxml, "TxnID", dsrow1.Item("TxnID"), 1, 0)
                        FnAssignToDS3(dsxml, "FASTxnID", dsrow1.Item("FASTxnID"), 1, 0)

                        FnAssignToDS3(dsxml, "ContraOprtnID", dsrow1.Item("ContraOprtnID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnBrID", dsrow1.Item("TxnBrID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnPrdID", dsrow1.Item("TxnPrdID"), 1, 0)

                        FnAssignToDS3(dsxml, "TxnACNo", dsrow1.Item("TxnACNo"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, 0)
                        ' ValueDt here is the input date, while the realisation rows use the
                        ' instrument's status date.
                        FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, 0)

                        FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, 0)

                        FnAssignToDS3(dsxml, "Narration", " ", 1, 0)
                        FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat"), 1, 0)
                        FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                        FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, 0)

                        FnAssignToDS3(dsxml, "HdrUnqID", dsrow1.Item("HdrUnqID"), 1, 0)
                        FnAssignToDS3(dsxml, "InsGrpSlNo", dsrow1.Item("InsGrpSlNo"), 1, 0)

                        FnAssignToDS3(dsxml, "MnLdgrInsGrpID", dsrow1.Item("MnLdgrInsGrpID"), 1, 0)

                        FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", dsrow1.Item("MnLdgrInsGrpSlNo"), 1, 0)

                        FnAssignToDS3(dsxml, "Ldgr", dsrow1.Item("Ldgr"), 1, 0)
                        ' BRDID is copied from the instrument row and is set only on charge rows.
                        FnAssignToDS3(dsxml, "BRDID", ds.Tables(0).Rows(IntHdrCnt).Item("BRDID"), 1, 0) 'added on 04/06/2011
                        FnAssignToDS3(dsxml, "TxnType", dsrow1.Item("TxnType"), 1, 0)
                    End With


                    Return True
                Else
                    ' A table 0 with fewer than two rows ends here, with the header table and its
                    ' row already in dsxml.
                    ProcFailedInstrNo(InstrNo)
                    Return False
                End If
            Else
                ' No tables in the parsed XML also counts as a failed instrument.
                ProcFailedInstrNo(InstrNo)
                Return False
            End If

        Catch ex As Exception
            ' Errors from the DAL call, the XML parse or any missing column all end here.
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

#End Region

End Class
End Namespace
