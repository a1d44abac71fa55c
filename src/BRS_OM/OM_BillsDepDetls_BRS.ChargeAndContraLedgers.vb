' Builds the ledger DataSets for one instrument: a charge ledger from commission data framed by
' the data layer, and an opposite header and detail ledger that mirror it. The functions read
' class-level state: the instrument link row dsnew row j, the instrument rows of ds, and fields
' such as strInsGrpID, strTxnID, strBusnDt and strUsrID. FnFormOppDetailLedger reads OprID from
' the HeaderLdgr table of the same DataSet, so FnFormOppHeaderLdgr must run on it first. Both
' opposite builders also read the class-level dsxml's DetailLdgr. Every failure calls
' ProcFailedInstrNo(InstrNo) and returns False instead of throwing.
Imports System
Imports System.IO.StringReader
Imports System.Data
Imports System.Xml.XPath
Imports WELNONOFRW
Imports System.Math
Imports WELNONO.DAL_BRS

Namespace BRS_OM
Partial Public Class OM_BillsDepDetls_BRS

    ''''''''''''''''''''' Based on operational Debit/Credit, forming ledger. [10]
    Private Function FnFormOBChrgLdgr(ByRef dsxml As DataSet) As Boolean
        ' Frames the commission through objdal1, converts the returned XML to a DataSet, and
        ' copies its first header row and first detail row into new HeaderLdgr and DetailLdgr
        ' tables of dsxml; the caller only gets True or False.
        Try
            Dim dr As DataRow
            Dim dc As DataColumnCollection
            ' DataTableCollection.Add throws if dsxml already has a table named HeaderLdgr, so the
            ' DataSet must be fresh; the Catch then turns that into a failure.
            dsxml.Tables.Add("HeaderLdgr")
            ' The single empty row is added before any values are assigned, so the FnAssignToDS2
            ' calls below have a row to fill.
            dr = dsxml.Tables("HeaderLdgr").NewRow()
            dsxml.Tables("HeaderLdgr").Rows.Add(dr)
            dc = dsxml.Tables("HeaderLdgr").Columns
            ''''''''''''''''''' Header Ledger - Information for OB Charge [10]
            Dim strBrID, strPrdID As String
            Dim arrParam(2) As String
            ' Row j of dsnew is the current instrument link; its branch is sent to the framing
            ' call along with the transaction product.
            strBrID = dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink")
            strPrdID = strTxnPrdID

            ' The framing call receives dblCommChrg and the fixed type "BRSOthBnkCom" and returns
            ' XML that holds the header and detail data.
            strxml = objdal1.FnFrameBRSComm(strunqid, strBrID, strPrdID, dblCommChrg, strBusnDt, strUsrID, "BRSOthBnkCom", strInsGrpID)
            dsOBChrg = objthedll.FnXMLToDS(strxml, "")

            ' With no tables, or with one row or fewer in table 0, the instrument is recorded as
            ' failed and nothing more is added to dsxml.
            If dsOBChrg.Tables.Count > 0 Then
                If dsOBChrg.Tables(0).Rows.Count > 1 Then
                    ' Only the first row of table 0 feeds the header, even though more than one
                    ' row is required to get here.
                    Dim drOB As DataRow = dsOBChrg.Tables(0).Rows(0)
                    With dsxml.Tables("HeaderLdgr").Columns
                        FnAssignToDS2(dsxml, "BrID", drOB.Item("BrID"), 0)
                        FnAssignToDS2(dsxml, "PrdID", drOB.Item("PrdID"), 0)
                        FnAssignToDS2(dsxml, "AcctID", drOB.Item("AcctID"), 0)
                        FnAssignToDS2(dsxml, "OprBrID", drOB.Item("OprBrID"), 0)
                        FnAssignToDS2(dsxml, "TxnID", drOB.Item("TxnID"), 0)
                        FnAssignToDS2(dsxml, "FASTxnID", drOB.Item("FASTxnID"), 0)
                        FnAssignToDS2(dsxml, "InsGrpID", drOB.Item("InsGrpID"), 0)
                        FnAssignToDS2(dsxml, "OprType", drOB.Item("OprType"), 0)
                        FnAssignToDS2(dsxml, "OprID", drOB.Item("OprID"), 0)
                        ' Dates, user, status and the flags below are set locally and are not
                        ' taken from the framed row.
                        FnAssignToDS2(dsxml, "BusnsDt", strBusnDt, 0)
                        FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                        FnAssignToDS2(dsxml, "CyFK", "INR", 0)
                        FnAssignToDS2(dsxml, "LstApprvdBy", strUsrID, 0)
                        FnAssignToDS2(dsxml, "LstApprvdDt", strCrtdDt, 0)
                        FnAssignToDS2(dsxml, "Approve", "0", 0)
                        FnAssignToDS2(dsxml, "Reject", "N", 0)
                        FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
                        ' This header is numbered 1; the opposite header built by
                        ' FnFormOppHeaderLdgr is numbered 2.
                        FnAssignToDS2(dsxml, "HdrUnqID", 1, 0)
                        FnAssignToDS2(dsxml, "MnLdgrInsGrpID", drOB.Item("MnLdgrInsGrpID"), 0)
                        FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", drOB.Item("MnLdgrInsGrpSlNo"), 0)
                        FnAssignToDS2(dsxml, "FrmIDH", drOB.Item("FrmIDH"), 0)
                        FnAssignToDS2(dsxml, "Ldgr", drOB.Item("Ldgr"), 0)
                        FnAssignToDS2(dsxml, "TxnSrc", drOB.Item("TxnSrc"), 0)
                        FnAssignToDS2(dsxml, "CrtdDt", strCrtdDt, 0)
                        FnAssignToDS2(dsxml, "CrtdBy", strUsrID, 0)
                        FnAssignToDS2(dsxml, "RVersion", "", 0)
                        FnAssignToDS2(dsxml, "SunRevBrId", "", 0)
                        FnAssignToDS2(dsxml, "SunRevBusnsDt", "", 0)
                        FnAssignToDS2(dsxml, "SunRevTxnId", "", 0)
                        FnAssignToDS2(dsxml, "SunReversed", "", 0)
                    End With
                    ''''''''''''''''''''' Detail Ledger

                    dsxml.Tables.Add("DetailLdgr")
                    dr = dsxml.Tables("DetailLdgr").NewRow()
                    dsxml.Tables("DetailLdgr").Rows.Add(dr)
                    dc = dsxml.Tables("DetailLdgr").Columns

                    ''''''' First Detail Ledger Entry - Commission charged by other bank.
                    Dim drChrg As DataRow = dsOBChrg.Tables(1).Rows(0)
                    With dsxml.Tables("DetailLdgr").Columns
                        ' The charge entry is always sub-serial 1. FnAssignToDS3 gets one more
                        ' argument than FnAssignToDS2, passed here as 1 and 0.
                        FnAssignToDS3(dsxml, "TxnIDSubSlNo", 1, 1, 0)
                        FnAssignToDS3(dsxml, "OptnType", drChrg.Item("OptnType"), 1, 0)
                        FnAssignToDS3(dsxml, "OptnTypeID", drChrg.Item("OptnTypeID"), 1, 0)
                        FnAssignToDS3(dsxml, "OptnName", "", 1, 0)
                        ' OptnID takes the GL head of the framed detail row, while OptnName is
                        ' left empty.
                        FnAssignToDS3(dsxml, "OptnID", drChrg.Item("GLHeadID"), 1, 0)
                        FnAssignToDS3(dsxml, "SetlmntID", drChrg.Item("SetlmntID"), 1, 0)
                        FnAssignToDS3(dsxml, "SetlmntOptnName", drChrg.Item("SetlmntOptnName"), 1, 0)
                        ' Amount comes from dblOBChrg, while the framing call above received
                        ' dblCommChrg.
                        FnAssignToDS3(dsxml, "Amount", dblOBChrg, 1, 0)
                        FnAssignToDS3(dsxml, "TxnID", drChrg.Item("TxnID"), 1, 0)
                        FnAssignToDS3(dsxml, "FASTxnID", drChrg.Item("FASTxnID"), 1, 0)
                        FnAssignToDS3(dsxml, "ContraOprtnID", drChrg.Item("ContraOprtnID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnBrID", drChrg.Item("TxnBrID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnPrdID", drChrg.Item("TxnPrdID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnACNo", drChrg.Item("TxnACNo"), 1, 0)
                        ' Cheque details come from ds row IntHdrCnt, while FnFormOppDetailLedger
                        ' reads them from ds row i.
                        FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, 0)
                        ' ValueDt and AvailDt both take strInputDate here.
                        FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, 0)
                        FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, 0)
                        FnAssignToDS3(dsxml, "Narration", " ", 1, 0)
                        FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat"), 1, 0)
                        FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                        FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, 0)
                        FnAssignToDS3(dsxml, "HdrUnqID", drChrg.Item("HdrUnqID"), 1, 0)
                        FnAssignToDS3(dsxml, "InsGrpSlNo", drChrg.Item("InsGrpSlNo"), 1, 0)
                        FnAssignToDS3(dsxml, "MnLdgrInsGrpID", drChrg.Item("MnLdgrInsGrpID"), 1, 0)
                        FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", drChrg.Item("MnLdgrInsGrpSlNo"), 1, 0)
                        FnAssignToDS3(dsxml, "Ldgr", drChrg.Item("Ldgr"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnType", drChrg.Item("TxnType"), 1, 0)
                    End With
                    Return True
                Else
                    ' Framed data with one header row or fewer counts as a failed instrument.
                    Call ProcFailedInstrNo(InstrNo)
                    Return False
                End If
            Else
                Call ProcFailedInstrNo(InstrNo)
                Return False
            End If
        Catch ex As Exception
            ' Any exception, including a missing column or table in the framed data, ends here as
            ' a failure.
            Call ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    '''''''''''''''''''''''''''''''' Opp Header Ledger ''''''''''
    Private Function FnFormOppHeaderLdgr(ByRef dsOppxml As DataSet) As Boolean
        ' Fills a one-row HeaderLdgr in dsOppxml from class fields and the instrument link row,
        ' mirroring the charge header but with its own constants.
        Try
            Dim dr As DataRow
            Dim dc As DataColumnCollection
            dsOppxml.Tables.Add("HeaderLdgr")
            dr = dsOppxml.Tables("HeaderLdgr").NewRow()
            dsOppxml.Tables("HeaderLdgr").Rows.Add(dr)
            dc = dsOppxml.Tables("HeaderLdgr").Columns
            With dsOppxml.Tables("HeaderLdgr").Columns
                ' The branch is read from the first DetailLdgr row of the class-level dsxml, so
                ' that table must already hold a row; otherwise the exception leads to a failure
                ' return.
                FnAssignToDS2(dsOppxml, "BrID", dsxml.Tables("DetailLdgr").Rows(0).Item("TxnBrID"), 0)
                FnAssignToDS2(dsOppxml, "PrdID", strTxnPrdID, 0)
                FnAssignToDS2(dsOppxml, "AcctID", strTxnAcctID, 0)
                FnAssignToDS2(dsOppxml, "OprBrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 0)
                FnAssignToDS2(dsOppxml, "TxnID", strTxnID, 0)
                ' FASTxnID and InsGrpID both take strInsGrpID.
                FnAssignToDS2(dsOppxml, "FASTxnID", strInsGrpID, 0)
                FnAssignToDS2(dsOppxml, "InsGrpID", strInsGrpID, 0)
                FnAssignToDS2(dsOppxml, "OprType", dsnew.Tables(0).Rows(j).Item("OprType"), 0)
                FnAssignToDS2(dsOppxml, "OprID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 0)
                FnAssignToDS2(dsOppxml, "BusnsDt", strBusnDt, 0)
                FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                FnAssignToDS2(dsOppxml, "LstApprvdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "LstApprvdDt", strCrtdDt, 0)
                ' Approve is "Y" here, whereas the charge header sets it to "0".
                FnAssignToDS2(dsOppxml, "Approve", "Y", 0)
                FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                ' HdrUnqID 2 separates this header from the charge header, which uses 1.
                FnAssignToDS2(dsOppxml, "HdrUnqID", 2, 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", strInsGrpID, 0)
                ' MnLdgrInsGrpID is the group itself and MnLdgrInsGrpSlNo is 0.
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", 0, 0)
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
            Call ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    '''''''''''''  Forming Opp Detail Ledger ''''''''''''
    Private Function FnFormOppDetailLedger(ByRef dsOppxml As DataSet) As Boolean
        ' Looks up the GL head for this operation, then fills one DetailLdgr row in dsOppxml for
        ' the realised amount, taking the instrument details from ds row i and the link details
        ' from dsnew row j.
        Try
            Dim bLdgr As Boolean
            Dim i1 As Int32
            Dim dsGL As New DataSet
            Dim dr As DataRow
            Dim dc As DataColumnCollection
            ' Like the header, this Add throws if dsOppxml already holds a DetailLdgr table.
            dsOppxml.Tables.Add("DetailLdgr")
            dr = dsOppxml.Tables("DetailLdgr").NewRow()
            dsOppxml.Tables("DetailLdgr").Rows.Add(dr)
            dc = dsOppxml.Tables("DetailLdgr").Columns

            ''''''''''  Form GLHead ID for clearing

            StrRet = FnGetGLHeadDetl(strunqid, dsOppxml.Tables("HeaderLdgr").Rows(0).Item("OprID"), "BCHK", strTxnPrdID)

            ' Only a first element of "-1" continues; the second element then holds the XML to
            ' convert.
            If StrRet(0) = "-1" Then
                dsGL = objthedll.FnXMLToDS(StrRet(1), "")

                ' An empty GL result leaves bLdgr False, so the instrument is recorded as failed.
                If dsGL.Tables(0).Rows.Count > 0 Then
                    ' InsGrpSlNo is a class field and grows by one for each successful lookup;
                    ' starting from 0, this entry gets 1.
                    InsGrpSlNo += 1

                    With dsOppxml.Tables("DetailLdgr").Columns
                        ' The sub-serial is the row count of dsxml's DetailLdgr; with the single
                        ' charge entry in place, this row gets 1.
                        FnAssignToDS2(dsOppxml, "TxnIDSubSlNo", dsxml.Tables("DetailLdgr").Rows.Count, 1)
                        ' i1 is only declared, so it stays 0 and every GL field comes from the
                        ' first row of the lookup.
                        FnAssignToDS2(dsOppxml, "OptnType", dsGL.Tables(0).Rows(i1).Item("OptnType"), 1)
                        FnAssignToDS2(dsOppxml, "OptnTypeID", dsGL.Tables(0).Rows(i1).Item("OptnTypeID"), 1)
                        FnAssignToDS2(dsOppxml, "OptnName", dsGL.Tables(0).Rows(i1).Item("GlHeadName"), 1)
                        FnAssignToDS2(dsOppxml, "OptnID", dsGL.Tables(0).Rows(i1).Item("GLHeadId"), 1)
                        FnAssignToDS2(dsOppxml, "SetlmntID", dsGL.Tables(0).Rows(i1).Item("SetlmntOptnID"), 1)
                        FnAssignToDS2(dsOppxml, "SetlmntOptnName", dsGL.Tables(0).Rows(i1).Item("SetlmntOptnName"), 1)
                        ' The amount is dblAcctRealzAmt, the realised amount, not the charge.
                        FnAssignToDS2(dsOppxml, "Amount", dblAcctRealzAmt, 1)
                        FnAssignToDS2(dsOppxml, "TxnID", strTxnID, 1)
                        FnAssignToDS2(dsOppxml, "FASTxnID", strInsGrpID, 1)
                        FnAssignToDS2(dsOppxml, "ContraOprtnID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 1)
                        ' BRDID, like the cheque fields below, comes from ds row i.
                        FnAssignToDS2(dsOppxml, "BRDID", ds.Tables(0).Rows(i).Item("BRDID"), 1)
                        FnAssignToDS2(dsOppxml, "TxnBrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 1)
                        FnAssignToDS2(dsOppxml, "TxnPrdID", dsnew.Tables(0).Rows(j).Item("PrdID"), 1)
                        FnAssignToDS2(dsOppxml, "TxnACNo", dsnew.Tables(0).Rows(j).Item("AcctID"), 1)

                        FnAssignToDS2(dsOppxml, "TxnChqNo", ds.Tables(0).Rows(i).Item("InstrNo"), 1)
                        FnAssignToDS2(dsOppxml, "TxnChqDt", ds.Tables(0).Rows(i).Item("InstrStatDt"), 1)
                        FnAssignToDS2(dsOppxml, "TxnDraweeBnk", ds.Tables(0).Rows(i).Item("DrawnBnk"), 1)
                        FnAssignToDS2(dsOppxml, "TxnDraweeBrn", ds.Tables(0).Rows(i).Item("DrawnBr"), 1)
                        FnAssignToDS2(dsOppxml, "TxnInFavourof", " ", 1)
                        ' ValueDt uses the instrument status date, while AvailDt uses
                        ' strInputDate.
                        FnAssignToDS2(dsOppxml, "ValueDt", ds.Tables(0).Rows(i).Item("InstrStatDt"), 1)
                        FnAssignToDS2(dsOppxml, "AvailDt", strInputDate, 1)
                        FnAssignToDS2(dsOppxml, "Narration", " ", 1)
                        FnAssignToDS2(dsOppxml, "Realised", ds.Tables(0).Rows(i).Item("InstrStat"), 1)
                        FnAssignToDS2(dsOppxml, "RealisedDt", ds.Tables(0).Rows(i).Item("InstrStatDt"), 1)

                        FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 1)
                        FnAssignToDS2(dsOppxml, "HdrUnqID", 1, 1) ''' as HdrUnqID can be made as 1, as Pv/Rcpt Indicator is considered in APL Handler.
                        ' This is the counter value incremented above.
                        FnAssignToDS2(dsOppxml, "InsGrpSlNo", InsGrpSlNo, 1)
                        FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", strInsGrpID, 1)
                        FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", 0, 1)
                        FnAssignToDS2(dsOppxml, "Ldgr", "BRS", 1)
                        ' TxnType takes GlHeadIdCD from the GL row.
                        FnAssignToDS2(dsOppxml, "TxnType", dsGL.Tables(0).Rows(i1).Item("GlHeadIdCD"), 1)
                    End With
                    bLdgr = True
                End If
                ' bLdgr is set only when the GL lookup returned rows, so it decides between
                ' success and a recorded failure.
                If bLdgr = True Then
                    Return True ''' Return back to call process.
                Else
                    Call ProcFailedInstrNo(InstrNo)
                    Return False
                End If
            Else
                ' A lookup result other than "-1" is treated as a failure for this instrument.
                Call ProcFailedInstrNo(InstrNo)
                Return False
            End If
        Catch ex As Exception
            ' Exceptions, such as a missing column in the GL data or in the ds and dsnew rows, are
            ' reported the same way as other failures.
            Call ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

End Class
End Namespace
