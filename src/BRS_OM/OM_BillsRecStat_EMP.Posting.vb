' Posts realised bills-receivable instruments from an entry screen to the ledgers, one linked
' account row at a time, committing each row in its own database transaction. FnPostSetToDB
' expands the screen grid into one row per linked account. For each row it builds header and
' opposite ledger XML, appropriation XML adjusted charge by charge through FnAppendAdjChrgs,
' optional commission and other-bank-charge ledgers, and FAS receipts, then passes them to
' FnInsertInstLdgrEntry. The first failing row stops the loop: rows already committed stay posted,
' and only the open transaction is rolled back. Class-level datasets such as dsxml, dsOppxml and
' dsfas are reused on every pass, and ProcClearDS empties them between uses.
Imports WELNONOFRW.FRW
Imports TTDataAccess.FRW
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.BRS_BL
Imports WELNONO.DAL_BRS
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTDeveloper
Imports System.Collections.ObjectModel
Imports System.Data.OleDb
Namespace BRS_OM
    Partial Public Class OM_BillsRecStat_EMP
#Region "Global Declarations"
#End Region 'Declarations

        ''' <summary>
        ''' The value is copied to objbl.ScrXmlSchema at the start of FnPostSetToDB, so whatever is
        ''' set here is what the business layer sees during posting.
        ''' </summary>
        Public Property ScrXmlSchema As String
            Get
                Return _ScrXmlSchema
            End Get
            Set(ByVal value As String)
                _ScrXmlSchema = value
            End Set
        End Property
        ''' <summary>
        ''' Element 1 of the returned StrLclRet is the rebuilt screen XML with all messages. Element
        ''' 0 is "0" on a failed closure check, "-1" when the last row was committed, and otherwise
        ''' keeps the value StrLclRet already held.
        ''' </summary>
        Function FnPostSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
            Try
                Dim Stramount, strWaiveOBChrg As String
                Dim dblOptnTotAmt As Double
                Dim strApprXML As String
                Dim FlagPerCredit, BlnSendSMS, blnMsgStatus As Boolean
                Dim IntCatID As Integer
                Dim rowILPOp, rowILPOp1 As DataRow
                Dim dsGrid, DsChrg, dsAccDet, dsApprov, RDSChrgRoutine As DataSet
                Dim dtnew As DataTable
                Dim IntBRDID, intChrg, intRow As Integer
                Dim StrTmp() As String
                Dim strBRDID, strChrgXML, strLnkBrID, strRowCnt, strAccDet, strItemXML, strMsgParam, strOprtnID, strMsgParam1, strFlag, strLdgrXML As String
                Dim rowNew As DataRow
                Dim StrClosChk() As String
                Dim blnPosted As Boolean

                dsGrid = New DataSet
                dsAccDet = New DataSet
                strFlag = "-1"
                DsChrg = New DataSet
                dsApprov = New DataSet
                ' Fills colnEntVar and dsobj from the posted screen XML; the header fields read
                ' next and the TBLCONTROL grid all come from dsobj.
                FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
                strTblName = "BRS_tBillsReceivDet"
                strInputDate = dsobj.Tables(0).Rows(0).Item("InstrDepDt")
                strTxnPrdID = dsobj.Tables(0).Rows(0).Item("BRSPrdID")
                strTxnAcctID = dsobj.Tables(0).Rows(0).Item("BRSAcctID")
                strTxnBrID = dsobj.Tables(0).Rows(0).Item("BrID")
                strconn = objconfig.GetCnStr
                ReDim StrTmp(2)
                objbl.ScrXmlSchema = _ScrXmlSchema
                XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                ' DataGrid1 holds a whole XML document of instrument rows. A copy of its first
                ' table goes into ds, so ds can be rebuilt while dsGrid stays intact.
                strxml = dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1")
                dsGrid = objthedll.FnXMLToDS(strxml, "")
                dtnew = dsGrid.Tables(0).Copy
                ds.Tables.Add(dtnew)
                ' hdnaccdet holds, per grid row, an XML list of linked accounts. It is dropped
                ' from ds but still read from dsGrid, whose rows line up by index with ds because
                ' ds was copied from it.
                If ds.Tables(0).Columns.Contains("hdnaccdet") Then
                    ds.Tables(0).Columns.Remove("hdnaccdet")
                    dsnew = New DataSet
                    Dim dtAcct As DataTable = ds.Tables(0).Clone()
                    ' Only rows whose Instrstat is exactly "Realised" are expanded; any other row
                    ' yields no posting row.
                    For i = 0 To dsGrid.Tables(0).Rows.Count - 1
                        If dsGrid.Tables(0).Rows(i).Item("Instrstat") = "Realised" Then
                            strAccDet = dsGrid.Tables(0).Rows(i).Item("hdnaccdet")
                            dsAccDet = objthedll.FnXMLToDS(strAccDet, "")
                            For k = 0 To dsAccDet.Tables(0).Rows.Count - 1
                                ' Example: a realised instrument whose hdnaccdet lists three
                                ' accounts adds three identical grid rows to dtAcct.
                                dtAcct.ImportRow(ds.Tables(0).Rows(i))
                            Next
                            ' The first realised instrument seeds dsnew with a full copy of its
                            ' account dataset, giving dsnew its tables and columns; later
                            ' instruments append rows to that layout.
                            If dsnew.Tables.Count = 0 Then
                                dsnew = dsAccDet.Copy
                            Else
                                For k = 0 To dsAccDet.Tables(0).Rows.Count - 1
                                    ' The count is read before the row is added, so it is the
                                    ' index FnAssignToDS1 fills: with two rows present it is 2.
                                    ' Values are copied by column position under dsnew's column
                                    ' names.
                                    strRowCnt = dsnew.Tables(0).Rows.Count
                                    rowNew = dsnew.Tables("ITEMDET").NewRow
                                    dsnew.Tables("ITEMDET").Rows.Add(rowNew)
                                    For j = 0 To dsAccDet.Tables(0).Columns.Count - 1
                                        FnAssignToDS1(dsnew, dsnew.Tables(0).Columns(j).ColumnName, dsAccDet.Tables(0).Rows(k).Item(j), strRowCnt)
                                    Next
                                Next
                            End If
                        End If
                    Next
                    ' ds keeps one grid row per account row of dsnew, in its order, so that row j
                    ' of both belongs to the same instrument.
                    ds.Tables.Clear()
                    ds.Tables.Add(dtAcct)
                End If
                BlnSendSMS = False
                FlagPerCredit = False
                StrXMLPost = ""
                StrFASPost = ""
                ' The first transaction is opened here. Each row that posts is committed at the end
                ' of its pass and a new transaction is opened, and every rollback uses the same strunqid.
                objDATxn.FuncCreateConnection(strunqid, strconn)
                objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                ' One insert group ID is drawn before any row is processed and reused as FASTxnID
                ' for every row of this call.
                strInsGrpID = FnSetAutoNum(strunqid, "IGRP", StrOprBrId)
                ' Per-row amounts and XML strings held in class fields are reset near the top of
                ' each pass.
                For j = 0 To dsnew.Tables(0).Rows.Count - 1
                    IntHdrCnt = j
                    blnPosted = False
                    dblCommChrg = ds.Tables(0).Rows(j).Item("CommAmt")
                    strWaiveOBChrg = ""
                    dblOBChrg = 0
                    ' Both columns are optional. When a column is missing or a cell is DBNull, the
                    ' values stay "" and 0, and no other-bank-charge ledgers are built.
                    If ds.Tables(0).Columns.Contains("WaiveOthBnkChrg") AndAlso Not IsDBNull(ds.Tables(0).Rows(j).Item("WaiveOthBnkChrg")) Then
                        strWaiveOBChrg = ds.Tables(0).Rows(j).Item("WaiveOthBnkChrg")
                    End If
                    If ds.Tables(0).Columns.Contains("OthBnkChrg") AndAlso Not IsDBNull(ds.Tables(0).Rows(j).Item("OthBnkChrg")) Then
                        dblOBChrg = ds.Tables(0).Rows(j).Item("OthBnkChrg")
                    End If
                    StrHdrXML = ""
                    StrOppXML = ""
                    StrXMLPost = ""
                    StrFASPost = ""
                    strItemXML = ""
                    strLnkBrID = dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink")
                    strBRDID = ds.Tables(0).Rows(j).Item("BRDID")
                    InstrNo = ds.Tables(0).Rows(j).Item("InstrNo")
                    strOprtnID = dsnew.Tables(0).Rows(j).Item("OprtnId")
                    IntBRDID = ds.Tables(0).Rows(j).Item("BRDID")
                    IntCatID = ds.Tables(0).Rows(j).Item("BRDID")
                    dblAcctRealzAmt = dsnew.Tables(0).Rows(j).Item("AcctRealzAmt")
                    ' Commission is netted off before the closure check and the overdue lookup.
                    ' Example: AcctRealzAmt 10000 with CommAmt 150 gives 9850, while
                    ' dblAcctRealzAmt1 later keeps 10000.
                    If dblCommChrg > 0 Then
                        dblAcctRealzAmt = dblAcctRealzAmt - dblCommChrg
                        If dsnew.Tables(0).Rows(j).Item("OprType") = "Closure" Then
                            StrClosChk = objdal1.FnBRS_sBillsStat_Chk_Closure(strunqid, strOprtnID, dsnew.Tables(0).Rows(j).Item("AcctID"), dsnew.Tables(0).Rows(j).Item("PrdID"), strLnkBrID, strBusnDt, strBusnDt, dsnew.Tables(0).Rows(j).Item("OprType"), dblAcctRealzAmt, strMnuID)
                            ' "0" stops the whole posting with V082. Rows committed on earlier
                            ' passes stay posted, and the Finally block still closes the
                            ' connection after Exit Function.
                            If StrClosChk(0) = "0" Then
                                StrLclRet(0) = "0"
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V082", "VALIDATION", objthedll.FNReadResource("V082", "en-US", "MSG"), "")
                                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                FnPostSetToDB = StrLclRet
                                objDATxn.FuncRollbackTransaction(strunqid)
                                Exit Function
                            End If
                        End If
                    End If
                    dblAcctRealzAmt1 = dsnew.Tables(0).Rows(j).Item("AcctRealzAmt")
                    blnMsgStatus = True
                    ' Both values are read from BRDID, so this block runs for every row.
                    If IntBRDID = IntCatID Then
                        ' The header side gets a transaction ID formed from the row's product type
                        ' plus "TXN"; the opposite side gets its own ID further down.
                        FnRtnTxnID(strTxnID, strunqid, dsnew.Tables(0).Rows(j).Item("PrdType") & "TXN")
                        If Not FnFormHeaderLdgr(dsxml) Then
                            ' Leaving the loop here skips the insert, so StrRtnILP still holds the
                            ' previous row's result when the outcome is judged after the loop.
                            Exit For
                        End If
                        ' Charges are fetched with the fixed code "BCHK" for the account's linked
                        ' branch, product and account on the business date.
                        strChrgXML = objBnkSys.Fn_SAM_sGetChrgs(strunqid, strMnuID, strOprtnID, "BCHK", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), dsnew.Tables(0).Rows(j).Item("PrdID"), dsnew.Tables(0).Rows(j).Item("AcctID"), strBusnDt)
                        ' An empty charge string gives DsChrg no tables, so the charge block is
                        ' skipped and strApprXML stays empty.
                        If strChrgXML <> "" Then
                            DsChrg = objthedll.FnXMLToDS(strChrgXML, "")
                        Else
                            DsChrg = New DataSet
                        End If
                        If DsChrg.Tables.Count > 0 Then
                            If DsChrg.Tables(0).Rows.Count > 0 Then
                                ' The first charge seeds the appropriation from FnGetODAmt. Each
                                ' later charge works on the XML of the dataset the previous call
                                ' returned, so adjustments accumulate in dsApprov.
                                For intChrg = 0 To DsChrg.Tables(0).Rows.Count - 1
                                    RDSChrgRoutine = ObjChrgCal.FnChrgRoutine(strunqid, dsnew.Tables(0).Rows(j).Item("PrdID"), DsChrg.Tables(0).Rows(intChrg).Item("PrdChrgID"), DsChrg.Tables(0).Rows(intChrg).Item("Amt"), DsChrg.Tables(0).Rows(intChrg).Item("Yrs"), DsChrg.Tables(0).Rows(intChrg).Item("Mnths"), DsChrg.Tables(0).Rows(intChrg).Item("Days"), DsChrg.Tables(0).Rows(intChrg).Item("CalcDays"))
                                    If intChrg = 0 Then
                                        ' The appropriation is built from the net realised amount
                                        ' and the instrument's status date.
                                        strApprXML = objdal1.FnGetODAmt(strunqid, dsnew.Tables(0).Rows(j).Item("AcctID"), dsnew.Tables(0).Rows(j).Item("PrdID"), dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), dblAcctRealzAmt, dsnew.Tables(0).Rows(j).Item("OprtnId"), strBusnDt, ds.Tables(0).Rows(j).Item("InstrStatDt"), dsnew.Tables(0).Rows(j).Item("OprType"))
                                        dsApprov = FnAppendAdjChrgs(strunqid, DsChrg, intChrg, dsnew.Tables(0).Rows(j).Item("PrdID"), strApprXML)
                                    Else
                                        dsApprov = FnAppendAdjChrgs(strunqid, DsChrg, intChrg, dsnew.Tables(0).Rows(j).Item("PrdID"), dsApprov.GetXml)
                                    End If
                                    ProcClearDS(RDSChrgRoutine)
                                Next
                                ' The scan stops at the first row of type 15 or 186 with a
                                ' positive OverDueAmt, setting FlagPerCredit and dblPreClose from
                                ' it.
                                For intRow = 0 To dsApprov.Tables(0).Rows.Count - 1
                                    If dsApprov.Tables(0).Rows(intRow).Item("OptnTypeID") = "15" Or dsApprov.Tables(0).Rows(intRow).Item("OptnTypeID") = "186" Then
                                        rowILPOp1 = dsApprov.Tables(0).Rows(intRow)
                                        dblPreClose = rowILPOp1.Item("OverDueAmt")
                                        If dblPreClose > 0 Then
                                            FlagPerCredit = True
                                            Exit For
                                        End If
                                    End If
                                Next
                                ' For a closure, the row at index 2 takes what the net amount
                                ' leaves after every option row whose type is not "1". Example:
                                ' net 9850 with those rows summing 2000 gives 7850, written to
                                ' four columns and to dblAcctRealzAmt1. The sum includes row 2's
                                ' own amount if its type is not "1", and the table needs at least
                                ' three rows.
                                If dsnew.Tables(0).Rows(j).Item("OprType") = "Closure" Then
                                    For i = 0 To dsApprov.Tables(0).Rows.Count - 1
                                        If dsApprov.Tables(0).Rows(i).Item("OptnTypeID") <> "1" Then
                                            rowILPOp = dsApprov.Tables(0).Rows(i)
                                            dblOptnTotAmt = dblOptnTotAmt + CDbl(rowILPOp.Item("OptnAmt"))
                                        End If
                                    Next
                                    dsApprov.Tables(0).Rows(2).Item("OptnAmt") = dblAcctRealzAmt - dblOptnTotAmt
                                    dsApprov.Tables(0).Rows(2).Item("OverDueAmt") = dsApprov.Tables(0).Rows(2).Item("OptnAmt")
                                    dsApprov.Tables(0).Rows(2).Item("CDAmt") = dsApprov.Tables(0).Rows(2).Item("OptnAmt")
                                    dsApprov.Tables(0).Rows(2).Item("PendAmt") = dsApprov.Tables(0).Rows(2).Item("OptnAmt")
                                    dblAcctRealzAmt1 = dsApprov.Tables(0).Rows(2).Item("OptnAmt")
                                End If
                                ' The names become the Apprptn root and ApprRec elements of the
                                ' attribute-format XML embedded in the ledger.
                                dsApprov.DataSetName = "Apprptn"
                                dsApprov.Tables(0).TableName = "ApprRec"
                                strApprXML = objthedll.FnXMLInAttrFrmt(dsApprov)
                            End If
                            ' dsApprov is emptied whether or not charges were found; by now
                            ' strApprXML already holds its text.
                            ProcClearDS(dsApprov)
                        End If
                        ' When there are no charges the appropriation text stays empty, or Nothing
                        ' on the first pass.
                        If Not FnFormDetailLdgr(dsxml, strApprXML) Then
                            Exit For
                        End If
                        strLdgrXML = objthedll.FnXMLInAttrFrmt(dsxml)
                        ' Each Ledger element holds the header ledger immediately followed by the
                        ' appropriation XML.
                        StrHdrXML = StrHdrXML & "<Ledger>" & strLdgrXML & strApprXML & "</Ledger>"
                        If Not FnGetFASXml(dsfas) Then
                            Exit For
                        End If
                        ' StrRet(0) of "-1" means the detail ledger's product category was found.
                        ' StrRet(2) then supplies the product type for the opposite side's
                        ' transaction ID.
                        StrRet = objdal1.FnSAM_sGetPrdCatgy(strunqid, dsxml.Tables("DetailLdgr").Rows(0).Item("TxnPrdID"))
                        If StrRet(0) = "-1" Then
                            strPrdType = StrRet(2)
                            FnRtnTxnID(strTxnID, strunqid, strPrdType & "TXN")
                            If Not FnFormOppHeaderLdgr(dsOppxml) Then
                                Exit For
                            End If
                            If Not FnFormOppDetailLedger(dsOppxml) Then
                                Exit For
                            End If
                            strLdgrXML = objthedll.FnXMLInAttrFrmt(dsOppxml)
                            StrOppXML = StrOppXML & "<Ledger>" & strLdgrXML & "</Ledger>"
                            If Not FnGetFASOppXml(dsfas) Then
                                Exit For
                            End If
                        Else
                            ' Without a category, the instrument number is recorded as failed and
                            ' the loop ends before this row's insert.
                            ProcFailedInstrNo(InstrNo)
                            Exit For
                        End If
                        ' Each posted row gets one ITEMDET element, whose FASTxnID is the group ID
                        ' shared by all rows.
                        strItemXML = strItemXML & "<ITEMDET BrID=""" & StrOprBrId & """ BusnDt=""" & strBusnDt & """ CrtdBy=""" & strUsrID & """ CrtdDt=""" & strCrtdDt & """ FASTxnID=""" & strInsGrpID & """ />"
                        dblAcctRealzAmt = 0
                        dblPreClose = 0
                        dblOptnTotAmt = 0
                        FlagPerCredit = False
                        strApprXML = ""
                        strAccDet = ""
                        Stramount = dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount")
                        ' The ledger datasets are emptied so the commission and other-bank-charge
                        ' helpers below fill them fresh.
                        ProcClearDS(dsxml)
                        ProcClearDS(dsOppxml)
                    End If
                    ' Commission gets its own ledger, opposite ledger and receipt, appended to
                    ' this row's XML, so it is posted in the same transaction as the instrument.
                    If dblCommChrg > 0 Then
                        If Not FnFormCommLdgr(dsxml) Then
                            Exit For
                        End If
                        If Not FnFormOppCommLdgr(dsOppxml) Then
                            Exit For
                        End If
                        If Not FnFormCommRecpt(dsfas) Then
                            Exit For
                        End If
                        ' A VB String equals Nothing when it is empty too, so Stramount is
                        ' replaced only if it already holds text.
                        If Stramount <> Nothing Then
                            Stramount = dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount")
                        End If
                        StrHdrXML = StrHdrXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsxml) & "</Ledger>"
                        StrOppXML = StrOppXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsOppxml) & "</Ledger>"
                        ProcClearDS(dsxml)
                        ProcClearDS(dsOppxml)
                    End If
                    ' These ledgers are built only when the flag is exactly "Y" and the charge is
                    ' positive.
                    If strWaiveOBChrg = "Y" And dblOBChrg > 0 Then
                        If Not FnFormOBChrgLdgr(dsxml) Then
                            Exit For
                        End If
                        If Not FnFormOppOBChrgLdgr(dsOppxml) Then
                            Exit For
                        End If
                        If Not FnFormOBRecpt(dsfas) Then
                            Exit For
                        End If
                        If Stramount <> Nothing Then
                            Stramount = dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount")
                        End If
                        StrHdrXML = StrHdrXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsxml) & "</Ledger>"
                        StrOppXML = StrOppXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsOppxml) & "</Ledger>"
                    End If
                    ' All header ledgers come first, then all opposite ledgers. dsfas is the
                    ' dataset every receipt helper above was given.
                    StrXMLPost = StrHdrXML & StrOppXML
                    StrFASPost = objthedll.FnXMLInAttrFrmt(dsfas)
                    strItemXML = "<NewDataSet>" & strItemXML & "</NewDataSet>"
                    ' "-1" in StrRtnILP(0) means success. Any other value ends the loop with this
                    ' row's work uncommitted.
                    StrRtnILP = objILP.FnInsertInstLdgrEntry(strunqid, StrXMLPost, "", StrFASPost, strItemXML, "MT", strlang, StrErrMsg, True, strMnuID, Stramount)
                    If StrRtnILP(0) <> "-1" Then
                        Exit For
                    End If
                    objDATxn.FuncCommitTransaction(strunqid)
                    ' blnPosted is reset on every pass, so after the loop it is True only if the
                    ' last row processed was committed.
                    blnPosted = True
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                    ' Clearing the shared datasets and strings keeps one row's ledgers out of the
                    ' next row's XML.
                    ProcClearDS(dsxml)
                    ProcClearDS(dsOppxml)
                    ProcClearDS(dsfas)
                    ProcClearDS(dsfas2)
                    StrXMLPost = ""
                    StrFASPost = ""
                    StrHdrXML = ""
                    StrOppXML = ""
                    strItemXML = ""
                Next
                ' An empty or Nothing status takes StrRtnILP(1) as the error text, marks the
                ' instrument failed and rolls back.
                If StrRtnILP(0) = Nothing Then
                    StrErrMsg = StrRtnILP(1)
                    ProcFailedInstrNo(InstrNo)
                    objDATxn.FuncRollbackTransaction(strunqid)
                ElseIf StrRtnILP(0) = "-1" And blnPosted Then
                    StrLclRet(0) = StrRtnILP(0)
                    ' The transaction opened after the last commit holds no completed row.
                    objDATxn.FuncRollbackTransaction(strunqid)
                    strMsgParam = clsXMLMessage.FnAssgnMsgParam(StrRtnILP(1).ToString, objthedll.FNReadResource("P023", strlang, "MSG"))
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objthedll.FNReadResource("P020", strlang, "MSG"), "")
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P023", "Process", strMsgParam, "")
                Else
                    ' A "-1" status reaching this branch means an earlier row posted and a later
                    ' one stopped before its insert, so no instrument is marked here.
                    If StrRtnILP(0) <> "-1" Then ProcFailedInstrNo(InstrNo)
                    objDATxn.FuncRollbackTransaction(strunqid)
                End If
                ' P037 is added when StrInstrNo is non-empty and the last row was not posted with
                ' "-1". Otherwise the entry fields and grid are blanked in the returned XML.
                If Not StrInstrNo = "" And (StrRtnILP(0) = Nothing Or Not StrRtnILP(0) = "-1" Or Not blnPosted) Then
                    StrErrMsg1 = objthedll.FNReadResource("P037", strlang, "MSG")
                    strMsgParam1 = clsXMLMessage.FnAssgnMsgParam(StrInstrNo, StrErrMsg1)
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P037", "PROCESS", strMsgParam1, "")
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                Else
                    dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSPrdId") = ""
                    dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSAcctID") = ""
                    dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("InstrDepDt") = ""
                    dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = ""
                End If
                ' The screen XML is rebuilt on both branches, so it carries any blanked fields and
                ' every appended message.
                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                FnPostSetToDB = StrLclRet
            Catch ex As Exception
                ' The transaction is rolled back and the exception is passed on to the caller.
                objDATxn.FuncRollbackTransaction(strunqid)
                Throw
            Finally
                ' The Finally block also runs after the V082 Exit Function and after a rethrow, so
                ' on those paths the shared datasets are emptied and the connection closed too.
                ProcClearDS(dsxml)
                ProcClearDS(dsOppxml)
                ProcClearDS(dsfas)
                ProcClearDS(ds)
                ProcClearDS(dsnew)
                StrXMLPost = ""
                StrFASPost = ""
                objDATxn.FuncCloseConnection(strunqid)
            End Try
        End Function
        ''' <summary>
        ''' Recomputes the charge for row intChrg and adds it to the matching option row of the
        ''' appropriation. An exception is passed on to the caller. StrApprXML is never changed.
        ''' </summary>
        Private Function FnAppendAdjChrgs(ByVal StrUnqID As String, ByVal DsChrg As DataSet, ByVal intChrg As Integer, ByVal StrPrdID As String, ByRef StrApprXML As String) As DataSet
            Try
                Dim RDSChrgRoutine, dsApprov, Tempds4 As New DataSet
                Dim dvEvents As DataView
                Dim strfilter, StrApprXML1 As String : Dim intRow As Integer
                StrApprXML1 = StrApprXML
                'Calling function to calculate adj chrge amount
                RDSChrgRoutine = ObjChrgCal.FnChrgRoutine(StrUnqID, StrPrdID, DsChrg.Tables(0).Rows(intChrg).Item("PrdChrgID"), DsChrg.Tables(0).Rows(intChrg).Item("Amt"), DsChrg.Tables(0).Rows(intChrg).Item("Yrs"), DsChrg.Tables(0).Rows(intChrg).Item("Mnths"), DsChrg.Tables(0).Rows(intChrg).Item("Days"), DsChrg.Tables(0).Rows(intChrg).Item("CalcDays"))
                'Convert the xml to a dataset
                dsApprov = objthedll.FnXMLToDS(StrApprXML1, "")

                ' Only row 0 of the charge result is used; its ChrgAmt and OptnTypeID are compared
                ' with every appropriation row.
                For intRow = 0 To dsApprov.Tables(0).Rows.Count - 1
                    dvEvents = New DataView(dsApprov.Tables(0))
                    ' The filter matches a row with this row's AcctID, BrID and PrdID whose
                    ' OverDueAmt already equals the charge and whose type is the charge's type. If
                    ' such a row exists, this row is left unchanged.
                    strfilter = "AcctID='" & dsApprov.Tables(0).Rows(intRow).Item("AcctID") & "' and BrID='" & dsApprov.Tables(0).Rows(intRow).Item("BrID") & "' And PrdID='" & dsApprov.Tables(0).Rows(intRow).Item("PrdID") & "' AND OverDueAmt='" & CDbl(RDSChrgRoutine.Tables(0).Rows(0).Item("ChrgAmt")) & "' AND OptnTypeID='" & RDSChrgRoutine.Tables(0).Rows(0).Item("OptnTypeID") & "'"
                    ' The filter goes on the table's DefaultView, not on dvEvents, and Count is
                    ' read from that view; each pass replaces the previous filter.
                    dvEvents.Table.DefaultView.RowFilter = strfilter
                    If dvEvents.Table.DefaultView.Count = 0 Then
                        ' Only rows of the charge's option type change. Example: OptnAmt 500 and
                        ' OverDueAmt 500 with ChrgAmt 50 become 550 and 550, and PendAmt becomes
                        ' 0. Rows changed earlier are seen by the filter on later passes.
                        If RDSChrgRoutine.Tables(0).Rows(0).Item("OptnTypeID") = dsApprov.Tables(0).Rows(intRow).Item("OptnTypeID") Then

                            dsApprov.Tables(0).Rows(intRow).Item("OptnAmt") = CDbl(dsApprov.Tables(0).Rows(intRow).Item("OptnAmt")) + CDbl(RDSChrgRoutine.Tables(0).Rows(0).Item("ChrgAmt"))
                            dsApprov.Tables(0).Rows(intRow).Item("OverDueAmt") = CDbl(dsApprov.Tables(0).Rows(intRow).Item("OverDueAmt")) + CDbl(RDSChrgRoutine.Tables(0).Rows(0).Item("ChrgAmt"))
                            dsApprov.Tables(0).Rows(intRow).Item("PendAmt") = 0
                        End If
                    End If
                Next
                ' The caller either serialises this dataset or feeds its GetXml back in for the
                ' next charge.
                FnAppendAdjChrgs = dsApprov

            Catch ex As Exception
                Throw
            End Try
        End Function
        'Function to clear Datsets
        Private Sub ProcClearDS(ByRef DS As DataSet)
            DS.Tables.Clear()
            DS.Clear()
        End Sub
    End Class
End Namespace
