' Builds the ledger posting tables for one instrument inside a caller-supplied DataSet.
' FnFormHeaderLdgr and FnFormDetailLdgr fill the "HeaderLdgr" and "DetailLdgr" tables from the
' current account-link row (dsnew row j), the current instrument row (ds row IntHdrCnt) and
' class-level values such as strTxnID, strInsGrpID, strBusnDt and strUsrID. FnFormCommLdgr fills
' the same two tables for the commission charge, using an XML that objdal1.FnFrameBRSComm frames.
' Each function adds its tables by fixed name, so each needs a DataSet that does not already hold
' them. Every failure path calls ProcFailedInstrNo(InstrNo) and returns False instead of throwing.
Imports WELNONO.BL_BRS.BL_BRSPosting_BRS
Imports WELNONO.DAL_BRS.DAL_BRSPosting_BRS
Namespace BRS_OM
Partial Public Class OM_BillsDepDetls_BRS

    ''' <summary>
    ''' Adds a one-row "HeaderLdgr" table and fills it. The header is keyed to account-link row j,
    ''' with HdrUnqID 1 and approval flags already set to approved. If dsxml already has a table
    ''' with that name, Tables.Add throws, and the Catch reports the instrument as failed.
    ''' </summary>
    Private Function FnFormHeaderLdgr(ByRef dsxml As DataSet) As Boolean
        Try
            dsxml.Tables.Add("HeaderLdgr")
            ' The row is added empty first. The FnAssignToDS2 calls below then write each field
            ' into it.
            Dim row As DataRow = dsxml.Tables("HeaderLdgr").NewRow
            dsxml.Tables("HeaderLdgr").Rows.Add(row)
            With dsxml.Tables("HeaderLdgr").Columns
                ' BrID and OprBrID both come from the same BRID_BRS_tInstrAcctLink column of row
                ' j.
                FnAssignToDS2(dsxml, "BrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 0)
                FnAssignToDS2(dsxml, "PrdID", dsnew.Tables(0).Rows(j).Item("PrdID"), 0)
                FnAssignToDS2(dsxml, "AcctID", dsnew.Tables(0).Rows(j).Item("AcctID"), 0)
                FnAssignToDS2(dsxml, "OprBrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 0)
                FnAssignToDS2(dsxml, "TxnID", strTxnID, 0)
                ' FASTxnID and InsGrpID both carry strInsGrpID, so the two fields always match in
                ' this header.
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
                ' HdrUnqID 1 marks the header. The detail rows written by FnFormDetailLdgr carry
                ' 2.
                FnAssignToDS2(dsxml, "HdrUnqID", 1, 0)
                FnAssignToDS2(dsxml, "MnLdgrInsGrpID", 0, 0)
                FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", 0, 0)
                FnAssignToDS2(dsxml, "FrmIDH", "N", 0)
                FnAssignToDS2(dsxml, "Ldgr", dsnew.Tables(0).Rows(j).Item("PrdType"), 0)
                FnAssignToDS2(dsxml, "TxnSrc", "M", 0)

                FnAssignToDS2(dsxml, "CrtdDt", strCrtdDt, 0)
                FnAssignToDS2(dsxml, "CrtdBy", strUsrID, 0)
                ' The reversal and version fields are written as empty strings, not left unset.
                FnAssignToDS2(dsxml, "RVersion", "", 0)
                FnAssignToDS2(dsxml, "SunRevBrId", "", 0)
                FnAssignToDS2(dsxml, "SunRevBusnsDt", "", 0)
                FnAssignToDS2(dsxml, "SunRevTxnId", "", 0)
                FnAssignToDS2(dsxml, "SunReversed", "", 0)

            End With
            Return True
        Catch ex As Exception
            ' Any exception, including a missing column in dsnew or an existing HeaderLdgr table,
            ' ends here. The instrument number is recorded as failed.
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the "DetailLdgr" rows for account-link row j, one row per option amount above zero.
    ''' StrApprXML selects the source of the amounts: when it is empty they are fetched from
    ''' objdal1.FnGetODAmt, and otherwise they are parsed from the XML the caller passes in. The
    ''' result is True only when at least one row was written.
    ''' </summary>
    Private Function FnFormDetailLdgr(ByRef dsxml As DataSet, ByVal StrApprXML As String) As Boolean
        Try
            Dim dsOpr As New DataSet
            Dim dsODAmt As New DataSet
            Dim row As DataRow
            Dim arrGL(2) As String
            ' InsGrpSlNo is class state and is incremented before any check. A call that later
            ' fails still consumes a serial number, and every row from one call shares the same
            ' value.
            InsGrpSlNo = InsGrpSlNo + 1
            Dim dblDetaiAmt As Double
            ' The amount sent to FnGetODAmt is the realised amount less the pre-close amount. For
            ' example, 10000 - 250 gives 9750.
            dblDetaiAmt = dblAcctRealzAmt - dblPreClose
            arrGL = objdal1.FnGetGLHeadDetl(strunqid, dsnew.Tables(0).Rows(j).Item("OprtnId"), "BCHK", dsnew.Tables(0).Rows(j).Item("PrdID")) ' CHQ for Clg, BCHK for Colln
            ' An arrGL(0) of "-1" is treated as the success marker, with the operation XML in
            ' arrGL(1). Any other value fails the instrument without adding DetailLdgr.
            If arrGL(0) = "-1" Then
                dsOpr = objthedll.FnXMLToDS(arrGL(1), "")
                ' SetlmntID and SetlmntOptnName are class-level fields taken from the first row
                ' only. An empty dsOpr table throws here and is caught below.
                SetlmntID = dsOpr.Tables(0).Rows(0).Item("SetlmntOptnID")
                SetlmntOptnName = dsOpr.Tables(0).Rows(0).Item("SetlmntOptnName")
                Dim DCnt As Integer = 0
                Dim ODAmt As Double
                ' The table is added before any amounts are known. On the zero-row failure at the
                ' end, dsxml therefore keeps an empty DetailLdgr table.
                dsxml.Tables.Add("DetailLdgr")
                If StrApprXML = "" Then ' Added the rule for approved screen
                    Dim strODAMT As String = objdal1.FnGetODAmt(strunqid, dsnew.Tables(0).Rows(j).Item("AcctID"), dsnew.Tables(0).Rows(j).Item("PrdID"), dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), dblDetaiAmt, dsnew.Tables(0).Rows(j).Item("OprtnId"), strBusnDt, ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), dsnew.Tables(0).Rows(j).Item("OprType"))
                    dsODAmt = objthedll.FnXMLToDS(strODAMT, "")
                Else
                    dsODAmt = objthedll.FnXMLToDS(StrApprXML, "")
                End If
                ' Only rows with OptnAmt above zero produce ledger lines. For amounts 500, 0 and
                ' 120, two rows are written, DCnt ends at 2, and TxnIDSubSlNo runs 1 then 2.
                For IntLoop As Integer = 0 To dsODAmt.Tables(0).Rows.Count - 1
                    ' Assigning to a Double throws on a DBNull or non-numeric OptnAmt, which sends
                    ' control to the Catch.
                    ODAmt = dsODAmt.Tables(0).Rows(IntLoop).Item("OptnAmt")
                    If ODAmt > 0 Then
                        Dim OptnCD As String = dsODAmt.Tables(0).Rows(IntLoop).Item("OptnTypeID")
                        Dim OptnType As String = dsODAmt.Tables(0).Rows(IntLoop).Item("OptnType")
                        Dim GLName As String = dsODAmt.Tables(0).Rows(IntLoop).Item("GLHeadName")
                        Dim GLID As String = dsODAmt.Tables(0).Rows(IntLoop).Item("GLHeadID")
                        Dim GLHeadIDCD As String = dsODAmt.Tables(0).Rows(IntLoop).Item("GLHeadIDCD")
                        Dim OprID As String = dsnew.Tables(0).Rows(j).Item("OprtnId")

                        row = dsxml.Tables("DetailLdgr").NewRow
                        dsxml.Tables("DetailLdgr").Rows.Add(row)
                        With dsxml.Tables("DetailLdgr").Columns
                            ' TxnIDSubSlNo is read from Rows.Count after the Add, so it is
                            ' one-based. DCnt, passed as the last argument, is the zero-based
                            ' count of rows written before this one.
                            FnAssignToDS3(dsxml, "TxnIDSubSlNo", dsxml.Tables("DetailLdgr").Rows.Count, 1, DCnt)
                            FnAssignToDS3(dsxml, "OptnType", OptnType, 1, DCnt)
                            FnAssignToDS3(dsxml, "OptnTypeID", OptnCD, 1, DCnt)
                            FnAssignToDS3(dsxml, "OptnName", GLName, 1, DCnt)
                            FnAssignToDS3(dsxml, "OptnID", GLID, 1, DCnt)
                            ' The settlement values are read again from dsOpr rather than from the
                            ' fields set above. Both come from the same first row, so they agree.
                            FnAssignToDS3(dsxml, "SetlmntID", dsOpr.Tables(0).Rows(0).Item("SetlmntOptnID"), 1, DCnt)
                            FnAssignToDS3(dsxml, "SetlmntOptnName", dsOpr.Tables(0).Rows(0).Item("SetlmntOptnName"), 1, DCnt)
                            FnAssignToDS3(dsxml, "Amount", ODAmt, 1, DCnt)
                            FnAssignToDS3(dsxml, "TxnID", strTxnID, 1, DCnt)
                            FnAssignToDS3(dsxml, "FASTxnID", strInsGrpID, 1, DCnt)
                            FnAssignToDS3(dsxml, "ContraOprtnID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 1, DCnt)
                            FnAssignToDS3(dsxml, "TxnBrID", strTxnBrID, 1, DCnt)
                            FnAssignToDS3(dsxml, "TxnPrdID", strTxnPrdID, 1, DCnt)
                            FnAssignToDS3(dsxml, "TxnACNo", strTxnAcctID, 1, DCnt)
                            FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo"), 1, DCnt)
                            FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, DCnt)
                            FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk"), 1, DCnt)
                            FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr"), 1, DCnt)
                            FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, DCnt)
                            ' ValueDt and RealisedDt use the instrument status date, while AvailDt
                            ' uses strInputDate.
                            FnAssignToDS3(dsxml, "ValueDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, DCnt)
                            FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, DCnt)
                            FnAssignToDS3(dsxml, "Narration", " ", 1, DCnt)
                            FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat"), 1, DCnt)
                            FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, DCnt)
                            FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, DCnt)
                            FnAssignToDS3(dsxml, "HdrUnqID", 2, 1, DCnt)
                            FnAssignToDS3(dsxml, "InsGrpSlNo", InsGrpSlNo, 1, DCnt)
                            FnAssignToDS3(dsxml, "MnLdgrInsGrpID", 0, 1, DCnt)
                            FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", 0, 1, DCnt)
                            FnAssignToDS3(dsxml, "Ldgr", dsnew.Tables(0).Rows(j).Item("PrdType"), 1, DCnt)
                            FnAssignToDS3(dsxml, "TxnType", GLHeadIDCD, 1, DCnt)

                        End With
                        ' DCnt advances only for written rows. It is the count tested after the
                        ' loop.
                        DCnt = DCnt + 1
                    End If
                Next
                ' All amounts zero or negative, or an empty amount table, counts as failure even
                ' though no exception occurred.
                If DCnt > 0 Then
                    Return True
                Else
                    ProcFailedInstrNo(InstrNo)
                    Return False
                End If
            Else
                ProcFailedInstrNo(InstrNo)
                Return False
            End If
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds a one-row HeaderLdgr and a one-row DetailLdgr for the commission charge dblCommChrg.
    ''' Most values are copied from the XML that FnFrameBRSComm returns under the "BRSComm" scheme.
    ''' Table 0 of that result supplies the header and table 1 supplies the detail.
    ''' </summary>
    Private Function FnFormCommLdgr(ByRef dsxml As DataSet) As Boolean

        Try
            dsxml.Tables.Add("HeaderLdgr")
            Dim row As DataRow = dsxml.Tables("HeaderLdgr").NewRow
            dsxml.Tables("HeaderLdgr").Rows.Add(row)
            Dim cols As DataColumnCollection = dsxml.Tables("HeaderLdgr").Columns
            ' The branch comes from the first account-link row (row 0), not from row j as in
            ' FnFormHeaderLdgr.
            Dim strBrId As String = dsnew.Tables(0).Rows(0).Item("BRID_BRS_tInstrAcctLink")
            Dim strCommPrdID As String = strTxnPrdID
            Dim strCommSchem As String = "BRSComm"
            ' strxml and dsComm are class-level, so they keep this result after the call returns.
            strxml = objdal1.FnFrameBRSComm(strunqid, strBrId, strCommPrdID, dblCommChrg, strBusnDt, strUsrID, strCommSchem, strInsGrpID)
            dsComm = objthedll.FnXMLToDS(strxml, "")
            If dsComm.Tables.Count > 0 Then
                ' The header is built only when table 0 has more than one row, and only its first
                ' row is used. A one-row result fails the instrument. By then HeaderLdgr and its
                ' empty row are already in dsxml.
                If dsComm.Tables(0).Rows.Count > 1 Then
                    Dim row1 As DataRow = dsComm.Tables(0).Rows(0)
                    With cols
                        FnAssignToDS2(dsxml, "BrID", row1.Item("BrID"), 0)
                        FnAssignToDS2(dsxml, "PrdID", row1.Item("PrdID"), 0)
                        FnAssignToDS2(dsxml, "AcctID", row1.Item("AcctID"), 0)
                        FnAssignToDS2(dsxml, "OprBrID", row1.Item("OprBrID"), 0)
                        FnAssignToDS2(dsxml, "TxnID", row1.Item("TxnID"), 0)
                        FnAssignToDS2(dsxml, "FASTxnID", row1.Item("FASTxnID"), 0)
                        FnAssignToDS2(dsxml, "InsGrpID", row1.Item("InsGrpID"), 0)
                        FnAssignToDS2(dsxml, "OprType", row1.Item("OprType"), 0)
                        FnAssignToDS2(dsxml, "OprID", row1.Item("OprID"), 0)
                        FnAssignToDS2(dsxml, "BusnsDt", strBusnDt, 0)
                        FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                        FnAssignToDS2(dsxml, "CyFK", "INR", 0)
                        FnAssignToDS2(dsxml, "LstApprvdBy", strUsrID, 0)
                        FnAssignToDS2(dsxml, "LstApprvdDt", strCrtdDt, 0)
                        ' Approve is written as "0" here, whereas FnFormHeaderLdgr writes "Y".
                        FnAssignToDS2(dsxml, "Approve", "0", 0)
                        FnAssignToDS2(dsxml, "Reject", "N", 0)
                        FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
                        FnAssignToDS2(dsxml, "HdrUnqID", 1, 0)
                        FnAssignToDS2(dsxml, "MnLdgrInsGrpID", row1.Item("MnLdgrInsGrpID"), 0)
                        FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", row1.Item("MnLdgrInsGrpSlNo"), 0)
                        FnAssignToDS2(dsxml, "FrmIDH", row1.Item("FrmIDH"), 0)
                        FnAssignToDS2(dsxml, "Ldgr", row1.Item("Ldgr"), 0)
                        FnAssignToDS2(dsxml, "TxnSrc", row1.Item("TxnSrc"), 0)

                        FnAssignToDS2(dsxml, "CrtdDt", strCrtdDt, 0)
                        FnAssignToDS2(dsxml, "CrtdBy", strUsrID, 0)
                        FnAssignToDS2(dsxml, "RVersion", "", 0)
                        FnAssignToDS2(dsxml, "SunRevBrId", "", 0)
                        FnAssignToDS2(dsxml, "SunRevBusnsDt", "", 0)
                        FnAssignToDS2(dsxml, "SunRevTxnId", "", 0)
                        FnAssignToDS2(dsxml, "SunReversed", "", 0)
                    End With
                    ' DetailLdgr is added only after the header succeeds. A failure at the
                    ' row-count check therefore leaves dsxml with HeaderLdgr alone.
                    dsxml.Tables.Add("DetailLdgr")
                    row = dsxml.Tables("DetailLdgr").NewRow
                    dsxml.Tables("DetailLdgr").Rows.Add(row)
                    cols = dsxml.Tables("DetailLdgr").Columns
                    ' The detail comes from the first row of dsComm table 1. If that table or row
                    ' is absent, this throws and the Catch reports failure.
                    row1 = dsComm.Tables(1).Rows(0)

                    With cols
                        ' There is exactly one detail row, so the sub-serial is fixed at 1 and the
                        ' row position at 0.
                        FnAssignToDS3(dsxml, "TxnIDSubSlNo", 1, 1, 0)
                        FnAssignToDS3(dsxml, "OptnType", row1.Item("OptnType"), 1, 0)
                        FnAssignToDS3(dsxml, "OptnTypeID", row1.Item("OptnTypeID"), 1, 0)
                        FnAssignToDS3(dsxml, "OptnName", "", 1, 0)
                        FnAssignToDS3(dsxml, "OptnID", row1.Item("GLHeadID"), 1, 0)
                        FnAssignToDS3(dsxml, "SetlmntID", row1.Item("SetlmntID"), 1, 0)
                        FnAssignToDS3(dsxml, "SetlmntOptnName", row1.Item("SetlmntOptnName"), 1, 0)
                        ' The amount is the class-level commission charge itself, not a value from
                        ' the framed XML.
                        FnAssignToDS3(dsxml, "Amount", (dblCommChrg), 1, 0)
                        FnAssignToDS3(dsxml, "TxnID", row1.Item("TxnID"), 1, 0)
                        FnAssignToDS3(dsxml, "FASTxnID", row1.Item("FASTxnID"), 1, 0)
                        FnAssignToDS3(dsxml, "ContraOprtnID", row1.Item("ContraOprtnID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnBrID", row1.Item("TxnBrID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnPrdID", row1.Item("TxnPrdID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnACNo", row1.Item("TxnACNo"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, 0)
                        ' Unlike FnFormDetailLdgr, ValueDt here is strInputDate rather than the
                        ' instrument status date.
                        FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, 0)
                        FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, 0)
                        FnAssignToDS3(dsxml, "Narration", " ", 1, 0)
                        FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat"), 1, 0)
                        FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                        FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, 0)
                        FnAssignToDS3(dsxml, "HdrUnqID", row1.Item("HdrUnqID"), 1, 0)
                        FnAssignToDS3(dsxml, "InsGrpSlNo", row1.Item("InsGrpSlNo"), 1, 0)
                        FnAssignToDS3(dsxml, "MnLdgrInsGrpID", row1.Item("MnLdgrInsGrpID"), 1, 0)
                        FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", row1.Item("MnLdgrInsGrpSlNo"), 1, 0)
                        FnAssignToDS3(dsxml, "Ldgr", row1.Item("Ldgr"), 1, 0)
                        ' BRDID from the instrument row is written only in this commission detail.
                        FnAssignToDS3(dsxml, "BRDID", ds.Tables(0).Rows(IntHdrCnt).Item("BRDID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnType", row1.Item("TxnType"), 1, 0)
                    End With
                Else
                    ProcFailedInstrNo(InstrNo)
                    Return False
                End If
            Else
                ProcFailedInstrNo(InstrNo)
                Return False
            End If

            ' Reached only when both tables were filled without an exception.
            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function
End Class
End Namespace
