' Posts deposited bills-receivable instruments to the ledgers inside one database transaction, and
' returns the screen XML with result messages added. FnPostSetToDB loads the screen XML into dsobj
' and merges the linked-account grid into dsnew. It then walks each instrument row in ds against
' each linked account row, building own-side, appropriation and opposite-side ledger XML plus FAS
' XML in shared fields such as dsxml, dsOppxml, dsfas, StrHdrXML and StrOppXML. Each assembled set
' passes rule validation before it is written by the instrument ledger call, and the transaction
' commits only when the last insert reported "-1". FnAppendAdjChrgs folds each computed charge
' into the appropriation XML, and ProcClearDS empties the shared datasets between steps.
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports WELNONO.DAL_WELNONO
Imports WELNONO.BRS_BL
Imports WELNONO.BRS_DAL
Imports WELNONO.BRValidation
Imports WELNONO.DAL_LOANS
Imports WELNONO.DAL_BRS
Imports System.Security.Cryptography
Imports WELNONOFRW.FRW
Namespace BRS_OM
Partial Public Class OM_BillsDepDetls

#Region "Variables"

#End Region
    ''' <summary>
    ''' The first item of the result is "-1" on success or another code on failure, and the second
    ''' item is the screen XML rebuilt with messages. AllowOverride is passed through to the rule
    ''' validation. The connection opened here is closed in Finally on every exit.
    ''' </summary>
    Public Function FnPostSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()

        Dim Row As DataRow
        Dim boolILP As Boolean
        Dim boolNxtChrg As Boolean
        Dim intFirstBRDID, intNxtBRDID As Integer
        Dim lngLoopIncr, lngChrg As Int64
        Dim strBRDID, strOppAmt, strOBChrg, strFileName, strPreClsRecDt, strWaiver As String
        Dim lngk, lngj, lngColCount As Integer
        Dim DsChrg, Dssep, DsODAmt, DsRes, DsChrgRt, DsAdjChrgs, DSNewCheck, DsApp As DataSet
        Dim DtWk As DataTable
        Dim StrMsgClass, StrMsgRef As String
        Dim lngLop, lngCnt As Integer
        Dim strMsg() As String
        Dim strCommChrg, strODChrgs, strOvdueAmt, strApprXML, strIntRcvbleAmt, strSuspAmt, strTmpXML As String
        Dim strNewCheck, strappr, strOppBRID, strOptntermcode As String
        Dim StrBRSPrdID, strOptnCode, strParam As String
        Dim strStatusCheck, strHdrDet As String
        Dim objDSXml As DataSet
        Try
#Region "assign Variables"
            DsChrg = New DataSet
            Dssep = New DataSet
            DsODAmt = New DataSet
            DsRes = New DataSet
            DsChrgRt = New DataSet
            strApprXML = "-1"
            DsApp = New DataSet
            DsAdjChrgs = New DataSet
            ' dsnew starts empty so the grid loop below can tell the first account dataset from
            ' later ones by its table count.
            dsnew = New DataSet
#End Region
            'Assign xml values to the dataset
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            strTblName = "BRS_tBillsReceivDet"
            'fetch values from the dataset
            strInputDate = dsobj.Tables(0).Rows(0).Item("InstrDepDt")
            strTxnPrdID = dsobj.Tables(0).Rows(0).Item("BRSPrdID")
            strTxnAcctID = dsobj.Tables(0).Rows(0).Item("BRSAcctID")
            strTxnBrID = dsobj.Tables(0).Rows(0).Item("BrID")
            ' The connection is keyed by strunqid, and every later data call, the transaction, the
            ' rollback and the Finally close use that same key.
            strconn = objconfig.GetCnStr
            objDATxn.FuncCreateConnection(strunqid, strconn)
            'Declare variables for Validation
            Dim StrUserLangRet(2) As String

            objbl.ScrXmlSchema = _ScrXmlSchema

            'Calling the FnsetXMLstring function to bind the XML with schema
            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

#Region "Code Changes to hold the transaction details of a particular instrument number"
            Dim strGrdxml, strOldStr, strNewStr As String
            Dim dsdataGrid As DataSet
            '' Code added for storing griddata to table in setToDB for Editing the transaction

            strGrdxml = dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1")
            ' strOldStr includes its own quote characters, so substituting the escaped account XML
            ' into it yields a complete quoted attribute value.
            strOldStr = """&hdnaccdet&"""
            strNewStr = dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdActDet_GrdXml")
            ' The account grid is parsed on its own so its first row can supply the branch and
            ' BRDID used to look up operation type, product type and operating branch.
            dsdataGrid = objthedll.FnXMLToDS(dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdActDet_GrdXml"), "")
            Dim dt As DataTable
            dt = dsdataGrid.Tables(0).Copy
            ds2.Tables.Add(dt)
            Dim StrRtnStr() As String
            Dim objDataSet As DataSet
            Dim ObjRs As DataSet

            Dim strActType, strBranch, strPrdId, strAcctId, strAcctType, strOprType, strOprtngBrID, strOprtngBrIDDef As String
            strBranch = ds2.Tables(0).Rows(0)("BRID_BRS_tInstrAcctLink")
            strActType = ds2.Tables(0).Rows(0)("BRDID_BRS_tInstrAcctLink")

            ' FnFetchIDS signals success with "-1" in its first item and puts the XML in its
            ' second. On any other code the three values stay Nothing, and the attributes below
            ' are added with empty values.
            StrRtnStr = objdal.FnFetchIDS(strunqid, strBranch, strActType)

            If StrRtnStr(0) = "-1" Then
                ObjRs = objthedll.FnXMLToDS(StrRtnStr(1), "")
                strOprType = ObjRs.Tables(0).Rows(0)("OprType")
                strPrdId = ObjRs.Tables(0).Rows(0)("PrdType")
                strOprtngBrIDDef = ObjRs.Tables(0).Rows(0)("OprtngBrID")
            End If
            ' Replace changes every "/>" in the account XML, so each self-closing row gains the
            ' attribute. Each later Replace matches the "/>" left by the one before it, so every
            ' row ends up with OprType, PrdType and OprtngBrID in that order.
            strNewStr = Replace(strNewStr, "/>", " OprType =""" & strOprType & """ />")
            strNewStr = Replace(strNewStr, "/>", " PrdType =""" & strPrdId & """ />")

            strNewStr = Replace(strNewStr, "/>", " OprtngBrID =""" & strOprtngBrIDDef & """ />")

            ' Quotes become "&amp;quot;" so that, after the outer grid XML is parsed, the
            ' attribute value holds "&quot;", which the loop further down turns back into quotes
            ' before parsing the account XML.
            strNewStr = Replace(strNewStr, """", "&amp;quot;")
            ' The placeholder is replaced inside strOldStr, so the result is the escaped XML
            ' wrapped in the surrounding quotes, ready to follow hdnaccdet=.
            strNewStr = Replace(strOldStr, "&hdnaccdet&", strNewStr)

            ' Angle brackets are escaped so the embedded XML cannot close the grid element it is
            ' placed in.
            strNewStr = Replace(strNewStr, "<", "&lt;")
            strNewStr = Replace(strNewStr, ">", "&gt;")
            ' The self-closing end of the last grid row and the NewDataSet close are swapped for
            ' the attribute, then restored on the next line, so the attribute lands on that row.
            strGrdxml = Replace(strGrdxml, "/></NewDataSet>", "hdnaccdet=" & strNewStr)

            strGrdxml = strGrdxml & " /></NewDataSet>"
            '' Code end for storing griddata table creation in setToDB for Editing the transaction

            dsdataGrid = objthedll.FnXMLToDS(strGrdxml, "")
            dt = dsdataGrid.Tables(0).Copy

            ' ds receives the grid rows, one per instrument, and drives the posting loop below.
            ds.Tables.Add(dt)

            If ds.Tables(0).Columns.Contains("hdnaccdet") = True Then
                ' The large hdnaccdet column is dropped from ds only; dsdataGrid still holds it
                ' for the loop that follows.
                ds.Tables(0).Columns.Remove("hdnaccdet")
                For i = 0 To dsdataGrid.Tables(0).Rows.Count - 1
                    Dim strData As String
                    ' Only the last grid row carries the account XML; the other rows are skipped.
                    If IsDBNull(dsdataGrid.Tables(0).Rows(i).Item("hdnaccdet")) Then Continue For
                    strData = dsdataGrid.Tables(0).Rows(i).Item("hdnaccdet")
                    strData = Replace(strData, "&quot;", """")
                    objDataSet = objthedll.FnXMLToDS(strData, "")
                    If dsnew.Tables.Count = 0 Then
                        ' The first account dataset read becomes dsnew; each later one
                        ' appends its rows to the ITEMDET table.
                        dsnew = objDataSet.Copy
                    Else
                        Dim strmaxrowCnt As String
                        Dim oNewRow As DataRow
                        For k = 0 To objDataSet.Tables(0).Rows.Count - 1
                            ' The row count is read before the add, so it equals the index of the
                            ' row added next, and FnAssignToDS1 writes into that new row when
                            ' Tables(0) is ITEMDET.
                            strmaxrowCnt = dsnew.Tables(0).Rows.Count
                            oNewRow = dsnew.Tables("ITEMDET").NewRow()
                            dsnew.Tables("ITEMDET").Rows.Add(oNewRow)
                            For j = 0 To objDataSet.Tables(0).Columns.Count - 1
                                ' Columns are matched by position: the name comes from dsnew's
                                ' column j and the value from column j of the incoming row, so
                                ' both must share the same column order.
                                FnAssignToDS1(dsnew, dsnew.Tables(0).Columns(j).ColumnName, objDataSet.Tables(0).Rows(k).Item(j), strmaxrowCnt)
                            Next
                        Next

                    End If

                Next
            End If



#End Region

            Dim bln, blnILPFail As Boolean
            boolILP = False
            boolNxtChrg = False
            StrXMLPost = ""
            StrFASPost = ""
            ' The IGRP numbers, status updates and ledger inserts below are called with strunqid
            ' inside this ReadCommitted transaction, so all instruments commit or roll back
            ' together.
            objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            For i = 0 To ds.Tables(0).Rows.Count - 1

                lngChrg = i
                ' Each instrument gets one new IGRP number, which is written as FASTxnID on every
                ' ITEMDET element built for that instrument.
                strInsGrpID = FnSetAutoNum(strunqid, "IGRP", StrOprBrId)
                ' CommAmt must be present and numeric. It decides below whether commission entries
                ' are posted for this instrument.
                dblCommChrg = ds.Tables(0).Rows(i).Item("CommAmt")

                ' If the column is missing or null, strWaiver and dblOBChrg are cleared for this
                ' instrument.
                strWaiver = ""
                dblOBChrg = 0
                If ds.Tables(0).Columns.Contains("WaiveOthBnkChrg") = True Then
                    If IsDBNull(ds.Tables(0).Rows(i).Item("WaiveOthBnkChrg")) = False Then
                        strWaiver = ds.Tables(0).Rows(i).Item("WaiveOthBnkChrg")
                    End If
                End If

                If ds.Tables(0).Columns.Contains("OthBnkChrg") = True Then
                    If IsDBNull(ds.Tables(0).Rows(i).Item("OthBnkChrg")) = False Then
                        dblOBChrg = ds.Tables(0).Rows(i).Item("OthBnkChrg")
                    End If
                End If
                ' The ledger buffers start empty for each instrument and are emptied again after
                ' each linked account row.
                StrHdrXML = ""
                StrOppXML = ""
                StrXMLPost = ""
                StrFASPost = ""
                strHdrDet = ""
                For j = 0 To dsnew.Tables(0).Rows.Count - 1
                    ' strOppBRID and strBRDID are kept for the status update that follows a
                    ' successful ledger insert.
                    strOppBRID = dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink")
                    strBRDID = ds.Tables(0).Rows(i).Item("BRDID")
                    InstrNo = ds.Tables(0).Rows(i).Item("InstrNo")
                    strOptnCode = dsnew.Tables(0).Rows(j).Item("OprtnId")
                    intFirstBRDID = ds.Tables(0).Rows(i).Item("BRDID")
                    intNxtBRDID = dsnew.Tables(0).Rows(j).Item("BRDID_BRS_tInstrAcctLink")
                    dblAcctRealzAmt = dsnew.Tables(0).Rows(j).Item("AcctRealzAmt")
                    bln = True
                    ' Only a linked row whose BRDID equals the instrument's BRDID builds that
                    ' instrument's own ledger, charge and opposite entries.
                    If intFirstBRDID = intNxtBRDID Then
                        ' The transaction ID prefix is the linked row's PrdType followed by TXN.
                        ' That attribute was added from the FnFetchIDS result above.
                        FnRtnTxnID(strTxnID, strunqid, dsnew.Tables(0).Rows(j).Item("PrdType") & "TXN")
                        ' Each Exit For on a failed build step leaves only this instrument's
                        ' account loop. Nothing is inserted for that row, and the outer loop moves
                        ' on to the next instrument.
                        If Not FnFormHeaderLdgr(dsxml) Then
                            Exit For
                        End If
                        ' BCHK requests the charges due on the linked account as of strBusnDt. An
                        ' empty reply means there are no charges and leaves DsODAmt with no
                        ' tables.
                        strStatusCheck = objBnkSys.Fn_SAM_sGetChrgs(strunqid, strMnuID, strOptnCode, "BCHK", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), dsnew.Tables(0).Rows(j).Item("PrdID"), dsnew.Tables(0).Rows(j).Item("AcctID"), strBusnDt)
                        If strStatusCheck <> "" Then
                            DsODAmt = objthedll.FnXMLToDS(strStatusCheck, "")
                        Else
                            DsODAmt = New DataSet
                        End If
                        If DsODAmt.Tables.Count > 0 Then
                            If DsODAmt.Tables(0).Rows.Count > 0 Then
                                For lngLop = 0 To DsODAmt.Tables(0).Rows.Count - 1
                                    DsRes = ObjChrgCal.FnChrgRoutine(strunqid, dsnew.Tables(0).Rows(j).Item("PrdID"), DsODAmt.Tables(0).Rows(lngLop).Item("PrdChrgID"), DsODAmt.Tables(0).Rows(lngLop).Item("Amt"), DsODAmt.Tables(0).Rows(lngLop).Item("Yrs"), DsODAmt.Tables(0).Rows(lngLop).Item("Mnths"), DsODAmt.Tables(0).Rows(lngLop).Item("Days"), DsODAmt.Tables(0).Rows(lngLop).Item("CalcDays"))
                                    dblPreClose = DsRes.Tables(0).Rows(0).Item("ChrgAmt")
                                    ' The first charge's overdue lookup uses the realised amount
                                    ' net of that charge. A realised amount of 10000 with a charge
                                    ' of 150 passes 9850. Each later charge is taken from the main
                                    ' head of the previous result, so the adjustments accumulate,
                                    ' unless FnAppendAdjChrgs takes it as already added.
                                    If lngLop = 0 Then
                                        strODChrgs = objdal1.FnGetODAmt(strunqid, dsnew.Tables(0).Rows(j).Item("AcctID"), dsnew.Tables(0).Rows(j).Item("PrdID"), dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), dblAcctRealzAmt - dblPreClose, dsnew.Tables(0).Rows(j).Item("OprtnId"), strBusnDt, ds.Tables(0).Rows(i).Item("InstrStatDt"), dsnew.Tables(0).Rows(j).Item("OprType"))
                                    Else
                                        If DsAdjChrgs.Tables(0).Select("OverDueAmt = '" & dblPreClose & "' AND OptnTypeID = '" & DsRes.Tables(0).Rows(0).Item("OptnTypeID") & "'").Length = 0 Then DsAdjChrgs.Tables(0).Select("MainHead = 'Y'")(0).Item("OptnAmt") -= dblPreClose
                                        strODChrgs = DsAdjChrgs.GetXml()
                                    End If
                                    ' strODChrgs is the appropriation XML that FnAppendAdjChrgs
                                    ' adjusts for this charge row.
                                    DsAdjChrgs = FnAppendAdjChrgs(strunqid, DsODAmt, lngLop, dsnew.Tables(0).Rows(j).Item("PrdID"), strODChrgs)
                                    ProcClearDS(DsRes)
                                Next

                                ' The renamed dataset and table give the attribute XML an Apprptn
                                ' root with ApprRec rows, which are appended inside the Ledger
                                ' element below.
                                DsAdjChrgs.DataSetName = "Apprptn"
                                DsAdjChrgs.Tables(0).TableName = "ApprRec"
                                strODChrgs = objthedll.FnXMLInAttrFrmt(DsAdjChrgs)
                            ' Only the first row with OptnTypeID 15 and a positive overdue amount
                            ' is kept in Row, and that row then drives the pre-close detail and
                            ' FAS entries.
                            For lngLop = 0 To DsAdjChrgs.Tables(0).Rows.Count - 1
                                'If value same send to the structure
                                If DsAdjChrgs.Tables(0).Rows(lngLop).Item("OptnTypeID") = "15" Then
                                    Row = DsAdjChrgs.Tables(0).Rows(lngLop)
                                    dblPreClose = Row.Item("OverDueAmt")
                                    If dblPreClose > 0 Then
                                        boolNxtChrg = True
                                        Exit For
                                    End If
                                End If
                            Next
                            End If
                            ' Row stays readable after this clear because ProcClearDS detaches the
                            ' table before clearing data, so the detached table keeps its rows.
                            ProcClearDS(DsAdjChrgs)
                        End If

                        ' When no charges came back, strODChrgs keeps its value from before this
                        ' row, which is empty once an earlier matched row has reset it.
                        If Not FnFormDetailLdgr(dsxml, strODChrgs) Then
                            Exit For
                        End If

                        If boolNxtChrg Then
                            If Not FnFormPreCloseChrgDet(dsxml, Row) Then
                                Exit For
                            End If
                        End If

                        strTmpXML = objthedll.FnXMLInAttrFrmt(dsxml)

                        ' Each matched account adds one Ledger element holding the own-side ledger
                        ' XML followed by the appropriation XML.
                        StrHdrXML &= "<Ledger>" & strTmpXML & strODChrgs & "</Ledger>"

                        If Not FnGetFASXml(dsfas) Then
                            Exit For
                        End If
                        If boolNxtChrg Then
                            If Not FnGetPreCloseFASXml(dsfas) Then
                                Exit For
                            End If
                        End If

                        ' The product category of the detail ledger's TxnPrdID sets the opposite
                        ' side: StrRet(2) becomes the product type used for the opposite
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
                            strTmpXML = objthedll.FnXMLInAttrFrmt(dsOppxml)
                            StrOppXML = StrOppXML & "<Ledger>" & strTmpXML & "</Ledger>"
                            If Not FnGetFASOppXml(dsfas) Then
                                Exit For
                            End If
                        Else
                            ' A failed category lookup records the instrument number and leaves
                            ' the account loop before any ledger insert for this row.
                            Call ProcFailedInstrNo(InstrNo)
                            Exit For
                        End If
                        ' One ITEMDET element per matched account records branch, business date,
                        ' creator, creation date and the instrument's IGRP number.
                        strHdrDet = strHdrDet & "<ITEMDET BrID=""" & StrOprBrId & """ BusnDt=""" & strBusnDt & """ CrtdBy=""" & strUsrID & """ CrtdDt=""" & strCrtdDt & """ FASTxnID=""" & strInsGrpID & """ />"

                        dblAcctRealzAmt = 0
                        dblPreClose = 0
                        boolNxtChrg = False
                        strODChrgs = ""
                        ' The opposite detail amount is captured before dsOppxml is cleared. It is
                        ' passed to the ledger insert and controls the refreshes in the charge
                        ' blocks below.
                        strOppAmt = dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount")
                        Call ProcClearDS(dsxml)
                        Call ProcClearDS(dsOppxml)
                    End If

                    ' bln is always True here; commission and other-bank charges are posted
                    ' only with the first linked account row.
                    If bln = True Then
                        ' Because of j = 0, commission posts once per instrument with the first
                        ' dsnew row, whether or not that row's BRDID matched.
                        If dblCommChrg > 0 And j = 0 Then
                            If Not FnFormCommLdgr(dsxml) Then
                                Exit For
                            End If
                            If Not FnFormOppCommLdgr(dsOppxml) Then
                                Exit For
                            End If

                            If Not FnFormCommRecpt(dsfas) Then
                                Exit For
                            End If
                            ' A comparison with vbNullString is true only for a non-empty string.
                            ' The amount is refreshed from the commission entry only when a
                            ' matched row set it earlier; otherwise it stays empty.
                            If strOppAmt <> vbNullString Then
                                strOppAmt = dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount")
                            End If
                            StrHdrXML &= "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsxml) & "</Ledger>"
                            StrOppXML &= "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsOppxml) & "</Ledger>"
                            Call ProcClearDS(dsxml)
                            Call ProcClearDS(dsOppxml)

                        End If

                        ' The other-bank charge posts only when the waiver flag is exactly "Y" and
                        ' the amount is positive, for example OthBnkChrg 25 with WaiveOthBnkChrg
                        ' Y. A missing or null column leaves 0 and skips it.
                        If strWaiver = "Y" And dblOBChrg > 0 And j = 0 Then

                            If Not FnFormOBChrgLdgr(dsxml) Then
                                Exit For
                            End If

                            If Not FnFormOppOBChrgLdgr(dsOppxml) Then
                                Exit For
                            End If

                            If Not FnFormOBRecpt(dsfas) Then
                                Exit For
                            End If

                            If strOppAmt <> vbNullString Then
                                strOppAmt = dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount")
                            End If

                            StrHdrXML &= "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsxml) & "</Ledger>"
                            StrOppXML &= "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsOppxml) & "</Ledger>"

                        End If

                        ' In the posting XML, own-side ledgers come before opposite-side ledgers.
                        StrXMLPost = StrHdrXML & StrOppXML
                        StrFASPost = objthedll.FnXMLInAttrFrmt(dsfas)
                        strHdrDet = "<NewDataSet>" & strHdrDet & "</NewDataSet>"

                        ' Validation and the ledger insert run once for each dsnew row, including
                        ' rows whose BRDID did not match. For those rows the buffers hold only
                        ' what the j = 0 charge blocks added.
                        strTmpXML = "<BRLedger>" & StrXMLPost & "</BRLedger>"
                        'Calling the Validation function for the BR Engine to test if the given information is logically valid
                        StrLclRet = objBRVld.FnBrValidation(strMnuID, strTmpXML, "A", strunqid, strlang, AllowOverride, _ScrXmlSchema, strCrtdDt, strUsrID, "BO", StrOprBrId)

                        ' A validation failure returns at once with its message bound into the
                        ' screen XML. This path calls neither commit nor rollback, and only the
                        ' Finally block runs.
                        If StrLclRet(0) <> "-1" Then
                            StrErrMsg = StrLclRet(1)
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet
                        End If

                        'Loads data into Instrument ledger table includes both BR and FAS
                        StrRtnILP = objILP.FnInsertInstLdgrEntry(strunqid, StrXMLPost, "", StrFASPost, strHdrDet, "MT", strlang, StrErrMsg, True, strMnuID, strOppAmt)
                        ' A failed ledger insert stops this instrument's account loop and then the
                        ' outer loop as well.
                        If StrRtnILP(0) <> "-1" Then
                            blnILPFail = True
                            Exit For
                        End If
                        ' The linked instrument's status is updated only after its ledger insert
                        ' succeeds, inside the same transaction.
                        Call objdal1.FnBRS_sUpdInstrStatus(strunqid, strOppBRID, strBRDID)

                    End If
                    ' Buffers are emptied after each account row so entries never carry over to
                    ' the next linked account or instrument.
                    Call ProcClearDS(dsxml)
                    Call ProcClearDS(dsOppxml)
                    Call ProcClearDS(dsfas)
                    Call ProcClearDS(dsfas2)
                    StrXMLPost = ""
                    StrFASPost = ""
                    StrHdrXML = ""
                    StrOppXML = ""
                    strHdrDet = ""
                Next
                ' Leaving the outer loop here keeps the failing insert result in StrRtnILP for the
                ' commit decision below. Build failures do not set this flag, so only the last
                ' insert result decides.
                If blnILPFail Then
                    Exit For
                End If

            Next

            'If posting in the ILP is successful then completes the transaction
            If StrRtnILP(0) = "-1" Then
                ' StrLclRet comes from the last validation call and is reused as the result array.
                StrLclRet(0) = StrRtnILP(0)

                Dim strParamVal As String

                ' The P023 text is filled with the second item of the ledger insert result before
                ' both success messages are appended.
                strParamVal = objxmlmsg.FnAssgnMsgParam(StrRtnILP(1).ToString, objthedll.FNReadResource("P023", strlang, "MSG"))

                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objthedll.FNReadResource("P020", strlang, "MSG"), "")
                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P023", "Process", strParamVal, "")
                objDATxn.FuncCommitTransaction(strunqid)
            Else
                ' On failure the code becomes "0", and the ledger insert's message replaces the
                ' earlier messages.
                StrLclRet(0) = "0"
                StrErrMsg = StrRtnILP(1)
                Call ProcFailedInstrNo(InstrNo)
                objDATxn.FuncRollbackTransaction(strunqid)
            End If


            ' A non-empty StrInstrNo adds a P037 message with StrInstrNo as its parameter.
            ' Otherwise product, account, deposit date and grid are blanked, so the screen comes
            ' back empty.
            If StrInstrNo <> "" Then
                StrErrMsg1 = objthedll.FNReadResource("P037", strlang, "MSG")
                strParam = objxmlmsg.FnAssgnMsgParam(StrInstrNo, StrErrMsg1)
                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P037", "PROCESS", strParam, "")
            Else
                dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSPrdId") = ""
                dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSAcctID") = ""
                dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("InstrDepDt") = ""
                dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = ""
            End If
            'Calling the FnsetXMLstring function to bind the XML with schema along with the Success message  generated above.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            Return StrLclRet
        Catch ex As Exception
            ' Any exception rolls back the transaction and is then passed on to the caller.
            objDATxn.FuncRollbackTransaction(strunqid)
            Throw
        Finally
            ' This block runs on every exit, including the early validation return and rethrown
            ' exceptions.
            objDATxn.FuncCloseConnection(strunqid)

            ProcClearDS(dsxml)
            ProcClearDS(dsOppxml)
            ProcClearDS(dsfas)
            ProcClearDS(ds)
            ProcClearDS(dsnew)
            ProcClearDS(ds2)
            StrXMLPost = ""
            StrFASPost = ""
        End Try
    End Function

    ''' <summary>
    ''' For one charge row, this adds the computed charge to each matching appropriation row and
    ''' returns the adjusted dataset. Any exception is passed on to the caller. StrApprXML
    ''' is only read, never changed.
    ''' </summary>
    Private Function FnAppendAdjChrgs(ByVal StrUnqID As String, ByVal DsChrg As DataSet, ByVal intChrg As Integer, ByVal StrPrdID As String, ByRef StrApprXML As String) As DataSet
        Dim dsAppr, dsTmp, dsChrgCalc As DataSet
        Dim dvAppr As DataView
        Dim intRow As Integer
        Dim strXml, strFilter As String
        Try
            dsChrgCalc = New DataSet
            dsAppr = New DataSet
            dsTmp = New DataSet
            strXml = StrApprXML
            ' The charge is computed from row intChrg with the same inputs the caller passes to
            ' FnChrgRoutine.
            dsChrgCalc = ObjChrgCal.FnChrgRoutine(StrUnqID, StrPrdID, DsChrg.Tables(0).Rows(intChrg).Item("PrdChrgID"), DsChrg.Tables(0).Rows(intChrg).Item("Amt"), DsChrg.Tables(0).Rows(intChrg).Item("Yrs"), DsChrg.Tables(0).Rows(intChrg).Item("Mnths"), DsChrg.Tables(0).Rows(intChrg).Item("Days"), DsChrg.Tables(0).Rows(intChrg).Item("CalcDays"))
            dsAppr = objthedll.FnXMLToDS(strXml, "")
            For intRow = 0 To dsAppr.Tables(0).Rows.Count - 1
                dvAppr = New DataView(dsAppr.Tables(0))
                ' The filter looks for a row with this row's account, branch and product that
                ' already holds exactly this charge as its overdue amount, with the same option
                ' type.
                strFilter = "AcctID='" & dsAppr.Tables(0).Rows(intRow).Item("AcctID") & "' and BrID='" & dsAppr.Tables(0).Rows(intRow).Item("BrID") & "' And PrdID='" & dsAppr.Tables(0).Rows(intRow).Item("PrdID") & "' AND OverDueAmt='" & CDbl(dsChrgCalc.Tables(0).Rows(0).Item("ChrgAmt")) & "' AND OptnTypeID='" & dsChrgCalc.Tables(0).Rows(0).Item("OptnTypeID") & "'"
                ' The filter is set on the table's DefaultView rather than on dvAppr's own filter,
                ' so the count covers the whole table each time, including rows changed earlier in
                ' this loop.
                dvAppr.Table.DefaultView.RowFilter = strFilter
                ' Example: a matching-type row with OptnAmt 1000 and OverDueAmt 0, given a charge
                ' of 150, finds no row at 150, so it becomes 1150, 150 and PendAmt 0. A second
                ' pass with the same charge finds that row and adds nothing.
                If dvAppr.Table.DefaultView.Count = 0 AndAlso dsChrgCalc.Tables(0).Rows(0).Item("OptnTypeID") = dsAppr.Tables(0).Rows(intRow).Item("OptnTypeID") Then
                    dsAppr.Tables(0).Rows(intRow).Item("OptnAmt") = CDbl(dsAppr.Tables(0).Rows(intRow).Item("OptnAmt")) + CDbl(dsChrgCalc.Tables(0).Rows(0).Item("ChrgAmt"))
                    dsAppr.Tables(0).Rows(intRow).Item("OverDueAmt") = CDbl(dsAppr.Tables(0).Rows(intRow).Item("OverDueAmt")) + CDbl(dsChrgCalc.Tables(0).Rows(0).Item("ChrgAmt"))
                    dsAppr.Tables(0).Rows(intRow).Item("PendAmt") = 0
                End If
            Next
            FnAppendAdjChrgs = dsAppr
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Tables are removed first, so the later Clear has nothing left to empty, and DataRow
    ''' references taken earlier still see their data. Passing a DS of Nothing throws.
    ''' </summary>
    Private Sub ProcClearDS(ByRef DS As DataSet)
        DS.Tables.Clear()
        DS.Clear()
    End Sub

End Class
End Namespace
