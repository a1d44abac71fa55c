' Posts realised instruments from the BRS_tBillsReceivDet grid to ledgers. FnCallFrmUIEvent loads
' the selected bills and stores each bill's account rows as XML in a hidden grid column. FnSetToDB
' then flattens those rows and, for each account row matching an instrument, builds a main ledger,
' an opposite ledger, FAS lines and any commission or other-bank charge entries, validates them
' and posts them in one transaction. The builders take no row arguments: they read the class-level
' counters i and j, IntHdrCnt and shared DataSets, so they work only inside that loop and in its
' order. A failing builder returns False after ProcFailedInstrNo lists InstrNo.
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.BRValidation

Namespace OM_BRS
Partial Public Class OM_BRSPosting
    ''' <summary>
    ''' Message XML that FuncAppendMessage extends with each validation or process message; it is a
    ''' field, so messages appended in one call stay for later calls on the same instance unless a
    ''' method here replaces the whole string.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' Holds the P037 resource text that FnSetToDB reads before FnAssgnMsgParam puts the failed
    ''' instrument list into it.
    ''' </summary>
    Dim StrErrMsg1 As String = "<ERRMSG></ERRMSG>"
    Dim _ScrXmlSchema As String, _ScrXmlCaption As String, strscreenxml As String
    Dim strconn As String, strunqid As String, strdraft As String, strstatus As String
    ''' <summary>
    ''' Three-slot result arrays: slot 0 is the status code the callers test and slot 1 the returned
    ''' XML. StrRet is also overwritten by FnRtnTxnID, FnFormOppDetailLedger and the
    ''' product-category lookup, so its contents mean something only right after the call that
    ''' filled it.
    ''' </summary>
    Dim StrRet(2), StrLclRet(2) As String
    Dim strchanges As String, strmode As String, strCrtdDt As String, strScrChangXML As String
    Dim strScrMVal As String, strScrID As String, strUsrID As String, strPKID As String
    Dim strTblName As String, StrOprBrId As String, strlang As String, strMsgID As String, strlinkid As String
    Dim strtxnflag As String, strMnuID As String, strxml As String
    ''' <summary>
    ''' Event-variable collection that FuncGetXMLString fills and FnRtnEntColValue reads;
    ''' FuncSetXMLString writes it back into every screen XML returned to the caller.
    ''' </summary>
    Dim colnEntVar() As Collection

    Dim colparam As Collection
    Dim colParamName As Collection
    Dim colln As Collection
    Dim objds As New DataSet
    ''' <summary>
    ''' All account rows of all selected instruments, flattened from each instrument's hdnaccdet
    ''' XML; j indexes it, and each row's BRDID ties it to its instrument in ds.
    ''' </summary>
    Dim dsnew As New DataSet
    Dim dsobj As New DataSet
    ''' <summary>
    ''' In FnSetToDB it holds one row per instrument, copied from the grid without its hdnaccdet
    ''' column, and i indexes it. FnCallFrmUIEvent uses the same field for its BRDID rows, and both
    ''' methods empty it with ProcClearDS in their Finally blocks.
    ''' </summary>
    Dim ds As New DataSet
    ''' <summary>
    ''' Main-side ledger under construction: table 0 is HeaderLdgr and table 1 is DetailLdgr, which
    ''' is why the builders address them by index 0 and 1. It has to be emptied with ProcClearDS
    ''' before another header is added.
    ''' </summary>
    Dim dsxml As New DataSet
    ''' <summary>
    ''' Opposite-side ledger with the same HeaderLdgr then DetailLdgr layout as dsxml.
    ''' </summary>
    Dim dsOppxml As New DataSet
    ''' <summary>
    ''' FAS lines for the current account row in one TransactionDetails table; FnGetFASXml creates
    ''' that table, and every later FAS builder appends rows to it.
    ''' </summary>
    Dim dsfas As New DataSet
    Dim dsfas2 As New DataSet
    ''' <summary>
    ''' Result of FnFrameBRSComm for the commission. FnFormCommLdgr fills it and reads row 0 of
    ''' tables 0 and 1, FnFormOppCommLdgr reads row 1 of those tables, and FnFormCommRecpt reads
    ''' rows 0 and 1 of table 2, so FnFormCommLdgr must run first.
    ''' </summary>
    Dim dsComm As DataSet
    ''' <summary>
    ''' Same layout and call order as dsComm, filled by FnFormOBChrgLdgr for the other-bank charge
    ''' and read by FnFormOppOBChrgLdgr and FnFormOBRecpt.
    ''' </summary>
    Dim dsOBChrg As DataSet
    ''' <summary>
    ''' True while the current account row belongs to the current instrument; ProcFailedInstrNo sets
    ''' it False, which keeps the charge and posting block from running for that row.
    ''' </summary>
    Dim blnTxnFlag As Boolean
    ''' <summary>
    ''' Kept at class level because the builders read i (the instrument row in ds) and j (the
    ''' account row in dsnew) directly; k walks rows while dsnew is flattened. Turning them into
    ''' locals of FnSetToDB would leave the builders reading stale values.
    ''' </summary>
    Dim i As Integer
    Dim k As Integer
    Dim j As Integer

    ''' <summary>
    ''' Business date from the EVBUSNSDT event value; it goes into every header's BusnsDt and into
    ''' the transaction-ID, charge and overdue lookups.
    ''' </summary>
    Dim strBusnDt As String
    ''' <summary>
    ''' Deposit date of the screen row; it becomes AvailDt on ledger rows and ValDt on FAS lines.
    ''' </summary>
    Dim strInputDate As String
    Dim strTxnPrdID As String
    Dim strTxnAcctID As String
    Dim strPrdType As String
    ''' <summary>
    ''' Number of the instrument being posted; every builder's failure path passes it to
    ''' ProcFailedInstrNo.
    ''' </summary>
    Dim InstrNo As String
    Dim strTxnBrID As String
    Dim strTxnID As String
    Dim strInsGrpID As String
    ''' <summary>
    ''' Result of FnInsertInstLdgrEntry that decides commit or rollback at the end of FnSetToDB; its
    ''' slots start as Nothing, which VB compares as an empty string and so as unequal to "-1", so
    ''' the first result is always kept.
    ''' </summary>
    Dim StrRtnILP(4) As String
    ''' <summary>
    ''' Comma-separated numbers of failed instruments built by ProcFailedInstrNo; a non-empty value
    ''' produces the P037 message and stops the screen fields from being blanked.
    ''' </summary>
    Dim StrInstrNo As String = ""
    ''' <summary>
    ''' Copy of i that the detail, charge and opposite builders use to index ds.
    ''' </summary>
    Dim IntHdrCnt As Long
    ''' <summary>
    ''' Serial written to InsGrpSlNo of ledger rows; FnFormDetailLdgr and FnFormOppDetailLedger each
    ''' add one before writing, and the field keeps counting across account rows and calls on this
    ''' instance.
    ''' </summary>
    Dim InsGrpSlNo As Long
    ''' <summary>
    ''' Commission amount (CommAmt) of the current instrument; a positive value adds the commission
    ''' ledgers and FAS lines and also changes InitFrom in FnGetFASXml.
    ''' </summary>
    Dim dblCommChrg As Double
    ''' <summary>
    ''' Other-bank charge of the current instrument; it is overwritten only when the OthBnkChrg
    ''' column exists and is not null, otherwise the previous instrument's amount stays.
    ''' </summary>
    Dim dblOBChrg As Double
    ''' <summary>
    ''' Inside the charge loop it holds each charge amount just calculated; afterwards it is the
    ''' positive OverDueAmt of the first OptnTypeID "15" row, or 0. FnFormDetailLdgr subtracts it
    ''' from the realised amount and FnGetPreCloseFASXml posts it.
    ''' </summary>
    Dim dblPreClose As Double
    ''' <summary>
    ''' Realised amount of the current account row, read before any builder uses it and reset to 0
    ''' once the row is built.
    ''' </summary>
    Dim dblAcctRealzAmt As Double
    ''' <summary>
    ''' Text compared with "Y" to decide the other-bank charge block; like dblOBChrg it keeps the
    ''' previous instrument's value when the column is absent or null.
    ''' </summary>
    Dim blnWaiveOBChrg As String
    ''' <summary>
    ''' StrXMLPost is the main ledgers followed by the opposite ledgers, StrFASPost the FAS lines;
    ''' both go to validation and FnInsertInstLdgrEntry and are emptied after every account row.
    ''' </summary>
    Dim StrXMLPost As String
    Dim StrFASPost As String
    ''' <summary>
    ''' StrHdrXML and StrOppXML each gather one &lt;Ledger&gt; element per main ledger, commission
    ''' and other-bank charge, in the order they are built.
    ''' </summary>
    Dim StrHdrXML As String
    Dim StrOppXML As String
    ''' <summary>
    ''' Settlement option ID and name that FnFormDetailLdgr takes from the GL head details;
    ''' FnFormPreCloseChrgDet copies them, so it has to run after FnFormDetailLdgr for the same
    ''' account row.
    ''' </summary>
    Dim SetlmntID As String
    Dim SetlmntOptnName As String

    ''' <summary>
    ''' Collaborators are created once per instance; objDATxn keeps connections and transactions
    ''' under the strunqid key that every data call in these methods passes.
    ''' </summary>
    Dim objdal As New DAL_BRS.DAL_BRSPosting
    Dim objxmlmsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objsys As New DAL_WELNONO.clsWELNONO
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objtheysdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objthedll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objbl As New WELNONO.BL_BRS.BL_BRSPosting
    Dim objBnkSys As New DAL_WELNONO.clsWELNONO
    Dim objILP As New clsInstLdgrPosting
    Dim objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim ObjChrgCal As New clsDmdChrgCalc
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objBRVld As New BRValidation.ClsBRValidation

    ''' <summary>
    ''' Handles only mode "N": it runs objbl.FnchkStat on the screen XML and, when the result is not
    ''' "1", returns with a V002 message carrying the returned code. It then looks up an
    ''' unauthorised draft keyed by strScrMVal, which FnAssgnEvToStr builds as
    ''' BrID|BRSPrdId|BRSAcctID|InstrDepDt. Any other mode returns StrRet as an earlier call left
    ''' it.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, ByVal allowoverride As Boolean) As String()
        Try
            Dim DsMainTable As New DataSet

            ' Sets strmode, strunqid, strScrMVal and the other event fields this method relies on,
            ' and rebuilds dsobj from the incoming XML.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            strconn = objBConfg.GetCnStr
            objDATxn.FuncCreateConnection(strunqid, strconn)

            Select Case strmode
                Case "N"
                    Dim dsdraft As New DataSet
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ' FnchkStat receives the XML rebuilt from colnEntVar and dsobj rather than the
                    ' raw input.
                    StrLclRet = objbl.FnchkStat(strunqid, XMLStr)

                    If StrLclRet(0) <> "1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", objthedll.FNReadResource("V002", "", "MSG") & "CODE" & StrLclRet(1), "")
                        ' Slot 0 is forced to "1" and slot 1 carries the screen XML with the V002
                        ' message; the draft lookup is skipped.
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If

                    ' Draft lookup: "6" appends P010 and answers with a screen built from an empty
                    ' DataSet, any code other than "0" loads the draft, and "0" echoes the current
                    ' screen with status "-1".
                    StrRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                    If StrRet(0) = "6" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", objthedll.FNReadResource("P010", "en-US", "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, DsMainTable, StrErrMsg)
                    ElseIf StrRet(0) <> "0" Then
                        ' The draft comes back as XML whose first table's first cell holds the
                        ' saved screen XML, so it is parsed twice.
                        dsdraft = objthedll.FnXMLToDS(StrRet(1), "")
                        DsMainTable = objthedll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0), "")
                        ' An empty saved screen leaves the Select; the method then returns StrRet
                        ' with slot 1 still holding the raw draft XML.
                        If DsMainTable.Tables(0).Rows.Count <= 0 Then
                            Exit Select
                        End If
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, DsMainTable, StrErrMsg)
                        Return StrRet

                    Else
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "-1"
                        StrRet(1) = XMLStr

                    End If
                    ' Reached after the "6" and "0" branches; the draft branch has already
                    ' returned when it found rows.
                    Return StrRet
                Case Else
            End Select
            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            ' Runs on every path, including the early returns, so the connection keyed by strunqid
            ' is closed each time.
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

    Public Function FnDeleteFrmDB(ByVal strXml As String, ByVal blnAllowOverride As Boolean) As String()

    End Function

    ''' <summary>
    ''' Posts the grid in mode "E": every instrument gets a fresh group ID, and every account row
    ''' whose BRDID matches it is turned into ledgers and FAS lines, validated and posted through
    ''' FnInsertInstLdgrEntry. Failing instruments are collected in StrInstrNo and reported with
    ''' P037; when none fails, the deposit date, product, account and grid fields come back empty.
    ''' Any exception rolls the transaction back and is rethrown. Other modes skip posting and only
    ''' build the returned screen.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim dsGrid As New DataSet, dssub As New DataSet
            Dim DsByPrd As New DataSet, dsApprd As New DataSet
            Dim dsChrg As DataSet
            Dim lngChrgRows As Integer, intRow As Integer
            Dim strChrgXml As String, strFailMsg As String
            Dim blnApplyPreClose As Boolean
            Dim strvoucherno As String, strScrnXml As String
            Dim strOprID As String, strLdgrXml As String
            Dim drPC As DataRow
            Dim strApprXML As String, strOptnTypeCD As String
            Dim strBRDID As String, strAcctBrID As String
            Dim StrRetLcl() As String

            ' Must run first: it fills strmode, strunqid, strBusnDt, the user and menu fields and
            ' dsobj, which the rest of the method reads.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            ' For this menu the table name set by FnAssgnEvToStr is replaced by
            ' BRS_tBillsReceivDet.
            If strMnuID = "BRSMPost" Then
                strTblName = "BRS_tBillsReceivDet"
            End If
            ' Read from row 0 of the first screen table; the product, account and branch become
            ' TxnPrdID, TxnACNo and TxnBrID of every main detail row and the PrdID and AcctID of
            ' every opposite header.
            strInputDate = dsobj.Tables(0).Rows(0).Item("InstrDepDt")
            strTxnPrdID = dsobj.Tables(0).Rows(0).Item("BRSPrdID")
            strTxnAcctID = dsobj.Tables(0).Rows(0).Item("BRSAcctID")
            strTxnBrID = dsobj.Tables(0).Rows(0).Item("BrID")
            strconn = objBConfg.GetCnStr
            objDATxn.FuncCreateConnection(strunqid, strconn)

            Select Case strmode
                Case "E"
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                    ' Grid XML built by FnCallFrmUIEvent: one ITEMDET row per bill, each with an
                    ' hdnaccdet column holding that bill's account rows as XML.
                    strxml = dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdStatUpd_GrdXml") 'Read XML from Grid

                    dsGrid = objthedll.FnXMLToDS(strxml, "") 'Convert to DataSet 

                    ' A DataTable can belong to only one DataSet, so the grid table is copied
                    ' before it is added to ds.
                    Dim dt As DataTable = dsGrid.Tables(0).Copy()
                    ds.Tables.Add(dt)

                    ' Dropping hdnaccdet keeps ds to the instrument columns; the nested XML is
                    ' still read from dsGrid, which keeps the column.
                    If ds.Tables(0).Columns.Contains("hdnaccdet") Then
                        ds.Tables(0).Columns.Remove("hdnaccdet")

                        ' Flattens every bill's account rows into dsnew. Example: bill A with two
                        ' account rows and bill B with one give dsnew three rows, each carrying
                        ' its own BRDID for the matching test in the posting loop.
                        For i = 0 To dsGrid.Tables(0).Rows.Count() - 1

                            strvoucherno = dsGrid.Tables(0).Rows(i).Item("hdnaccdet")
                            ' Each bill's hdnaccdet cell is its own XML document with an ITEMDET
                            ' table of account rows.
                            dssub = objthedll.FnXMLToDS(strvoucherno, "")

                            If i = 0 Then
                                ' The first bill's XML is copied whole, which also gives dsnew its
                                ' ITEMDET table and its columns.
                                dsnew = dssub.Copy
                            Else
                                For k = 0 To dssub.Tables(0).Rows.Count() - 1
                                    ' Row count before the Add, which is the index of the row
                                    ' about to be filled; when the first bill supplied rows it is
                                    ' above 0, so FnAssignToDS1 does not try to create the columns
                                    ' again.
                                    Dim rowChkCount As String = dsnew.Tables(0).Rows.Count

                                    Dim expNewRow As DataRow = dsnew.Tables("ITEMDET").NewRow()
                                    dsnew.Tables("ITEMDET").Rows.Add(expNewRow)

                                    For j = 0 To dssub.Tables(0).Columns.Count() - 1

                                        ' Column j of dsnew is filled from column j of the bill's
                                        ' row, so every bill's account XML must list the same
                                        ' columns in the same order.
                                        FnAssignToDS1(dsnew, dsnew.Tables(0).Columns(j).ColumnName, dssub.Tables(0).Rows(k).Item(j), rowChkCount)

                                    Next j

                                Next k
                            End If

                        Next i

                    End If

                    ' Reset once before the loops; after that it is reset only when a matched
                    ' account row has been built.
                    blnApplyPreClose = False
                    StrXMLPost = "" : StrFASPost = ""
                    ' One ReadCommitted transaction under strunqid covers all instruments. It is
                    ' committed once, after both loops, when an FnInsertInstLdgrEntry result is
                    ' "-1"; an instrument whose post fails is listed as failed. Where none
                    ' succeeds, everything is rolled back.
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    ' One pass per instrument; IntHdrCnt mirrors i because the detail, charge and
                    ' opposite builders index ds with it.
                    For i = 0 To ds.Tables(0).Rows.Count - 1
                        IntHdrCnt = CLng(i)

                        ' A new group ID from the IGRP sequence of the operating branch; it
                        ' becomes InsGrpID and FASTxnID of this instrument's ledgers,
                        ' MnLdgrInsGrpID of its opposite ledgers and FASTxnID of its screen rows.
                        strInsGrpID = FnSetAutoNum(strunqid, "IGRP", StrOprBrId)

                        ' CDbl fails on a null CommAmt; the exception reaches the Catch at the end
                        ' and rolls back the whole transaction.
                        dblCommChrg = CDbl(ds.Tables(0).Rows(i).Item("CommAmt"))

                        If ds.Tables(0).Columns.Contains("WaiveOthBnkChrg") Then
                            If Not IsDBNull(ds.Tables(0).Rows(i).Item("WaiveOthBnkChrg")) Then
                                blnWaiveOBChrg = ds.Tables(0).Rows(i).Item("WaiveOthBnkChrg")
                            End If
                        End If
                        If ds.Tables(0).Columns.Contains("OthBnkChrg") Then
                            If Not IsDBNull(ds.Tables(0).Rows(i).Item("OthBnkChrg")) Then
                                dblOBChrg = CDbl(ds.Tables(0).Rows(i).Item("OthBnkChrg"))
                            End If
                        End If

                        ' Emptied per instrument; the account loop below also empties them after
                        ' each row.
                        StrHdrXML = "" : StrOppXML = "" : StrXMLPost = "" : StrFASPost = "" : strScrnXml = ""

                        ' Every flattened account row is visited for every instrument; only rows
                        ' whose BRDID equals the instrument's BRDID are built and posted, and the
                        ' rest only pass through the clean-up at the end of the loop body.
                        For j = 0 To dsnew.Tables(0).Rows.Count - 1

                            ' strAcctBrID and strBRDID are the branch and BRDID that the status
                            ' update after this row's post passes.
                            strAcctBrID = dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink")
                            strBRDID = ds.Tables(0).Rows(i).Item("BRDID_BRS_tBillsReceivDet")
                            ' InstrNo is refreshed for every account row, matched or not, so
                            ' failure paths list the current instrument.
                            InstrNo = ds.Tables(0).Rows(i).Item("InstrNo")
                            strOprID = dsnew.Tables(0).Rows(j).Item("OprtnId")

                            Dim strIntBRDID As Integer
                            Dim strAccBRDID As Integer

                            ' Both BRDIDs are converted to Integer, so they must be numeric; a
                            ' value that does not convert throws and rolls everything back.
                            strIntBRDID = ds.Tables(0).Rows(i).Item("BRDID_BRS_tBillsReceivDet")
                            strAccBRDID = dsnew.Tables(0).Rows(j).Item("BRDID")

                            ' CDbl needs a numeric AcctRealzAmt; a null throws and rolls back the
                            ' whole transaction.
                            dblAcctRealzAmt = CDbl(dsnew.Tables(0).Rows(j).Item("AcctRealzAmt"))
                            blnTxnFlag = (strIntBRDID = strAccBRDID)
                            If strIntBRDID = strAccBRDID Then

                                ' Main-side transaction ID for the account's product type plus
                                ' "TXN"; FnRtnTxnID keeps the old strTxnID unless both of its
                                ' sequence calls return "-1".
                                FnRtnTxnID(strTxnID, strunqid, dsnew.Tables(0).Rows(j).Item("PrdType") & "TXN")

                                ' Exit For leaves only the account loop; the builder has already
                                ' listed the instrument as failed, and the outer loop goes on with
                                ' the next instrument.
                                If FnFormHeaderLdgr(dsxml) = False Then Exit For

                                ' Charges configured for the account's operation, branch, product
                                ' and account on the business date, under "BCHK".
                                strChrgXml = objBnkSys.Fn_SAM_sGetChrgs(strunqid, strMnuID, strOprID, "BCHK", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), dsnew.Tables(0).Rows(j).Item("PrdID"), dsnew.Tables(0).Rows(j).Item("AcctID"), strBusnDt)

                                ' No charge XML yields an empty DataSet, so the whole charge block
                                ' below is skipped and no appropriation split is attached to this
                                ' ledger.
                                If strChrgXml <> "" Then DsByPrd = objTdll.FnXMLToDS(strChrgXml, "") Else DsByPrd = New DataSet

                                If DsByPrd.Tables.Count > 0 Then
                                    If DsByPrd.Tables(0).Rows.Count > 0 Then

                                        For lngChrgRows = 0 To DsByPrd.Tables(0).Rows.Count - 1
                                            ' The first charge's amount is subtracted from the
                                            ' realised amount before the overdue split is requested.
                                            ' Example: realised 10000 with a charge of 250 asks
                                            ' FnGetODAmt to split 9750. Each later charge is taken
                                            ' from the main head of the previous result, unless
                                            ' FnAppendAdjChrgs takes it as already added.
                                            dsChrg = ObjChrgCal.FnChrgRoutine(strunqid, dsnew.Tables(0).Rows(j).Item("PrdID"), DsByPrd.Tables(0).Rows(lngChrgRows).Item("PrdChrgID"), DsByPrd.Tables(0).Rows(lngChrgRows).Item("Amt"), DsByPrd.Tables(0).Rows(lngChrgRows).Item("Yrs"), DsByPrd.Tables(0).Rows(lngChrgRows).Item("Mnths"), DsByPrd.Tables(0).Rows(lngChrgRows).Item("Days"), DsByPrd.Tables(0).Rows(lngChrgRows).Item("CalcDays"))
                                            ' dblPreClose briefly holds this charge's amount; it
                                            ' is derived again after the loop.
                                            dblPreClose = CDbl(dsChrg.Tables(0).Rows(0).Item("ChrgAmt"))
                                            If lngChrgRows = 0 Then
                                                strApprXML = objdal.FnGetODAmt(strunqid, dsnew.Tables(0).Rows(j).Item("AcctID"), dsnew.Tables(0).Rows(j).Item("PrdID"), dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), dblAcctRealzAmt - dblPreClose, dsnew.Tables(0).Rows(j).Item("OprtnId"), strBusnDt, ds.Tables(0).Rows(i).Item("InstrStatDt"), dsnew.Tables(0).Rows(j).Item("OprType"))
                                            Else
                                                ' The Select filters compare text literals, and the
                                                ' (0) index needs a MainHead = 'Y' row in the split;
                                                ' without one an exception ends the whole posting.
                                                If dsApprd.Tables(0).Select("OverDueAmt = '" & dblPreClose & "' AND OptnTypeID = '" & dsChrg.Tables(0).Rows(0).Item("OptnTypeID") & "'").Length = 0 Then dsApprd.Tables(0).Select("MainHead = 'Y'")(0).Item("OptnAmt") -= dblPreClose
                                                strApprXML = dsApprd.GetXml()
                                            End If
                                            ' FnAppendAdjChrgs folds the recalculated charge into
                                            ' the matching rows of that split.
                                            dsApprd = FnAppendAdjChrgs(strunqid, DsByPrd, lngChrgRows, dsnew.Tables(0).Rows(j).Item("PrdID"), strApprXML)
                                            ProcClearDS(dsChrg)
                                        Next
                                        ' Renamed so the attribute XML carries Apprptn and ApprRec
                                        ' names; that XML follows the ledger inside the same
                                        ' <Ledger> element.
                                        dsApprd.DataSetName = "Apprptn"
                                        dsApprd.Tables(0).TableName = "ApprRec"
                                        strApprXML = objthedll.FnXMLInAttrFrmt(dsApprd)

                                    End If

                                    ' Looks for the first OptnTypeID "15" row with a positive
                                    ' OverDueAmt; finding one keeps that row in drPC and switches
                                    ' on the pre-close entries for this account row.
                                    For intRow = 0 To dsApprd.Tables(0).Rows.Count - 1
                                        If dsApprd.Tables(0).Rows(intRow).Item("OptnTypeID") = "15" Then
                                            drPC = dsApprd.Tables(0).Rows(intRow)
                                            dblPreClose = CDbl(drPC.Item("OverDueAmt"))
                                            If dblPreClose > 0 Then
                                                blnApplyPreClose = True
                                                Exit For
                                            End If

                                        End If
                                    Next
                                    ' Without such a row the last charge amount must not reach
                                    ' FnFormDetailLdgr, so dblPreClose is zeroed.
                                    If Not blnApplyPreClose Then dblPreClose = 0
                                    ' ProcClearDS removes the tables before clearing data, so the
                                    ' table holding drPC keeps its rows and FnFormPreCloseChrgDet
                                    ' can still read drPC.
                                    ProcClearDS(dsApprd)

                                End If

                                ' FnFormDetailLdgr asks FnGetODAmt to split the realised amount
                                ' less dblPreClose. Example: realised 10000 and pre-close 300
                                ' split 9700 into detail rows, the pre-close row then adds 300,
                                ' and the opposite detail carries the full 10000.
                                If FnFormDetailLdgr(dsxml) = False Then Exit For


                                ' AndAlso makes the pre-close row conditional; it is appended last
                                ' in DetailLdgr, which the FAS builders rely on.
                                If blnApplyPreClose AndAlso FnFormPreCloseChrgDet(dsxml, drPC) = False Then Exit For
                                strLdgrXml = objthedll.FnXMLInAttrFrmt(dsxml)
                                ' Each main ledger becomes its own <Ledger> element, ledger XML
                                ' first and appropriation XML second.
                                StrHdrXML = StrHdrXML & "<Ledger>" & strLdgrXml & strApprXML & "</Ledger>"

                                ' FnGetFASXml leaves out the last detail row when dblPreClose is
                                ' positive, and FnGetPreCloseFASXml then adds that row with the
                                ' dblPreClose amount.
                                If FnGetFASXml(dsfas) = False Then Exit For
                                If blnApplyPreClose AndAlso FnGetPreCloseFASXml(dsfas) = False Then Exit For

                                'Opposite Ldgr Deailts
                                StrRet = objdal.FnSAM_sGetPrdCatgy(strunqid, dsxml.Tables("DetailLdgr").Rows(0).Item("TxnPrdID"))

                                ' Product category of the screen's BRS product; any status other
                                ' than "-1" lists the instrument and leaves the account loop.
                                If StrRet(0) <> "-1" Then
                                    ProcFailedInstrNo(InstrNo)
                                    Exit For
                                End If

                                ' Slot 2 carries the product type that names the opposite
                                ' transaction-ID sequence; the call reuses the shared StrRet
                                ' array.
                                strPrdType = StrRet(2)

                                ' strTxnID is overwritten, so the opposite header and detail carry
                                ' their own ID while the main ledger already holds the earlier one
                                ' in dsxml.
                                FnRtnTxnID(strTxnID, strunqid, strPrdType + "TXN")

                                ' Both opposite builders read dsxml, which is why dsxml is cleared
                                ' only after them.
                                If FnFormOppHeaderLdgr(dsOppxml) = False Then Exit For
                                If FnFormOppDetailLedger(dsOppxml) = False Then Exit For

                                strLdgrXml = objthedll.FnXMLInAttrFrmt(dsOppxml)

                                StrOppXML = StrOppXML & "<Ledger>" & strLdgrXml & "</Ledger>"

                                If FnGetFASOppXml(dsfas) = False Then Exit For

                                ' One ITEMDET element per built account row, stamped with the
                                ' operating branch, business date, user, creation date and group
                                ' ID.
                                strScrnXml = strScrnXml & "<ITEMDET" & " BrID=" & Chr(34) & StrOprBrId & Chr(34) & " BusnDt=" & Chr(34) & strBusnDt & Chr(34) & " CrtdBy=" & Chr(34) & strUsrID & Chr(34) & " CrtdDt=" & Chr(34) & strCrtdDt & Chr(34) & " FASTxnID=" & Chr(34) & strInsGrpID & Chr(34) & " />"


                                ' Reset so the next matched row does not inherit this row's
                                ' amounts, pre-close switch or appropriation XML.
                                dblAcctRealzAmt = 0 : dblPreClose = 0 : blnApplyPreClose = False
                                strApprXML = ""
                                ' strOptnTypeCD takes the Amount text of the first opposite detail
                                ' row and is passed as the last argument of FnInsertInstLdgrEntry;
                                ' unmatched rows leave it unchanged.
                                strOptnTypeCD = dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount")
                                ProcClearDS(dsxml) : ProcClearDS(dsOppxml)
                            End If

                            ' Reached for matched rows built without leaving the loop and for
                            ' unmatched rows, where blnTxnFlag is False and nothing is posted.
                            If blnTxnFlag Then
                                'Process Bank Commission Chargrs
                                If dblCommChrg > 0 Then

                                    ' The order matters: FnFormCommLdgr fills dsComm, which
                                    ' FnFormOppCommLdgr and FnFormCommRecpt then read.
                                    If FnFormCommLdgr(dsxml) = False Then Exit For
                                    If FnFormOppCommLdgr(dsOppxml) = False Then Exit For
                                    If FnFormCommRecpt(dsfas) = False Then Exit For

                                    ' VB compares Nothing as an empty string, so strOptnTypeCD is
                                    ' replaced with the commission opposite amount only when it
                                    ' already holds text.
                                    If strOptnTypeCD <> Nothing Then
                                        strOptnTypeCD = dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount")
                                    End If


                                    StrHdrXML = StrHdrXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsxml) & "</Ledger>"

                                    StrOppXML = StrOppXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsOppxml) & "</Ledger>"
                                    ' Clearing lets the other-bank block add HeaderLdgr and
                                    ' DetailLdgr again without a duplicate-name error.
                                    ProcClearDS(dsxml) : ProcClearDS(dsOppxml)
                                End If

                                'Process Other Bank Chargrs
                                If blnWaiveOBChrg = "Y" And dblOBChrg > 0 Then

                                    If FnFormOBChrgLdgr(dsxml) = False Then Exit For
                                    If FnFormOppOBChrgLdgr(dsOppxml) = False Then Exit For
                                    If FnFormOBRecpt(dsfas) = False Then Exit For

                                    If strOptnTypeCD <> Nothing Then
                                        strOptnTypeCD = dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount")
                                    End If


                                    StrHdrXML = StrHdrXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsxml) & "</Ledger>"

                                    StrOppXML = StrOppXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsOppxml) & "</Ledger>"
                                End If

                                StrXMLPost = StrHdrXML & StrOppXML  'XML to be posted to tXiLdRX and tXiLdDX
                                StrFASPost = objthedll.FnXMLInAttrFrmt(dsfas)   'XML to be posted to tFGL and tFAS
                                ' Holds only this row's element, because strScrnXml is emptied
                                ' after every account row.
                                strScrnXml = "<NewDataSet>" & strScrnXml & "</NewDataSet>"

                                'Call Instrument Ldgr Org Systenm's Main Function to post onto DAL

                                Dim Param As String
                                'Call Validation 
                                Param = "<BRLedger>" & StrXMLPost & "</BRLedger>"
                                ' Validation runs on the combined ledger XML with the "A" flag; a
                                ' status other than "-1" returns at once with its message, before
                                ' commit or rollback, and the Finally block closes the connection.
                                StrLclRet = objBRVld.FnBrValidation(strMnuID, Param, "A", strunqid, strlang, AllowOverride, _ScrXmlSchema, strCrtdDt, strUsrID, "BO", StrOprBrId)
                                If StrLclRet(0) <> "-1" Then
                                    StrErrMsg = StrLclRet(1)
                                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                    Return StrLclRet
                                End If
                                ' Posts ledgers, FAS lines and screen rows in the open
                                ' transaction; slots 1 and 2 of a successful result feed the P023
                                ' and P042 messages.
                                StrRetLcl = objILP.FnInsertInstLdgrEntry(strunqid, StrXMLPost, "", StrFASPost, strScrnXml, "MT", strlang, StrErrMsg, True, strMnuID, strOptnTypeCD)
                                ' A failed post is listed as failed and leaves only this
                                ' instrument's account loop; the outer loop goes on to the next
                                ' instrument. It decides commit or rollback only while no post has
                                ' succeeded.
                                If StrRetLcl(0) = "-1" OrElse StrRtnILP(0) <> "-1" Then StrRtnILP = StrRetLcl
                                If StrRetLcl(0) <> "-1" Then ProcFailedInstrNo(InstrNo) : Exit For
                                ' Updates the instrument status for this account branch and BRDID,
                                ' only after a successful post.
                                objdal.FnBRS_sUpdInstrStatus(strunqid, strAcctBrID, strBRDID)
                            End If

                            ' Runs for every account row, matched or not, so each row starts with
                            ' empty datasets and XML.
                            ProcClearDS(dsxml) : ProcClearDS(dsOppxml) : ProcClearDS(dsfas) : ProcClearDS(dsfas2)
                            StrXMLPost = "" : StrFASPost = "" : StrHdrXML = "" : StrOppXML = "" : strScrnXml = ""
                        Next
                    Next


                    ' The last successful FnInsertInstLdgrEntry result decides here, or the last
                    ' failure where none succeeded.
                    If StrRtnILP(0) = "-1" Then
                        ' Success messages: P020, then P023 with slot 1 of the result, then P042
                        ' with slot 2 when that is not "0".
                        StrLclRet(0) = StrRtnILP(0)

                        Dim StrParam As String
                        StrParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrRtnILP(1).ToString, objTdll.FNReadResource("P023", strlang, "MSG"))
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objTdll.FNReadResource("P020", strlang, "MSG"), "")
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P023", "Process", StrParam, "")

                        If StrRtnILP(2) <> "0" Then
                            Dim StrParam1 As String
                            StrParam1 = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrRtnILP(2).ToString, objTdll.FNReadResource("P042", strlang, "MSG"))
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P042", "Process", StrParam1, "")
                        End If

                        ' The only commit in the method; everything posted for every instrument
                        ' under strunqid is committed together.
                        objDATxn.FuncCommitTransaction(strunqid)

                    Else
                        ' No successful post: the last failure's text replaces the messages,
                        ' InstrNo, which still holds the number read for the last account row
                        ' examined, is listed, and the transaction is rolled back.
                        StrErrMsg = StrRtnILP(1)
                        ProcFailedInstrNo(InstrNo)
                        objDATxn.FuncRollbackTransaction(strunqid)
                    End If
            End Select

            ' Runs for any mode. With failures the P037 message lists them; otherwise the four
            ' fields are blanked so the returned screen comes back empty.
            If StrInstrNo <> "" Then
                StrErrMsg1 = objTdll.FNReadResource("P037", strlang, "MSG")
                strFailMsg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrInstrNo, StrErrMsg1)

                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P037", "PROCESS", strFailMsg, "")
            Else
                dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSPrdId") = ""
                dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSAcctID") = ""
                dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("InstrDepDt") = ""
                dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdStatUpd_GrdXml") = ""

            End If
            ' StrLclRet(0) is set only on the commit path; on other paths it keeps the value left
            ' by an earlier assignment on this instance.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            Return StrLclRet
        Catch ex As Exception
            ' Rolls back everything under strunqid and rethrows; the caller receives no screen
            ' XML.
            objDATxn.FuncRollbackTransaction(strunqid)
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
            ' Clears the shared datasets so the next call on this instance starts without leftover
            ' tables.
            ProcClearDS(dsxml) : ProcClearDS(dsOppxml) : ProcClearDS(dsfas)
            ProcClearDS(ds) : ProcClearDS(dsnew)
            StrXMLPost = "" : StrFASPost = ""
        End Try
    End Function

    ''' <summary>
    ''' Adds InstrNo to the comma-separated StrInstrNo without checking for repeats, so "C1" then
    ''' "C2" give "C1,C2", and clears blnTxnFlag so the posting block is skipped for the row.
    ''' </summary>
    Private Sub ProcFailedInstrNo(ByVal InstrNo As String)

        If StrInstrNo = "" Then
            StrInstrNo = StrInstrNo & InstrNo
        Else
            StrInstrNo = StrInstrNo & "," & InstrNo
        End If
        blnTxnFlag = False
    End Sub

    ''' <summary>
    ''' Recalculates charge intChrg of DsChrg and folds it into the appropriation split in
    ''' StrApprXML. For each split row it looks for a row of the same account, branch and product
    ''' whose OverDueAmt already equals the charge with a matching OptnTypeID; when none exists and
    ''' the current row has the charge's OptnTypeID, the charge is added to OptnAmt and OverDueAmt
    ''' and PendAmt is zeroed. Example: OptnAmt 500, OverDueAmt 500 and a charge of 250 give 750,
    ''' 750 and 0. StrApprXML itself is not changed.
    ''' </summary>
    Private Function FnAppendAdjChrgs(ByVal StrUnqID As String, ByVal DsChrg As DataSet, ByVal intChrg As Integer, ByVal StrPrdID As String, ByRef StrApprXML As String) As DataSet
        Try
            Dim dsApprd As New DataSet, DsTmp As New DataSet
            Dim dvAppr As DataView, lngrow As Integer, strfilter As String
            Dim strTemp As String
            strTemp = StrApprXML
            dsApprd = ObjChrgCal.FnChrgRoutine(StrUnqID, StrPrdID, DsChrg.Tables(0).Rows(intChrg).Item("PrdChrgID"), DsChrg.Tables(0).Rows(intChrg).Item("Amt"), DsChrg.Tables(0).Rows(intChrg).Item("Yrs"), DsChrg.Tables(0).Rows(intChrg).Item("Mnths"), DsChrg.Tables(0).Rows(intChrg).Item("Days"), DsChrg.Tables(0).Rows(intChrg).Item("CalcDays"))
            DsTmp = objTdll.FnXMLToDS(strTemp, "")
            For lngrow = 0 To DsTmp.Tables(0).Rows.Count - 1
                dvAppr = New DataView(DsTmp.Tables(0))
                strfilter = "AcctID='" & DsTmp.Tables(0).Rows(lngrow).Item("AcctID") & "' and BrID='" & DsTmp.Tables(0).Rows(lngrow).Item("BrID") & "' And PrdID='" & DsTmp.Tables(0).Rows(lngrow).Item("PrdID") & "' AND OverDueAmt='" & CDbl(dsApprd.Tables(0).Rows(0).Item("ChrgAmt")) & "' AND OptnTypeID='" & dsApprd.Tables(0).Rows(0).Item("OptnTypeID") & "'"
                ' The filter is applied to the table's default view, which sees the changes
                ' already made earlier in this loop.
                dvAppr.Table.DefaultView.RowFilter = strfilter
                If dvAppr.Table.DefaultView.Count = 0 Then
                    If dsApprd.Tables(0).Rows(0).Item("OptnTypeID") = DsTmp.Tables(0).Rows(lngrow).Item("OptnTypeID") Then
                        DsTmp.Tables(0).Rows(lngrow).Item("OptnAmt") = CDbl(DsTmp.Tables(0).Rows(lngrow).Item("OptnAmt")) + CDbl(dsApprd.Tables(0).Rows(0).Item("ChrgAmt"))
                        DsTmp.Tables(0).Rows(lngrow).Item("OverDueAmt") = CDbl(DsTmp.Tables(0).Rows(lngrow).Item("OverDueAmt")) + CDbl(dsApprd.Tables(0).Rows(0).Item("ChrgAmt"))
                        DsTmp.Tables(0).Rows(lngrow).Item("PendAmt") = 0
                    End If
                End If
            Next
            Return DsTmp
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Removes the tables before clearing data, so the DataSet can take tables named HeaderLdgr,
    ''' DetailLdgr or TransactionDetails again; Tables.Add with a name already present would throw.
    ''' </summary>
    Private Sub ProcClearDS(ByRef DS As DataSet)
        DS.Tables.Clear()
        DS.Clear()
    End Sub

    ''' <summary>
    ''' Adds a one-row HeaderLdgr table to dsxml, one string column per field, for account row j of
    ''' instrument i with the current strTxnID and group ID. FnAssignToDS2 writes to table 0, so
    ''' dsxml must be empty on entry; a repeated column, a null source value or a missing source
    ''' column throws and is turned into False with the instrument listed as failed.
    ''' </summary>
    Private Function FnFormHeaderLdgr(ByRef dsxml As DataSet) As Boolean
        Dim dcDtlTmp As DataColumnCollection
        Dim drDtlLdgr As DataRow

        Try

            dsxml.Tables.Add("HeaderLdgr")
            drDtlLdgr = dsxml.Tables("HeaderLdgr").NewRow           ' Create a new Row
            dsxml.Tables("HeaderLdgr").Rows.Add(drDtlLdgr)        ' Add the new Row to the Data Table
            dcDtlTmp = dsxml.Tables("HeaderLdgr").Columns()

            With dcDtlTmp
                FnAssignToDS2(dsxml, "BrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 0)
                FnAssignToDS2(dsxml, "PrdID", dsnew.Tables(0).Rows(j).Item("PrdID"), 0)
                FnAssignToDS2(dsxml, "AcctID", dsnew.Tables(0).Rows(j).Item("AcctID"), 0)
                FnAssignToDS2(dsxml, "OprBrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 0)
                FnAssignToDS2(dsxml, "TxnID", strTxnID, 0)
                FnAssignToDS2(dsxml, "FASTxnID", strInsGrpID, 0)
                FnAssignToDS2(dsxml, "InsGrpID", strInsGrpID, 0)
                FnAssignToDS2(dsxml, "JVNo", ds.Tables(0).Rows(i).Item("JVNo"), 0)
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
                FnAssignToDS2(dsxml, "HdrUnqID", 1, 0)
                FnAssignToDS2(dsxml, "MnLdgrInsGrpID", 0, 0)
                FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", 0, 0)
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
                FnFormHeaderLdgr = True
            End With

        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            FnFormHeaderLdgr = False
        End Try
    End Function

    ''' <summary>
    ''' Builds the main DetailLdgr rows: it fetches the GL head details for the operation under
    ''' "BCHK", keeps their settlement option ID and name, and asks FnGetODAmt to split the realised
    ''' amount less dblPreClose. Each split row with a positive OptnAmt becomes one detail row.
    ''' Example: a split of 9000, 0 and 700 gives two rows with TxnIDSubSlNo 1 and 2. It succeeds
    ''' only when at least one row was written; otherwise, and on a failed lookup or exception, the
    ''' instrument is listed as failed.
    ''' </summary>
    Private Function FnFormDetailLdgr(ByRef dsxml As DataSet) As Boolean
        Dim dcDtlTmp As DataColumnCollection
        Dim drDtlLdgr As DataRow
        Dim cnt As Integer
        Try
            Dim dsact As New DataSet, DsByPrd As New DataSet
            Dim dblOptnAmt As Double, strGLHeadName As String, strGLHeadID As String, strGLTxnType As String
            Dim strOprID As String

            Dim strOptnType As String, strOptnTypeID As String
            Dim rowcnt As Integer, strQuery As String
            Dim StrRet(2) As String
            Dim dblsetresult As Double

            ' Incremented before the lookups, so a failed attempt still uses up a serial.
            InsGrpSlNo = InsGrpSlNo + 1

            dblsetresult = dblAcctRealzAmt - dblPreClose

            StrRet = objdal.FnGetGLHeadDetl(strunqid, dsnew.Tables(0).Rows(j).Item("OprtnId"), "BCHK", dsnew.Tables(0).Rows(j).Item("PrdID"))

            If StrRet(0) = "-1" Then
                dsact = objTdll.FnXMLToDS(StrRet(1), "")
                SetlmntID = dsact.Tables(0).Rows(0)("SetlmntOptnID")
                SetlmntOptnName = dsact.Tables(0).Rows(0)("SetlmntOptnName")
                ' Added after HeaderLdgr, so it is table 1, which the FnAssignToDS3 calls below
                ' address.
                dsxml.Tables.Add("DetailLdgr")

                strQuery = objdal.FnGetODAmt(strunqid, dsnew.Tables(0).Rows(j).Item("AcctID"), dsnew.Tables(0).Rows(j).Item("PrdID"), dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), dblsetresult, dsnew.Tables(0).Rows(j).Item("OprtnId"), strBusnDt, ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), dsnew.Tables(0).Rows(j).Item("OprType"))
                DsByPrd = objTdll.FnXMLToDS(strQuery, "")

                For rowcnt = 0 To DsByPrd.Tables(0).Rows.Count - 1
                    dblOptnAmt = CDbl(DsByPrd.Tables(0).Rows(rowcnt).Item("OptnAmt"))
                    If dblOptnAmt > 0 Then
                        strOptnTypeID = DsByPrd.Tables(0).Rows(rowcnt).Item("OptnTypeID")
                        strOptnType = DsByPrd.Tables(0).Rows(rowcnt).Item("OptnType")
                        strGLHeadName = DsByPrd.Tables(0).Rows(rowcnt).Item("GLHeadName")
                        strGLHeadID = DsByPrd.Tables(0).Rows(rowcnt).Item("GLHeadID")
                        strGLTxnType = DsByPrd.Tables(0).Rows(rowcnt).Item("GLHeadIDCD")
                        strOprID = dsnew.Tables(0).Rows(j).Item("OprtnId")

                        drDtlLdgr = dsxml.Tables("DetailLdgr").NewRow           ' Create a new Row
                        dsxml.Tables("DetailLdgr").Rows.Add(drDtlLdgr)        ' Add the new Row to the Data Table
                        dcDtlTmp = dsxml.Tables("DetailLdgr").Columns()


                        With dcDtlTmp
                            ' cnt is the index of the row just added; it is 0 only for the first
                            ' row, which is when FnAssignToDS3 creates the columns.
                            FnAssignToDS3(dsxml, "TxnIDSubSlNo", dsxml.Tables("DetailLdgr").Rows.Count, 1, cnt)
                            FnAssignToDS3(dsxml, "OptnType", strOptnType, 1, cnt)
                            FnAssignToDS3(dsxml, "OptnTypeID", strOptnTypeID, 1, cnt)
                            FnAssignToDS3(dsxml, "OptnName", strGLHeadName, 1, cnt)
                            FnAssignToDS3(dsxml, "OptnID", strGLHeadID, 1, cnt)
                            FnAssignToDS3(dsxml, "SetlmntID", dsact.Tables(0).Rows(0)("SetlmntOptnID"), 1, cnt)
                            FnAssignToDS3(dsxml, "SetlmntOptnName", dsact.Tables(0).Rows(0)("SetlmntOptnName"), 1, cnt)
                            FnAssignToDS3(dsxml, "Amount", dblOptnAmt, 1, cnt)
                            FnAssignToDS3(dsxml, "TxnID", strTxnID, 1, cnt)
                            FnAssignToDS3(dsxml, "FASTxnID", strInsGrpID, 1, cnt)
                            FnAssignToDS3(dsxml, "ContraOprtnID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 1, cnt)
                            FnAssignToDS3(dsxml, "TxnBrID", strTxnBrID, 1, cnt)
                            FnAssignToDS3(dsxml, "TxnPrdID", strTxnPrdID, 1, cnt)
                            FnAssignToDS3(dsxml, "TxnACNo", strTxnAcctID, 1, cnt)
                            FnAssignToDS3(dsxml, "TxnJVNo", ds.Tables(0).Rows(IntHdrCnt).Item("JVNo"), 1, cnt)
                            FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo"), 1, cnt)
                            FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrDt"), 1, cnt)
                            FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk"), 1, cnt)
                            FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr"), 1, cnt)
                            FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, cnt)
                            FnAssignToDS3(dsxml, "ValueDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, cnt)
                            FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, cnt)
                            FnAssignToDS3(dsxml, "Narration", " ", 1, cnt)
                            FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat"), 1, cnt)
                            FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, cnt)
                            FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, cnt)
                            FnAssignToDS3(dsxml, "HdrUnqID", 2, 1, cnt)
                            FnAssignToDS3(dsxml, "InsGrpSlNo", InsGrpSlNo, 1, cnt)
                            FnAssignToDS3(dsxml, "MnLdgrInsGrpID", 0, 1, cnt)
                            FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", 0, 1, cnt)
                            FnAssignToDS3(dsxml, "Ldgr", dsnew.Tables(0).Rows(j).Item("PrdType"), 1, cnt)
                            FnAssignToDS3(dsxml, "TxnType", strGLTxnType, 1, cnt)
                        End With
                        cnt = cnt + 1

                    End If

                Next
                If cnt > 0 Then
                    FnFormDetailLdgr = True
                Else
                    ProcFailedInstrNo(InstrNo)
                    FnFormDetailLdgr = False
                End If

            Else
                ProcFailedInstrNo(InstrNo)
                FnFormDetailLdgr = False
            End If
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            FnFormDetailLdgr = False
        End Try

    End Function

    ''' <summary>
    ''' Builds the commission's main header and detail in dsxml from FnFrameBRSComm with purpose
    ''' "BRSComm", the screen's BRS product, dblCommChrg and the group ID. Table 0 of the result
    ''' must hold more than one row: row 0 fills this header and row 1 is read later by
    ''' FnFormOppCommLdgr. Table 1 row 0 fills the detail, whose Amount is dblCommChrg. Any
    ''' shortfall or exception lists the instrument as failed and returns False.
    ''' </summary>
    Private Function FnFormCommLdgr(ByRef dsxml As DataSet) As Boolean
        Dim dcDtlTmp As DataColumnCollection
        Dim drDtlLdgr As DataRow, drComm As DataRow
        Dim strBrID As String, strPrdID As String
        Dim strPurpose As String
        Try

            dsxml.Tables.Add("HeaderLdgr")
            drDtlLdgr = dsxml.Tables("HeaderLdgr").NewRow           ' Create a new Row
            dsxml.Tables("HeaderLdgr").Rows.Add(drDtlLdgr)        ' Add the new Row to the Data Table
            dcDtlTmp = dsxml.Tables("HeaderLdgr").Columns()
            ' Branch from dsnew row 0, the first flattened account row, not from row j.
            strBrID = dsnew.Tables(0).Rows(0).Item("BRID_BRS_tInstrAcctLink")
            strPrdID = strTxnPrdID
            strPurpose = "BRSComm"
            ' strxml is reused here; the grid XML it held earlier in FnSetToDB has already been
            ' parsed.
            strxml = objdal.FnFrameBRSComm(strunqid, strBrID, strPrdID, dblCommChrg, strBusnDt, strUsrID, strPurpose, strInsGrpID)
            dsComm = objTdll.FnXMLToDS(strxml, "")
            If dsComm.Tables.Count > 0 Then
                If dsComm.Tables(0).Rows.Count > 1 Then
                    drComm = dsComm.Tables(0).Rows(0)
                    With dcDtlTmp
                        FnAssignToDS2(dsxml, "BrID", drComm.Item("BrID"), 0)
                        FnAssignToDS2(dsxml, "PrdID", drComm.Item("PrdID"), 0)
                        FnAssignToDS2(dsxml, "AcctID", drComm.Item("AcctID"), 0)
                        FnAssignToDS2(dsxml, "OprBrID", drComm.Item("OprBrID"), 0)
                        FnAssignToDS2(dsxml, "TxnID", drComm.Item("TxnID"), 0)
                        FnAssignToDS2(dsxml, "FASTxnID", drComm.Item("FASTxnID"), 0)
                        FnAssignToDS2(dsxml, "InsGrpID", drComm.Item("InsGrpID"), 0)
                        FnAssignToDS2(dsxml, "JVNo", "", 0)
                        FnAssignToDS2(dsxml, "OprType", drComm.Item("OprType"), 0)
                        FnAssignToDS2(dsxml, "OprID", drComm.Item("OprID"), 0)
                        FnAssignToDS2(dsxml, "BusnsDt", strBusnDt, 0)
                        FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                        FnAssignToDS2(dsxml, "CyFK", "INR", 0)
                        FnAssignToDS2(dsxml, "LstApprvdBy", strUsrID, 0)
                        FnAssignToDS2(dsxml, "LstApprvdDt", strCrtdDt, 0)
                        FnAssignToDS2(dsxml, "Approve", "0", 0)
                        FnAssignToDS2(dsxml, "Reject", "N", 0)
                        FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
                        FnAssignToDS2(dsxml, "HdrUnqID", 1, 0)
                        FnAssignToDS2(dsxml, "MnLdgrInsGrpID", drComm.Item("MnLdgrInsGrpID"), 0)
                        FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", drComm.Item("MnLdgrInsGrpSlNo"), 0)
                        FnAssignToDS2(dsxml, "FrmIDH", drComm.Item("FrmIDH"), 0)
                        FnAssignToDS2(dsxml, "Ldgr", drComm.Item("Ldgr"), 0)
                        FnAssignToDS2(dsxml, "TxnSrc", drComm.Item("TxnSrc"), 0)
                        FnAssignToDS2(dsxml, "CrtdDt", strCrtdDt, 0)
                        FnAssignToDS2(dsxml, "CrtdBy", strUsrID, 0)
                        FnAssignToDS2(dsxml, "RVersion", "", 0)
                        FnAssignToDS2(dsxml, "SunRevBrId", "", 0)
                        FnAssignToDS2(dsxml, "SunRevBusnsDt", "", 0)
                        FnAssignToDS2(dsxml, "SunRevTxnId", "", 0)
                        FnAssignToDS2(dsxml, "SunReversed", "", 0)
                    End With

                    ' Now Create Detail Ledger 1
                    dsxml.Tables.Add("DetailLdgr")
                    drDtlLdgr = dsxml.Tables("DetailLdgr").NewRow           ' Create a new Row
                    dsxml.Tables("DetailLdgr").Rows.Add(drDtlLdgr)        ' Add the new Row to the Data Table
                    dcDtlTmp = dsxml.Tables("DetailLdgr").Columns()
                    drComm = dsComm.Tables(1).Rows(0)
                    With dcDtlTmp
                        FnAssignToDS3(dsxml, "TxnIDSubSlNo", 1, 1, 0)
                        FnAssignToDS3(dsxml, "OptnType", drComm.Item("OptnType"), 1, 0)
                        FnAssignToDS3(dsxml, "OptnTypeID", drComm.Item("OptnTypeID"), 1, 0)
                        FnAssignToDS3(dsxml, "OptnName", "", 1, 0)
                        FnAssignToDS3(dsxml, "OptnID", drComm.Item("GLHeadID"), 1, 0)
                        FnAssignToDS3(dsxml, "SetlmntID", drComm.Item("SetlmntID"), 1, 0)
                        FnAssignToDS3(dsxml, "SetlmntOptnName", drComm.Item("SetlmntOptnName"), 1, 0)
                        FnAssignToDS3(dsxml, "Amount", dblCommChrg, 1, 0)
                        FnAssignToDS3(dsxml, "TxnID", drComm.Item("TxnID"), 1, 0)
                        FnAssignToDS3(dsxml, "FASTxnID", drComm.Item("FASTxnID"), 1, 0)
                        FnAssignToDS3(dsxml, "ContraOprtnID", drComm.Item("ContraOprtnID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnBrID", drComm.Item("TxnBrID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnPrdID", drComm.Item("TxnPrdID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnACNo", drComm.Item("TxnACNo"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnJVNo", drComm.Item("TxnJVNo"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrDt"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, 0)
                        FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, 0)
                        FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, 0)
                        FnAssignToDS3(dsxml, "Narration", " ", 1, 0)
                        FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat"), 1, 0)
                        FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                        FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, 0)
                        FnAssignToDS3(dsxml, "HdrUnqID", drComm.Item("HdrUnqID"), 1, 0)
                        FnAssignToDS3(dsxml, "InsGrpSlNo", drComm.Item("InsGrpSlNo"), 1, 0)
                        FnAssignToDS3(dsxml, "MnLdgrInsGrpID", drComm.Item("MnLdgrInsGrpID"), 1, 0)
                        FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", drComm.Item("MnLdgrInsGrpSlNo"), 1, 0)
                        FnAssignToDS3(dsxml, "Ldgr", drComm.Item("Ldgr"), 1, 0)
                        ' Unlike the rows of FnFormDetailLdgr, the commission detail carries the
                        ' instrument's BRDID.
                        FnAssignToDS3(dsxml, "BRDID", ds.Tables(0).Rows(IntHdrCnt).Item("BRDID_BRS_tBillsReceivDet"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnType", drComm.Item("TxnType"), 1, 0)
                    End With
                    FnFormCommLdgr = True
                Else
                    ProcFailedInstrNo(InstrNo)
                    FnFormCommLdgr = False

                End If
            Else
                ProcFailedInstrNo(InstrNo)
                FnFormCommLdgr = False
            End If
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            FnFormCommLdgr = False

        End Try
    End Function
    ''' <summary>
    ''' Follows FnFormCommLdgr for the other-bank charge: FnFrameBRSComm is called with purpose
    ''' "BRSOthBnkCom", the result stays in dsOBChrg for FnFormOppOBChrgLdgr and FnFormOBRecpt, and
    ''' the detail Amount is dblOBChrg. Table 0 must hold more than one row, otherwise the
    ''' instrument is listed as failed.
    ''' </summary>
    Private Function FnFormOBChrgLdgr(ByRef dsxml As DataSet) As Boolean
        Dim dcDtlTmp As DataColumnCollection
        Dim drDtlLdgr As DataRow, drOBChrg As DataRow
        Dim strBrID As String, strPrdID As String
        Dim strPurpose As String
        Try

            dsxml.Tables.Add("HeaderLdgr")
            drDtlLdgr = dsxml.Tables("HeaderLdgr").NewRow           ' Create a new Row
            dsxml.Tables("HeaderLdgr").Rows.Add(drDtlLdgr)        ' Add the new Row to the Data Table
            dcDtlTmp = dsxml.Tables("HeaderLdgr").Columns()

            strBrID = dsnew.Tables(0).Rows(0).Item("BRID_BRS_tInstrAcctLink")
            strPrdID = strTxnPrdID
            strPurpose = "BRSOthBnkCom"
            strxml = objdal.FnFrameBRSComm(strunqid, strBrID, strPrdID, dblCommChrg, strBusnDt, strUsrID, strPurpose, strInsGrpID)
            dsOBChrg = objTdll.FnXMLToDS(strxml, "")
            If dsOBChrg.Tables.Count > 0 Then
                If dsOBChrg.Tables(0).Rows.Count > 1 Then
                    drOBChrg = dsOBChrg.Tables(0).Rows(0)
                    With dcDtlTmp
                        FnAssignToDS2(dsxml, "BrID", drOBChrg.Item("BrID"), 0)
                        FnAssignToDS2(dsxml, "PrdID", drOBChrg.Item("PrdID"), 0)
                        FnAssignToDS2(dsxml, "AcctID", drOBChrg.Item("AcctID"), 0)
                        FnAssignToDS2(dsxml, "OprBrID", drOBChrg.Item("OprBrID"), 0)
                        FnAssignToDS2(dsxml, "TxnID", drOBChrg.Item("TxnID"), 0)
                        FnAssignToDS2(dsxml, "FASTxnID", drOBChrg.Item("FASTxnID"), 0)
                        FnAssignToDS2(dsxml, "InsGrpID", drOBChrg.Item("InsGrpID"), 0)
                        FnAssignToDS2(dsxml, "JVNo", "", 0)
                        FnAssignToDS2(dsxml, "OprType", drOBChrg.Item("OprType"), 0)
                        FnAssignToDS2(dsxml, "OprID", drOBChrg.Item("OprID"), 0)
                        FnAssignToDS2(dsxml, "BusnsDt", strBusnDt, 0)
                        FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                        FnAssignToDS2(dsxml, "CyFK", "INR", 0)
                        FnAssignToDS2(dsxml, "LstApprvdBy", strUsrID, 0)
                        FnAssignToDS2(dsxml, "LstApprvdDt", strCrtdDt, 0)
                        FnAssignToDS2(dsxml, "Approve", "0", 0)
                        FnAssignToDS2(dsxml, "Reject", "N", 0)
                        FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
                        FnAssignToDS2(dsxml, "HdrUnqID", 1, 0)
                        FnAssignToDS2(dsxml, "MnLdgrInsGrpID", drOBChrg.Item("MnLdgrInsGrpID"), 0)
                        FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", drOBChrg.Item("MnLdgrInsGrpSlNo"), 0)
                        FnAssignToDS2(dsxml, "FrmIDH", drOBChrg.Item("FrmIDH"), 0)
                        FnAssignToDS2(dsxml, "Ldgr", drOBChrg.Item("Ldgr"), 0)
                        FnAssignToDS2(dsxml, "TxnSrc", drOBChrg.Item("TxnSrc"), 0)
                        FnAssignToDS2(dsxml, "CrtdDt", strCrtdDt, 0)
                        FnAssignToDS2(dsxml, "CrtdBy", strUsrID, 0)
                        FnAssignToDS2(dsxml, "RVersion", "", 0)
                        FnAssignToDS2(dsxml, "SunRevBrId", "", 0)
                        FnAssignToDS2(dsxml, "SunRevBusnsDt", "", 0)
                        FnAssignToDS2(dsxml, "SunRevTxnId", "", 0)
                        FnAssignToDS2(dsxml, "SunReversed", "", 0)
                    End With

                    ' Now Create Detail Ledger 1
                    dsxml.Tables.Add("DetailLdgr")
                    drDtlLdgr = dsxml.Tables("DetailLdgr").NewRow           ' Create a new Row
                    dsxml.Tables("DetailLdgr").Rows.Add(drDtlLdgr)        ' Add the new Row to the Data Table
                    dcDtlTmp = dsxml.Tables("DetailLdgr").Columns()
                    drOBChrg = dsOBChrg.Tables(1).Rows(0)
                    With dcDtlTmp
                        FnAssignToDS3(dsxml, "TxnIDSubSlNo", 1, 1, 0)
                        FnAssignToDS3(dsxml, "OptnType", drOBChrg.Item("OptnType"), 1, 0)
                        FnAssignToDS3(dsxml, "OptnTypeID", drOBChrg.Item("OptnTypeID"), 1, 0)
                        FnAssignToDS3(dsxml, "OptnName", "", 1, 0)
                        FnAssignToDS3(dsxml, "OptnID", drOBChrg.Item("GLHeadID"), 1, 0)
                        FnAssignToDS3(dsxml, "SetlmntID", drOBChrg.Item("SetlmntID"), 1, 0)
                        FnAssignToDS3(dsxml, "SetlmntOptnName", drOBChrg.Item("SetlmntOptnName"), 1, 0)
                        FnAssignToDS3(dsxml, "Amount", dblOBChrg, 1, 0)
                        FnAssignToDS3(dsxml, "TxnID", drOBChrg.Item("TxnID"), 1, 0)
                        FnAssignToDS3(dsxml, "FASTxnID", drOBChrg.Item("FASTxnID"), 1, 0)
                        FnAssignToDS3(dsxml, "ContraOprtnID", drOBChrg.Item("ContraOprtnID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnBrID", drOBChrg.Item("TxnBrID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnPrdID", drOBChrg.Item("TxnPrdID"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnACNo", drOBChrg.Item("TxnACNo"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnJVNo", drOBChrg.Item("TxnJVNo"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrDt"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, 0)
                        FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, 0)
                        FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, 0)
                        FnAssignToDS3(dsxml, "Narration", " ", 1, 0)
                        FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat"), 1, 0)
                        FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                        FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, 0)
                        FnAssignToDS3(dsxml, "HdrUnqID", drOBChrg.Item("HdrUnqID"), 1, 0)
                        FnAssignToDS3(dsxml, "InsGrpSlNo", drOBChrg.Item("InsGrpSlNo"), 1, 0)
                        FnAssignToDS3(dsxml, "MnLdgrInsGrpID", drOBChrg.Item("MnLdgrInsGrpID"), 1, 0)
                        FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", drOBChrg.Item("MnLdgrInsGrpSlNo"), 1, 0)
                        FnAssignToDS3(dsxml, "Ldgr", drOBChrg.Item("Ldgr"), 1, 0)
                        FnAssignToDS3(dsxml, "TxnType", drOBChrg.Item("TxnType"), 1, 0)
                    End With
                    FnFormOBChrgLdgr = True
                Else
                    ProcFailedInstrNo(InstrNo)
                    FnFormOBChrgLdgr = False

                End If
            Else
                ProcFailedInstrNo(InstrNo)
                FnFormOBChrgLdgr = False
            End If
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            FnFormOBChrgLdgr = False

        End Try
    End Function
    ''' <summary>
    ''' Adds the opposite HeaderLdgr: branch from the main detail's TxnBrID, product and account
    ''' from the screen's BRS fields, the new strTxnID, the group ID as InsGrpID and MnLdgrInsGrpID,
    ''' Ldgr "BRS" and HdrUnqID 2. It reads dsxml's DetailLdgr, so it must run before dsxml is
    ''' cleared. Exceptions list the instrument as failed and return False.
    ''' </summary>
    Private Function FnFormOppHeaderLdgr(ByRef dsOppxml As DataSet) As Boolean
        Dim dcDtlTmp As DataColumnCollection
        Dim drDtlLdgr As DataRow
        Try

            dsOppxml.Tables.Add("HeaderLdgr")
            drDtlLdgr = dsOppxml.Tables("HeaderLdgr").NewRow           ' Create a new Row
            dsOppxml.Tables("HeaderLdgr").Rows.Add(drDtlLdgr)        ' Add the new Row to the Data Table
            dcDtlTmp = dsOppxml.Tables("HeaderLdgr").Columns()

            With dcDtlTmp
                ' Needs row 0 of dsxml's DetailLdgr, which FnFormDetailLdgr guarantees by
                ' returning True only after writing a row.
                FnAssignToDS2(dsOppxml, "BrID", dsxml.Tables("DetailLdgr").Rows(0).Item("TxnBrID"), 0)
                FnAssignToDS2(dsOppxml, "PrdID", strTxnPrdID, 0)
                FnAssignToDS2(dsOppxml, "AcctID", strTxnAcctID, 0)
                FnAssignToDS2(dsOppxml, "OprBrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 0)
                FnAssignToDS2(dsOppxml, "TxnID", strTxnID, 0)
                FnAssignToDS2(dsOppxml, "FASTxnID", strInsGrpID, 0)
                FnAssignToDS2(dsOppxml, "InsGrpID", strInsGrpID, 0)
                FnAssignToDS2(dsOppxml, "JVNo", ds.Tables(0).Rows(i).Item("JVNo"), 0)
                FnAssignToDS2(dsOppxml, "OprType", dsnew.Tables(0).Rows(j).Item("OprType"), 0)
                FnAssignToDS2(dsOppxml, "OprID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 0)
                FnAssignToDS2(dsOppxml, "BusnsDt", strBusnDt, 0)
                FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                FnAssignToDS2(dsOppxml, "LstApprvdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "LstApprvdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "Approve", "Y", 0)
                FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                FnAssignToDS2(dsOppxml, "HdrUnqID", 2, 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", strInsGrpID, 0)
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
                FnFormOppHeaderLdgr = True
            End With

        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            FnFormOppHeaderLdgr = False
        End Try
    End Function

    ''' <summary>
    ''' Adds the single opposite detail row. Its GL head, settlement option and TxnType come from
    ''' the GL head details looked up for the opposite header's OprID, and its Amount is the full
    ''' realised amount, not reduced by dblPreClose. TxnIDSubSlNo is the main DetailLdgr's row
    ''' count. Returns False and lists the instrument when the lookup fails, returns no rows or
    ''' throws.
    ''' </summary>
    Private Function FnFormOppDetailLedger(ByRef dsOppxml As DataSet) As Boolean
        Dim bln As Boolean
        Dim rowcnt As Integer
        Dim dcDtlTmp As DataColumnCollection
        Dim drDtlLdgr As DataRow

        Try
            Dim dsOppdetail As New DataSet

            dsOppxml.Tables.Add("DetailLdgr")
            drDtlLdgr = dsOppxml.Tables("DetailLdgr").NewRow           ' Create a new Row
            dsOppxml.Tables("DetailLdgr").Rows.Add(drDtlLdgr)        ' Add the new Row to the Data Table
            dcDtlTmp = dsOppxml.Tables("DetailLdgr").Columns()

            StrRet = FnGetGLHeadDetl(strunqid, CStr(dsOppxml.Tables("HeaderLdgr").Rows(0).Item("OprID")), "BCHK", strTxnPrdID)

            If StrRet(0) = "-1" Then
                dsOppdetail = objTdll.FnXMLToDS(StrRet(1), "")

                If dsOppdetail.Tables(0).Rows.Count > 0 Then
                    InsGrpSlNo = InsGrpSlNo + 1
                    With dcDtlTmp
                        ' FnAssignToDS2 writes row 0 of table 1 and adds each column once, which
                        ' fits this one-row table.
                        FnAssignToDS2(dsOppxml, "TxnIDSubSlNo", dsxml.Tables("DetailLdgr").Rows.Count, 1)
                        ' rowcnt is never changed, so every read takes the first returned row.
                        FnAssignToDS2(dsOppxml, "OptnType", dsOppdetail.Tables(0).Rows(rowcnt).Item("OptnType"), 1)
                        FnAssignToDS2(dsOppxml, "OptnTypeID", dsOppdetail.Tables(0).Rows(rowcnt).Item("OptnTypeID"), 1)
                        FnAssignToDS2(dsOppxml, "OptnName", dsOppdetail.Tables(0).Rows(rowcnt).Item("GlHeadName"), 1)
                        FnAssignToDS2(dsOppxml, "OptnID", dsOppdetail.Tables(0).Rows(rowcnt).Item("GLHeadId"), 1)
                        FnAssignToDS2(dsOppxml, "SetlmntID", dsOppdetail.Tables(0).Rows(rowcnt).Item("SetlmntOptnID"), 1)
                        FnAssignToDS2(dsOppxml, "SetlmntOptnName", dsOppdetail.Tables(0).Rows(rowcnt).Item("SetlmntOptnName"), 1)
                        FnAssignToDS2(dsOppxml, "Amount", dblAcctRealzAmt, 1)
                        FnAssignToDS2(dsOppxml, "TxnID", strTxnID, 1)
                        FnAssignToDS2(dsOppxml, "FASTxnID", strInsGrpID, 1)
                        FnAssignToDS2(dsOppxml, "ContraOprtnID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 1)
                        FnAssignToDS2(dsOppxml, "BRDID", ds.Tables(0).Rows(i).Item("BRDID_BRS_tBillsReceivDet"), 1)
                        FnAssignToDS2(dsOppxml, "TxnBrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 1)
                        FnAssignToDS2(dsOppxml, "TxnPrdID", dsnew.Tables(0).Rows(j).Item("PrdID"), 1)
                        FnAssignToDS2(dsOppxml, "TxnACNo", dsnew.Tables(0).Rows(j).Item("AcctID"), 1)
                        FnAssignToDS2(dsOppxml, "TxnJVNo", ds.Tables(0).Rows(i).Item("JVNo"), 1)
                        FnAssignToDS2(dsOppxml, "TxnChqNo", ds.Tables(0).Rows(i).Item("InstrNo"), 1)
                        FnAssignToDS2(dsOppxml, "TxnChqDt", ds.Tables(0).Rows(i).Item("InstrDt"), 1)
                        FnAssignToDS2(dsOppxml, "TxnDraweeBnk", ds.Tables(0).Rows(i).Item("DrawnBnk"), 1)
                        FnAssignToDS2(dsOppxml, "TxnDraweeBrn", ds.Tables(0).Rows(i).Item("DrawnBr"), 1)
                        FnAssignToDS2(dsOppxml, "TxnInFavourof", " ", 1)
                        FnAssignToDS2(dsOppxml, "ValueDt", ds.Tables(0).Rows(i).Item("InstrStatDt"), 1)
                        FnAssignToDS2(dsOppxml, "AvailDt", strInputDate, 1)
                        FnAssignToDS2(dsOppxml, "Narration", " ", 1)
                        FnAssignToDS2(dsOppxml, "Realised", ds.Tables(0).Rows(i).Item("InstrStat"), 1)
                        FnAssignToDS2(dsOppxml, "RealisedDt", ds.Tables(0).Rows(i).Item("InstrStatDt"), 1)
                        FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 1)
                        FnAssignToDS2(dsOppxml, "HdrUnqID", 1, 1)
                        FnAssignToDS2(dsOppxml, "InsGrpSlNo", InsGrpSlNo, 1)
                        FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", strInsGrpID, 1)
                        FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", 0, 1)
                        FnAssignToDS2(dsOppxml, "Ldgr", "BRS", 1)
                        FnAssignToDS2(dsOppxml, "TxnType", dsOppdetail.Tables(0).Rows(rowcnt).Item("GlHeadIdCD"), 1)
                    End With
                    bln = True
                End If

                If bln Then
                    FnFormOppDetailLedger = True
                Else
                    ProcFailedInstrNo(InstrNo)
                    FnFormOppDetailLedger = False
                End If

            Else
                ProcFailedInstrNo(InstrNo)
                FnFormOppDetailLedger = False
            End If
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            FnFormOppDetailLedger = False
        End Try

    End Function

    ''' <summary>
    ''' Builds the commission's opposite header and detail from row 1 of dsComm's tables 0 and 1,
    ''' with the detail Amount set to dblCommChrg. It relies on FnFormCommLdgr having just filled
    ''' dsComm for the same instrument; a missing row raises an exception, which lists the
    ''' instrument and returns False.
    ''' </summary>
    Private Function FnFormOppCommLdgr(ByRef dsOppxml As DataSet) As Boolean
        Dim dcDtlTmp As DataColumnCollection
        Dim drDtlLdgr As DataRow, drComm As DataRow
        Try

            dsOppxml.Tables.Add("HeaderLdgr")
            drDtlLdgr = dsOppxml.Tables("HeaderLdgr").NewRow           ' Create a new Row
            dsOppxml.Tables("HeaderLdgr").Rows.Add(drDtlLdgr)        ' Add the new Row to the Data Table
            dcDtlTmp = dsOppxml.Tables("HeaderLdgr").Columns()


            ' Row 1 of table 0 is the opposite header; FnFormCommLdgr required more than one row
            ' there.
            drComm = dsComm.Tables(0).Rows(1)

            With dcDtlTmp
                FnAssignToDS2(dsOppxml, "BrID", drComm.Item("BrID"), 0)
                FnAssignToDS2(dsOppxml, "PrdID", drComm.Item("PrdID"), 0)
                FnAssignToDS2(dsOppxml, "AcctID", drComm.Item("AcctID"), 0)
                FnAssignToDS2(dsOppxml, "OprBrID", drComm.Item("OprBrID"), 0)
                FnAssignToDS2(dsOppxml, "TxnID", drComm.Item("TxnID"), 0)
                FnAssignToDS2(dsOppxml, "FASTxnID", drComm.Item("FASTxnID"), 0)
                FnAssignToDS2(dsOppxml, "InsGrpID", drComm.Item("InsGrpID"), 0)
                FnAssignToDS2(dsOppxml, "JVNo", "", 0)
                FnAssignToDS2(dsOppxml, "OprType", drComm.Item("OprType"), 0)
                FnAssignToDS2(dsOppxml, "OprID", drComm.Item("OprID"), 0)
                FnAssignToDS2(dsOppxml, "BusnsDt", strBusnDt, 0)
                FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                FnAssignToDS2(dsOppxml, "LstApprvdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "LstApprvdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "Approve", "0", 0)
                FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                FnAssignToDS2(dsOppxml, "HdrUnqID", 1, 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", drComm.Item("MnLdgrInsGrpID"), 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", drComm.Item("MnLdgrInsGrpSlNo"), 0)
                FnAssignToDS2(dsOppxml, "FrmIDH", drComm.Item("FrmIDH"), 0)
                FnAssignToDS2(dsOppxml, "Ldgr", drComm.Item("Ldgr"), 0)
                FnAssignToDS2(dsOppxml, "TxnSrc", drComm.Item("TxnSrc"), 0)
                FnAssignToDS2(dsOppxml, "CrtdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "CrtdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "RVersion", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBrId", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBusnsDt", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevTxnId", "", 0)
                FnAssignToDS2(dsOppxml, "SunReversed", "", 0)
            End With

            ' Now Create Detail Ledger 1
            dsOppxml.Tables.Add("DetailLdgr")
            drDtlLdgr = dsOppxml.Tables("DetailLdgr").NewRow           ' Create a new Row
            dsOppxml.Tables("DetailLdgr").Rows.Add(drDtlLdgr)        ' Add the new Row to the Data Table
            dcDtlTmp = dsOppxml.Tables("DetailLdgr").Columns()
            drComm = dsComm.Tables(1).Rows(1)

            With dcDtlTmp
                FnAssignToDS3(dsOppxml, "TxnIDSubSlNo", 1, 1, 0)
                FnAssignToDS3(dsOppxml, "OptnType", drComm.Item("OptnType"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnTypeID", drComm.Item("OptnTypeID"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnName", drComm.Item("GLHeadName"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnID", drComm.Item("GLHeadID"), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntID", drComm.Item("SetlmntID"), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntOptnName", drComm.Item("SetlmntOptnName"), 1, 0)
                FnAssignToDS3(dsOppxml, "Amount", dblCommChrg, 1, 0)
                FnAssignToDS3(dsOppxml, "TxnID", drComm.Item("TxnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "FASTxnID", drComm.Item("FASTxnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "ContraOprtnID", drComm.Item("ContraOprtnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnBrID", drComm.Item("TxnBrID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnPrdID", drComm.Item("TxnPrdID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnACNo", drComm.Item("TxnACNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnJVNo", drComm.Item("TxnJVNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrDt"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnInFavourof", " ", 1, 0)
                FnAssignToDS3(dsOppxml, "ValueDt", strInputDate, 1, 0)
                FnAssignToDS3(dsOppxml, "AvailDt", strInputDate, 1, 0)
                FnAssignToDS3(dsOppxml, "Narration", " ", 1, 0)
                FnAssignToDS3(dsOppxml, "Realised", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat"), 1, 0)
                FnAssignToDS3(dsOppxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                FnAssignToDS3(dsOppxml, "GrdRecStatus", "I", 1, 0)
                FnAssignToDS3(dsOppxml, "HdrUnqID", drComm.Item("HdrUnqID"), 1, 0)
                FnAssignToDS3(dsOppxml, "InsGrpSlNo", drComm.Item("InsGrpSlNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpID", drComm.Item("MnLdgrInsGrpID"), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpSlNo", drComm.Item("MnLdgrInsGrpSlNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "Ldgr", drComm.Item("Ldgr"), 1, 0)
                FnAssignToDS3(dsOppxml, "BRDID", ds.Tables(0).Rows(IntHdrCnt).Item("BRDID_BRS_tBillsReceivDet"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnType", drComm.Item("TxnType"), 1, 0)
            End With
            FnFormOppCommLdgr = True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            FnFormOppCommLdgr = False
        End Try
    End Function

    ''' <summary>
    ''' Builds the other-bank charge's opposite header and detail from row 1 of dsOBChrg's tables 0
    ''' and 1, with the detail Amount set to dblOBChrg; it relies on FnFormOBChrgLdgr having just
    ''' filled dsOBChrg, and an exception lists the instrument and returns False.
    ''' </summary>
    Private Function FnFormOppOBChrgLdgr(ByRef dsOppxml As DataSet) As Boolean
        Dim dcDtlTmp As DataColumnCollection
        Dim drDtlLdgr As DataRow, drOBChrg As DataRow
        Try

            dsOppxml.Tables.Add("HeaderLdgr")
            drDtlLdgr = dsOppxml.Tables("HeaderLdgr").NewRow           ' Create a new Row
            dsOppxml.Tables("HeaderLdgr").Rows.Add(drDtlLdgr)        ' Add the new Row to the Data Table
            dcDtlTmp = dsOppxml.Tables("HeaderLdgr").Columns()


            drOBChrg = dsOBChrg.Tables(0).Rows(1)

            With dcDtlTmp
                FnAssignToDS2(dsOppxml, "BrID", drOBChrg.Item("BrID"), 0)
                FnAssignToDS2(dsOppxml, "PrdID", drOBChrg.Item("PrdID"), 0)
                FnAssignToDS2(dsOppxml, "AcctID", drOBChrg.Item("AcctID"), 0)
                FnAssignToDS2(dsOppxml, "OprBrID", drOBChrg.Item("OprBrID"), 0)
                FnAssignToDS2(dsOppxml, "TxnID", drOBChrg.Item("TxnID"), 0)
                FnAssignToDS2(dsOppxml, "FASTxnID", drOBChrg.Item("FASTxnID"), 0)
                FnAssignToDS2(dsOppxml, "InsGrpID", drOBChrg.Item("InsGrpID"), 0)
                FnAssignToDS2(dsOppxml, "JVNo", "", 0)
                FnAssignToDS2(dsOppxml, "OprType", drOBChrg.Item("OprType"), 0)
                FnAssignToDS2(dsOppxml, "OprID", drOBChrg.Item("OprID"), 0)
                FnAssignToDS2(dsOppxml, "BusnsDt", strBusnDt, 0)
                FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                FnAssignToDS2(dsOppxml, "LstApprvdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "LstApprvdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "Approve", "0", 0)
                FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                FnAssignToDS2(dsOppxml, "HdrUnqID", 1, 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", drOBChrg.Item("MnLdgrInsGrpID"), 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", drOBChrg.Item("MnLdgrInsGrpSlNo"), 0)
                FnAssignToDS2(dsOppxml, "FrmIDH", drOBChrg.Item("FrmIDH"), 0)
                FnAssignToDS2(dsOppxml, "Ldgr", drOBChrg.Item("Ldgr"), 0)
                FnAssignToDS2(dsOppxml, "TxnSrc", drOBChrg.Item("TxnSrc"), 0)
                FnAssignToDS2(dsOppxml, "CrtdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "CrtdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "RVersion", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBrId", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBusnsDt", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevTxnId", "", 0)
                FnAssignToDS2(dsOppxml, "SunReversed", "", 0)
            End With

            ' Now Create Detail Ledger 1
            dsOppxml.Tables.Add("DetailLdgr")
            drDtlLdgr = dsOppxml.Tables("DetailLdgr").NewRow           ' Create a new Row
            dsOppxml.Tables("DetailLdgr").Rows.Add(drDtlLdgr)        ' Add the new Row to the Data Table
            dcDtlTmp = dsOppxml.Tables("DetailLdgr").Columns()
            drOBChrg = dsOBChrg.Tables(1).Rows(1)

            With dcDtlTmp
                FnAssignToDS3(dsOppxml, "TxnIDSubSlNo", 1, 1, 0)
                FnAssignToDS3(dsOppxml, "OptnType", drOBChrg.Item("OptnType"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnTypeID", drOBChrg.Item("OptnTypeID"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnName", drOBChrg.Item("GLHeadName"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnID", drOBChrg.Item("GLHeadID"), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntID", drOBChrg.Item("SetlmntID"), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntOptnName", drOBChrg.Item("SetlmntOptnName"), 1, 0)
                FnAssignToDS3(dsOppxml, "Amount", dblOBChrg, 1, 0)
                FnAssignToDS3(dsOppxml, "TxnID", drOBChrg.Item("TxnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "FASTxnID", drOBChrg.Item("FASTxnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "ContraOprtnID", drOBChrg.Item("ContraOprtnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnBrID", drOBChrg.Item("TxnBrID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnPrdID", drOBChrg.Item("TxnPrdID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnACNo", drOBChrg.Item("TxnACNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnJVNo", drOBChrg.Item("TxnJVNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrDt"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnInFavourof", " ", 1, 0)
                FnAssignToDS3(dsOppxml, "ValueDt", strInputDate, 1, 0)
                FnAssignToDS3(dsOppxml, "AvailDt", strInputDate, 1, 0)
                FnAssignToDS3(dsOppxml, "Narration", " ", 1, 0)
                FnAssignToDS3(dsOppxml, "Realised", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat"), 1, 0)
                FnAssignToDS3(dsOppxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, 0)
                FnAssignToDS3(dsOppxml, "GrdRecStatus", "I", 1, 0)
                FnAssignToDS3(dsOppxml, "HdrUnqID", drOBChrg.Item("HdrUnqID"), 1, 0)
                FnAssignToDS3(dsOppxml, "InsGrpSlNo", drOBChrg.Item("InsGrpSlNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpID", drOBChrg.Item("MnLdgrInsGrpID"), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpSlNo", drOBChrg.Item("MnLdgrInsGrpSlNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "Ldgr", drOBChrg.Item("Ldgr"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnType", drOBChrg.Item("TxnType"), 1, 0)
            End With
            FnFormOppOBChrgLdgr = True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            FnFormOppOBChrgLdgr = False
        End Try
    End Function

    ''' <summary>
    ''' Appends the pre-close row at the end of the main DetailLdgr: option fields from drPC, Amount
    ''' from its OverDueAmt, settlement values kept by FnFormDetailLdgr, and Ldgr "LON". Its index
    ''' is above 0, so no columns are created; every column written here already exists from
    ''' FnFormDetailLdgr, which must therefore run first for the same account row. TxnIDSubSlNo is
    ''' left empty and InsGrpSlNo is 1.
    ''' </summary>
    Private Function FnFormPreCloseChrgDet(ByRef dsxml As DataSet, _
                                            ByVal drPC As DataRow) As Boolean
        Dim dcDtlTmp As DataColumnCollection, drDtlLdgr As DataRow
        Dim rowCnt As Integer
        Try

            rowCnt = dsxml.Tables("DetailLdgr").Rows.Count
            drDtlLdgr = dsxml.Tables("DetailLdgr").NewRow : dsxml.Tables("DetailLdgr").Rows.Add(drDtlLdgr)
            dcDtlTmp = dsxml.Tables.Item("DetailLdgr").Columns

            With dcDtlTmp
                FnAssignToDS3(dsxml, "OptnType", drPC("OptnType"), 1, rowCnt)
                FnAssignToDS3(dsxml, "OptnTypeID", drPC("OptnTypeID"), 1, rowCnt)
                FnAssignToDS3(dsxml, "OptnName", drPC("GlHeadName"), 1, rowCnt)
                FnAssignToDS3(dsxml, "OptnID", drPC("GLHeadId"), 1, rowCnt)
                FnAssignToDS3(dsxml, "TxnType", drPC("GLHeadIDCD"), 1, rowCnt)
                FnAssignToDS3(dsxml, "TxnIDSubSlNo", "", 1, rowCnt)
                FnAssignToDS3(dsxml, "SetlmntID", SetlmntID, 1, rowCnt)
                FnAssignToDS3(dsxml, "SetlmntOptnName", SetlmntOptnName, 1, rowCnt)
                FnAssignToDS3(dsxml, "Amount", drPC("OverDueAmt"), 1, rowCnt)
                FnAssignToDS3(dsxml, "TxnID", strTxnID, 1, rowCnt)
                FnAssignToDS3(dsxml, "FASTxnID", strInsGrpID, 1, rowCnt)
                FnAssignToDS3(dsxml, "ContraOprtnID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 1, rowCnt)
                FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, rowCnt)

                FnAssignToDS3(dsxml, "TxnBrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 1, rowCnt)
                FnAssignToDS3(dsxml, "TxnPrdID", dsnew.Tables(0).Rows(j).Item("PrdID"), 1, rowCnt)
                FnAssignToDS3(dsxml, "TxnACNo", dsnew.Tables(0).Rows(j).Item("AcctID"), 1, rowCnt)
                FnAssignToDS3(dsxml, "TxnJVNo", ds.Tables(0).Rows(i).Item("JVNo"), 1, rowCnt)
                FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(i).Item("InstrNo"), 1, rowCnt)
                FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(i).Item("InstrDt"), 1, rowCnt)
                FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(i).Item("DrawnBnk"), 1, rowCnt)
                FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(i).Item("DrawnBr"), 1, rowCnt)
                FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, rowCnt)
                FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, rowCnt)
                FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, rowCnt)
                FnAssignToDS3(dsxml, "Narration", " ", 1, rowCnt)
                FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(i).Item("InstrStat"), 1, rowCnt)
                FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(i).Item("InstrStatDt"), 1, rowCnt)
                FnAssignToDS3(dsxml, "HdrUnqID", 1, 1, rowCnt)
                FnAssignToDS3(dsxml, "InsGrpSlNo", 1, 1, rowCnt)
                FnAssignToDS3(dsxml, "MnLdgrInsGrpID", strInsGrpID, 1, rowCnt)
                FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", 0, 1, rowCnt)
                FnAssignToDS3(dsxml, "Ldgr", "LON", 1, rowCnt)

            End With
            FnFormPreCloseChrgDet = True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            FnFormPreCloseChrgDet = False
        End Try
    End Function

    ''' <summary>
    ''' Creates TransactionDetails in dsfas and adds one FAS line per main detail row, with the
    ''' header's branch, product and account and the row's GL head. TxnType "D" puts Amount in
    ''' DrAmt, anything else in CrAmt. When dblPreClose is positive the last detail row is left to
    ''' FnGetPreCloseFASXml. Example: three detail rows with a pre-close amount give lines for rows
    ''' 0 and 1. The table is added on the first pass, so dsfas must be empty on entry.
    ''' </summary>
    Private Function FnGetFASXml(ByRef dsfas As DataSet) As Boolean
        Dim rowCount, rowCntRow As Integer
        Dim dcfas As DataColumnCollection
        Dim drfas As DataRow
        Try

            If dblPreClose > 0 Then
                rowCount = dsxml.Tables("DetailLdgr").Rows.Count - 2
            Else
                rowCount = dsxml.Tables("DetailLdgr").Rows.Count - 1
            End If

            For rowCntRow = 0 To rowCount
                If rowCntRow = 0 Then
                    dsfas.Tables.Add("TransactionDetails")
                End If
                ' arrCount is the index of the row added next, so FnAssignToDS3 creates the
                ' columns only for the table's first line.
                Dim arrCount As Integer = dsfas.Tables("TransactionDetails").Rows.Count
                drfas = dsfas.Tables("TransactionDetails").NewRow           ' Create a new Row
                dsfas.Tables("TransactionDetails").Rows.Add(drfas)        ' Add the new Row to the Data Table
                dcfas = dsfas.Tables("TransactionDetails").Columns
                With dcfas

                    FnAssignToDS3(dsfas, "OprtngBrID", dsxml.Tables("HeaderLdgr").Rows(0).Item("BrID"), 0, arrCount)
                    FnAssignToDS3(dsfas, "VchType", "JV", 0, arrCount)
                    FnAssignToDS3(dsfas, "VchNo", "", 0, arrCount)
                    FnAssignToDS3(dsfas, "PrdID", dsxml.Tables("HeaderLdgr").Rows(0).Item("PrdID"), 0, arrCount)
                    FnAssignToDS3(dsfas, "GLHeadID", dsxml.Tables("DetailLdgr").Rows(rowCntRow).Item("OptnID"), 0, arrCount)
                    FnAssignToDS3(dsfas, "AcctID", dsxml.Tables("HeaderLdgr").Rows(0).Item("AcctID"), 0, arrCount)
                    FnAssignToDS3(dsfas, "AcctBrID", dsxml.Tables("HeaderLdgr").Rows(0).Item("BrID"), 0, arrCount)
                    FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, arrCount)
                    FnAssignToDS3(dsfas, "AvalDt", "", 0, arrCount)
                    FnAssignToDS3(dsfas, "TxnType", dsxml.Tables("DetailLdgr").Rows(rowCntRow).Item("TxnType"), 0, arrCount)

                    If dsxml.Tables("DetailLdgr").Rows(rowCntRow).Item("TxnType") = "D" Then
                        FnAssignToDS3(dsfas, "DrAmt", dsxml.Tables("DetailLdgr").Rows(rowCntRow).Item("Amount"), 0, arrCount)
                        FnAssignToDS3(dsfas, "CrAmt", "0", 0, arrCount)
                    Else
                        FnAssignToDS3(dsfas, "DrAmt", "0", 0, arrCount)
                        FnAssignToDS3(dsfas, "CrAmt", dsxml.Tables("DetailLdgr").Rows(rowCntRow).Item("Amount"), 0, arrCount)
                    End If
                    FnAssignToDS3(dsfas, "CyID", dsxml.Tables("HeaderLdgr").Rows(0).Item("CyFK"), 0, arrCount)
                    FnAssignToDS3(dsfas, "Narration", "", 0, arrCount)
                    ' With a commission, the line for the last detail row is marked "INT" instead
                    ' of the header's Ldgr; when a pre-close amount exists that last row is not
                    ' visited here.
                    If dblCommChrg > 0 And rowCntRow = dsxml.Tables("DetailLdgr").Rows.Count() - 1 Then
                        FnAssignToDS3(dsfas, "InitFrom", "INT", 0, arrCount)
                    Else
                        FnAssignToDS3(dsfas, "InitFrom", dsxml.Tables("HeaderLdgr").Rows(0).Item("Ldgr"), 0, arrCount)
                    End If
                End With
                arrCount = arrCount + 1
            Next
            FnGetFASXml = True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            FnGetFASXml = False
        End Try
    End Function
    ''' <summary>
    ''' Adds one FAS line for the last main detail row, the pre-close row, with dblPreClose on the
    ''' debit or credit side chosen by its TxnType. It expects TransactionDetails to exist, so it
    ''' runs after FnGetFASXml.
    ''' </summary>
    Private Function FnGetPreCloseFASXml(ByRef dsfas As DataSet) As Boolean
        Dim rowCntRow, arrCount As Integer
        Dim dcfas As DataColumnCollection
        Dim drfas As DataRow
        Try

            arrCount = dsfas.Tables("TransactionDetails").Rows.Count
            rowCntRow = dsxml.Tables("DetailLdgr").Rows.Count - 1

            drfas = dsfas.Tables("TransactionDetails").NewRow           ' Create a new Row
            dsfas.Tables("TransactionDetails").Rows.Add(drfas)        ' Add the new Row to the Data Table
            dcfas = dsfas.Tables("TransactionDetails").Columns
            With dcfas

                FnAssignToDS3(dsfas, "OprtngBrID", dsxml.Tables("HeaderLdgr").Rows(0).Item("BrID"), 0, arrCount)
                FnAssignToDS3(dsfas, "VchType", "JV", 0, arrCount)
                FnAssignToDS3(dsfas, "VchNo", "", 0, arrCount)
                FnAssignToDS3(dsfas, "PrdID", dsxml.Tables("HeaderLdgr").Rows(0).Item("PrdID"), 0, arrCount)
                FnAssignToDS3(dsfas, "GLHeadID", dsxml.Tables("DetailLdgr").Rows(rowCntRow).Item("OptnID"), 0, arrCount)
                FnAssignToDS3(dsfas, "AcctID", dsxml.Tables("HeaderLdgr").Rows(0).Item("AcctID"), 0, arrCount)
                FnAssignToDS3(dsfas, "AcctBrID", dsxml.Tables("HeaderLdgr").Rows(0).Item("BrID"), 0, arrCount)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, arrCount)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, arrCount)
                FnAssignToDS3(dsfas, "TxnType", dsxml.Tables("DetailLdgr").Rows(rowCntRow).Item("TxnType"), 0, arrCount)

                If dsxml.Tables("DetailLdgr").Rows(rowCntRow).Item("TxnType") = "D" Then
                    FnAssignToDS3(dsfas, "DrAmt", dblPreClose, 0, arrCount)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, arrCount)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, arrCount)
                    FnAssignToDS3(dsfas, "CrAmt", dblPreClose, 0, arrCount)
                End If
                FnAssignToDS3(dsfas, "CyID", dsxml.Tables("HeaderLdgr").Rows(0).Item("CyFK"), 0, arrCount)
                FnAssignToDS3(dsfas, "Narration", "", 0, arrCount)
                FnAssignToDS3(dsfas, "InitFrom", dsxml.Tables("HeaderLdgr").Rows(0).Item("Ldgr"), 0, arrCount)
            End With
            FnGetPreCloseFASXml = True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            FnGetPreCloseFASXml = False
        End Try
    End Function

    ''' <summary>
    ''' Adds one FAS line for opposite detail row 0, taking branch, product, account and currency
    ''' from the opposite header and the amount side from its TxnType.
    ''' </summary>
    Private Function FnGetFASOppXml(ByRef dsfas As DataSet) As Boolean
        Dim arrCount As Integer
        Dim dcfas As DataColumnCollection
        Dim drfas As DataRow
        Try


            arrCount = dsfas.Tables("TransactionDetails").Rows.Count

            drfas = dsfas.Tables("TransactionDetails").NewRow           ' Create a new Row
            dsfas.Tables("TransactionDetails").Rows.Add(drfas)        ' Add the new Row to the Data Table
            dcfas = dsfas.Tables("TransactionDetails").Columns
            With dcfas

                FnAssignToDS3(dsfas, "OprtngBrID", dsOppxml.Tables("HeaderLdgr").Rows(0).Item("BrID"), 0, arrCount)
                FnAssignToDS3(dsfas, "VchType", "JV", 0, arrCount)
                FnAssignToDS3(dsfas, "VchNo", "", 0, arrCount)
                FnAssignToDS3(dsfas, "PrdID", dsOppxml.Tables("HeaderLdgr").Rows(0).Item("PrdID"), 0, arrCount)
                FnAssignToDS3(dsfas, "GLHeadID", dsOppxml.Tables("DetailLdgr").Rows(0).Item("OptnID"), 0, arrCount)
                FnAssignToDS3(dsfas, "AcctID", dsOppxml.Tables("HeaderLdgr").Rows(0).Item("AcctID"), 0, arrCount)
                FnAssignToDS3(dsfas, "AcctBrID", dsOppxml.Tables("HeaderLdgr").Rows(0).Item("BrID"), 0, arrCount)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, arrCount)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, arrCount)
                FnAssignToDS3(dsfas, "TxnType", dsOppxml.Tables("DetailLdgr").Rows(0).Item("TxnType"), 0, arrCount)

                If dsOppxml.Tables("DetailLdgr").Rows(0).Item("TxnType") = "D" Then
                    FnAssignToDS3(dsfas, "DrAmt", dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount"), 0, arrCount)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, arrCount)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, arrCount)
                    FnAssignToDS3(dsfas, "CrAmt", dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount"), 0, arrCount)
                End If
                FnAssignToDS3(dsfas, "CyID", dsOppxml.Tables("HeaderLdgr").Rows(0).Item("CyFK"), 0, arrCount)
                FnAssignToDS3(dsfas, "Narration", " ", 0, arrCount)
                FnAssignToDS3(dsfas, "InitFrom", dsOppxml.Tables("HeaderLdgr").Rows(0).Item("Ldgr"), 0, arrCount)
            End With
            FnGetFASOppXml = True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            FnGetFASOppXml = False
        End Try
    End Function
    ''' <summary>
    ''' Adds two FAS lines from rows 0 and 1 of dsComm's table 2, each with dblCommChrg; this
    ''' builder tests for "C", so "C" fills CrAmt and any other TxnType fills DrAmt.
    ''' TransactionDetails is dsfas's only table, so the counts taken from Tables(0) index the rows
    ''' added next.
    ''' </summary>
    Private Function FnFormCommRecpt(ByRef dsfas As DataSet) As Boolean
        Dim dcfas As DataColumnCollection
        Dim drfas As DataRow, drComm As DataRow
        Dim arrCount As Integer
        Try

            arrCount = dsfas.Tables(0).Rows.Count
            drComm = dsComm.Tables(2).Rows(0)
            drfas = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(drfas)
            dcfas = dsfas.Tables("TransactionDetails").Columns
            With dcfas

                FnAssignToDS3(dsfas, "OprtngBrID", drComm.Item("BrID"), 0, arrCount)
                FnAssignToDS3(dsfas, "VchType", drComm.Item("VchType"), 0, arrCount)
                FnAssignToDS3(dsfas, "VchNo", drComm.Item("VchNo"), 0, arrCount)
                FnAssignToDS3(dsfas, "PrdID", drComm.Item("PrdID"), 0, arrCount)
                FnAssignToDS3(dsfas, "GLHeadID", drComm.Item("GLHeadID"), 0, arrCount)
                FnAssignToDS3(dsfas, "AcctID", drComm.Item("AcctID"), 0, arrCount)
                FnAssignToDS3(dsfas, "AcctBrID", drComm.Item("AcctBrID"), 0, arrCount)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, arrCount)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, arrCount)
                FnAssignToDS3(dsfas, "TxnType", drComm.Item("TxnType"), 0, arrCount)
                If drComm.Item("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, arrCount)
                    FnAssignToDS3(dsfas, "CrAmt", dblCommChrg, 0, arrCount)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblCommChrg, 0, arrCount)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, arrCount)
                End If
                FnAssignToDS3(dsfas, "CyID", drComm.Item("CyID"), 0, arrCount)
                FnAssignToDS3(dsfas, "Narration", drComm.Item("Narration"), 0, arrCount)
                FnAssignToDS3(dsfas, "InitFrom", drComm.Item("InitFrom"), 0, arrCount)
            End With
            ' Line 2

            arrCount = dsfas.Tables(0).Rows.Count
            drfas = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(drfas)
            dcfas = dsfas.Tables("TransactionDetails").Columns
            drComm = dsComm.Tables(2).Rows(1)
            With dcfas
                FnAssignToDS3(dsfas, "OprtngBrID", drComm.Item("BrID"), 0, arrCount)
                FnAssignToDS3(dsfas, "VchType", drComm.Item("VchType"), 0, arrCount)
                FnAssignToDS3(dsfas, "VchNo", drComm.Item("VchNo"), 0, arrCount)
                FnAssignToDS3(dsfas, "PrdID", drComm.Item("PrdID"), 0, arrCount)
                FnAssignToDS3(dsfas, "GLHeadID", drComm.Item("GLHeadID"), 0, arrCount)
                FnAssignToDS3(dsfas, "AcctID", drComm.Item("AcctID"), 0, arrCount)
                FnAssignToDS3(dsfas, "AcctBrID", drComm.Item("AcctBrID"), 0, arrCount)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, arrCount)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, arrCount)
                FnAssignToDS3(dsfas, "TxnType", drComm.Item("TxnType"), 0, arrCount)
                If drComm.Item("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, arrCount)
                    FnAssignToDS3(dsfas, "CrAmt", dblCommChrg, 0, arrCount)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblCommChrg, 0, arrCount)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, arrCount)
                End If
                FnAssignToDS3(dsfas, "CyID", drComm.Item("CyID"), 0, arrCount)
                FnAssignToDS3(dsfas, "Narration", drComm.Item("Narration"), 0, arrCount)
                FnAssignToDS3(dsfas, "InitFrom", drComm.Item("InitFrom"), 0, arrCount)
            End With
            FnFormCommRecpt = True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            FnFormCommRecpt = False
        End Try
    End Function
    ''' <summary>
    ''' Same two-line pattern as FnFormCommRecpt, taken from dsOBChrg's table 2 with dblOBChrg as
    ''' the amount.
    ''' </summary>
    Private Function FnFormOBRecpt(ByRef dsfas As DataSet) As Boolean
        Dim dcfas As DataColumnCollection
        Dim drfas As DataRow, drOBChrg As DataRow
        Dim arrCount As Integer
        Try

            arrCount = dsfas.Tables(0).Rows.Count
            drfas = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(drfas)
            dcfas = dsfas.Tables("TransactionDetails").Columns
            drOBChrg = dsOBChrg.Tables(2).Rows(0)
            With dcfas

                FnAssignToDS3(dsfas, "OprtngBrID", drOBChrg.Item("BrID"), 0, arrCount)
                FnAssignToDS3(dsfas, "VchType", drOBChrg.Item("VchType"), 0, arrCount)
                FnAssignToDS3(dsfas, "VchNo", drOBChrg.Item("VchNo"), 0, arrCount)
                FnAssignToDS3(dsfas, "PrdID", drOBChrg.Item("PrdID"), 0, arrCount)
                FnAssignToDS3(dsfas, "GLHeadID", drOBChrg.Item("GLHeadID"), 0, arrCount)
                FnAssignToDS3(dsfas, "AcctID", drOBChrg.Item("AcctID"), 0, arrCount)
                FnAssignToDS3(dsfas, "AcctBrID", drOBChrg.Item("AcctBrID"), 0, arrCount)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, arrCount)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, arrCount)
                FnAssignToDS3(dsfas, "TxnType", drOBChrg.Item("TxnType"), 0, arrCount)
                If drOBChrg.Item("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, arrCount)
                    FnAssignToDS3(dsfas, "CrAmt", dblOBChrg, 0, arrCount)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblOBChrg, 0, arrCount)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, arrCount)
                End If
                FnAssignToDS3(dsfas, "CyID", drOBChrg.Item("CyID"), 0, arrCount)
                FnAssignToDS3(dsfas, "Narration", drOBChrg.Item("Narration"), 0, arrCount)
                FnAssignToDS3(dsfas, "InitFrom", drOBChrg.Item("InitFrom"), 0, arrCount)
            End With
            ' Line 2

            arrCount = dsfas.Tables(0).Rows.Count
            drfas = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(drfas)
            dcfas = dsfas.Tables("TransactionDetails").Columns
            drOBChrg = dsOBChrg.Tables(2).Rows(1)
            With dcfas
                FnAssignToDS3(dsfas, "OprtngBrID", drOBChrg.Item("BrID"), 0, arrCount)
                FnAssignToDS3(dsfas, "VchType", drOBChrg.Item("VchType"), 0, arrCount)
                FnAssignToDS3(dsfas, "VchNo", drOBChrg.Item("VchNo"), 0, arrCount)
                FnAssignToDS3(dsfas, "PrdID", drOBChrg.Item("PrdID"), 0, arrCount)
                FnAssignToDS3(dsfas, "GLHeadID", drOBChrg.Item("GLHeadID"), 0, arrCount)
                FnAssignToDS3(dsfas, "AcctID", drOBChrg.Item("AcctID"), 0, arrCount)
                FnAssignToDS3(dsfas, "AcctBrID", drOBChrg.Item("AcctBrID"), 0, arrCount)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, arrCount)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, arrCount)
                FnAssignToDS3(dsfas, "TxnType", drOBChrg.Item("TxnType"), 0, arrCount)
                If drOBChrg.Item("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, arrCount)
                    FnAssignToDS3(dsfas, "CrAmt", dblOBChrg, 0, arrCount)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblOBChrg, 0, arrCount)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, arrCount)
                End If
                FnAssignToDS3(dsfas, "CyID", drOBChrg.Item("CyID"), 0, arrCount)
                FnAssignToDS3(dsfas, "Narration", drOBChrg.Item("Narration"), 0, arrCount)
                FnAssignToDS3(dsfas, "InitFrom", drOBChrg.Item("InitFrom"), 0, arrCount)
            End With
            FnFormOBRecpt = True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            FnFormOBRecpt = False
        End Try
    End Function
    ''' <summary>
    ''' Parses the incoming screen into a DataSet named DETAIL, sets the operating branch in
    ''' TBLCONTROL and the bill branch in BRS_tBillsReceivDet to the event branch, and returns "-1"
    ''' with the rebuilt screen XML.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, ByVal allowoverride As Boolean) As String()
        Try

            Dim dsMain As New DataSet, temp(2) As String
            dsMain.DataSetName = "DETAIL"
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, dsMain, StrErrMsg, _ScrXmlSchema)

            dsMain.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            dsMain.Tables("BRS_tBillsReceivDet").Rows(0).Item("BrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID")

            temp(0) = "-1" : temp(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsMain, StrErrMsg)
            Return temp
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads selected bills into the grid. It reads the event values itself, opens the connection
    ''' and, when TBLCONTROL.Multiselect is not empty, asks FnBRS_sBillsRecevdpost_Sel for the
    ''' bills; on "1" it builds the grid with an hdnaccdet per bill, which FnSetToDB later flattens.
    ''' Otherwise Multiselect is read as XML of BRDIDs and the drafts found for them are merged into
    ''' one grid. With an empty Multiselect the screen is echoed back. Status is "-1" in all three
    ''' cases.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal Allowoverride As Boolean) As Object
        Try
            Dim dsList As New DataSet, dsxmlstr As New DataSet, dsItem As New DataSet
            Dim dtTmp As New DataTable, dtTmp1 As New DataTable, dt As New DataTable
            Dim dsoutput As New DataSet, dsGrdXml As New DataSet
            Dim rowcount As Integer, rowcnt As Integer, multirow As Integer, outercount As Integer
            Dim strStatusXml As String, strnewxml As String, strDrftXml As String
            Dim Multiselect As String, strApprXML As String
            Dim dvView As DataView
            Dim dsAcct As DataSet
            Dim drNew As DataRow, drassigns1 As DataRow

            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, dsobj, StrErrMsg, _ScrXmlSchema)

            strUsrID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strMnuID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            strmode = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            ' strunqid joins user, menu and timestamp as FnAssgnEvToStr does; it names the
            ' connection opened next.
            strunqid = strUsrID & strMnuID & strCrtdDt

            strconn = objBConfg.GetCnStr
            objDATxn.FuncCreateConnection(strunqid, strconn)


            ' Multiselect is passed to the bill query as it is; when that query does not answer
            ' "1", the same text is parsed as XML of Brdid rows.
            Multiselect = dsobj.Tables("TBLCONTROL").Rows(0).Item("Multiselect")

            If Multiselect <> "" Then
                StrLclRet = objdal.FnBRS_sBillsRecevdpost_Sel(strunqid, Multiselect, StrOprBrId)
                If StrLclRet(0) = "1" Then
                    dsxmlstr = objthedll.FnXMLToDS(StrLclRet(1), "")
                    dt = dsxmlstr.Tables(0).Copy() 'To get the BrdID Values
                    ' Table1 holds the account rows and Table2 rows with a BRDID column; both are
                    ' taken out so dsxmlstr keeps only the bills.
                    If dsxmlstr.Tables.Contains("Table1") Then
                        dtTmp = dsxmlstr.Tables("Table1").Copy()
                        dsxmlstr.Tables.Remove("Table1")
                    End If
                    If dsxmlstr.Tables.Contains("Table2") Then
                        dtTmp1 = dsxmlstr.Tables("Table2").Copy()
                        dsxmlstr.Tables.Remove("Table2")
                    End If
                    ' hdnaccdet is added empty to every bill row and filled below only for bills
                    ' with a matching BRDID row.
                    dsxmlstr.Tables(0).Columns.Add("hdnaccdet")
                    dsxmlstr.Tables(0).TableName = "ITEMDET"

                    dsItem.Tables.Add(dtTmp)
                    dsItem.Tables(0).TableName = "ITEMDET"

                    strnewxml = objthedll.FnXMLInAttrFrmt(dsItem)
                    ds.Tables.Add(dtTmp1)
                    ' For each bill and each BRDID row, the account rows with that BRDID are
                    ' filtered, and only where the bill's BRDID equals it are they copied into a
                    ' new ITEMDET DataSet and stored as attribute XML in hdnaccdet. Example: a
                    ' bill with BRDID 7 and two account rows for 7 gets an hdnaccdet holding two
                    ' ITEMDET rows.
                    For outercount = 0 To dsxmlstr.Tables(0).Rows.Count - 1
                        For multirow = 0 To ds.Tables(0).Rows.Count - 1

                            dvView = New DataView(dsItem.Tables(0))
                            dvView.Table.DefaultView.RowFilter = "BRDID='" & ds.Tables(0).Rows(multirow).Item("BRDID") & "'"

                            If dsxmlstr.Tables(0).Rows(outercount).Item("BRDID_BRS_tBillsReceivDet") = ds.Tables(0).Rows(multirow).Item("BRDID") Then

                                dsAcct = New DataSet
                                dsAcct.Tables.Add("ITEMDET")

                                For rowcount = 0 To dvView.Table.DefaultView.Count - 1
                                    drNew = dsAcct.Tables("ITEMDET").NewRow
                                    dsAcct.Tables("ITEMDET").Rows.Add(drNew)
                                    For rowcnt = 0 To dvView.Table.Columns.Count - 1
                                        ' rowcount is 0 on the first copied row, which is when
                                        ' FnAssignToDS1 creates the columns.
                                        FnAssignToDS1(dsAcct, dvView.Table.Columns(rowcnt).ColumnName, dvView.Table.DefaultView(rowcount).Item(rowcnt), rowcount)
                                    Next

                                Next

                                strApprXML = objthedll.FnXMLInAttrFrmt(dsAcct)
                                dsxmlstr.Tables(0).Rows(outercount).Item("hdnaccdet") = strApprXML
                            End If
                        Next
                    Next


                    ' The whole bill table with its hdnaccdet XML becomes GrdStatUpd_GrdXml, the
                    ' value FnSetToDB reads.
                    Multiselect = objthedll.FnXMLInAttrFrmt(dsxmlstr)
                    dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdStatUpd_GrdXml") = Multiselect

                    xmlstr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = xmlstr
                Else
                    ' Each draft found with status "-1" is loaded; the first becomes the base
                    ' screen, and each later draft contributes the values of its first grid row to
                    ' a row appended to the base grid.
                    dsoutput = objthedll.FnXMLToDS(Multiselect, "")
                    For rowcount = 0 To dsoutput.Tables(0).Rows.Count - 1
                        strScrMVal = dsoutput.Tables(0).Rows(rowcount).Item("Brdid")
                        StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                        If StrLclRet(0) = "-1" Then
                            dsList = objthedll.FnXMLToDS(StrLclRet(1), "")
                            dsobj = objthedll.FnXMLToDS(dsList.Tables(0).Rows(0).Item(0), "")

                            If rowcount = 0 Then
                                dsList = dsobj.Copy()
                            Else
                                strStatusXml = dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdStatUpd_GrdXml")
                                dsnew = objthedll.FnXMLToDS(strStatusXml, "")
                                strDrftXml = dsList.Tables("TBLCONTROL").Rows(0).Item("GrdStatUpd_GrdXml")
                                dsGrdXml = objthedll.FnXMLToDS(strDrftXml, "")
                                drassigns1 = dsGrdXml.Tables("ITEMDET").NewRow
                                dsGrdXml.Tables("ITEMDET").Rows.Add(drassigns1)
                                For rowcnt = 0 To dsnew.Tables(0).Columns.Count - 1
                                    FnAssignToDS1(dsGrdXml, dsnew.Tables(0).Columns(rowcnt).ColumnName, dsnew.Tables(0).Rows(0).Item(rowcnt), 1)
                                Next
                                strDrftXml = objthedll.FnDSToXML(dsGrdXml)
                                dsList.Tables("TBLCONTROL").Rows(0).Item("GrdStatUpd_GrdXml") = strDrftXml
                            End If
                        End If
                    Next

                    xmlstr = objxmlmsg.FuncSetXMLString(colnEntVar, dsList, StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = xmlstr
                End If
            Else
                xmlstr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                StrRet(0) = "-1"
                StrRet(1) = xmlstr
            End If

            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
            ' FnSetToDB adds its grid table to ds and reads Tables(0), so a leftover table from
            ' here would be read instead.
            ProcClearDS(ds)
        End Try
    End Function

    ''' <summary>
    ''' Returns list items for strPurpose as XML, using the strunqid left by the last call that set
    ''' it; the local ds hides the class-level ds, so the posting data is untouched.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try

            Dim ds As New DataSet
            objsys.FuncInitComp()
            ds = objsys.FnRtnListItem(strunqid, strPurpose, Nothing, Nothing)
            Return objthedll.FnDSToXML(ds)

        Catch ex As Exception
            Throw
        End Try

    End Function

    Public Property ScrXmlCaption() As String

        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set

    End Property

    ''' <summary>
    ''' Adds a string column to table 0 and writes ItmVal into every row; an empty ItmVal leaves the
    ''' new column null in every row.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            For lRow As Integer = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(lRow).Item(ItmName) = ItmVal.ToString
                End If
            Next
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Writes one cell of table 0 and creates the column only for RowID 0, so each column's row 0
    ''' must be written before any later row. ItmVal is a String parameter, so a null database value
    ''' cannot be converted and raises an exception.
    ''' </summary>
    Private Function FnAssignToDS1(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Integer)
        Try
            If RowID = 0 Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If
            DSet.Tables(0).Rows(RowID).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds the column to the chosen table on every call and writes row 0, so each column can be
    ''' written only once per table; a second write with the same name throws, and so does a null
    ''' value.
    ''' </summary>
    Private Function FnAssignToDS2(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal TableRow As Integer)
        Try
            DSet.Tables(TableRow).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(TableRow).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Like FnAssignToDS1 but for a chosen table: the column is created when RowNo is 0, and later
    ''' rows assume it exists.
    ''' </summary>
    Private Function FnAssignToDS3(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal TableRow As Integer, ByVal RowNo As Integer)
        Try
            If RowNo = 0 Then
                DSet.Tables(TableRow).Columns.Add(ItmName, Type.GetType("System.String"))
            End If
            DSet.Tables(TableRow).Rows(RowNo).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Takes the next transaction ID for strPurp at the operating branch and business date, then
    ''' records it with FuncSetTxnID; strTxnID changes only when both calls return "-1". It
    ''' overwrites the shared StrRet.
    ''' </summary>
    Private Function FnRtnTxnID(ByRef strTxnID As String, ByVal strUnqID As String, ByVal strPurp As String)
        Try
            StrRet = objBnkSys.FuncGetTxnID(strUnqID, strPurp, StrOprBrId, strBusnDt)
            If StrRet(0) = "-1" Then
                StrRet = objBnkSys.FuncSetTxnID(strUnqID, strPurp, StrOprBrId, StrRet(1), strBusnDt)
                If StrRet(0) = "-1" Then
                    strTxnID = StrRet(1)
                End If
            End If
        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Reads the next value of the strPurpose sequence for the branch, stores it with SetNextValue
    ''' and returns the value SetNextValue reports when its Changed field is not "0", otherwise the
    ''' value read. When the first result has no table or no row the function ends without a Return
    ''' and yields Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dsChque As New DataSet
            Dim dsRes As New DataSet
            Dim strNumSeq As String
            With objseq
                dsChque = objTdll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")

                If dsChque.Tables.Count > 0 Then
                    If dsChque.Tables(0).Rows.Count > 0 Then
                        strNumSeq = dsChque.Tables(0).Rows(0).Item("Value")
                        dsRes = objTdll.FnXMLToDS(.SetNextValue(strUnqID, strNumSeq, strPurpose, "", strBrID), "")
                        If dsRes.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            strNumSeq = dsRes.Tables(0).Rows(0).Item("Value")
                        End If

                        Return strNumSeq

                    End If
                End If
            End With
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The schema string set here is passed to FuncGetXMLString, objbl and FnBrValidation, so it
    ''' should be set before the screen methods are called.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property

    ''' <summary>
    ''' Parses the screen XML twice: once into colnEntVar and DS with the schema, once into temploc
    ''' for the event fields. It sets the user, mode, menu, timestamp, business date, language and
    ''' branch fields, builds strunqid from user, menu and timestamp, and forms strScrMVal from row
    ''' 0 of the first screen table, the key FnFetchFrmDB uses for the draft lookup. DS must contain
    ''' TBLCONTROLDEF, or reading strPKID throws.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Dim temploc As DataSet

        DS = New DataSet
        temploc = New DataSet
        objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
        ' The second parse fills temploc, whose first table holds the ev fields read below.
        objxmlmsg.FuncGetXMLString(strXML, temploc, DS, StrErrMsg)
        strScrID = temploc.Tables(0).Rows(0).Item("evScrId")
        strUsrID = temploc.Tables(0).Rows(0).Item("evUsrId")
        strmode = temploc.Tables(0).Rows(0).Item("evOprtnTag")
        strMnuID = temploc.Tables(0).Rows(0).Item("evMnuId")
        strCrtdDt = temploc.Tables(0).Rows(0).Item("evDateTime")
        strBusnDt = objWELNONOGEN.FnRtnEntColValue(Coln, "EVBUSNSDT")
        strlang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
        StrOprBrId = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")

        strTblName = DS.Tables(0).TableName
        strunqid = strUsrID & strMnuID & strCrtdDt
        strconn = objBConfg.GetCnStr
        ' Example: branch 01, product P, account 5 and date D give "01|P|5|D".
        strScrMVal = DS.Tables(strTblName).Rows(0).Item("BrID") + "|" + DS.Tables(strTblName).Rows(0).Item("BRSPrdId") + "|" + DS.Tables(strTblName).Rows(0).Item("BRSAcctID") + "|" + DS.Tables(strTblName).Rows(0).Item("InstrDepDt")


        strscreenxml = objthedll.FnDSToXML(DS)
        strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

    End Function


    ''' <summary>
    ''' Builds a one-row DetailLdgr from the operation options of the header's OprID under "BCHK",
    ''' filling it from an option with MainHead "Y" and the full AcctRealzAmt as Amount. It returns
    ''' True only when such an option was found; a failed lookup or a missing main head returns
    ''' False without listing the instrument, while an exception does list it.
    ''' </summary>
    Private Function FnFormDetailLdgr2(ByRef dsxml As DataSet) As Boolean
        Dim dcDtlTmp As DataColumnCollection
        Dim drDtlLdgr As DataRow
        Dim bln As Boolean
        Try
            Dim dsact As New DataSet
            Dim lngChrgRows As Integer
            dsxml.Tables.Add("DetailLdgr")
            drDtlLdgr = dsxml.Tables("DetailLdgr").NewRow           ' Create a new Row
            dsxml.Tables("DetailLdgr").Rows.Add(drDtlLdgr)        ' Add the new Row to the Data Table
            dcDtlTmp = dsxml.Tables("DetailLdgr").Columns()

            StrRet = objBnkSys.Fn_SAM_sSelOprsOptions(strunqid, dsxml.Tables("HeaderLdgr").Rows(0).Item("OprID"), "BCHK")
            If StrRet(0) = "-1" Then
                dsact = objTdll.FnXMLToDS(StrRet(1), "")

                For lngChrgRows = 0 To dsact.Tables(0).Rows.Count - 1
                    If dsact.Tables(0).Rows(lngChrgRows).Item("MainHead") = "Y" Then
                        With dcDtlTmp



                            ' FnAssignToDS2 adds each column on every call, so the row is filled
                            ' once; a second MainHead row would repeat the column names and end in
                            ' the Catch.
                            FnAssignToDS2(dsxml, "TxnIDSubSlNo", dsxml.Tables("DetailLdgr").Rows.Count, 1)
                            FnAssignToDS2(dsxml, "OptnType", dsact.Tables(0).Rows(lngChrgRows).Item("OptnType"), 1)
                            FnAssignToDS2(dsxml, "OptnTypeID", dsact.Tables(0).Rows(lngChrgRows).Item("OptnTypeID"), 1)
                            FnAssignToDS2(dsxml, "OptnName", dsact.Tables(0).Rows(lngChrgRows).Item("GlHeadName"), 1)
                            FnAssignToDS2(dsxml, "OptnID", dsact.Tables(0).Rows(lngChrgRows).Item("GLHeadId"), 1)
                            FnAssignToDS2(dsxml, "SetlmntID", dsact.Tables(0).Rows(lngChrgRows).Item("SetlmntOptnID"), 1)
                            FnAssignToDS2(dsxml, "SetlmntOptnName", dsact.Tables(0).Rows(lngChrgRows).Item("SetlmntOptnName"), 1)
                            FnAssignToDS2(dsxml, "Amount", dsnew.Tables(0).Rows(j).Item("AcctRealzAmt"), 1)
                            FnAssignToDS2(dsxml, "TxnID", strTxnID, 1)
                            FnAssignToDS2(dsxml, "FASTxnID", strInsGrpID, 1)
                            FnAssignToDS2(dsxml, "ContraOprtnID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 1)
                            FnAssignToDS2(dsxml, "TxnBrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 1)
                            FnAssignToDS2(dsxml, "TxnPrdID", strTxnPrdID, 1)
                            FnAssignToDS2(dsxml, "TxnACNo", strTxnPrdID, 1)
                            FnAssignToDS2(dsxml, "TxnJVNo", ds.Tables(0).Rows(i).Item("JVNo"), 1)
                            FnAssignToDS2(dsxml, "TxnChqNo", ds.Tables(0).Rows(i).Item("InstrNo"), 1)
                            FnAssignToDS2(dsxml, "TxnChqDt", ds.Tables(0).Rows(i).Item("InstrDt"), 1)
                            FnAssignToDS2(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(i).Item("DrawnBnk"), 1)
                            FnAssignToDS2(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(i).Item("DrawnBr"), 1)
                            FnAssignToDS2(dsxml, "TxnInFavourof", " ", 1)
                            FnAssignToDS2(dsxml, "ValueDt", strInputDate, 1)
                            FnAssignToDS2(dsxml, "AvailDt", strInputDate, 1)
                            FnAssignToDS2(dsxml, "Narration", " ", 1)
                            FnAssignToDS2(dsxml, "Realised", ds.Tables(0).Rows(i).Item("InstrStat"), 1)
                            FnAssignToDS2(dsxml, "RealisedDt", ds.Tables(0).Rows(i).Item("InstrStatDt"), 1)
                            FnAssignToDS2(dsxml, "GrdRecStatus", "I", 1)
                            FnAssignToDS2(dsxml, "HdrUnqID", 1, 1)
                            FnAssignToDS2(dsxml, "InsGrpSlNo", 1, 1)
                            FnAssignToDS2(dsxml, "MnLdgrInsGrpID", 0, 1)
                            FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", 0, 1)
                            FnAssignToDS2(dsxml, "Ldgr", dsnew.Tables(0).Rows(j).Item("PrdType"), 1)
                            FnAssignToDS2(dsxml, "TxnType", dsact.Tables(0).Rows(lngChrgRows).Item("GlHeadIdCD"), 1)
                        End With
                        bln = True
                    End If
                Next

                If bln Then
                    Return True
                Else
                    Return False
                End If


            Else
                Return False
            End If

        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds opposite DetailLdgr rows from the FnGetODAmt split of the full AcctRealzAmt, one row
    ''' per positive OptnAmt, taking the settlement option and TxnType from GL head details looked
    ''' up with the main detail row's ContraOprtnID, SetlmntID and TxnPrdID. InsGrpSlNo is j and
    ''' Ldgr is strPrdType. When the lookup does not return "-1" the function ends without a Return
    ''' and yields False; an empty split lists the instrument and returns False.
    ''' </summary>
    Private Function FnFormOppDetailLedger2(ByRef dsOppxml As DataSet) As Boolean
        Dim cnt As Integer
        Dim dcDtlTmp As DataColumnCollection
        Dim drDtlLdgr As DataRow

        Try
            Dim dsOppdetail As New DataSet, dsact As New DataSet
            Dim StrRet(2) As String
            Dim rowcnt As Integer
            Dim strQuery As String
            Dim strOptnTypeID As String, strOptnType As String, strglheadname As String, strgheadno As String
            Dim dblOptnAmt As Double, strOprID As String

            StrRet = objdal.FnGetGLHeadDetl(strunqid, dsxml.Tables("DetailLdgr").Rows(0).Item("ContraOprtnID"), dsxml.Tables("DetailLdgr").Rows(0).Item("SetlmntID"), dsxml.Tables("DetailLdgr").Rows(0).Item("TxnPrdID"))
            If StrRet(0) = "-1" Then
                dsOppdetail = objTdll.FnXMLToDS(StrRet(1), "")


                dsOppxml.Tables.Add("DetailLdgr")
                'updating od amount in od acc det

                strQuery = objdal.FnGetODAmt(strunqid, dsnew.Tables(0).Rows(j).Item("AcctID"), dsnew.Tables(0).Rows(j).Item("PrdID"), dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), dsnew.Tables(0).Rows(j).Item("AcctRealzAmt"), dsnew.Tables(0).Rows(j).Item("OprtnId"), strBusnDt, ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), dsnew.Tables(0).Rows(j).Item("OprType"))
                dsact = objTdll.FnXMLToDS(strQuery, "")

                For rowcnt = 0 To dsact.Tables(0).Rows.Count - 1
                    dblOptnAmt = CDbl(dsact.Tables(0).Rows(rowcnt).Item("OptnAmt"))

                    If dblOptnAmt > 0 Then
                        strOptnTypeID = dsact.Tables(0).Rows(rowcnt).Item("OptnTypeID")
                        strOptnType = dsact.Tables(0).Rows(rowcnt).Item("OptnType")
                        strglheadname = dsact.Tables(0).Rows(rowcnt).Item("GLHeadName")
                        strgheadno = dsact.Tables(0).Rows(rowcnt).Item("GLHeadID")
                        strOprID = dsnew.Tables(0).Rows(j).Item("OprtnId")

                        drDtlLdgr = dsOppxml.Tables("DetailLdgr").NewRow           ' Create a new Row
                        dsOppxml.Tables("DetailLdgr").Rows.Add(drDtlLdgr)        ' Add the new Row to the Data Table
                        dcDtlTmp = dsOppxml.Tables("DetailLdgr").Columns()


                        With dcDtlTmp
                            ' cnt starts at 0 for the first written row, so columns are created
                            ' once; TxnIDSubSlNo is the row count after the Add, 1 for the first
                            ' row.
                            FnAssignToDS3(dsOppxml, "TxnIDSubSlNo", dsOppxml.Tables("DetailLdgr").Rows.Count, 1, cnt)
                            FnAssignToDS3(dsOppxml, "OptnType", strOptnType, 1, cnt)
                            FnAssignToDS3(dsOppxml, "OptnTypeID", strOptnTypeID, 1, cnt)
                            FnAssignToDS3(dsOppxml, "OptnName", strglheadname, 1, cnt)
                            FnAssignToDS3(dsOppxml, "OptnID", strgheadno, 1, cnt)
                            FnAssignToDS3(dsOppxml, "SetlmntID", dsOppdetail.Tables(0).Rows(0)("SetlmntOptnID"), 1, cnt)
                            FnAssignToDS3(dsOppxml, "SetlmntOptnName", dsOppdetail.Tables(0).Rows(0)("SetlmntOptnName"), 1, cnt)
                            FnAssignToDS3(dsOppxml, "Amount", dblOptnAmt, 1, cnt)
                            FnAssignToDS3(dsOppxml, "TxnID", strTxnID, 1, cnt)
                            FnAssignToDS3(dsOppxml, "FASTxnID", strInsGrpID, 1, cnt)
                            FnAssignToDS3(dsOppxml, "ContraOprtnID", dsnew.Tables(0).Rows(j).Item("OprtnId"), 1, cnt)
                            FnAssignToDS3(dsOppxml, "TxnBrID", dsnew.Tables(0).Rows(j).Item("BRID_BRS_tInstrAcctLink"), 1, cnt)
                            FnAssignToDS3(dsOppxml, "TxnPrdID", dsnew.Tables(0).Rows(j).Item("PrdID"), 1, cnt)
                            FnAssignToDS3(dsOppxml, "TxnACNo", dsnew.Tables(0).Rows(j).Item("AcctID"), 1, cnt)
                            FnAssignToDS3(dsOppxml, "TxnJVNo", ds.Tables(0).Rows(IntHdrCnt).Item("JVNo"), 1, cnt)
                            FnAssignToDS3(dsOppxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt).Item("InstrNo"), 1, cnt)
                            FnAssignToDS3(dsOppxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrDt"), 1, cnt)
                            FnAssignToDS3(dsOppxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBnk"), 1, cnt)
                            FnAssignToDS3(dsOppxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt).Item("DrawnBr"), 1, cnt)
                            FnAssignToDS3(dsOppxml, "TxnInFavourof", " ", 1, cnt)
                            FnAssignToDS3(dsOppxml, "ValueDt", strInputDate, 1, cnt)
                            FnAssignToDS3(dsOppxml, "AvailDt", strInputDate, 1, cnt)
                            FnAssignToDS3(dsOppxml, "Narration", " ", 1, cnt)
                            FnAssignToDS3(dsOppxml, "Realised", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStat"), 1, cnt)
                            FnAssignToDS3(dsOppxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt).Item("InstrStatDt"), 1, cnt)
                            FnAssignToDS3(dsOppxml, "GrdRecStatus", "I", 1, cnt)
                            FnAssignToDS3(dsOppxml, "HdrUnqID", 2, 1, cnt)
                            FnAssignToDS3(dsOppxml, "InsGrpSlNo", j, 1, cnt)
                            FnAssignToDS3(dsOppxml, "MnLdgrInsGrpID", strInsGrpID, 1, cnt)
                            FnAssignToDS3(dsOppxml, "MnLdgrInsGrpSlNo", 0, 1, cnt)
                            FnAssignToDS3(dsOppxml, "Ldgr", strPrdType, 1, cnt)
                            FnAssignToDS3(dsOppxml, "TxnType", dsOppdetail.Tables(0).Rows(0)("GlHeadIdCD"), 1, cnt)

                        End With

                        cnt = cnt + 1

                    End If

                Next
                If cnt > 0 Then
                    Return True
                Else
                    ProcFailedInstrNo(InstrNo)
                    Return False

                End If

            End If


        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try

    End Function
End Class
End Namespace
