' Posts a batch of realised bill-receivable instruments to the ledger, one account at a time, each
' in its own database transaction. The screen XML is parsed, and the grid is expanded so that
' every account an instrument is split across gets its own row. For each account, the class's
' ledger helpers fill the shared datasets dsxml, dsOppxml and dsfas with header, detail,
' opposite-side, commission and other-bank-charge entries. Charges from the SAM service are first
' folded into the appropriation XML by FnAppendAdjChrgs. Each account is handed to the instrument
' ledger poster and committed on success; the first failure stops the loop and rolls back only the
' transaction still open.
#Region "Imports "
Imports System
Imports System.Data.OleDb
Imports System.Data
Imports System.Xml
Imports System.Math
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.DAL_BRS
Imports WELNONO.DAL_WELNONO
#End Region

Namespace BRS_OM
    Partial Public Class OM_BillsRecStat


#Region "Variables Declaration"

        'Local variables
        'Connection String
        'master variables

        'Dataset variable

        'Class object declaration
#End Region

#Region "Function - Multiple Instrument Posting"


        ''' <summary>
        ''' Returns StrLclRet: element 1 is the rebuilt screen XML carrying the messages, and
        ''' element 0 is "0" on a closure failure or the poster's "-1" on success.
        ''' </summary>
        Public Function FnPostSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
            Dim StrRecpayDsc As String
            Dim rowEnt As DataRow
            Dim dblCheckClosure As Double
            Dim rowChrg As DataRow
            Dim ds1 As DataSet
            Dim dsChrg_rd As DataSet
            Dim ds2 As DataSet
            Dim ds3 As DataSet
            Dim ds4 As DataSet
            Dim blnFlag As Boolean
            Dim blnCol As Boolean
            Dim blnclose As Boolean
            Dim intChrgCount As Integer
            Dim intapprRow As Integer
            Dim dstbl As DataTable
            Dim intBRDID As Integer
            Dim intBRDID1 As Integer
            Dim strXML2 As String
            Dim StrRtnSAMXML As String
            Dim StrErrMsgARR() As String
            Dim StrAdjVar As String
            Dim StrHDRXML2 As String
            Dim StrXMLDtlDep As String
            Dim StrTmpStr As String
            Dim StrErrMsgParam As String
            Dim blnPosted As Boolean

            Try
                ds1 = New DataSet
                ds4 = New DataSet
                Dim strInstrStat As String
                strInstrStat = "-1"
                dsChrg_rd = New DataSet
                ds3 = New DataSet
                'assigning the values of each field of the given XML string to the corresponding variable defined .
                Call FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)

                strTblName = "BRS_tBillsReceivDet"
                strInputDate = dsobj.Tables(0).Rows(0)("InstrDepDt")
                ' Inside the account loop strTxnBrID, strTxnPrdID and strTxnAcctID are declared
                ' again as locals, so the loop works on per-account values rather than on these.
                strTxnPrdID = dsobj.Tables(0).Rows(0)("BRSPrdID")
                strTxnAcctID = dsobj.Tables(0).Rows(0)("BRSAcctID")
                strTxnBrID = dsobj.Tables(0).Rows(0)("BrID")

                strconn = objconfig.GetCnStr
                ReDim StrErrMsgARR(2)

                objbl.ScrXmlSchema = _ScrXmlSchema
                XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                ' The grid arrives as an XML string in the DataGrid1 control field and becomes
                ' ds1, with one row per instrument.
                strxml = dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1")
                ds1 = objthedll.FnXMLToDS(strxml, "")

                ' A copy is needed because a DataTable can belong to only one DataSet. ds must
                ' hold no table of that name when it is added, which the Finally block ensures by
                ' clearing ds on every exit.
                dstbl = ds1.Tables(0).Copy()

                ds.Tables.Add(dstbl)
                ' ds and dsnew are rebuilt only when the grid carries the hidden account-detail
                ' column. The column is dropped from ds, so the clone below and every imported row
                ' lack it.
                If ds.Tables(0).Columns.Contains("hdnaccdet") Then
                    ds.Tables(0).Columns.Remove("hdnaccdet")
                    dsnew = New DataSet
                    Dim dtAcct As DataTable = ds.Tables(0).Clone()
                    For i = 0 To ds1.Tables(0).Rows.Count - 1
                        'Check for Instrument is Realised
                        If ds1.Tables(0).Rows(i)("Instrstat") = "Realised" Then
                            Dim StrAccdetsInstrs As String
                            StrAccdetsInstrs = ds1.Tables(0).Rows(i)("hdnaccdet")
                            ' hdnaccdet holds one XML row per account. The grid row is imported
                            ' once per account row, so an instrument split over two accounts
                            ' yields two identical rows in dtAcct and two account rows in dsnew.
                            ds4 = objthedll.FnXMLToDS(StrAccdetsInstrs, "")
                            For k = 0 To ds4.Tables(0).Rows.Count - 1
                                dtAcct.ImportRow(ds.Tables(0).Rows(i))
                            Next
                            ' The first realised instrument's account rows become dsnew wholesale;
                            ' later instruments are appended row by row.
                            If dsnew.Tables.Count = 0 Then
                                dsnew = ds4.Copy()
                            Else

                                Dim intNewrow As String
                                Dim rowNew As DataRow
                                For k = 0 To ds4.Tables(0).Rows.Count - 1
                                    ' The index of the row about to be added equals the current
                                    ' count, for example 3 when rows 0 to 2 exist. The count is
                                    ' read from table 0 while the row goes into ITEMDET, so these
                                    ' must be the same table.
                                    intNewrow = dsnew.Tables(0).Rows.Count
                                    rowNew = dsnew.Tables("ITEMDET").NewRow()
                                    dsnew.Tables("ITEMDET").Rows.Add(rowNew)
                                    ' Columns are matched by position, with the name taken from
                                    ' dsnew and the value from ds4, so both must list their
                                    ' columns in the same order.
                                    For j = 0 To ds4.Tables(0).Columns.Count - 1
                                        Call FnAssignToDS1(dsnew, dsnew.Tables(0).Columns(j).ColumnName, ds4.Tables(0).Rows(k).Item(j), intNewrow)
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


                blnFlag = False
                blnclose = False
                StrXMLPost = ""
                StrFASPost = ""
                ' The connection and transaction are keyed by strunqid, which every data-access
                ' call below passes on. One group number is drawn for the whole batch and written
                ' as FASTxnID into every account's detail-deposit row.
                objDATxn.FuncCreateConnection(strunqid, strconn)
                Call objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.IsolationLevel_ReadCommitted)
                strInsGrpID = FnSetAutoNum(strunqid, "IGRP", StrOprBrId)
                'Loop for each of the decided accounts 
                For j = 0 To dsnew.Tables(0).Rows.Count - 1
                    IntHdrCnt = j
                    ' blnPosted is reset for each account, so after the loop it tells whether the
                    ' last account attempted was committed, not whether any account was.
                    blnPosted = False
                    StrRecpayDsc = ""
                    dblOBChrg = 0
                    ' CommAmt must be present and non-null in every grid row, unlike the two
                    ' optional columns read next.
                    dblCommChrg = ds.Tables(0).Rows(j)("CommAmt")
                    If ds.Tables(0).Columns.Contains("WaiveOthBnkChrg") Then
                        If Not (Microsoft.VisualBasic.IsDBNull(ds.Tables(0).Rows(j)("WaiveOthBnkChrg"))) Then
                            StrRecpayDsc = ds.Tables(0).Rows(j)("WaiveOthBnkChrg")
                        End If
                    End If

                    If ds.Tables(0).Columns.Contains("OthBnkChrg") Then
                        If Not (Microsoft.VisualBasic.IsDBNull(ds.Tables(0).Rows(j)("OthBnkChrg"))) Then
                            dblOBChrg = ds.Tables(0).Rows(j)("OthBnkChrg")
                        End If
                    End If


                    StrHdrXML = ""
                    StrOppXML = ""
                    StrXMLPost = ""
                    StrFASPost = ""
                    StrXMLDtlDep = ""
                    Dim strTxnBrID As String
                    Dim strTxnPrdID As String
                    Dim strTxnAcctID As String
                    strTxnBrID = dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink")
                    strTxnPrdID = ds.Tables(0).Rows(j)("BRDID")
                    InstrNo = ds.Tables(0).Rows(j)("InstrNo")
                    strTxnAcctID = dsnew.Tables(0).Rows(j)("OprtnId")
                    ' Both take the same BRDID value, so the block guarded by their comparison
                    ' runs for every account.
                    intBRDID1 = ds.Tables(0).Rows(j)("BRDID")
                    intBRDID = ds.Tables(0).Rows(j)("BRDID")
                    dblAcctRealzAmt = dsnew.Tables(0).Rows(j)("AcctRealzAmt")
                    ' Commission is netted off before the closure check and the appropriation; for
                    ' example, a realised amount of 10000 with commission 100 gives 9900. The
                    ' closure check runs only when the commission is positive.
                    If dblCommChrg > 0 Then
                        dblAcctRealzAmt = dblAcctRealzAmt - dblCommChrg
                        If dsnew.Tables(0).Rows(j)("OprType") = "Closure" Then

                            Dim StrRetClosure() As String
                            StrRetClosure = objdal1.FnBRS_sBillsStat_Chk_Closure(strunqid, strTxnAcctID, dsnew.Tables(0).Rows(j)("AcctID"), dsnew.Tables(0).Rows(j)("PrdID"), strTxnBrID, strBusnDt, strBusnDt, dsnew.Tables(0).Rows(j)("OprType"), dblAcctRealzAmt, strMnuID)

                            ' A "0" aborts the whole batch with V082. Accounts committed in
                            ' earlier passes stay posted, since only the current transaction is
                            ' rolled back.
                            If StrRetClosure(0) = "0" Then
                                StrLclRet(0) = "0"
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V082", "VALIDATION", objthedll.FNReadResource("V082", "en-US", "MSG"), "")

                                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                FnPostSetToDB = StrLclRet
                                Call objDATxn.FuncRollbackTransaction(strunqid)
                                Exit Function
                            End If

                        End If
                    End If
                    ' dblAcctRealzAmt1 keeps the gross realised amount; only a closure with
                    ' charges overwrites it below.
                    dblAcctRealzAmt1 = dsnew.Tables(0).Rows(j)("AcctRealzAmt")

                    blnCol = True
                    If intBRDID1 = intBRDID Then
                        ' The transaction ID is requested for the account's product type with TXN
                        ' appended.
                        Call FnRtnTxnID(strTxnID, strunqid, dsnew.Tables(0).Rows(j)("PrdType") & "TXN")
                        ' A False from this or any later helper leaves the loop with the
                        ' transaction open. Because blnPosted is then False, every branch after
                        ' the loop rolls it back.
                        blnFlag = FnFormHeaderLdgr(dsxml)
                        If blnFlag = False Then
                            Exit For


                        End If

                        ' When the reply is empty, an empty dataset is used instead, so charge
                        ' handling is skipped and no appropriation XML is added to the ledger.
                        StrRtnSAMXML = objBnkSys.Fn_SAM_sGetChrgs(strunqid, strMnuID, strTxnAcctID, "BCHK", dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), dsnew.Tables(0).Rows(j)("PrdID"), dsnew.Tables(0).Rows(j)("AcctID"), strBusnDt)
                        If Not StrRtnSAMXML = "" Then
                            dsChrg_rd = objthedll.FnXMLToDS(StrRtnSAMXML, "")
                        Else
                            dsChrg_rd = New DataSet
                        End If

                        If dsChrg_rd.Tables.Count > 0 Then
                            If dsChrg_rd.Tables(0).Rows.Count > 0 Then
                                For intChrgCount = 0 To dsChrg_rd.Tables(0).Rows.Count - 1
                                    ds2 = ObjChrgCal.FnChrgRoutine(strunqid, dsnew.Tables(0).Rows(j)("PrdID"), dsChrg_rd.Tables(0).Rows(intChrgCount)("PrdChrgID"), CDbl(dsChrg_rd.Tables(0).Rows(intChrgCount)("Amt")), CInt(dsChrg_rd.Tables(0).Rows(intChrgCount)("Yrs")), CInt(dsChrg_rd.Tables(0).Rows(intChrgCount)("Mnths")), CInt(dsChrg_rd.Tables(0).Rows(intChrgCount)("Days")), CInt(dsChrg_rd.Tables(0).Rows(intChrgCount)("CalcDays")))

                                    ' The first charge starts from the overdue appropriation XML
                                    ' returned by FnGetODAmt. Each later charge is applied to the
                                    ' XML of the dataset the previous call produced, so the
                                    ' charges accumulate in ds3.
                                    If intChrgCount = 0 Then

                                        StrAdjVar = objdal1.FnGetODAmt(strunqid, dsnew.Tables(0).Rows(j)("AcctID"), dsnew.Tables(0).Rows(j)("PrdID"), dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), dblAcctRealzAmt, dsnew.Tables(0).Rows(j)("OprtnId"), strBusnDt, ds.Tables(0).Rows(j)("InstrStatDt"), dsnew.Tables(0).Rows(j)("OprType"))
                                        ds3 = FnAppendAdjChrgs(strunqid, dsChrg_rd, intChrgCount, dsnew.Tables(0).Rows(j)("PrdID"), StrAdjVar)
                                    Else

                                        ds3 = FnAppendAdjChrgs(strunqid, dsChrg_rd, intChrgCount, dsnew.Tables(0).Rows(j)("PrdID"), ds3.GetXml())
                                    End If

                                    Call ProcClearDS(ds2)

                                Next

                                ' The scan stops at the first row of option type 15 or 186 with a
                                ' positive overdue amount, leaving that amount in dblPreClose.
                                For intapprRow = 0 To ds3.Tables(0).Rows.Count - 1
                                    If ds3.Tables(0).Rows(intapprRow)("OptnTypeID") = "15" Or ds3.Tables(0).Rows(intapprRow)("OptnTypeID") = "186" Then
                                        rowEnt = ds3.Tables(0).Rows(intapprRow)
                                        dblPreClose = rowEnt("OverDueAmt")
                                        If dblPreClose > 0 Then
                                            blnclose = True
                                            Exit For
                                        End If
                                    End If

                                Next

                                ' For closures, every option amount not of type 1 is summed, and
                                ' row 2, which must exist, receives the remainder. For example, a
                                ' net 9900 less a summed 1500 puts 8400 in OptnAmt, OverDueAmt,
                                ' CDAmt and PendAmt. Row 2's own prior amount is part of the sum
                                ' when its type is not 1.
                                If dsnew.Tables(0).Rows(j)("OprType") = "Closure" Then
                                    For i = 0 To ds3.Tables(0).Rows.Count - 1
                                        If ds3.Tables(0).Rows(i)("OptnTypeID") <> "1" Then


                                            rowChrg = ds3.Tables(0).Rows(i)

                                            dblCheckClosure += CDbl(rowChrg("OptnAmt"))
                                        End If
                                    Next
                                    ds3.Tables(0).Rows(2).Item("OptnAmt") = dblAcctRealzAmt - dblCheckClosure
                                    ds3.Tables(0).Rows(2).Item("OverDueAmt") = ds3.Tables(0).Rows(2).Item("OptnAmt")
                                    ds3.Tables(0).Rows(2).Item("CDAmt") = ds3.Tables(0).Rows(2).Item("OptnAmt")
                                    ds3.Tables(0).Rows(2).Item("PendAmt") = ds3.Tables(0).Rows(2).Item("OptnAmt")
                                    dblAcctRealzAmt1 = ds3.Tables(0).Rows(2).Item("OptnAmt")
                                End If
                                ' StrAdjVar now holds the dataset as an Apprptn element of ApprRec
                                ' rows in attribute form. It is passed to FnFormDetailLdgr and
                                ' placed inside the account's Ledger element.
                                ds3.DataSetName = "Apprptn"
                                ds3.Tables(0).TableName = "ApprRec"
                                StrAdjVar = objthedll.FnXMLInAttrFrmt(ds3)
                            End If
                            Call ProcClearDS(ds3)
                        End If


                        blnFlag = FnFormDetailLdgr(dsxml, StrAdjVar)
                        If blnFlag = False Then
                            Exit For
                        End If
                        StrHDRXML2 = objthedll.FnXMLInAttrFrmt(dsxml)
                        ' Each Ledger element holds the attribute-form header and detail datasets,
                        ' followed by the appropriation XML.
                        StrHdrXML = StrHdrXML & "<Ledger>" & StrHDRXML2 & StrAdjVar & "</Ledger>"

                        blnFlag = FnGetFASXml(dsfas)
                        If blnFlag = False Then
                            Exit For
                        End If
                        ' A "-1" status means the category lookup succeeded, and its third element
                        ' is the product type used for the opposite-side transaction ID. Any other
                        ' status marks the instrument as failed and stops the batch.
                        StrRet = objdal1.FnSAM_sGetPrdCatgy(strunqid, dsxml.Tables("DetailLdgr").Rows(0).Item("TxnPrdID"))
                        If StrRet(0) = "-1" Then
                            strPrdType = StrRet(2)
                            Call FnRtnTxnID(strTxnID, strunqid, strPrdType & "TXN")
                            blnFlag = FnFormOppHeaderLdgr(dsOppxml)
                            If blnFlag = False Then
                                Exit For
                            End If

                            blnFlag = FnFormOppDetailLedger(dsOppxml)
                            If blnFlag = False Then
                                Exit For
                            End If

                            StrHDRXML2 = objthedll.FnXMLInAttrFrmt(dsOppxml)
                            StrOppXML = StrOppXML & "<Ledger>" & StrHDRXML2 & "</Ledger>"

                            blnFlag = FnGetFASOppXml(dsfas)
                            If blnFlag = False Then
                                Exit For
                            End If
                        Else
                            Call ProcFailedInstrNo(InstrNo)
                            Exit For
                        End If
                        ' One detail-deposit row is built per account, and every row carries the
                        ' same batch group number.
                        StrXMLDtlDep = StrXMLDtlDep & "<ITEMDET BrID=" & """" & StrOprBrId & """" & " BusnDt=" & """" & strBusnDt & """" & " CrtdBy=" & """" & strUsrID & """" & " CrtdDt=" & """" & strCrtdDt & """" & " FASTxnID=" & """" & strInsGrpID & """" & " />"
                        dblAcctRealzAmt = 0
                        dblPreClose = 0
                        dblCheckClosure = 0
                        blnclose = False
                        StrAdjVar = ""
                        StrTmpStr = ""


                        ' strXML2 keeps the opposite detail amount and must be read before
                        ' dsOppxml is cleared. It is the last argument to the ledger poster.
                        strXML2 = dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount")

                        Call ProcClearDS(dsxml)
                        Call ProcClearDS(dsOppxml)

                    End If
                    ' A positive commission posts its own ledger pair and receipt. A String
                    ' compared with Nothing treats Nothing and empty alike, so strXML2 is replaced
                    ' by the opposite commission amount only when it already holds text.
                    If dblCommChrg > 0 Then


                        blnFlag = FnFormCommLdgr(dsxml)
                        If blnFlag = False Then
                            Exit For
                        End If

                        blnFlag = FnFormOppCommLdgr(dsOppxml)
                        If blnFlag = False Then
                            Exit For
                        End If

                        blnFlag = FnFormCommRecpt(dsfas)
                        If blnFlag = False Then
                            Exit For
                        End If
                        If strXML2 <> Nothing Then
                            strXML2 = dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount")
                        End If

                        StrHdrXML = StrHdrXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsxml) & "</Ledger>"
                        StrOppXML = StrOppXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsOppxml) & "</Ledger>"

                        Call ProcClearDS(dsxml)
                        Call ProcClearDS(dsOppxml)
                    End If
                    ' The other-bank charge is posted only when the WaiveOthBnkChrg column reads
                    ' "Y" and the amount is positive, using the same ledger, opposite-ledger and
                    ' receipt steps.
                    If StrRecpayDsc = "Y" And dblOBChrg > 0 Then

                        blnFlag = FnFormOBChrgLdgr(dsxml)
                        If blnFlag = False Then
                            Exit For
                        End If

                        blnFlag = FnFormOppOBChrgLdgr(dsOppxml)
                        If blnFlag = False Then
                            Exit For
                        End If

                        blnFlag = FnFormOBRecpt(dsfas)
                        If blnFlag = False Then
                            Exit For
                        End If

                        If strXML2 <> Nothing Then
                            strXML2 = dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount")
                        End If
                        StrHdrXML = StrHdrXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsxml) & "</Ledger>"
                        StrOppXML = StrOppXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsOppxml) & "</Ledger>"
                    End If
                    ' Header ledgers come before opposite ledgers in the posted XML.
                    StrXMLPost = StrHdrXML & StrOppXML


                    StrFASPost = objthedll.FnXMLInAttrFrmt(dsfas)


                    StrXMLDtlDep = "<NewDataSet>" & StrXMLDtlDep & "</NewDataSet>"
                    'Post checks set to the ILP
                    StrRtnILP = objILP.FnInsertInstLdgrEntry(strunqid, StrXMLPost, "", StrFASPost, StrXMLDtlDep, "MT", strlang, StrErrMsg, True, strMnuID, strXML2)
                    ' A "-1" commits the account at once. A new transaction begins only if more
                    ' accounts follow, so none is left open after the last commit. Any other
                    ' return stops the loop with the transaction still open.
                    If StrRtnILP(0) = "-1" Then
                        Call objDATxn.FuncCommitTransaction(strunqid)
                        blnPosted = True
                        If j < dsnew.Tables(0).Rows.Count - 1 Then
                            Call objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.IsolationLevel_ReadCommitted)
                        End If
                        Call ProcClearDS(dsxml)
                        Call ProcClearDS(dsOppxml)
                        Call ProcClearDS(dsfas)
                        Call ProcClearDS(dsfas2)
                        StrXMLPost = ""
                        StrFASPost = ""
                        StrHdrXML = ""
                        StrOppXML = ""
                        StrXMLDtlDep = ""
                    Else
                        Exit For

                    End If
                Next
                ' This branch covers an empty status as well as Nothing, and it takes the error
                ' text from the second element.
                If StrRtnILP(0) = Nothing Then
                    StrErrMsg = StrRtnILP(1)
                    Call ProcFailedInstrNo(InstrNo)
                    Call objDATxn.FuncRollbackTransaction(strunqid)
                ElseIf StrRtnILP(0) = "-1" And blnPosted Then
                    StrLclRet(0) = StrRtnILP(0)
                    StrErrMsgParam = objxmlmsg.FnAssgnMsgParam(StrRtnILP(1).ToString, objthedll.FNReadResource("P023", strlang, "MSG"))
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objthedll.FNReadResource("P020", strlang, "MSG"), "")
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P023", "Process", StrErrMsgParam, "")
                Else
                    ' The status can still be "-1" here when a helper failed after an earlier
                    ' account posted. Only a status other than "-1" marks the instrument as
                    ' failed.
                    If StrRtnILP(0) <> "-1" Then Call ProcFailedInstrNo(InstrNo)
                    Call objDATxn.FuncRollbackTransaction(strunqid)
                End If

                ' P037 is added only when StrInstrNo is set and the last account was not posted
                ' with "-1". Otherwise the screen fields are blanked so the form comes back empty.
                If StrInstrNo <> "" And (StrRtnILP(0) = Nothing Or StrRtnILP(0) <> "-1" Or Not blnPosted) Then
                    StrErrMsg1 = objthedll.FNReadResource("P037", strlang, "MSG")
                    StrErrMsgParam = objxmlmsg.FnAssgnMsgParam(StrInstrNo, StrErrMsg1)
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P037", "PROCESS", StrErrMsgParam, "")
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                Else
                    dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSPrdId") = ""
                    dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSAcctID") = ""
                    dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("InstrDepDt") = ""
                    dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = ""

                End If

                ' StrLclRet(0) keeps whatever was last assigned to it, in this call or before it;
                ' only element 1 is rebuilt here.
                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                FnPostSetToDB = StrLclRet
                Exit Function


            Catch ex As Exception
                ' The transaction is rolled back and the exception is passed on to the caller.
                Call objDATxn.FuncRollbackTransaction(strunqid)
                Throw
            Finally
                ' Cleanup runs on every exit, including the early closure return. Clearing ds
                ' leaves it empty for the Add at the start of the next call.
                Call ProcClearDS(dsxml)
                Call ProcClearDS(dsOppxml)
                Call ProcClearDS(dsfas)
                Call ProcClearDS(ds)
                Call ProcClearDS(dsnew)
                StrXMLPost = ""
                StrFASPost = ""
                ' By this point every path has either committed or rolled back the transaction
                ' opened for the current account.
                objDATxn.FuncCloseConnection(strunqid)

            End Try
        End Function

        ''' <summary>
        ''' Applies one charge row from the SAM list to the appropriation XML and returns the result
        ''' as a new dataset; StrApprXML is only read.
        ''' </summary>
        Private Function FnAppendAdjChrgs(ByVal StrUnqID As String, ByVal DsChrgRd As DataSet, ByVal intChrg As Integer, ByVal StrPrdID As String, ByRef StrApprXML As String) As DataSet
            Dim dsChrg As DataSet
            Dim ds As DataSet
            Dim dsAppr As DataSet
            Dim dv As DataView
            Dim i As Integer
            Dim StrChkFlt As String

            Dim StrAprTmp As String

            Try

                dsChrg = New DataSet
                ds = New DataSet
                dsAppr = New DataSet
                StrAprTmp = StrApprXML

                ' Only the first row of the computed charge is used, for its ChrgAmt and
                ' OptnTypeID.
                dsChrg = ObjChrgCal.FnChrgRoutine(StrUnqID, StrPrdID, DsChrgRd.Tables(0).Rows(intChrg)("PrdChrgID"), CDbl(DsChrgRd.Tables(0).Rows(intChrg)("Amt")), CInt(DsChrgRd.Tables(0).Rows(intChrg)("Yrs")), CInt(DsChrgRd.Tables(0).Rows(intChrg)("Mnths")), CInt(DsChrgRd.Tables(0).Rows(intChrg)("Days")), CInt(DsChrgRd.Tables(0).Rows(intChrg)("CalcDays")))

                ds = objthedll.FnXMLToDS(StrAprTmp, "")
                For i = 0 To ds.Tables(0).Rows.Count - 1

                    ' The filter is set on the table's DefaultView, and that view's count decides
                    ' the outcome. It looks for a row of the same account, branch, product and
                    ' charge type whose overdue amount already equals this charge.
                    dv = New DataView(ds.Tables(0))
                    StrChkFlt = "AcctID='" & ds.Tables(0).Rows(i)("AcctID") & "' and BrID='" & ds.Tables(0).Rows(i)("BrID") & "' And PrdID='" & ds.Tables(0).Rows(i)("PrdID") & "' AND OverDueAmt='" & CDbl(dsChrg.Tables(0).Rows(0)("ChrgAmt")) & "' AND OptnTypeID='" & dsChrg.Tables(0).Rows(0)("OptnTypeID") & "'"
                    dv.Table.DefaultView.RowFilter = StrChkFlt

                    ' If no such row exists, the charge is added to the current row when their
                    ' option types match. For example, a type 15 row with OptnAmt 200 and
                    ' OverDueAmt 200 and a charge of 50 becomes 250 and 250, with PendAmt 0. A
                    ' charge whose type appears in no row changes nothing.
                    If dv.Table.DefaultView.Count = 0 Then
                        If dsChrg.Tables(0).Rows(0)("OptnTypeID") = ds.Tables(0).Rows(i)("OptnTypeID") Then

                            ds.Tables(0).Rows(i)("OptnAmt") = CDbl(ds.Tables(0).Rows(i)("OptnAmt")) + CDbl(dsChrg.Tables(0).Rows(0)("ChrgAmt"))
                            ds.Tables(0).Rows(i)("OverDueAmt") = CDbl(ds.Tables(0).Rows(i)("OverDueAmt")) + CDbl(dsChrg.Tables(0).Rows(0)("ChrgAmt"))
                            ds.Tables(0).Rows(i)("PendAmt") = 0

                        End If
                    End If
                Next
                FnAppendAdjChrgs = ds

            Catch ex As Exception
                Throw
            End Try
        End Function
#End Region

        ''' <summary>
        ''' Empties a dataset in place, dropping both its tables and their rows, so the same object
        ''' can be refilled. Passing Nothing raises an exception.
        ''' </summary>
        Private Sub ProcClearDS(ByRef DS As DataSet)
            DS.Tables.Clear()
            DS.Clear()
        End Sub
    End Class


End Namespace
