' Builds the ledger-posting DataSets for a bills-received instrument. Each set has a one-row
' "HeaderLdgr" table and a "DetailLdgr" table, filled from the current instrument row (row
' IntHdrCnt of ds), the current linked-account row (row j of dsnew) and class-level transaction
' fields. FnFormHeaderLdgr and FnFormDetailLdgr together give the posting for the realised amount,
' whose detail lines come from data-layer XML or from caller-supplied XML. FnFormCommLdgr gives a
' separate header and single detail line for the commission charge. Those shared indexes and
' fields must be set before any of these calls. On failure each function calls ProcFailedInstrNo
' with InstrNo and returns False instead of throwing.
Imports WELNONO.DAL_BRS
Imports WELNONOFRW.FRW.TTDeveloper
Imports System.Data.SqlClient
Imports WELNONO.BRS_OM
Imports TTDataAccess
Imports WELNONO.BL_BRS
Imports WELNONO.DAL_LOANS

Namespace BRS_OM
Partial Public Class OM_BillsRecStat

#Region " Variable Declaration "

#End Region

#Region " Function for Loading Data into the DataSet"

    ''' <summary>
    ''' Fills the header for the realised-amount posting from row j of dsnew and shared fields, and
    ''' does no lookups. It returns True unless an exception is raised.
    ''' </summary>
    Private Function FnFormHeaderLdgr(ByRef dsxml As DataSet) As Boolean
        Try
            Dim column As DataColumnCollection
            Dim row As DataRow
            ' DataTableCollection.Add throws if a table with this name already exists, so dsxml
            ' must not already hold HeaderLdgr (for example from FnFormCommLdgr). That failure
            ' lands in the Catch and gives False.
            dsxml.Tables.Add("HeaderLdgr")
            row = dsxml.Tables("HeaderLdgr").NewRow()
            dsxml.Tables("HeaderLdgr").Rows.Add(row)
            column = dsxml.Tables("HeaderLdgr").Columns
            With column
                ' Every header value here goes through FnAssignToDS2 with a trailing 0, while the
                ' detail calls pass 1. A missing column in row j of dsnew raises an exception that
                ' the Catch turns into False.
                FnAssignToDS2(dsxml, "BrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 0)
                FnAssignToDS2(dsxml, "PrdID", dsnew.Tables(0).Rows(j).Item("PrdID"), 0)
                FnAssignToDS2(dsxml, "AcctID", dsnew.Tables(0).Rows(j).Item("AcctID"), 0)
                FnAssignToDS2(dsxml, "OprBrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 0)
                FnAssignToDS2(dsxml, "TxnID", strTxnID, 0)
                ' FASTxnID and InsGrpID both take strInsGrpID, so the two header columns always
                ' hold the same value in this posting.
                FnAssignToDS2(dsxml, "FASTxnID", strInsGrpID, 0)
                FnAssignToDS2(dsxml, "InsGrpID", strInsGrpID, 0)
                FnAssignToDS2(dsxml, "OprType", dsnew.Tables(0).Rows(j).Item("OprType"), 0)
                FnAssignToDS2(dsxml, "OprID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 0)
                FnAssignToDS2(dsxml, "BusnsDt", strBusnDt, 0)
                ' Fixed flags for the posting: record status "I", currency "INR", and approved
                ' with no reject or send-to-edit. FnFormCommLdgr sets Approve to "0" instead of
                ' "Y".
                FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                FnAssignToDS2(dsxml, "CyFK", "INR", 0)
                FnAssignToDS2(dsxml, "LstApprvdBy", strUsrID, 0)
                FnAssignToDS2(dsxml, "LstApprvdDt", strCrtdDt, 0)
                FnAssignToDS2(dsxml, "Approve", "Y", 0)
                FnAssignToDS2(dsxml, "Reject", "N", 0)
                FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
                ' HdrUnqID 1 marks the header row, and FnFormDetailLdgr stamps its detail rows
                ' with 2.
                FnAssignToDS2(dsxml, "HdrUnqID", 1, 0)
                FnAssignToDS2(dsxml, "MnLdgrInsGrpID", 0, 0)
                FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", 0, 0)
                FnAssignToDS2(dsxml, "FrmIDH", "N", 0)
                ' The ledger type is the product type of the linked account.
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
            ' The failing instrument number is recorded before False is returned, so callers only
            ' need to test the result.
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds DetailLdgr with one row for each positive-amount entry of the OD-section XML. When
    ''' StrApprXML is empty that XML comes from objdal1.FnGetODAmt; otherwise it is StrApprXML. It
    ''' also sets the shared SetlmntID and SetlmntOptnName fields and advances InsGrpSlNo. It
    ''' returns True only if at least one detail row is written.
    ''' </summary>
    Private Function FnFormDetailLdgr(ByRef dsxml As DataSet, ByVal StrApprXML As String) As Boolean
        Try
            Dim dsSetlmntID, dsgetrowod As New DataSet
            Dim rowodnew As DataRow
            Dim column As DataColumnCollection
            Dim OptnID, OptnName, StrODSct, OptnType, OptnTypeID, StrTxnType As String
            Dim Amount As Double
            Dim strarrODSect(2) As String
            Dim odsc As String
            Dim LastTxnSl As Integer
            ' InsGrpSlNo is raised before any check, so it also advances on calls that later fail.
            ' All rows written in one call share this value.
            InsGrpSlNo = InsGrpSlNo + 1
            Dim dblDiffAmt As Double
            ' Example: a realised amount of 10000 with dblPreClose 2500 gives 7500. That
            ' difference is used only on the FnGetODAmt path.
            dblDiffAmt = dblAcctRealzAmt - dblPreClose
            'Function is called which will return the OD as well as Debit GL Head
            strarrODSect = objdal1.FnGetGLHeadDetl(strunqid, dsnew.Tables(0).Rows(j).Item("OprtnId"), _
                                                   "BCHK", dsnew.Tables(0).Rows(j).Item("PrdID"))
            'Proceed if the first element in array is -1 
            If strarrODSect(0) = "-1" Then
                ' When element 0 is "-1", element 1 holds XML whose first row supplies the
                ' settlement option ID and name.
                dsSetlmntID = objthedll.FnXMLToDS(strarrODSect(1), "")
                'Checking for setlment id
                SetlmntID = dsSetlmntID.Tables(0).Rows(0)("SetlmntOptnID")
                SetlmntOptnName = dsSetlmntID.Tables(0).Rows(0)("SetlmntOptnName")
                'Add Detail Ledger Table to the Data Set
                dsxml.Tables.Add("DetailLdgr")
                ' An empty StrApprXML means the OD amounts are fetched now for the difference
                ' amount, the instrument status date and the operation type. Any other value is
                ' treated as ready-made detail XML.
                If StrApprXML = "" Then
                    'Get the O/D Amount
                    odsc = objdal1.FnGetODAmt(strunqid, dsnew.Tables(0).Rows(j).Item("AcctID"), dsnew.Tables(0).Rows(j).Item("PrdID"), dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), _
                                                        dblDiffAmt, dsnew.Tables(0).Rows(j).Item("OprtnId"), strBusnDt, ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), dsnew.Tables(0).Rows(j).Item("OprType"))
                    dsgetrowod = objthedll.FnXMLToDS(odsc, "")
                Else
                    dsgetrowod = objthedll.FnXMLToDS(StrApprXML, "")
                End If

                ' Rows are read from last to first, so the detail lines come out in reverse order
                ' of the source XML.
                For g As Integer = dsgetrowod.Tables(0).Rows.Count - 1 To 0 Step -1

                    ' OptnAmt is converted implicitly to Double, so a null or non-numeric value
                    ' throws and the whole call returns False.
                    Amount = dsgetrowod.Tables(0).Rows(g)("OptnAmt")
                    ' Zero and negative amounts are skipped and produce no ledger line. Example:
                    ' source amounts 500, 0 and 200 are read as 200 and then 500, giving two rows.
                    If Amount > 0 Then
                        OptnTypeID = dsgetrowod.Tables(0).Rows(g)("OptnTypeID")
                        OptnType = dsgetrowod.Tables(0).Rows(g)("OptnType")
                        OptnName = dsgetrowod.Tables(0).Rows(g)("GLHeadName")
                        OptnID = dsgetrowod.Tables(0).Rows(g)("GLHeadID")
                        StrTxnType = dsgetrowod.Tables(0).Rows(g)("GLHeadIDCD")
                        StrODSct = dsnew.Tables(0).Rows(j).Item("OprtnId")
                        ' The new row is added before its values are set, so Rows.Count already
                        ' includes it.
                        rowodnew = dsxml.Tables("DetailLdgr").NewRow()
                        dsxml.Tables("DetailLdgr").Rows.Add(rowodnew)
                        column = dsxml.Tables("DetailLdgr").Columns
                        With column
                            ' TxnIDSubSlNo is the row count after the add, so it is 1-based. In
                            ' the example above, 200 gets 1 and 500 gets 2.
                            FnAssignToDS3(dsxml, "TxnIDSubSlNo", dsxml.Tables("DetailLdgr").Rows.Count, 1, LastTxnSl)
                            FnAssignToDS3(dsxml, "OptnType", OptnType, 1, LastTxnSl)
                            FnAssignToDS3(dsxml, "OptnTypeID", OptnTypeID, 1, LastTxnSl)
                            FnAssignToDS3(dsxml, "OptnName", OptnName, 1, LastTxnSl)
                            FnAssignToDS3(dsxml, "OptnID", OptnID, 1, LastTxnSl)
                            ' The settlement fields repeat the first row of the settlement XML on
                            ' every detail line.
                            FnAssignToDS3(dsxml, "SetlmntID", dsSetlmntID.Tables(0).Rows(0)("SetlmntOptnID"), 1, LastTxnSl)
                            FnAssignToDS3(dsxml, "SetlmntOptnName", dsSetlmntID.Tables(0).Rows(0)("SetlmntOptnName"), 1, LastTxnSl)
                            FnAssignToDS3(dsxml, "Amount", Amount, 1, LastTxnSl)
                            FnAssignToDS3(dsxml, "TxnID", strTxnID, 1, LastTxnSl)
                            FnAssignToDS3(dsxml, "FASTxnID", strInsGrpID, 1, LastTxnSl)
                            FnAssignToDS3(dsxml, "ContraOprtnID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 1, LastTxnSl)
                            FnAssignToDS3(dsxml, "TxnBrID", strTxnBrID, 1, LastTxnSl)
                            FnAssignToDS3(dsxml, "TxnPrdID", strTxnPrdID, 1, LastTxnSl)
                            FnAssignToDS3(dsxml, "TxnACNo", strTxnAcctID, 1, LastTxnSl)
                            ' Cheque number, date, drawee bank and branch come from the current
                            ' instrument row (IntHdrCnt), the same for every line.
                            FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt)("InstrNo"), 1, LastTxnSl)
                            FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, LastTxnSl)
                            FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt)("DrawnBnk"), 1, LastTxnSl)
                            FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt)("DrawnBr"), 1, LastTxnSl)
                            FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, LastTxnSl)
                            ' The value date is the instrument status date, while the available
                            ' date is strInputDate. FnFormCommLdgr uses strInputDate for both.
                            FnAssignToDS3(dsxml, "ValueDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, LastTxnSl)
                            FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, LastTxnSl)
                            FnAssignToDS3(dsxml, "Narration", " ", 1, LastTxnSl)
                            FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(IntHdrCnt)("InstrStat"), 1, LastTxnSl)
                            FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, LastTxnSl)
                            FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, LastTxnSl)
                            ' 2 ties these lines to detail status, matching the 1 given to the
                            ' header in FnFormHeaderLdgr.
                            FnAssignToDS3(dsxml, "HdrUnqID", 2, 1, LastTxnSl)
                            FnAssignToDS3(dsxml, "InsGrpSlNo", InsGrpSlNo, 1, LastTxnSl)
                            FnAssignToDS3(dsxml, "MnLdgrInsGrpID", 0, 1, LastTxnSl)
                            FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", 0, 1, LastTxnSl)
                            FnAssignToDS3(dsxml, "Ldgr", dsnew.Tables(0).Rows(j).Item("PrdType"), 1, LastTxnSl)
                            FnAssignToDS3(dsxml, "TxnType", StrTxnType, 1, LastTxnSl)
                        End With
                        ' LastTxnSl starts at 0 and rises by one only when a row is filled. It is
                        ' both the last argument of the next row's FnAssignToDS3 calls and the
                        ' count of rows written.
                        LastTxnSl = LastTxnSl + 1
                    End If
                Next
                ' If every amount was zero or negative, LastTxnSl stays 0 and the instrument is
                ' marked failed. DetailLdgr is then left empty in dsxml.
                If LastTxnSl > 0 Then Return True

                ProcFailedInstrNo(InstrNo)
                Return False
            Else
                ' Any first element other than "-1" from FnGetGLHeadDetl is taken as failure, and
                ' no DetailLdgr table is added.
                ProcFailedInstrNo(InstrNo)
                Return False
            End If
        Catch ex As Exception
            ' Exceptions from the data calls, the XML conversion or missing columns all end here.
            ' Tables already added to dsxml stay there.
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Forms a complete commission posting: one header row and one detail row for dblCommChrg. It
    ''' first asks objdal1.FnFrameBRSComm for the framed entry, then copies most values from the
    ''' first row of its first two tables. It sets the shared strxml and dsComm fields.
    ''' </summary>
    Private Function FnFormCommLdgr(ByRef dsxml As DataSet) As Boolean
        Dim column As DataColumnCollection
        Dim row, rowodnew As DataRow
        Dim BrID As String
        Dim stroutput(2) As String
        Dim PrdID, Instid As String
        Try
            ' HeaderLdgr is added before the data call, so a failed call still leaves an empty
            ' header row in dsxml.
            dsxml.Tables.Add("HeaderLdgr")
            rowodnew = dsxml.Tables("HeaderLdgr").NewRow()
            dsxml.Tables("HeaderLdgr").Rows.Add(rowodnew)
            column = dsxml.Tables("HeaderLdgr").Columns
            ' Reads row j of dsnew, so the commission is charged to the branch of the current
            ' linked account.
            BrID = dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink")
            ' The product is the shared transaction product ID, not the product of the linked
            ' account.
            PrdID = strTxnPrdID
            Instid = "BRSComm"
            ' "BRSComm" is passed as the instrument ID, together with the commission amount and
            ' the current group ID, so the returned entry is built for this charge.
            strxml = objdal1.FnFrameBRSComm(strunqid, BrID, PrdID, dblCommChrg, strBusnDt, strUsrID, Instid, strInsGrpID)
            dsComm = objthedll.FnXMLToDS(strxml, "")
            ' An XML result with no tables marks the instrument failed.
            If dsComm.Tables.Count > 0 Then
                ' More than one row is required. A result with exactly one row in the first table
                ' is treated as failure, the same as zero rows.
                If dsComm.Tables(0).Rows.Count > 1 Then
                    ' Only the first row feeds the header; any further rows of the first table are
                    ' not read.
                    row = dsComm.Tables(0).Rows(0)
                    With column
                        FnAssignToDS2(dsxml, "BrID", row("BrID"), 0)
                        FnAssignToDS2(dsxml, "PrdID", row("PrdID"), 0)
                        FnAssignToDS2(dsxml, "AcctID", row("AcctID"), 0)
                        FnAssignToDS2(dsxml, "OprBrID", row("OprBrID"), 0)
                        FnAssignToDS2(dsxml, "TxnID", row("TxnID"), 0)
                        FnAssignToDS2(dsxml, "FASTxnID", row("FASTxnID"), 0)
                        FnAssignToDS2(dsxml, "InsGrpID", row("InsGrpID"), 0)
                        FnAssignToDS2(dsxml, "OprType", row("OprType"), 0)
                        FnAssignToDS2(dsxml, "OprID", row("OprID"), 0)
                        FnAssignToDS2(dsxml, "BusnsDt", strBusnDt, 0)
                        FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                        FnAssignToDS2(dsxml, "CyFK", "INR", 0)
                        FnAssignToDS2(dsxml, "LstApprvdBy", strUsrID, 0)
                        FnAssignToDS2(dsxml, "LstApprvdDt", strCrtdDt, 0)
                        ' Approve is "0" here, unlike the "Y" in FnFormHeaderLdgr.
                        FnAssignToDS2(dsxml, "Approve", "0", 0)
                        FnAssignToDS2(dsxml, "Reject", "N", 0)
                        FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
                        FnAssignToDS2(dsxml, "HdrUnqID", 1, 0)
                        ' Main-ledger group IDs, FrmIDH, ledger and source come from the framed
                        ' entry, while FnFormHeaderLdgr fixes them at 0, "N" and "M".
                        FnAssignToDS2(dsxml, "MnLdgrInsGrpID", row("MnLdgrInsGrpID"), 0)
                        FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", row("MnLdgrInsGrpSlNo"), 0)
                        FnAssignToDS2(dsxml, "FrmIDH", row("FrmIDH"), 0)
                        FnAssignToDS2(dsxml, "Ldgr", row("Ldgr"), 0)
                        FnAssignToDS2(dsxml, "TxnSrc", row("TxnSrc"), 0)
                        FnAssignToDS2(dsxml, "CrtdDt", strCrtdDt, 0)
                        FnAssignToDS2(dsxml, "CrtdBy", strUsrID, 0)
                        FnAssignToDS2(dsxml, "RVersion", "", 0)
                        FnAssignToDS2(dsxml, "SunRevBrId", "", 0)
                        FnAssignToDS2(dsxml, "SunRevBusnsDt", "", 0)
                        FnAssignToDS2(dsxml, "SunRevTxnId", "", 0)
                        FnAssignToDS2(dsxml, "SunReversed", "", 0)
                    End With
                    ' This throws if dsxml already holds DetailLdgr, and the Catch then returns
                    ' False after the header was filled.
                    dsxml.Tables.Add("DetailLdgr")
                    row = dsxml.Tables("DetailLdgr").NewRow()
                    dsxml.Tables("DetailLdgr").Rows.Add(row)
                    column = dsxml.Tables("DetailLdgr").Columns
                    ' The detail row comes from the second table of the framed result. If that
                    ' table or its first row is missing, the exception is caught and the call
                    ' returns False.
                    rowodnew = dsComm.Tables(1).Rows(0)
                    With column
                        ' A single line, so the sub-serial is fixed at 1 and every FnAssignToDS3
                        ' call passes 0 as its last argument.
                        FnAssignToDS3(dsxml, "TxnIDSubSlNo", 1, 1, 0)
                        FnAssignToDS3(dsxml, "OptnType", rowodnew("OptnType"), 1, 0)
                        FnAssignToDS3(dsxml, "OptnTypeID", rowodnew("OptnTypeID"), 1, 0)
                        FnAssignToDS3(dsxml, "OptnName", "", 1, 0)
                        FnAssignToDS3(dsxml, "OptnID", rowodnew("GLHeadID"), 1, 0)
                        FnAssignToDS3(dsxml, "SetlmntID", rowodnew("SetlmntID"), 1, 0)
                        FnAssignToDS3(dsxml, "SetlmntOptnName", rowodnew("SetlmntOptnName"), 1, 0)
                        ' The amount is the class-level commission, not a value read from the
                        ' framed entry.
                        FnAssignToDS3(dsxml, "Amount", dblCommChrg, 1, 0)
                        FnAssignToDS3(dsxml, "TxnID", rowodnew("TxnID"), 1, 0)
                        FnAssignToDS3(dsxml, "FASTxnID", rowodnew("FASTxnID"), 1, 0)
                        FnAssignToDS3(dsxml, "ContraOprtnID", rowodnew("ContraOprtnID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnBrID", rowodnew("TxnBrID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnPrdID", rowodnew("TxnPrdID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnACNo", rowodnew("TxnACNo"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt)("InstrNo"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, 0)
                        ' TxnState and BRDID are set only on the commission line; the
                        ' realised-amount detail rows do not carry them.
                        FnAssignToDS3(dsxml, "TxnState", " ", 1, 0)
                        FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt)("DrawnBnk"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt)("DrawnBr"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, 0)
                        ' Both the value date and the available date are strInputDate here, unlike
                        ' the detail rows, which use the instrument status date for the value
                        ' date.
                        FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, 0)
                        FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, 0)
                        FnAssignToDS3(dsxml, "Narration", " ", 1, 0)
                        FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(IntHdrCnt)("InstrStat"), 1, 0)
                        FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, 0)
                        FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, 0)
                        FnAssignToDS3(dsxml, "HdrUnqID", rowodnew("HdrUnqID"), 1, 0)
                        FnAssignToDS3(dsxml, "InsGrpSlNo", rowodnew("InsGrpSlNo"), 1, 0)
                        FnAssignToDS3(dsxml, "MnLdgrInsGrpID", rowodnew("MnLdgrInsGrpID"), 1, 0)
                        FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", rowodnew("MnLdgrInsGrpSlNo"), 1, 0)
                        FnAssignToDS3(dsxml, "Ldgr", rowodnew("Ldgr"), 1, 0)
                        FnAssignToDS3(dsxml, "BRDID", ds.Tables(0).Rows(IntHdrCnt)("BRDID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnType", rowodnew("TxnType"), 1, 0)
                    End With
                    ' Success returns straight from inside the check. Every other path reaches
                    ' ProcFailedInstrNo.
                    Return True
                End If
                ' Reached when the first table has zero or one rows.
                ProcFailedInstrNo(InstrNo)
                Return False
            Else
                ProcFailedInstrNo(InstrNo)
                Return False
            End If
        Catch ex As Exception
            ' Any exception, including a duplicate table name or a missing column, marks the
            ' instrument failed. Any tables and rows already added stay in dsxml.
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

#End Region

End Class
End Namespace
