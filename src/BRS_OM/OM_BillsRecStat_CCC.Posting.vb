' Posts the realised bills-receivable instruments from a screen grid to the ledgers, one database
' transaction per account-link row. The screen XML is loaded into dsobj. The grid XML becomes ds,
' holding instrument fields, and dsnew, holding account-link fields, and the two are kept
' row-aligned. For each row, ledger, opposite-ledger and FAS XML are built by the Fn* builders
' into the shared class fields dsxml, dsOppxml and dsfas, and are then passed to
' FnInsertInstLdgrEntry. A "-1" status commits the row and opens the next transaction, and any
' other outcome leaves the loop and rolls back. Element 0 of the result is the status and element
' 1 is the rebuilt screen XML with messages.
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.STDLOGS
Imports WELNONOFRW.FRW.GeneralConnection
Imports WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.DAL_WELNONO
Imports WELNONO.DAL_BRS
Imports WELNONO.BRS_BL

Namespace BRS_OM
Partial Public Class OM_BillsRecStat_CCC
    '*-------------------------------------------------
    '* Posting Function
    '*-------------------------------------------------
    Public Function FnPostSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()

        ' The outer Try exists so that its Finally clears the shared datasets and closes the
        ' connection on every exit: normal return, the early return after a failed closure check,
        ' and the rethrow.
        Try
            Dim ObjDs As New DataSet
            Dim ObjDs3 As New DataSet
            Dim dsTemp As DataSet
            Dim dtTemp As DataTable
            Dim strInstrDetails() As String
            Dim strintstat As String
            Dim strChrgPrdChrgID As String = "-1"
            Dim bln_TxnSuccess As Boolean
            Dim bln_LKTxnSuccess As Boolean = False
            Dim dsChrg As New DataSet
            Dim ObjDs4 As New DataSet
            Dim strAttrListXML, strDueChrgs As String
            Dim strODAmt, strLdgrEntXML, strChrgDtls As String
            Dim objRow1 As DataRow
            Dim strLinkBrId As String
            Dim strBrId As String
            Dim strOprtnId As String
            Dim strAcctNo As String
            Dim intPrdBRdID As Integer
            Dim intAcctBRdID As Integer
            Dim ChrgFlg As Boolean = False
            Dim strOdAmt1 As String
            Dim objRow2 As DataRow
            ' Holds the sum of the non-principal OptnAmt values of a closure row. It is built with
            ' += and must be reset to 0 after each row.
            Dim ClosTxnAmt As Double = 0
            Dim StrClosRet() As String

            Try
                '*----------------------------------------------------------
                '* Initialise the Variables
                '*----------------------------------------------------------
                FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
                strTblName = "BRS_tBillsReceivDet"
                ' These reads assume that the call above left at least one row in the first table
                ' of dsobj.
                strInputDate = CType(dsobj.Tables(0).Rows(0).Item("InstrDepDt"), String)
                strTxnPrdID = CType(dsobj.Tables(0).Rows(0).Item("BRSPrdID"), String)
                strTxnAcctID = CType(dsobj.Tables(0).Rows(0).Item("BRSAcctID"), String)
                strTxnBrID = CType(dsobj.Tables(0).Rows(0).Item("BrID"), String)
                strconn = objconfig.GetCnStr
                ReDim strInstrDetails(2)

                '*---------------BL CONNECTION
                objbl.ScrXmlSchema = _ScrXmlSchema
                XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                ' The grid arrives as an XML string in the DataGrid1 cell of TBLCONTROL. Each
                ' parsed row is one instrument carrying Instrstat and, when present, its own
                ' account XML in hdnaccdet.
                strxml = CType(dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1"), String)
                ObjDs = objthedll.FnXMLToDS(strxml, "")

                ' A DataTable can belong to only one DataSet, so a copy is added to ds. ObjDs
                ' keeps its table with hdnaccdet intact, and the loop below reads it from there
                ' after the column is removed from ds.
                dtTemp = ObjDs.Tables(0).Copy()
                ds.Tables.Add(dtTemp)
                Dim strExtNo As String
                If ds.Tables(0).Columns.Contains("hdnaccdet") Then
                    ds.Tables(0).Columns.Remove("hdnaccdet")
                    dsnew = New DataSet
                    ' Clone copies only the schema, so dtAcct starts empty and is filled only by
                    ' the imports below.
                    Dim dtAcct As DataTable = ds.Tables(0).Clone()
                    For i = 0 To ObjDs.Tables(0).Rows.Count - 1
                        ' Only realised rows reach dsnew, and ds keeps one grid row per account
                        ' row of each. The posting loop reads row j from both, so row j of each
                        ' must describe the same instrument.
                        If ObjDs.Tables(0).Rows(i).Item("Instrstat") = "Realised" Then
                            strExtNo = ObjDs.Tables(0).Rows(i).Item("hdnaccdet")
                            ObjDs3 = objthedll.FnXMLToDS(strExtNo, "")
                            ' Example: a realised instrument whose account XML has 2 rows imports
                            ' its grid row twice, matching the 2 rows it adds to dsnew.
                            For k = 0 To ObjDs3.Tables(0).Rows.Count - 1
                                dtAcct.ImportRow(ds.Tables(0).Rows(i))
                            Next
                            ' The first realised instrument seeds dsnew with a full copy of its
                            ' account XML, including the schema.
                            If dsnew.Tables.Count = 0 Then
                                dsnew = ObjDs3.Copy
                            Else
                                For k = 0 To ObjDs3.Tables(0).Rows.Count - 1
                                    ' The count is taken before Rows.Add, so it equals the index
                                    ' of the row added next. Example: with 2 rows already present,
                                    ' the new row is index 2 and FnAssignToDS1 writes into it.
                                    Dim strcol1 As String = dsnew.Tables(0).Rows.Count
                                    Dim objrow4 As DataRow
                                    objrow4 = dsnew.Tables("ITEMDET").NewRow
                                    dsnew.Tables("ITEMDET").Rows.Add(objrow4)
                                    ' Columns are matched by position, which assumes table 0 of
                                    ' dsnew is ITEMDET and every account XML lists its columns in
                                    ' the same order.
                                    For j = 0 To ObjDs3.Tables(0).Columns.Count - 1
                                        FnAssignToDS1(dsnew, dsnew.Tables(0).Columns(j).ColumnName, ObjDs3.Tables(0).Rows(k).Item(j), CType(strcol1, Integer))
                                    Next
                                Next
                            End If
                        End If
                    Next
                    ' From here on ds holds only the expanded rows of realised instruments,
                    ' aligned with dsnew.
                    ds.Tables.Clear()
                    ds.Tables.Add(dtAcct)
                End If
                bln_TxnSuccess = False
                bln_LKTxnSuccess = False
                StrXMLPost = ""
                StrFASPost = ""
                '* Begin Transaction for Instrument based
                objDATxn.FuncCreateConnection(strunqid, strconn)
                objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.REPEATABLEREAD)
                ' The group number is taken inside the first transaction and is reused for every
                ' row as the FASTxnID of its ITEMDET element.
                strInsGrpID = CType(FnSetAutoNum(strunqid, "IGRP", StrOprBrId), String)

                '*---------------------------------------------------------
                '* Form the ledger entries FASXml 
                '*---------------------------------------------------------
                For j = 0 To dsnew.Tables(0).Rows.Count - 1
                    IntHdrCnt = j
                    bln_TxnSuccess = False
                    '*-----For Charges Calculation ------

                    dblCommChrg = CType(ds.Tables(0).Rows(j).Item("CommAmt"), Double)
                    ' strintstat and dblOBChrg are reset for each row and overwritten only when
                    ' the column exists and is not null.
                    strintstat = ""
                    dblOBChrg = 0
                    If ds.Tables(0).Columns.Contains("WaiveOthBnkChrg") AndAlso Not IsDBNull(ds.Tables(0).Rows(j).Item("WaiveOthBnkChrg")) Then
                        strintstat = CType(ds.Tables(0).Rows(j).Item("WaiveOthBnkChrg"), String)
                    End If
                    If ds.Tables(0).Columns.Contains("OthBnkChrg") AndAlso Not IsDBNull(ds.Tables(0).Rows(j).Item("OthBnkChrg")) Then
                        dblOBChrg = CType(ds.Tables(0).Rows(j).Item("OthBnkChrg"), Double)
                    End If
                    ' The per-row XML accumulators are emptied so that the entries of a previous
                    ' row never reach this row's insert.
                    StrHdrXML = ""
                    StrOppXML = ""
                    StrXMLPost = ""
                    StrFASPost = ""
                    strAcctNo = ""
                    strLinkBrId = CType(dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), String)
                    strBrId = CType(ds.Tables(0).Rows(j).Item("BRDID"), String)
                    InstrNo = CType(ds.Tables(0).Rows(j).Item("InstrNo"), String)
                    strOprtnId = CType(dsnew.Tables(0).Rows(j).Item("OprtnId"), String)
                    intPrdBRdID = CType(ds.Tables(0).Rows(j).Item("BRDID"), Integer)

                    intAcctBRdID = CType(ds.Tables(0).Rows(j).Item("BRDID"), Integer)

                    dblAcctRealzAmt = CType(dsnew.Tables(0).Rows(j).Item("AcctRealzAmt"), Double)

                    '*---Event base Populated Amt Stop check 

                    If dblCommChrg > 0 Then
                        ' Commission is deducted before the closure check, so the check and the
                        ' overdue calculation see the net amount. Example: 1000 realised with a
                        ' commission of 50 gives 950.
                        dblAcctRealzAmt -= dblCommChrg
                        If dsnew.Tables(0).Rows(j).Item("OprType") = "Closure" Then
                            ' A "0" in the first element rolls back only the current transaction
                            ' and returns V082. Rows committed earlier in the loop stay committed.
                            StrClosRet = objdal1.FnBRS_sBillsStat_Chk_Closure(strunqid, strOprtnId, _
                                                                             CType(dsnew.Tables(0).Rows(j).Item("AcctID"), String), _
                                                                             CType(dsnew.Tables(0).Rows(j).Item("PrdID"), String), _
                                                                             strLinkBrId, strBusnDt, strBusnDt, _
                                                                             CType(dsnew.Tables(0).Rows(j).Item("OprType"), String), _
                                                                             dblAcctRealzAmt, strMnuID)
                            If StrClosRet(0) = "0" Then
                                objDATxn.FuncRollbackTransaction(strunqid)
                                StrLclRet(0) = "0"
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V082", "VALIDATION", objthedll.FNReadResource("V082", "en-US", "MSG"), "")
                                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                Return StrLclRet
                            End If
                        End If
                    End If
                    ' Reloaded as the gross amount before commission. For a closure with charges,
                    ' it is overwritten below with the computed residual.
                    dblAcctRealzAmt1 = CType(dsnew.Tables(0).Rows(j).Item("AcctRealzAmt"), Double)

                    bln_LKTxnSuccess = True
                    '*--NEW Code Added For OverDuing 11/25/2009

                    If intPrdBRdID = intAcctBRdID Then
                        ' The transaction-type key passed is the row's PrdType followed by "TXN".
                        FnRtnTxnID(strTxnID, strunqid, CType(dsnew.Tables(0).Rows(j).Item("PrdType") & "TXN", String))

                        '*-------------------------------
                        '* Get the Attribute Ledger
                        '*-------------------------------
                        bln_LKTxnSuccess = FnFormHeaderLdgr(dsxml)
                        ' Leaving the loop at any builder failure keeps bln_TxnSuccess False, so
                        ' the checks after the loop roll back this row's transaction.
                        If Not bln_LKTxnSuccess Then
                            Exit For
                        End If
                        '*---------------- getting account links for period based charges  
                        strChrgDtls = objBnkSys.Fn_SAM_sGetChrgs(strunqid, strMnuID, strOprtnId, "BCHK", _
                                                                 CType(dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), String), _
                                                                 CType(dsnew.Tables(0).Rows(j).Item("PrdID"), String), _
                                                                 CType(dsnew.Tables(0).Rows(j).Item("AcctID"), String), _
                                                                 strBusnDt)
                        ' An empty reply means the account has no charges, and an empty DataSet
                        ' skips the whole charge block.
                        If strChrgDtls <> "" Then
                            dsChrg = objthedll.FnXMLToDS(strChrgDtls, "")
                        Else
                            dsChrg = New DataSet
                        End If

                        Dim k, l As Integer
                        If dsChrg.Tables.Count > 0 Then
                            If dsChrg.Tables(0).Rows.Count > 0 Then
                                For k = 0 To dsChrg.Tables(0).Rows.Count - 1
                                    dsTemp = ObjChrgCal.FnChrgRoutine(strunqid, _
                                                                      CType(dsnew.Tables(0).Rows(j).Item("PrdID"), String), _
                                                                      CType(dsChrg.Tables(0).Rows(k).Item("PrdChrgID"), String), _
                                                                      CType(dsChrg.Tables(0).Rows(k).Item("Amt"), Double), _
                                                                      CType(dsChrg.Tables(0).Rows(k).Item("Yrs"), Integer), _
                                                                      CType(dsChrg.Tables(0).Rows(k).Item("Mnths"), Integer), _
                                                                      CType(dsChrg.Tables(0).Rows(k).Item("Days"), Integer), _
                                                                      CType(dsChrg.Tables(0).Rows(k).Item("CalcDays"), Integer))
                                    ' Only the first charge starts from the overdue appropriation
                                    ' XML returned by FnGetODAmt for the net amount. Each later
                                    ' charge is applied to the XML of the previous result, so the
                                    ' charge amounts accumulate on the same rows.
                                    If k = 0 Then
                                        strODAmt = objdal1.FnGetODAmt(strunqid, CType(dsnew.Tables(0).Rows(j).Item("AcctID"), String), _
                                                                      CType(dsnew.Tables(0).Rows(j).Item("PrdID"), String), _
                                                                      CType(dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), String), _
                                                                      CType(dblAcctRealzAmt, String), _
                                                                      CType(dsnew.Tables(0).Rows(j).Item("OprtnId"), String), strBusnDt, _
                                                                      CType(ds.Tables(0).Rows(j).Item("InstrStatDt"), String), _
                                                                      CType(dsnew.Tables(0).Rows(j).Item("OprType"), String))
                                        ObjDs4 = FnAppendAdjChrgs(strunqid, dsChrg, k, CType(dsnew.Tables(0).Rows(j).Item("PrdID"), String), strODAmt)


                                    Else
                                        ObjDs4 = FnAppendAdjChrgs(strunqid, dsChrg, k, CType(dsnew.Tables(0).Rows(j).Item("PrdID"), String), ObjDs4.GetXml)
                                    End If
                                    ProcClearDS(dsTemp)
                                Next

                                ' The first row with OptnTypeID 15 or 186 and a positive
                                ' OverDueAmt sets dblPreClose and ChrgFlg, and the scan stops
                                ' there.
                                For l = 0 To ObjDs4.Tables(0).Rows.Count - 1
                                    If (ObjDs4.Tables(0).Rows(l).Item("OptnTypeID") = "15" Or ObjDs4.Tables(0).Rows(l).Item("OptnTypeID") = "186") Then
                                        objRow1 = ObjDs4.Tables(0).Rows(l)
                                        dblPreClose = CType(objRow1.Item("OverDueAmt"), Double)
                                        If dblPreClose > 0 Then
                                            ChrgFlg = True
                                            Exit For
                                        End If
                                    End If
                                Next
                                ' For a closure, every OptnAmt whose OptnTypeID is not "1" is
                                ' summed, and the row at index 2 receives the remaining net
                                ' amount. Example: net 950 with such rows totalling 400 gives 550.
                                ' This needs at least three rows.
                                If dsnew.Tables(0).Rows(j).Item("OprType") = "Closure" Then
                                    For i = 0 To ObjDs4.Tables(0).Rows.Count - 1
                                        If ObjDs4.Tables(0).Rows(i).Item("OptnTypeID") <> "1" Then
                                            objRow2 = ObjDs4.Tables(0).Rows(i)
                                            ClosTxnAmt += CType(objRow2.Item("OptnAmt"), Double)
                                        End If
                                    Next
                                    ObjDs4.Tables(0).Rows(2).Item("OptnAmt") = CType((dblAcctRealzAmt - ClosTxnAmt), Double)
                                    ObjDs4.Tables(0).Rows(2).Item("OverDueAmt") = ObjDs4.Tables(0).Rows(2).Item("OptnAmt")
                                    ObjDs4.Tables(0).Rows(2).Item("CDAmt") = ObjDs4.Tables(0).Rows(2).Item("OptnAmt")
                                    ObjDs4.Tables(0).Rows(2).Item("PendAmt") = ObjDs4.Tables(0).Rows(2).Item("OptnAmt")
                                    ' The residual replaces the gross amount, and the same figure
                                    ' is also written to OverDueAmt, CDAmt and PendAmt.
                                    dblAcctRealzAmt1 = CType(ObjDs4.Tables(0).Rows(2).Item("OptnAmt"), Double)

                                End If

                                ' The names are set so that the attribute-format XML uses Apprptn
                                ' and ApprRec elements. That XML replaces strODAmt and travels
                                ' with the detail ledger.
                                ObjDs4.DataSetName = "Apprptn"
                                ObjDs4.Tables(0).TableName = "ApprRec"


                                strODAmt = objthedll.FnXMLInAttrFrmt(ObjDs4)

                            End If
                            ProcClearDS(ObjDs4)
                        End If


                        '*----------- Forming Detail Ledger Entry ---------------------'
                        bln_LKTxnSuccess = FnFormDetailLdgr(dsxml, strODAmt)

                        If Not bln_LKTxnSuccess Then
                            Exit For
                        End If


                        strLdgrEntXML = objthedll.FnXMLInAttrFrmt(dsxml)

                        ' Each Ledger element holds the header and detail entries of dsxml
                        ' followed by the appropriation XML.
                        StrHdrXML = StrHdrXML + "<Ledger>" + strLdgrEntXML + strODAmt + "</Ledger>"
                        '*----------- Forming FAS ENTRY ---------------------'
                        bln_LKTxnSuccess = FnGetFASXml(dsfas)
                        If Not bln_LKTxnSuccess Then
                            Exit For
                        End If
                        '*----------- Forming Opposite ENTRY ---------------------'
                        StrRet = objdal1.FnSAM_sGetPrdCatgy(strunqid, CType(dsxml.Tables("DetailLdgr").Rows(0).Item("TxnPrdID"), String))
                        If StrRet(0) = "-1" Then
                            strPrdType = StrRet(2)
                            FnRtnTxnID(strTxnID, strunqid, strPrdType & "TXN")
                            '*----------- Forming Opposite ENTRY ---------------------'
                            bln_LKTxnSuccess = FnFormOppHeaderLdgr(dsOppxml)
                            If Not bln_LKTxnSuccess Then
                                Exit For
                            End If
                            bln_LKTxnSuccess = FnFormOppDetailLedger(dsOppxml)
                            If Not bln_LKTxnSuccess Then
                                Exit For
                            End If
                            '*---------------Begin  append all opposite entry
                            strLdgrEntXML = ""
                            strLdgrEntXML = objthedll.FnXMLInAttrFrmt(dsOppxml)


                            StrOppXML = StrOppXML + "<Ledger>" + strLdgrEntXML + "</Ledger>"

                            '*----------- Forming Opposite FAS ENTRY ---------------------'

                            bln_LKTxnSuccess = FnGetFASOppXml(dsfas)
                            If Not bln_LKTxnSuccess Then
                                Exit For
                            End If
                        Else
                            ' Any other status marks this instrument as failed and leaves the loop
                            ' without posting it.
                            ProcFailedInstrNo(InstrNo)
                            Exit For
                        End If
                        ' Each ITEMDET element carries the operating branch, business date,
                        ' creator, creation date and group ID. It is wrapped in NewDataSet before
                        ' the insert.
                        strAcctNo = strAcctNo & "<ITEMDET BrID=" & """" & StrOprBrId & """" & " BusnDt=" & """" & strBusnDt & """" & " CrtdBy=" & """" & strUsrID & """" & " CrtdDt=" & """" & strCrtdDt & """" & " FASTxnID=" & """" & strInsGrpID & """" & " />"

                        ' The per-row amounts and flags are reset so that the += sum and the
                        ' charge flag of one row do not reach the next.
                        dblAcctRealzAmt = 0
                        dblPreClose = 0
                        ClosTxnAmt = 0
                        ChrgFlg = False
                        strODAmt = ""
                        strDueChrgs = ""
                        ' The opposite detail amount is captured before dsOppxml is cleared on the
                        ' next line. It is passed as the last argument to the insert.
                        strOdAmt1 = CType(dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount"), String)
                        ProcClearDS(dsxml)
                        ProcClearDS(dsOppxml)
                    End If

                    '*-----------For TO Commission CHarges -----------------'
                    If dblCommChrg > 0 Then
                        bln_LKTxnSuccess = FnFormCommLdgr(dsxml)
                        If Not bln_LKTxnSuccess Then
                            Exit For
                        End If
                        bln_LKTxnSuccess = FnFormOppCommLdgr(dsOppxml)
                        If Not bln_LKTxnSuccess Then
                            Exit For
                        End If
                        bln_LKTxnSuccess = FnFormCommRecpt(dsfas)
                        If Not bln_LKTxnSuccess Then
                            Exit For
                        End If

                        ' The amount is replaced only when strOdAmt1 already holds a non-empty
                        ' value, so the last charge block that runs supplies the amount used by
                        ' the insert.
                        If strOdAmt1 <> Nothing Then
                            strOdAmt1 = CType(dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount"), String)
                        End If

                        StrHdrXML = StrHdrXML & "<Ledger>" + objthedll.FnXMLInAttrFrmt(dsxml) + "</Ledger>"
                        StrOppXML = StrOppXML & "<Ledger>" + objthedll.FnXMLInAttrFrmt(dsOppxml) + "</Ledger>"
                        ProcClearDS(dsxml)
                        ProcClearDS(dsOppxml)

                    End If

                    '*-----------For TO Others Bank Charges -----------------'
                    If strintstat = "Y" And dblOBChrg > 0 Then
                        bln_LKTxnSuccess = FnFormOBChrgLdgr(dsxml)

                        If Not bln_LKTxnSuccess Then
                            Exit For
                        End If
                        bln_LKTxnSuccess = FnFormOppOBChrgLdgr(dsOppxml)
                        If Not bln_LKTxnSuccess Then
                            Exit For
                        End If
                        bln_LKTxnSuccess = FnFormOBRecpt(dsfas)
                        If Not bln_LKTxnSuccess Then
                            Exit For
                        End If

                        If strOdAmt1 <> Nothing Then
                            strOdAmt1 = CType(dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount"), String)
                        End If

                        StrHdrXML = StrHdrXML & "<Ledger>" + objthedll.FnXMLInAttrFrmt(dsxml) + "</Ledger>"
                        StrOppXML = StrOppXML & "<Ledger>" + objthedll.FnXMLInAttrFrmt(dsOppxml) + "</Ledger>"

                    End If

                    ' All header-side Ledger elements are placed before all opposite-side ones in
                    ' the posted XML.
                    StrXMLPost = StrHdrXML & StrOppXML
                    StrFASPost = objthedll.FnXMLInAttrFrmt(dsfas)


                    strAcctNo = "<NewDataSet>" & strAcctNo & "</NewDataSet>"

                    ' A "-1" status commits this row. A new transaction is opened only while rows
                    ' remain, so none is left open after the last row.
                    StrRtnILP = objILP.FnInsertInstLdgrEntry(strunqid, StrXMLPost, "", StrFASPost, strAcctNo, "MT", strlang, StrErrMsg, True, strMnuID, strOdAmt1)
                    If StrRtnILP(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        bln_TxnSuccess = True
                        ProcClearDS(dsxml)
                        ProcClearDS(dsOppxml)
                        ProcClearDS(dsfas)
                        ProcClearDS(dsfas2)
                        If j < dsnew.Tables(0).Rows.Count - 1 Then
                            objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.REPEATABLEREAD)
                        End If
                    Else
                        ' Any other status leaves the loop with bln_TxnSuccess False. Earlier rows
                        ' remain committed and the open transaction is rolled back below.
                        Exit For
                    End If

                    ' The accumulators are cleared after a commit so that the next row builds its
                    ' XML from empty strings.
                    StrXMLPost = ""
                    StrFASPost = ""
                    StrHdrXML = ""
                    StrOppXML = ""
                    strAcctNo = ""
                Next


                ' Comparison with Nothing is also true for an empty string. This branch and the
                ' check after this block roll back.
                If StrRtnILP(0) = Nothing Then
                    StrErrMsg = StrRtnILP(1)
                    ProcFailedInstrNo(InstrNo)
                    objDATxn.FuncRollbackTransaction(strunqid)
                ElseIf StrRtnILP(0) = "-1" And bln_TxnSuccess Then
                    StrLclRet(0) = StrRtnILP(0)

                    strAttrListXML = FnAssgnMsgParam(StrRtnILP(1).ToString, objthedll.FNReadResource("P023", strlang, "MSG"))

                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objthedll.FNReadResource("P020", strlang, "MSG"), "")
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P023", "Process", strAttrListXML, "")

                End If
                ' When the status is still "-1" from an earlier row, the current row failed before
                ' its insert, so only the rollback runs here.
                If Not bln_TxnSuccess And StrRtnILP(0) <> Nothing Then
                    If StrRtnILP(0) <> "-1" Then ProcFailedInstrNo(InstrNo)
                    objDATxn.FuncRollbackTransaction(strunqid)
                End If

                ' P037 with StrInstrNo is added when that field is not empty and the last insert
                ' did not return "-1" or the last instrument failed.
                If StrInstrNo <> "" And (StrRtnILP(0) = Nothing Or StrRtnILP(0) <> "-1" Or Not bln_TxnSuccess) Then
                    StrErrMsg1 = objthedll.FNReadResource("P037", strlang, "MSG")
                    strAttrListXML = FnAssgnMsgParam(StrInstrNo, StrErrMsg1)
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P037", "PROCESS", strAttrListXML, "")
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                Else
                    ' On success, the product, account, deposit date and grid are blanked so that
                    ' the returned screen XML comes back empty for a new entry.
                    dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSPrdId") = ""
                    dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSAcctID") = ""
                    dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("InstrDepDt") = ""
                    dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = ""

                End If
                '*-----------Reset the Input XML----------------
                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                Return StrLclRet
            Catch ex As Exception
                ' After this rollback the exception is passed on to the caller.
                objDATxn.FuncRollbackTransaction(strunqid)
                Throw
            End Try
        Finally
            ' The shared datasets are cleared so that the next call finds ds and dsnew empty and
            ' gets the expanded grid as table 0.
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
    ''' Recalculates charge intChrg and adds its ChrgAmt to OptnAmt and OverDueAmt of each row with
    ''' the same OptnTypeID, setting PendAmt to 0. Example: 500 and 500 with a charge of 25 become
    ''' 525 and 525. Any error is passed on to the caller.
    ''' </summary>
    Private Function FnAppendAdjChrgs(ByVal StrUnqID As String, ByVal DsChrg As DataSet, ByVal intChrg As Integer, ByVal StrPrdID As String, ByRef StrApprXML As String) As DataSet
        Try
            Dim AdjchrgDs, chngDs, ds As New DataSet
            Dim strOdAmt As String = StrApprXML
            ' Only row 0 of the recalculated charge is read: its ChrgAmt and its OptnTypeID.
            AdjchrgDs = ObjChrgCal.FnChrgRoutine(StrUnqID, StrPrdID, CType(DsChrg.Tables(0).Rows(intChrg).Item("PrdChrgID"), String), CType(DsChrg.Tables(0).Rows(intChrg).Item("Amt"), Double), CType(DsChrg.Tables(0).Rows(intChrg).Item("Yrs"), Integer), CType(DsChrg.Tables(0).Rows(intChrg).Item("Mnths"), Integer), CType(DsChrg.Tables(0).Rows(intChrg).Item("Days"), Integer), CType(DsChrg.Tables(0).Rows(intChrg).Item("CalcDays"), Integer))
            ' StrApprXML is parsed into a new DataSet on each call, and that DataSet is returned.
            ' The caller's XML string is not altered.
            chngDs = objthedll.FnXMLToDS(strOdAmt, "")
            Dim k As Integer
            For k = 0 To chngDs.Tables(0).Rows.Count - 1
                Dim dv As DataView = New DataView(chngDs.Tables(0))
                Dim strFilterstring As String
                ' The filter looks for a row with the same AcctID, BrID and PrdID as row k whose
                ' OverDueAmt already equals the charge amount and whose OptnTypeID is the charge's
                ' type.
                strFilterstring = "AcctID=" & "'" & chngDs.Tables(0).Rows(k).Item("AcctID") & "' and BrID=" & "'" & chngDs.Tables(0).Rows(k).Item("BrID") & "' And PrdID=" & "'" & chngDs.Tables(0).Rows(k).Item("PrdID") & "' AND OverDueAmt='" & CType(AdjchrgDs.Tables(0).Rows(0).Item("ChrgAmt"), Double) & "' AND OptnTypeID='" & AdjchrgDs.Tables(0).Rows(0).Item("OptnTypeID") & "'"
                dv.Table.DefaultView.RowFilter = strFilterstring
                ' When such a row exists, the charge is not added to row k. Example: a charge of
                ' 25 with a matching row whose OverDueAmt is 25 leaves every row with those keys
                ' unchanged.
                If dv.Table.DefaultView.Count = 0 Then
                    ' Only rows with the same OptnTypeID as the charge receive the charge amount.
                    If AdjchrgDs.Tables(0).Rows(0).Item("OptnTypeID") = chngDs.Tables(0).Rows(k).Item("OptnTypeID") Then
                        chngDs.Tables(0).Rows(k).Item("OptnAmt") = CType(chngDs.Tables(0).Rows(k).Item("OptnAmt"), Double) + CType(AdjchrgDs.Tables(0).Rows(0).Item("ChrgAmt"), Double)
                        chngDs.Tables(0).Rows(k).Item("OverDueAmt") = CType(chngDs.Tables(0).Rows(k).Item("OverDueAmt"), Double) + CType(AdjchrgDs.Tables(0).Rows(0).Item("ChrgAmt"), Double)
                        chngDs.Tables(0).Rows(k).Item("PendAmt") = 0
                    End If
                End If
            Next
            Return chngDs
        Catch ex As Exception
            Throw
        End Try
    End Function
    '*-------------------------------------------------
    '* Clear Dataset 
    '*-------------------------------------------------
    Private Sub ProcClearDS(ByRef DS As DataSet)
        ' DS must not be Nothing. Removing the tables leaves an empty DataSet that can be
        ' refilled, and the Clear that follows then has no rows left to remove.
        DS.Tables.Clear()
        DS.Clear()
    End Sub
End Class
End Namespace
