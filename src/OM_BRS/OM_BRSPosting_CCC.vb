Imports System.Data.SqlClient
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage
Imports System.Xml
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.WELNONOGEN
Imports WELNONO.DAL_WELNONO
Imports WELNONO.DAL_BRS
Imports WELNONOFRW.FRW.TTExceptionClasses
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.CBSClearing
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONO.BL_BRS
Imports WELNONO.WELNONOGEN.TTExceptionClasses

Namespace OM_BRS
Partial Public Class OM_BRSPosting_CCC
    ''' <summary>
    ''' Running message document for the current request. FuncAppendMessage adds coded entries to
    ''' it, and FuncSetXMLString embeds it in every XML reply, so even a method that returns early
    ''' still carries the validation or process messages gathered so far.
    ''' </summary>
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' Holds only the resource text for the failed-instrument message built at the end of
    ''' FnSetToDB; its starting value is replaced before it is used.
    ''' </summary>
    Private StrErrMsg1 As String = "<ERRMSG></ERRMSG>"
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    ''' <summary>
    ''' Request context shared by every method. FnAssgnEvToStr or FnCallFrmUIEvent fills strmode,
    ''' strMnuID, strUsrID, strCrtdDt, StrOprBrId and strlang, and strunqid (user, menu and
    ''' date-time joined) keys the connection and transaction inside objDATxn. StrRet and StrLclRet
    ''' are shared result arrays that FnRtnTxnID, FnFormOppDetailLedger and the public methods
    ''' overwrite, so a value in them must be read before the next such call.
    ''' </summary>
    Private strscreenxml As String, strconn As String, strunqid As String, StrRet(2) As String, strdraft As String, strstatus As String, StrLclRet(2) As String, strchanges As String, strmode As String, strCrtdDt As String, strScrChangXML, strScrMVal, strScrID, strUsrID, strPKID, strTblName, StrOprBrId, strlang, strMsgID As String, strlinkid As String, strtxnflag As String, strMnuID As String
    ''' <summary>
    ''' colnEntVar receives the entity variables parsed from the request XML. It is passed back to
    ''' FuncSetXMLString so each reply keeps the same context.
    ''' </summary>
    Private strxml As String, colnEntVar() As Collection, colparam As Collection, colParamName As Collection, colln As Collection
    ''' <summary>
    ''' Working DataSets shared across methods: ds holds the grid of instruments, dsnew the merged
    ''' account item rows, dsxml and dsOppxml one ledger leg and its opposite leg, and dsfas the
    ''' voucher lines. Builders add named tables to them, and a name can only be added once, so
    ''' ProcClearDS must empty them between legs.
    ''' </summary>
    Private objds As New DataSet, dsnew As New DataSet, dsobj As New DataSet, ds As New DataSet, dsxml As New DataSet, dsOppxml As New DataSet, dsfas As New DataSet, dsfas2 As New DataSet, dsComm As DataSet, dsOBChrg As DataSet
    Private blnTxnFlag As Boolean
    ''' <summary>
    ''' Class-level loop counters. FnSetToDB drives i over grid rows and j over item rows with For
    ''' Me.i and For Me.j, and the ledger builders read ds row i and dsnew row j directly, so those
    ''' builders give meaningful output only when called from inside those loops.
    ''' </summary>
    Private i As Integer, k As Integer, j As Integer
    Private strBusnDt As String, strInputDate As String, strTxnPrdID As String, strTxnAcctID As String, strPrdType As String, InstrNo As String, strTxnBrID As String, strTxnID As String, strInsGrpID As String, StrRtnILP(4) As String
    ''' <summary>
    ''' StrInstrNo collects the comma-separated numbers of failed instruments, and IntHdrCnt mirrors
    ''' i. InsGrpSlNo is raised by the main and opposite detail builders. The dbl amounts and
    ''' blnWaiveOBChrg describe the instrument and item being posted, and they carry over between
    ''' rows unless they are reset.
    ''' </summary>
    Dim StrInstrNo As String = "", IntHdrCnt As Long, InsGrpSlNo As Long, dblCommChrg As Double, dblOBChrg As Double, dblPreClose As Double, dblAcctRealzAmt As Double, blnWaiveOBChrg As String, StrXMLPost As String, StrFASPost As String, StrHdrXML As String, StrOppXML As String, SetlmntID As String, SetlmntOptnName As String
    Dim objdal As New DAL_BRS.DAL_BRSPosting_CCC
    Dim objxmlmsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objsys As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objtheysdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' objDATxn keeps connections and transactions by the key strunqid. Every data call in this
    ''' class receives that same key, so in FnSetToDB they all run on one connection and inside one
    ''' transaction.
    ''' </summary>
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objthedll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objbl As New BL_BRSPosting_CCC
    Dim objBnkSys As New DAL_WELNONO.clsWELNONO
    Dim objILP As New clsInstLdgrPosting
    Private objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Private objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' Charge calculator used both by FnSetToDB and by FnAssignAdjChrgs's caller path in
    ''' FnAppendAdjChrgs, so each charge amount is computed once in each place for every charge row.
    ''' </summary>
    Private ObjChrgCal As New clsDmdChrgCalc
    Private objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Private objBRVld As New WELNONO.BRValidation.ClsBRValidation

    ''' <summary>
    ''' Fetch for the screen. It parses the request and opens the connection under strunqid, and
    ''' only mode "N" does any work. That mode first runs a status check, then looks up a pending
    ''' record and returns either the stored screen, a P010 message for code "6", or the request
    ''' echoed with "-1" when nothing is found. Any other mode returns StrRet as earlier calls left
    ''' it.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, ByVal allowoverride As Boolean) As String()
        Try
            Dim dsresult As New DataSet, dsuna As New DataSet, dsinst As New DataSet, dsinstnew As New DataSet, StrFetchRet(2) As String, strOprLcl(2) As String
            ' Must run first, because it sets strmode, strunqid and the other context fields that
            ' the connection call and the Select below read.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            strconn = objBConfg.GetCnStr
            objDATxn.FuncCreateConnection(strunqid, strconn)
            Select Case strmode
                Case "N"
                    Dim dunaresult As New DataSet, ddraftresult As New DataSet
                    ' The business layer needs the screen schema before FnchkStat parses the XML
                    ' it is given.
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ' Rebuilds the request XML from the parsed dataset and asks the business layer
                    ' for a status check. Any result other than "1" stops the fetch.
                    StrLclRet = objbl.FnchkStat(strunqid, XMLStr)
                    If StrLclRet(0) <> "1" Then
                        ' The message text is the V002 resource followed by "CODE" and the status
                        ' code from StrLclRet(1), so the reply shows which check failed.
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", objthedll.FNReadResource("V002", "", "MSG") & "CODE" & StrLclRet(1), "")
                        ' The reply goes back with code "1" and the screen XML carrying the
                        ' appended message instead of fetched data.
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    Dim dsResultNew As New DataSet
                    ' Looks up a pending record for this menu keyed by strScrMVal, the
                    ' BrID|BRSPrdId|BRSAcctID|InstrDepDt key built in FnAssgnEvToStr, for the
                    ' operating branch.
                    StrRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                    ' Code "6" adds the P010 process message. The reply is built from dsresult,
                    ' which is still empty, so only the message and the context go back.
                    If StrRet(0) = "6" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", objthedll.FNReadResource("P010", "en-US", "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsresult, StrErrMsg)
                    ElseIf StrRet(0) <> "0" Then
                        ' The fetched XML wraps another XML document in the first cell of its
                        ' first table, so it is parsed twice: once for the wrapper and once for
                        ' the stored screen dataset.
                        dunaresult = objthedll.FnXMLToDS(StrRet(1), "")
                        dsresult = objthedll.FnXMLToDS(dunaresult.Tables(0).Rows(0)(0), "")
                        ' A stored screen is returned here only when it has rows. With no rows,
                        ' control falls to the common return below, and StrRet(1) still holds the
                        ' raw fetched XML.
                        If dsresult.Tables(0).Rows.Count > 0 Then
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsresult, StrErrMsg)
                            Return StrRet
                        End If
                    Else
                        ' Code "0" means nothing was found, and the reply is the request screen
                        ' echoed back with code "-1".
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "-1"
                        StrRet(1) = XMLStr
                    End If
                    Return StrRet
                Case Else
                    ' Modes other than "N" do no fetch and return the shared StrRet unchanged.
                    Return StrRet
            End Select
        Catch ex As Exception
            Throw
        Finally
            ' Runs on every exit path, including the early returns, so the connection keyed by
            ' strunqid never stays open after the call.
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

    Public Function FnDeleteFrmDB(ByVal strXml As String, ByVal blnAllowOverride As Boolean) As String()
        Dim StrRet1 As String()
        Return StrRet1
    End Function

    ''' <summary>
    ''' Posting entry point, active only in mode "E". It merges the account rows of every grid
    ''' instrument into dsnew. Then, for each instrument and each of its item rows, it builds a main
    ''' ledger leg with optional pre-close data, an opposite leg, optional commission and OthBnkChrg
    ''' legs, and matching voucher lines, validates them and inserts them through objILP. All of
    ''' this runs inside one ReadCommitted transaction that is committed or rolled back at the end.
    ''' Failed instruments are collected in StrInstrNo and reported with P037.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Dim StrOverDueAmt As String, strOprLcl As String, rwprdstat As DataRow, strRetn As String, strBrdCol As String
        Try
            Dim dsgrid As New DataSet, dsacctdtls As New DataSet, strError As String = "-1", dsChrgs As New DataSet, dsApprAdded As New DataSet
            Dim enbededflag As Boolean, intChrg As Integer, idx As Integer, intEndIdx As Integer, strChrgs As String, dsChrgsAmt As DataSet
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            ' Only menu BRSMPost overrides the table name. Otherwise strTblName keeps the first
            ' table's name, which FnAssgnEvToStr set.
            If strMnuID = "BRSMPost" Then
                strTblName = "BRS_tBillsReceivDet"
            End If

            ' Header values from the first row of the first screen table. They become the Txn
            ' fields of every main detail row and the product and account of every opposite
            ' header.
            strInputDate = dsobj.Tables(0).Rows(0)("InstrDepDt")
            strTxnPrdID = dsobj.Tables(0).Rows(0)("BRSPrdID")
            strTxnAcctID = dsobj.Tables(0).Rows(0)("BRSAcctID")
            strTxnBrID = dsobj.Tables(0).Rows(0)("BrID")
            strconn = objBConfg.GetCnStr
            objDATxn.FuncCreateConnection(strunqid, strconn)

            ' Only mode "E" posts. Any other mode skips to the message handling below with
            ' StrLclRet as it stood.
            Select Case strmode
                Case "E"
                    Dim StrRet1(2) As String

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    'grid value
                    strxml = dsobj.Tables("TBLCONTROL").Rows(0)("GrdStatUpd_GrdXml")
                    Dim dtvalue As DataTable

                    ' The grid XML just read is produced by FnCallFrmUIEvent, where each grid row
                    ' carries its account item rows as XML in the hdnaccdet column.
                    dsgrid = objthedll.FnXMLToDS(strxml, "")
                    ' The table is copied because a DataTable can belong to only one DataSet. ds
                    ' is the field that the ledger builders read as ds.Tables(0).
                    dtvalue = dsgrid.Tables(0).Copy
                    ds.Tables.Add(dtvalue)

                    ' hdnaccdet is removed from ds only. dsgrid keeps it, so the loop below can
                    ' still read each row's item XML.
                    If ds.Tables(0).Columns.Contains("hdnaccdet") Then
                        ds.Tables(0).Columns.Remove("hdnaccdet")

                        Dim strAcctItemDet As String, strval As String, drRow As DataRow
                        ' Merges the item rows of all instruments into one dsnew. The first grid
                        ' row's dataset is copied whole, schema included, and later rows are
                        ' appended row by row into its ITEMDET table. Example: if dsnew holds 2
                        ' rows after the first grid row, a second grid row with 3 item rows adds
                        ' rows at indexes 2, 3 and 4.
                        For Me.i = 0 To dsgrid.Tables(0).Rows.Count - 1
                            strAcctItemDet = dsgrid.Tables(0).Rows(i).Item("hdnaccdet")
                            dsacctdtls = objthedll.FnXMLToDS(strAcctItemDet, "")
                            If i = 0 Then
                                dsnew = dsacctdtls.Copy
                            Else
                                For k = 0 To dsacctdtls.Tables(0).Rows.Count - 1
                                    ' Index of the row about to be added, equal to the count
                                    ' before adding. It is passed as FnAssignToDS1's RowID, and
                                    ' because it is never 0 here, no columns are added.
                                    strval = dsnew.Tables(0).Rows.Count
                                    drRow = dsnew.Tables("ITEMDET").NewRow
                                    dsnew.Tables("ITEMDET").Rows.Add(drRow)
                                    For j = 0 To dsacctdtls.Tables(0).Columns.Count - 1
                                        ' Values are matched by position: column j of the source
                                        ' row goes into the dsnew column at the same position, so
                                        ' both tables need the same column order.
                                        FnAssignToDS1(dsnew, dsnew.Tables(0).Columns(j).ColumnName, dsacctdtls.Tables(0).Rows(k).Item(j), strval)
                                    Next
                                Next
                            End If
                        Next
                    End If

                    ' Per-call accumulators are reset before the transaction begins.
                    Dim blnfirstrow As Boolean = False
                    enbededflag = False
                    StrXMLPost = ""
                    StrFASPost = ""
                    ' One ReadCommitted transaction on the strunqid connection covers every
                    ' posting in this call. It ends at the commit or rollback after the loops, or
                    ' in the Catch.
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                    ' One pass for each instrument in the grid.
                    For Me.i = 0 To ds.Tables(0).Rows.Count - 1

                        ' IntHdrCnt is kept equal to i, so builders that index ds by either one
                        ' read the same instrument row.
                        IntHdrCnt = i
                        ' Draws a fresh group number from the IGRP sequence for the operating
                        ' branch. Every leg and voucher line of this instrument carries it as
                        ' InsGrpID, FASTxnID or MnLdgrInsGrpID, and it is written into the ITEMDET
                        ' record.
                        strInsGrpID = FnSetAutoNum(strunqid, "IGRP", StrOprBrId)
                        ' CommAmt is read without a check, so the grid must have that column. The
                        ' waiver flag and the OthBnkChrg amount are read only when their column
                        ' exists and is not null; otherwise they keep the values from the previous
                        ' instrument.
                        dblCommChrg = ds.Tables(0).Rows(i)("CommAmt")
                        If ds.Tables(0).Columns.Contains("WaiveOthBnkChrg") AndAlso Not IsDBNull(ds.Tables(0).Rows(i)("WaiveOthBnkChrg")) Then blnWaiveOBChrg = ds.Tables(0).Rows(i)("WaiveOthBnkChrg")
                        If ds.Tables(0).Columns.Contains("OthBnkChrg") AndAlso Not IsDBNull(ds.Tables(0).Rows(i)("OthBnkChrg")) Then dblOBChrg = ds.Tables(0).Rows(i)("OthBnkChrg")
                        StrHdrXML = ""
                        StrOppXML = ""
                        StrXMLPost = "" : StrFASPost = ""
                        Dim strAcctDet As String = ""
                        ' dsnew holds the item rows of all instruments, so each instrument scans
                        ' all of them and acts only on rows whose BRDID equals its own
                        ' BRDID_BRS_tBillsReceivDet. Example: grid BRDIDs 10 and 11 with item
                        ' BRDIDs 10, 10 and 11 post items 0 and 1 under the first instrument and
                        ' item 2 under the second.
                        For Me.j = 0 To dsnew.Tables(0).Rows.Count - 1

                            ' strBrdCol (the item's branch) and strRetn (the instrument's BRDID)
                            ' are kept for the status update after a successful insert.
                            strBrdCol = dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink")
                            strRetn = ds.Tables(0).Rows(i)("BRDID_BRS_tBillsReceivDet")
                            Dim strProcDt As String
                            InstrNo = ds.Tables(0).Rows(i)("InstrNo")
                            strProcDt = dsnew.Tables(0).Rows(j)("OprtnId")
                            intEndIdx = ds.Tables(0).Rows(i)("BRDID_BRS_tBillsReceivDet")
                            Dim idxn As Integer
                            idxn = dsnew.Tables(0).Rows(j)("BRDID")
                            dblAcctRealzAmt = dsnew.Tables(0).Rows(j)("AcctRealzAmt")
                            ' blnTxnFlag opens the posting block below, and ProcFailedInstrNo
                            ' clears it. Every Exit For in this loop leaves the remaining items of
                            ' this instrument unposted, while the outer loop moves on to the next
                            ' instrument.
                            blnTxnFlag = (intEndIdx = idxn)
                            'Handling for multiple rows
                            If intEndIdx = idxn Then
                                ' Draws a new transaction ID for the item's ledger, using the
                                ' purpose formed from PrdType followed by "TXN".
                                FnRtnTxnID(strTxnID, strunqid, dsnew.Tables(0).Rows(j)("PrdType") & "TXN")
                                If FnFormHeaderLdgr(dsxml) = False Then
                                    Exit For
                                End If
                                'To handle Other Bank Chrg-Start
                                strChrgs = objBnkSys.Fn_SAM_sGetChrgs(strunqid, strMnuID, strProcDt, "BCHK", dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), dsnew.Tables(0).Rows(j)("PrdID"), dsnew.Tables(0).Rows(j)("AcctID"), strBusnDt)
                                ' The charge lookup just above returns the charges set for the
                                ' operation, the BCHK setting, and the item's branch, product and
                                ' account on the business date, as XML. An empty string becomes an
                                ' empty dataset, so the Tables.Count test below still holds.
                                If strChrgs <> "" Then dsChrgs = objTdll.FnXMLToDS(strChrgs, "") Else dsChrgs = New DataSet
                                If dsChrgs.Tables.Count > 0 Then
                                    If dsChrgs.Tables(0).Rows.Count > 0 Then
                                        For intChrg = 0 To dsChrgs.Tables(0).Rows.Count - 1
                                            ' FnChrgRoutine turns the charge row's base amount and
                                            ' period (years, months, days and calc days) into a
                                            ' charge amount, which is read from the first result
                                            ' row.
                                            dsChrgsAmt = ObjChrgCal.FnChrgRoutine(strunqid, dsnew.Tables(0).Rows(j)("PrdID"), dsChrgs.Tables(0).Rows(intChrg)("PrdChrgID"), dsChrgs.Tables(0).Rows(intChrg)("Amt"), dsChrgs.Tables(0).Rows(intChrg)("Yrs"), dsChrgs.Tables(0).Rows(intChrg)("Mnths"), dsChrgs.Tables(0).Rows(intChrg)("Days"), dsChrgs.Tables(0).Rows(intChrg)("CalcDays"))
                                            dblPreClose = dsChrgsAmt.Tables(0).Rows(0)("ChrgAmt")

                                            ' A later charge is taken from the main head of the previous
                                            ' result, unless FnAppendAdjChrgs takes it as already added.
                                            If intChrg = 0 Then
                                                ' For the first charge, the appropriation is fetched
                                                ' fresh on the realised amount less that charge.
                                                ' Example: a realised amount of 10000 and a charge
                                                ' of 150 call FnGetODAmt with 9850.
                                                StrOverDueAmt = objdal.FnGetODAmt(strunqid, dsnew.Tables(0).Rows(j)("AcctID"), dsnew.Tables(0).Rows(j)("PrdID"), dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), dblAcctRealzAmt - dblPreClose, dsnew.Tables(0).Rows(j)("OprtnId"), strBusnDt, ds.Tables(0).Rows(i)("InstrStatDt"), dsnew.Tables(0).Rows(j)("OprType"))
                                            Else
                                                ' Example: a main head row with OptnAmt 9850 and a
                                                ' second charge of 50, with no row of its type
                                                ' already at OverDueAmt 50, drops to 9800 before
                                                ' FnAppendAdjChrgs adds the 50 to the rows of the
                                                ' charge's type.
                                                If dsApprAdded.Tables(0).Select("OverDueAmt = '" & dblPreClose & "' AND OptnTypeID = '" & dsChrgsAmt.Tables(0).Rows(0).Item("OptnTypeID") & "'").Length = 0 Then dsApprAdded.Tables(0).Select("MainHead = 'Y'")(0).Item("OptnAmt") -= dblPreClose
                                                StrOverDueAmt = dsApprAdded.GetXml()
                                            End If
                                            ' Adds the current charge into the appropriation rows
                                            ' of its own option type and returns the updated
                                            ' table, which the next charge continues from.
                                            dsApprAdded = FnAppendAdjChrgs(strunqid, dsChrgs, intChrg, dsnew.Tables(0).Rows(j)("PrdID"), StrOverDueAmt)
                                            ProcClearDS(dsChrgsAmt)
                                        Next
                                        ' The dataset and table are renamed so the attribute XML
                                        ' has Apprptn and ApprRec elements. This text is appended
                                        ' inside the main Ledger element further down.
                                        dsApprAdded.DataSetName = "Apprptn" : dsApprAdded.Tables(0).TableName = "ApprRec" : StrOverDueAmt = objthedll.FnXMLInAttrFrmt(dsApprAdded)
                                    End If
                                    ' Looks for the first row with OptnTypeID 15 and a positive
                                    ' OverDueAmt. In a single-line If every statement after Then
                                    ' is conditional, so only such a row sets enbededflag and
                                    ' leaves the loop, with rwprdstat and dblPreClose kept from
                                    ' it.
                                    For idx = 0 To dsApprAdded.Tables(0).Rows.Count - 1
                                        If dsApprAdded.Tables(0).Rows(idx)("OptnTypeID") = "15" Then rwprdstat = dsApprAdded.Tables(0).Rows(idx) : dblPreClose = rwprdstat("OverDueAmt") : If dblPreClose > 0 Then enbededflag = True : Exit For
                                    Next
                                    ' When no such row exists, dblPreClose goes back to 0.
                                    ' FnFormDetailLdgr then posts the full realised amount, and no
                                    ' pre-close row or voucher line is made.
                                    If Not enbededflag Then dblPreClose = 0
                                    ProcClearDS(dsApprAdded)
                                End If
                                'Until here-End
                                If FnFormDetailLdgr(dsxml) = False Then
                                    ' FnFormDetailLdgr builds the main detail rows on the realised
                                    ' amount less dblPreClose. On failure it has already listed
                                    ' the instrument, and leaving the loop here abandons this
                                    ' instrument's remaining items.
                                    Exit For
                                End If
                                If enbededflag = True Then
                                    ' The pre-close row is appended after the regular detail rows.
                                    ' FnGetFASXml and FnGetPreCloseFASXml both depend on it being
                                    ' the last row.
                                    If FnFormPreCloseChrgDet(dsxml, rwprdstat) = False Then Exit For
                                End If
                                ' Main leg chunk: the header and detail tables in attribute form
                                ' plus the appropriation XML, wrapped in one Ledger element.
                                StrHdrXML = StrHdrXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsxml) & StrOverDueAmt & "</Ledger>"
                                ' Makes voucher lines for the regular detail rows and then one for
                                ' the pre-close row. Both steps read dsxml, so it must still be
                                ' filled.
                                If FnGetFASXml(dsfas) = False Then
                                    Exit For
                                End If
                                If enbededflag = True Then
                                    If FnGetPreCloseFASXml(dsfas) = False Then Exit For
                                End If
                                ' Looks up the product category of the main detail row's TxnPrdID.
                                ' "-1" means found, and StrRet(2) is the category, which becomes
                                ' the purpose prefix for the opposite leg's transaction ID.
                                StrRet = objdal.FnSAM_sGetPrdCatgy(strunqid, dsxml.Tables("DetailLdgr").Rows(0)("TxnPrdID"))
                                If StrRet(0) = "-1" Then
                                    strPrdType = StrRet(2)
                                    ' strTxnID is replaced with the opposite leg's ID. The main
                                    ' leg's header and detail rows already hold the previous
                                    ' value.
                                    FnRtnTxnID(strTxnID, strunqid, strPrdType & "TXN")
                                    ' The opposite header and detail read dsxml's DetailLdgr, so
                                    ' they must be built before dsxml is cleared.
                                    If FnFormOppHeaderLdgr(dsOppxml) = False Then
                                        Exit For
                                    End If
                                    If FnFormOppDetailLedger(dsOppxml) = False Then
                                        Exit For
                                    End If
                                    StrOppXML = StrOppXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsOppxml) & "</Ledger>"
                                    If FnGetFASOppXml(dsfas) = False Then
                                        Exit For
                                    Else
                                        ' On success, control jumps over the failure handling just
                                        ' below. A category lookup other than "-1" falls through
                                        ' to that handling, while the other failures leave the
                                        ' loop directly.
                                        GoTo TRID
                                    End If
                                End If
                                ProcFailedInstrNo(InstrNo)
                                Exit For
TRID:
                                ' One ITEMDET record for each posted item, holding the operating
                                ' branch, business date, creator, creation date-time and group
                                ' number. The list is wrapped in NewDataSet before insertion.
                                strAcctDet = strAcctDet & "<ITEMDET BrID=""" & StrOprBrId & """ BusnDt=""" & strBusnDt & """ CrtdBy=""" & strUsrID & """ CrtdDt=""" & strCrtdDt & """ FASTxnID=""" & strInsGrpID & """ />"
                                ' Reset so that the next item does not inherit this item's
                                ' amounts, pre-close flag or appropriation text.
                                dblAcctRealzAmt = 0 : dblPreClose = 0 : enbededflag = False : StrOverDueAmt = ""
                                ' The opposite leg's amount, which is passed to
                                ' FnInsertInstLdgrEntry as its last argument.
                                strOprLcl = dsOppxml.Tables("DetailLdgr").Rows(0)("Amount")
                                ' Both leg datasets are emptied so the commission and OthBnkChrg
                                ' builders can add HeaderLdgr and DetailLdgr again; adding an
                                ' existing table name throws.
                                ProcClearDS(dsxml) : ProcClearDS(dsOppxml)
                            End If
                            ' Runs for each matched item whose builders all succeeded. Because
                            ' dblCommChrg and dblOBChrg belong to the instrument, the commission
                            ' and OthBnkChrg legs are built again for every matched item of that
                            ' instrument.
                            If blnTxnFlag = True Then
                                ' A positive commission adds a leg pair from FnFormCommLdgr and
                                ' FnFormOppCommLdgr and two voucher lines from FnFormCommRecpt.
                                ' All of them draw on the dsComm result that the first call
                                ' fetches, so the three must run in this order.
                                If dblCommChrg > 0 Then
                                    If FnFormCommLdgr(dsxml) = False Then
                                        Exit For
                                    End If
                                    If FnFormOppCommLdgr(dsOppxml) = False Then
                                        Exit For
                                    End If
                                    If FnFormCommRecpt(dsfas) = False Then
                                        Exit For
                                    End If

                                    If strOprLcl <> Nothing Then strOprLcl = dsOppxml.Tables("DetailLdgr").Rows(0)("Amount")
                                    StrHdrXML = StrHdrXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsxml) & "</Ledger>"
                                    StrOppXML = StrOppXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsOppxml) & "</Ledger>"
                                    ' Cleared so the OthBnkChrg legs can add their tables.
                                    ProcClearDS(dsxml) : ProcClearDS(dsOppxml)
                                End If

                                ' The OthBnkChrg legs are built only when the waiver flag is "Y"
                                ' and the amount is positive. And evaluates both sides.
                                If blnWaiveOBChrg = "Y" And dblOBChrg > 0 Then
                                    If FnFormOBChrgLdgr(dsxml) = False Then
                                        Exit For
                                    End If
                                    If FnFormOppOBChrgLdgr(dsOppxml) = False Then
                                        Exit For
                                    End If
                                    If FnFormOBRecpt(dsfas) = False Then
                                        Exit For
                                    End If

                                    If strOprLcl <> Nothing Then strOprLcl = dsOppxml.Tables("DetailLdgr").Rows(0)("Amount")

                                    StrHdrXML = StrHdrXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsxml) & "</Ledger>"
                                    StrOppXML = StrOppXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsOppxml) & "</Ledger>"
                                End If
                                ' In the posting XML, all main chunks come before all opposite
                                ' chunks.
                                StrXMLPost = StrHdrXML & StrOppXML
                                ' dsfas now holds every voucher line of this item: main,
                                ' pre-close, opposite, commission and OthBnkChrg.
                                StrFASPost = objthedll.FnXMLInAttrFrmt(dsfas)
                                Dim strBRValstring As String
                                strAcctDet = "<NewDataSet>" & strAcctDet & "</NewDataSet>"
                                strBRValstring = "<BRLedger>" & StrXMLPost & "</BRLedger>"
                                ' Runs the business-rule check on the ledger XML, honouring
                                ' AllowOverride. "-1" means it passed and the entries may be
                                ' inserted.
                                StrLclRet = objBRVld.FnBrValidation(strMnuID, strBRValstring, "A", strunqid, strlang, AllowOverride, _ScrXmlSchema, strCrtdDt, strUsrID, "BO", StrOprBrId)
                                If StrLclRet(0) = "-1" Then
                                    ' Inserts the ledger, voucher and ITEMDET data under the
                                    ' shared strunqid key, so the insert joins the transaction
                                    ' begun above.
                                    StrRet1 = objILP.FnInsertInstLdgrEntry(strunqid, StrXMLPost, "", StrFASPost, strAcctDet, "MT", strlang, StrErrMsg, True, strMnuID, strOprLcl)
                                    ' Keeps the most recent successful insert result. A failed
                                    ' result replaces it only while no success has been stored.
                                    ' Example: a success followed by a failure keeps the success,
                                    ' and a failure followed by a success ends with the success.
                                    If StrRet1(0) = "-1" OrElse StrRtnILP(0) <> "-1" Then StrRtnILP = StrRet1
                                    If StrRet1(0) <> "-1" Then
                                        ProcFailedInstrNo(InstrNo)
                                        Exit For
                                    Else
                                        ' After a successful insert, the instrument's status is
                                        ' updated by the item's branch and the instrument's BRDID.
                                        objdal.FnBRS_sUpdInstrStatus(strunqid, strBrdCol, strRetn)
                                    End If
                                Else
                                    ' A failed rule check returns at once with the validator's
                                    ' message document rebuilt into the screen XML.
                                    StrErrMsg = StrLclRet(1)
                                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                    Return StrLclRet
                                End If

                            End If
                            ' Per-item cleanup, so the next item starts with empty datasets and
                            ' posting strings.
                            ProcClearDS(dsxml)
                            ProcClearDS(dsOppxml)
                            ProcClearDS(dsfas)
                            ProcClearDS(dsfas2)
                            StrXMLPost = "" : StrFASPost = ""
                            StrHdrXML = "" : StrOppXML = "" : strAcctDet = ""
                        Next
                    Next
                    ' The transaction is committed when StrRtnILP holds a success. StrRtnILP is a
                    ' field that this method does not reset, so it carries its value into later
                    ' calls on the same object.
                    If StrRtnILP(0) = "-1" Then
                        StrLclRet(0) = StrRtnILP(0)
                        Dim FnAssgnMsgParam, Rtgsackretval As String
                        ' The P023 text has the insert's returned value substituted into it, and
                        ' P020 and P023 are both added as process messages.
                        FnAssgnMsgParam = clsXMLMessage.FnAssgnMsgParam(StrRtnILP(1).ToString, objTdll.FNReadResource("P023", strlang, "MSG"))
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objTdll.FNReadResource("P020", strlang, "MSG"), "")
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P023", "Process", FnAssgnMsgParam, "")
                        ' A third element other than "0" adds P042 with that value substituted.
                        If StrRtnILP(2) <> "0" Then
                            Rtgsackretval = clsXMLMessage.FnAssgnMsgParam(StrRtnILP(2).ToString, objTdll.FNReadResource("P042", strlang, "MSG"))
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P042", "Process", Rtgsackretval, "")
                        End If
                        objDATxn.FuncCommitTransaction(strunqid)
                    Else
                        ' Without a success, the insert's message document replaces StrErrMsg, the
                        ' instrument number last read is listed as failed, and all work is rolled
                        ' back.
                        StrErrMsg = StrRtnILP(1)
                        ProcFailedInstrNo(InstrNo)
                        objDATxn.FuncRollbackTransaction(strunqid)
                    End If
            End Select
            ' Failed instruments produce a P037 message that lists them. When none failed, the
            ' product, account, deposit date and grid fields are blanked, so the screen comes back
            ' empty.
            If StrInstrNo <> "" Then
                StrErrMsg1 = objTdll.FNReadResource("P037", strlang, "MSG")
                Dim FnAssgnMsgParam1 As String = clsXMLMessage.FnAssgnMsgParam(StrInstrNo, StrErrMsg1)
                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P037", "PROCESS", FnAssgnMsgParam1, "")
            Else
                dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("BRSPrdId") = ""
                dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("BRSAcctID") = ""
                dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("InstrDepDt") = ""
                dsobj.Tables("TBLCONTROL").Rows(0)("GrdStatUpd_GrdXml") = ""
            End If
            ' The return code is whatever StrLclRet(0) last received, which is "-1" after a
            ' commit.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            Return StrLclRet
        Catch ex As Exception
            ' Any exception rolls back the transaction before being rethrown.
            objDATxn.FuncRollbackTransaction(strunqid)
            Throw
        Finally
            ' ds, dsnew and the leg datasets are fields, so they are emptied here to keep the next
            ' call from reading this call's tables as Tables(0).
            objDATxn.FuncCloseConnection(strunqid)
            ProcClearDS(dsxml)
            ProcClearDS(dsOppxml)
            ProcClearDS(dsfas)
            ProcClearDS(ds)
            ProcClearDS(dsnew)
            StrXMLPost = "" : StrFASPost = ""
        End Try
    End Function

    ''' <summary>
    ''' Records a failed instrument and stops its posting block. Example: "A1" followed by "B2"
    ''' gives "A1,B2". Clearing blnTxnFlag makes FnSetToDB skip validation and insert for the
    ''' current item.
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
    ''' Runs the charge routine again for one charge row and adds its amount into the appropriation
    ''' rows of the same option type. The caller's XML string is only read, never changed.
    ''' </summary>
    Private Function FnAppendAdjChrgs(ByVal StrUnqID As String, ByVal DsChrg As DataSet, ByVal intChrg As Integer, ByVal StrPrdID As String, ByRef StrApprXML As String) As DataSet
        Try
            Dim DsChrgAmt As New DataSet, DsApprLdgr As New DataSet, dsApprAdded As New DataSet, VwApprLdgr As DataView, StrClause As String, StrApprLdgrnew As String, idx As Integer
            StrApprLdgrnew = StrApprXML
            DsChrgAmt = ObjChrgCal.FnChrgRoutine(StrUnqID, StrPrdID, DsChrg.Tables(0).Rows(intChrg)("PrdChrgID"), DsChrg.Tables(0).Rows(intChrg)("Amt"), DsChrg.Tables(0).Rows(intChrg)("Yrs"), DsChrg.Tables(0).Rows(intChrg)("Mnths"), DsChrg.Tables(0).Rows(intChrg)("Days"), DsChrg.Tables(0).Rows(intChrg)("CalcDays"))
            ' The appropriation ledger arrives as XML and is worked on as a DataTable.
            DsApprLdgr = objTdll.FnXMLToDS(StrApprLdgrnew, "")
            For idx = 0 To DsApprLdgr.Tables(0).Rows.Count - 1
                VwApprLdgr = New DataView(DsApprLdgr.Tables(0))
                ' The filter looks for a row of this account, branch and product whose OverDueAmt
                ' already equals the charge and whose type is the charge type. The numbers are
                ' compared as text.
                StrClause = "AcctID='" & DsApprLdgr.Tables(0).Rows(idx)("AcctID") & "' and BrID='" & DsApprLdgr.Tables(0).Rows(idx)("BrID") & "' And PrdID='" & DsApprLdgr.Tables(0).Rows(idx)("PrdID") & "' AND OverDueAmt='" & CDbl(DsChrgAmt.Tables(0).Rows(0)("ChrgAmt")) & "' AND OptnTypeID='" & DsChrgAmt.Tables(0).Rows(0)("OptnTypeID") & "'"
                ' The filter is set on the table's DefaultView, and the count below is read from
                ' that same view.
                VwApprLdgr.Table.DefaultView.RowFilter = StrClause
                ' The charge is added only when no such row exists, so a charge already present is
                ' not counted twice.
                If VwApprLdgr.Table.DefaultView.Count = 0 Then
                    If DsChrgAmt.Tables(0).Rows(0)("OptnTypeID") = DsApprLdgr.Tables(0).Rows(idx)("OptnTypeID") Then
                        ' Example: a row of the charge's type with OptnAmt 200 and OverDueAmt 200
                        ' and a charge of 50 becomes 250 and 250, with PendAmt set to 0.
                        DsApprLdgr.Tables(0).Rows(idx)("OptnAmt") = CDbl(DsApprLdgr.Tables(0).Rows(idx)("OptnAmt")) + CDbl(DsChrgAmt.Tables(0).Rows(0)("ChrgAmt"))
                        DsApprLdgr.Tables(0).Rows(idx)("OverDueAmt") = CDbl(DsApprLdgr.Tables(0).Rows(idx)("OverDueAmt")) + CDbl(DsChrgAmt.Tables(0).Rows(0)("ChrgAmt"))
                        DsApprLdgr.Tables(0).Rows(idx)("PendAmt") = 0
                    End If
                End If
            Next
            FnAppendAdjChrgs = DsApprLdgr
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Removes the tables themselves, not only their rows. Builders can then add tables of the same
    ''' names again, and Tables(0) and Tables(1) refer to the newly added ones.
    ''' </summary>
    Private Sub ProcClearDS(ByRef DS As DataSet)
        DS.Tables.Clear()
        DS.Clear()
    End Sub

    ''' <summary>
    ''' Builds the main leg's HeaderLdgr from item row j and grid row i. FnAssignToDS2 adds a column
    ''' to table 0 for each field and fills row 0, so dsxml must be empty when this runs, making
    ''' HeaderLdgr table 0. Any exception lists the instrument as failed and returns False.
    ''' </summary>
    Private Function FnFormHeaderLdgr(ByRef dsxml As DataSet) As Boolean
        Try
            dsxml.Tables.Add("HeaderLdgr")
            Dim drnew As DataRow, strcoln As DataColumnCollection
            drnew = dsxml.Tables("HeaderLdgr").NewRow()
            dsxml.Tables("HeaderLdgr").Rows.Add(drnew)
            strcoln = dsxml.Tables("HeaderLdgr").Columns
            With strcoln
                '----txn
                FnAssignToDS2(dsxml, "BrID", dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), 0)
                FnAssignToDS2(dsxml, "PrdID", dsnew.Tables(0).Rows(j)("PrdID"), 0)
                FnAssignToDS2(dsxml, "AcctID", dsnew.Tables(0).Rows(j)("AcctID"), 0)
                FnAssignToDS2(dsxml, "OprBrID", dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), 0)
                ' TxnID is the one FnRtnTxnID drew just before. FASTxnID and InsGrpID both take
                ' the instrument's group number.
                FnAssignToDS2(dsxml, "TxnID", strTxnID, 0)
                FnAssignToDS2(dsxml, "FASTxnID", strInsGrpID, 0)
                FnAssignToDS2(dsxml, "InsGrpID", strInsGrpID, 0)
                ' JVNo comes from the grid row i of the instrument being posted.
                FnAssignToDS2(dsxml, "JVNo", ds.Tables(0).Rows(i)("JVNo"), 0)
                FnAssignToDS2(dsxml, "OprType", dsnew.Tables(0).Rows(j)("OprType"), 0)
                FnAssignToDS2(dsxml, "OprID", dsnew.Tables(0).Rows(j)("OprtnId"), 0)
                FnAssignToDS2(dsxml, "BusnsDt", strBusnDt, 0)
                FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                ' The currency key is fixed to INR for every header built in this class.
                FnAssignToDS2(dsxml, "CyFK", "INR", 0)
                FnAssignToDS2(dsxml, "LstApprvdBy", strUsrID, 0)
                FnAssignToDS2(dsxml, "LstApprvdDt", strCrtdDt, 0)
                FnAssignToDS2(dsxml, "Approve", "Y", 0)
                FnAssignToDS2(dsxml, "Reject", "N", 0)
                FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
                ' HdrUnqID is fixed to 1 here, while the main detail rows and the opposite header
                ' use 2.
                FnAssignToDS2(dsxml, "HdrUnqID", 1, 0)
                FnAssignToDS2(dsxml, "MnLdgrInsGrpID", 0, 0)
                FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", 0, 0)
                FnAssignToDS2(dsxml, "FrmIDH", "N", 0)
                ' Ldgr is the item's product type, the same value that prefixed the transaction ID
                ' purpose.
                FnAssignToDS2(dsxml, "Ldgr", dsnew.Tables(0).Rows(j)("PrdType"), 0)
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
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the main DetailLdgr rows from the appropriation of the realised amount less
    ''' dblPreClose, one row for each option with a positive amount. It returns True when at least
    ''' one row is made. A failed GL lookup, no positive option, or an exception lists the
    ''' instrument as failed and returns False.
    ''' </summary>
    Private Function FnFormDetailLdgr(ByRef dsxml As DataSet) As Boolean
        Dim intUnqID As Integer
        Try
            Dim strOptnName As String, strOptnID As String, strOptnValue As Double, drnew As DataRow, strcoln As DataColumnCollection, strOptnTypeID As String, strOptnType As String, StrTxnBRID As String, strTxnCY As String, intRow As Integer
            Dim dsGLHead As New DataSet, dsNewPreclose As New DataSet, StrRetGL(2) As String
            ' Each call advances the shared serial, which is stored as InsGrpSlNo on every row
            ' made here.
            InsGrpSlNo = InsGrpSlNo + 1

            ' Example: a realised amount of 10000 and a pre-close of 150 give 9850.
            Dim AcctRealzAmt As Double = dblAcctRealzAmt - dblPreClose

            ' Gets the GL heads for the item's operation with the BCHK setting. "-1" means found,
            ' and the first row's settlement option is kept in fields for FnFormPreCloseChrgDet.
            StrRetGL = objdal.FnGetGLHeadDetl(strunqid, dsnew.Tables(0).Rows(j)("OprtnId"), "BCHK", dsnew.Tables(0).Rows(j)("PrdID"))
            If StrRetGL(0) = "-1" Then
                dsGLHead = objTdll.FnXMLToDS(StrRetGL(1), "")
                SetlmntID = dsGLHead.Tables(0).Rows(0)("SetlmntOptnID")
                SetlmntOptnName = dsGLHead.Tables(0).Rows(0)("SetlmntOptnName")
                ' Added after HeaderLdgr, so it is table 1, which FnAssignToDS3 addresses by
                ' index.
                dsxml.Tables.Add("DetailLdgr")

                ' The appropriation is fetched again here on the net amount. The rows come from
                ' this call, not from the XML that FnSetToDB built.
                Dim StrOverDueAmt As String = objdal.FnGetODAmt(strunqid, dsnew.Tables(0).Rows(j)("AcctID"), dsnew.Tables(0).Rows(j)("PrdID"), dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), AcctRealzAmt, dsnew.Tables(0).Rows(j)("OprtnId"), strBusnDt, ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), dsnew.Tables(0).Rows(j)("OprType"))

                dsNewPreclose = objTdll.FnXMLToDS(StrOverDueAmt, "")
                For intRow = 0 To dsNewPreclose.Tables(0).Rows.Count - 1
                    strOptnValue = dsNewPreclose.Tables(0).Rows(intRow)("OptnAmt")
                    ' Options with a zero or negative amount produce no row.
                    If strOptnValue > 0 Then
                        strOptnTypeID = dsNewPreclose.Tables(0).Rows(intRow)("OptnTypeID")
                        strOptnType = dsNewPreclose.Tables(0).Rows(intRow)("OptnType")
                        strOptnName = dsNewPreclose.Tables(0).Rows(intRow)("GLHeadName")
                        strOptnID = dsNewPreclose.Tables(0).Rows(intRow)("GLHeadID")
                        strTxnCY = dsNewPreclose.Tables(0).Rows(intRow)("GLHeadIDCD")
                        StrTxnBRID = dsnew.Tables(0).Rows(j)("OprtnId")

                        drnew = dsxml.Tables("DetailLdgr").NewRow()
                        dsxml.Tables("DetailLdgr").Rows.Add(drnew)
                        strcoln = dsxml.Tables("DetailLdgr").Columns
                        With strcoln
                            ' intUnqID counts the rows made, and FnAssignToDS3 adds the columns
                            ' only while it is 0, so the first row defines them. TxnIDSubSlNo is
                            ' the count after adding, which gives 1, 2, 3. Example: option amounts
                            ' 0, 9000 and 850 give two rows numbered 1 and 2.
                            FnAssignToDS3(dsxml, "TxnIDSubSlNo", dsxml.Tables("DetailLdgr").Rows.Count, 1, intUnqID)
                            FnAssignToDS3(dsxml, "OptnType", strOptnType, 1, intUnqID)
                            FnAssignToDS3(dsxml, "OptnTypeID", strOptnTypeID, 1, intUnqID)
                            FnAssignToDS3(dsxml, "OptnName", strOptnName, 1, intUnqID)
                            FnAssignToDS3(dsxml, "OptnID", strOptnID, 1, intUnqID)
                            ' The settlement ID and name come from the GL lookup, not from the
                            ' appropriation rows.
                            FnAssignToDS3(dsxml, "SetlmntID", dsGLHead.Tables(0).Rows(0)("SetlmntOptnID"), 1, intUnqID)
                            FnAssignToDS3(dsxml, "SetlmntOptnName", dsGLHead.Tables(0).Rows(0)("SetlmntOptnName"), 1, intUnqID)
                            'Amount
                            FnAssignToDS3(dsxml, "Amount", strOptnValue, 1, intUnqID)
                            FnAssignToDS3(dsxml, "TxnID", strTxnID, 1, intUnqID)
                            FnAssignToDS3(dsxml, "FASTxnID", strInsGrpID, 1, intUnqID)
                            FnAssignToDS3(dsxml, "ContraOprtnID", dsnew.Tables(0).Rows(j)("OprtnId"), 1, intUnqID)
                            ' TxnBrID, TxnPrdID and TxnACNo come from the screen header, not from
                            ' the item row.
                            FnAssignToDS3(dsxml, "TxnBrID", strTxnBrID, 1, intUnqID)
                            FnAssignToDS3(dsxml, "TxnPrdID", strTxnPrdID, 1, intUnqID)
                            FnAssignToDS3(dsxml, "TxnACNo", strTxnAcctID, 1, intUnqID)
                            ' Instrument fields are read through IntHdrCnt, which equals i during
                            ' FnSetToDB's loop.
                            FnAssignToDS3(dsxml, "TxnJVNo", ds.Tables(0).Rows(IntHdrCnt)("JVNo"), 1, intUnqID)
                            FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt)("InstrNo"), 1, intUnqID)
                            FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt)("InstrDt"), 1, intUnqID)
                            FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt)("DrawnBnk"), 1, intUnqID)
                            FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt)("DrawnBr"), 1, intUnqID)
                            FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, intUnqID)
                            ' ValueDt is the instrument status date, and AvailDt is the deposit
                            ' date from the screen.
                            FnAssignToDS3(dsxml, "ValueDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, intUnqID)
                            FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, intUnqID)
                            FnAssignToDS3(dsxml, "Narration", " ", 1, intUnqID)
                            FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(IntHdrCnt)("InstrStat"), 1, intUnqID)
                            FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, intUnqID)
                            FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, intUnqID)
                            FnAssignToDS3(dsxml, "HdrUnqID", 2, 1, intUnqID)
                            FnAssignToDS3(dsxml, "InsGrpSlNo", InsGrpSlNo, 1, intUnqID)
                            FnAssignToDS3(dsxml, "MnLdgrInsGrpID", 0, 1, intUnqID)
                            FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", 0, 1, intUnqID)
                            FnAssignToDS3(dsxml, "Ldgr", dsnew.Tables(0).Rows(j)("PrdType"), 1, intUnqID)
                            FnAssignToDS3(dsxml, "TxnType", strTxnCY, 1, intUnqID)
                        End With
                        intUnqID = intUnqID + 1
                    End If
                Next
                ' Zero rows means nothing to post, so the instrument is listed as failed.
                If intUnqID > 0 Then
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
    ''' Builds the commission leg from FnFrameBRSComm with operation BRSComm, keeping the result in
    ''' dsComm. That result needs at least two header rows in table 0, detail rows in table 1 and
    ''' voucher rows in table 2. Row 0 of tables 0 and 1 feeds this leg, row 1 feeds
    ''' FnFormOppCommLdgr, and FnFormCommRecpt reads table 2. The detail amount is the grid's
    ''' CommAmt, not a value from the fetched rows.
    ''' </summary>
    Private Function FnFormCommLdgr(ByRef dsxml As DataSet) As Boolean
        Try
            Dim drnew As DataRow, strcoln As DataColumnCollection
            Dim StrRetGL(2) As String, StrBRID, strPrd As String, StrOprtnID As String
            dsxml.Tables.Add("HeaderLdgr")
            drnew = dsxml.Tables("HeaderLdgr").NewRow()
            dsxml.Tables("HeaderLdgr").Rows.Add(drnew)
            strcoln = dsxml.Tables("HeaderLdgr").Columns
            ' The branch is taken from the first item row of dsnew, not from the current one.
            StrBRID = dsnew.Tables(0).Rows(0)("BRID_BRS_tInstrAcctLink")
            strPrd = strTxnPrdID
            StrOprtnID = "BRSComm"
            strxml = objdal.FnFrameBRSComm(strunqid, StrBRID, strPrd, dblCommChrg, strBusnDt, strUsrID, StrOprtnID, strInsGrpID)
            dsComm = objTdll.FnXMLToDS(strxml, "")

            ' Fewer than two header rows leaves the opposite leg with no source, so the instrument
            ' is listed as failed.
            If dsComm.Tables.Count > 0 AndAlso dsComm.Tables(0).Rows.Count > 1 Then
                drnew = dsComm.Tables(0).Rows(0)
                With strcoln
                    '----txn
                    FnAssignToDS2(dsxml, "BrID", drnew("BrID"), 0)
                    FnAssignToDS2(dsxml, "PrdID", drnew("PrdID"), 0)
                    FnAssignToDS2(dsxml, "AcctID", drnew("AcctID"), 0)
                    FnAssignToDS2(dsxml, "OprBrID", drnew("OprBrID"), 0)
                    FnAssignToDS2(dsxml, "TxnID", drnew("TxnID"), 0)
                    FnAssignToDS2(dsxml, "FASTxnID", drnew("FASTxnID"), 0)
                    FnAssignToDS2(dsxml, "InsGrpID", drnew("InsGrpID"), 0)
                    FnAssignToDS2(dsxml, "JVNo", "", 0)
                    FnAssignToDS2(dsxml, "OprType", drnew("OprType"), 0)
                    FnAssignToDS2(dsxml, "OprID", drnew("OprID"), 0)
                    FnAssignToDS2(dsxml, "BusnsDt", strBusnDt, 0)
                    FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                    FnAssignToDS2(dsxml, "CyFK", "INR", 0)
                    FnAssignToDS2(dsxml, "LstApprvdBy", strUsrID, 0)
                    FnAssignToDS2(dsxml, "LstApprvdDt", strCrtdDt, 0)
                    ' Approve is "0" here, while the main and opposite headers built from the item
                    ' use "Y".
                    FnAssignToDS2(dsxml, "Approve", "0", 0)
                    FnAssignToDS2(dsxml, "Reject", "N", 0)
                    FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
                    FnAssignToDS2(dsxml, "HdrUnqID", 1, 0)
                    FnAssignToDS2(dsxml, "MnLdgrInsGrpID", drnew("MnLdgrInsGrpID"), 0)
                    FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", drnew("MnLdgrInsGrpSlNo"), 0)
                    FnAssignToDS2(dsxml, "FrmIDH", drnew("FrmIDH"), 0)
                    FnAssignToDS2(dsxml, "Ldgr", drnew("Ldgr"), 0)
                    FnAssignToDS2(dsxml, "TxnSrc", drnew("TxnSrc"), 0)
                    FnAssignToDS2(dsxml, "CrtdDt", strCrtdDt, 0)
                    FnAssignToDS2(dsxml, "CrtdBy", strUsrID, 0)
                    FnAssignToDS2(dsxml, "RVersion", "", 0)
                    FnAssignToDS2(dsxml, "SunRevBrId", "", 0)
                    FnAssignToDS2(dsxml, "SunRevBusnsDt", "", 0)
                    FnAssignToDS2(dsxml, "SunRevTxnId", "", 0)
                    FnAssignToDS2(dsxml, "SunReversed", "", 0)
                End With
                dsxml.Tables.Add("DetailLdgr")
                drnew = dsxml.Tables("DetailLdgr").NewRow()
                dsxml.Tables("DetailLdgr").Rows.Add(drnew)
                strcoln = dsxml.Tables("DetailLdgr").Columns
                drnew = dsComm.Tables(1).Rows(0)
                With strcoln
                    ' A single detail row at index 0, so FnAssignToDS3 adds each column as it
                    ' writes it.
                    FnAssignToDS3(dsxml, "TxnIDSubSlNo", 1, 1, 0)
                    FnAssignToDS3(dsxml, "OptnType", drnew("OptnType"), 1, 0)
                    FnAssignToDS3(dsxml, "OptnTypeID", drnew("OptnTypeID"), 1, 0)
                    FnAssignToDS3(dsxml, "OptnName", "", 1, 0)
                    FnAssignToDS3(dsxml, "OptnID", drnew("GLHeadID"), 1, 0)
                    FnAssignToDS3(dsxml, "SetlmntID", drnew("SetlmntID"), 1, 0)
                    FnAssignToDS3(dsxml, "SetlmntOptnName", drnew("SetlmntOptnName"), 1, 0)
                    'Amount
                    FnAssignToDS3(dsxml, "Amount", dblCommChrg, 1, 0)
                    FnAssignToDS3(dsxml, "TxnID", drnew("TxnID"), 1, 0)
                    FnAssignToDS3(dsxml, "FASTxnID", drnew("FASTxnID"), 1, 0)
                    FnAssignToDS3(dsxml, "ContraOprtnID", drnew("ContraOprtnID"), 1, 0)
                    FnAssignToDS3(dsxml, "TxnBrID", drnew("TxnBrID"), 1, 0)
                    FnAssignToDS3(dsxml, "TxnPrdID", drnew("TxnPrdID"), 1, 0)
                    FnAssignToDS3(dsxml, "TxnACNo", drnew("TxnACNo"), 1, 0)
                    FnAssignToDS3(dsxml, "TxnJVNo", drnew("TxnJVNo"), 1, 0)
                    FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt)("InstrNo"), 1, 0)
                    FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt)("InstrDt"), 1, 0)
                    FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt)("DrawnBnk"), 1, 0)
                    FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt)("DrawnBr"), 1, 0)
                    FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, 0)
                    FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, 0)
                    FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, 0)
                    FnAssignToDS3(dsxml, "Narration", " ", 1, 0)
                    FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(IntHdrCnt)("InstrStat"), 1, 0)
                    FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, 0)
                    FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, 0)
                    FnAssignToDS3(dsxml, "HdrUnqID", drnew("HdrUnqID"), 1, 0)
                    FnAssignToDS3(dsxml, "InsGrpSlNo", drnew("InsGrpSlNo"), 1, 0)
                    FnAssignToDS3(dsxml, "MnLdgrInsGrpID", drnew("MnLdgrInsGrpID"), 1, 0)
                    FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", drnew("MnLdgrInsGrpSlNo"), 1, 0)
                    FnAssignToDS3(dsxml, "Ldgr", drnew("Ldgr"), 1, 0)
                    ' BRDID ties this commission row to the instrument's grid row.
                    FnAssignToDS3(dsxml, "BRDID", ds.Tables(0).Rows(IntHdrCnt)("BRDID_BRS_tBillsReceivDet"), 1, 0)
                    FnAssignToDS3(dsxml, "TxnType", drnew("TxnType"), 1, 0)
                End With

                Return True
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
    ''' Builds the OthBnkChrg leg the same way as FnFormCommLdgr, using operation BRSOthBnkCom. The
    ''' result is kept in dsOBChrg for FnFormOppOBChrgLdgr and FnFormOBRecpt, and the detail row's
    ''' amount is dblOBChrg.
    ''' </summary>
    Private Function FnFormOBChrgLdgr(ByRef dsxml As DataSet) As Boolean
        Try
            Dim drnew, drnew1 As DataRow, strcoln As DataColumnCollection
            Dim StrRetGL(2) As String, StrBRID, strPrd As String, StrOprtnID As String
            dsxml.Tables.Add("HeaderLdgr")
            drnew = dsxml.Tables("HeaderLdgr").NewRow()
            dsxml.Tables("HeaderLdgr").Rows.Add(drnew)
            strcoln = dsxml.Tables("HeaderLdgr").Columns
            StrBRID = dsnew.Tables(0).Rows(0)("BRID_BRS_tInstrAcctLink")
            strPrd = strTxnPrdID
            StrOprtnID = "BRSOthBnkCom"
            strxml = objdal.FnFrameBRSComm(strunqid, StrBRID, strPrd, dblCommChrg, strBusnDt, strUsrID, StrOprtnID, strInsGrpID)
            dsOBChrg = objTdll.FnXMLToDS(strxml, "")

            ' Same two-row requirement as for the commission result, since the opposite leg reads
            ' row 1.
            If dsOBChrg.Tables.Count > 0 AndAlso dsOBChrg.Tables(0).Rows.Count > 1 Then
                drnew1 = dsOBChrg.Tables(0).Rows(0)
                With strcoln
                    '----txn
                    FnAssignToDS2(dsxml, "BrID", drnew1("BrID"), 0)
                    FnAssignToDS2(dsxml, "PrdID", drnew1("PrdID"), 0)
                    FnAssignToDS2(dsxml, "AcctID", drnew1("AcctID"), 0)
                    FnAssignToDS2(dsxml, "OprBrID", drnew1("OprBrID"), 0)
                    FnAssignToDS2(dsxml, "TxnID", drnew1("TxnID"), 0)
                    FnAssignToDS2(dsxml, "FASTxnID", drnew1("FASTxnID"), 0)
                    FnAssignToDS2(dsxml, "InsGrpID", drnew1("InsGrpID"), 0)
                    FnAssignToDS2(dsxml, "JVNo", "", 0)
                    FnAssignToDS2(dsxml, "OprType", drnew1("OprType"), 0)
                    FnAssignToDS2(dsxml, "OprID", drnew1("OprID"), 0)
                    FnAssignToDS2(dsxml, "BusnsDt", strBusnDt, 0)
                    FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                    FnAssignToDS2(dsxml, "CyFK", "INR", 0)
                    FnAssignToDS2(dsxml, "LstApprvdBy", strUsrID, 0)
                    FnAssignToDS2(dsxml, "LstApprvdDt", strCrtdDt, 0)
                    FnAssignToDS2(dsxml, "Approve", "0", 0)
                    FnAssignToDS2(dsxml, "Reject", "N", 0)
                    FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
                    FnAssignToDS2(dsxml, "HdrUnqID", 1, 0)
                    FnAssignToDS2(dsxml, "MnLdgrInsGrpID", drnew1("MnLdgrInsGrpID"), 0)
                    FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", drnew1("MnLdgrInsGrpSlNo"), 0)
                    FnAssignToDS2(dsxml, "FrmIDH", drnew1("FrmIDH"), 0)
                    FnAssignToDS2(dsxml, "Ldgr", drnew1("Ldgr"), 0)
                    FnAssignToDS2(dsxml, "TxnSrc", drnew1("TxnSrc"), 0)
                    FnAssignToDS2(dsxml, "CrtdDt", strCrtdDt, 0)
                    FnAssignToDS2(dsxml, "CrtdBy", strUsrID, 0)
                    FnAssignToDS2(dsxml, "RVersion", "", 0)
                    FnAssignToDS2(dsxml, "SunRevBrId", "", 0)
                    FnAssignToDS2(dsxml, "SunRevBusnsDt", "", 0)
                    FnAssignToDS2(dsxml, "SunRevTxnId", "", 0)
                    FnAssignToDS2(dsxml, "SunReversed", "", 0)
                End With
                dsxml.Tables.Add("DetailLdgr")
                drnew = dsxml.Tables("DetailLdgr").NewRow()
                dsxml.Tables("DetailLdgr").Rows.Add(drnew)
                strcoln = dsxml.Tables("DetailLdgr").Columns
                drnew1 = dsOBChrg.Tables(1).Rows(0)
                With strcoln
                    FnAssignToDS3(dsxml, "TxnIDSubSlNo", 1, 1, 0)
                    FnAssignToDS3(dsxml, "OptnType", drnew1("OptnType"), 1, 0)
                    FnAssignToDS3(dsxml, "OptnTypeID", drnew1("OptnTypeID"), 1, 0)
                    FnAssignToDS3(dsxml, "OptnName", "", 1, 0)
                    FnAssignToDS3(dsxml, "OptnID", drnew1("GLHeadID"), 1, 0)
                    FnAssignToDS3(dsxml, "SetlmntID", drnew1("SetlmntID"), 1, 0)
                    FnAssignToDS3(dsxml, "SetlmntOptnName", drnew1("SetlmntOptnName"), 1, 0)
                    'Amount
                    FnAssignToDS3(dsxml, "Amount", dblOBChrg, 1, 0)
                    FnAssignToDS3(dsxml, "TxnID", drnew1("TxnID"), 1, 0)
                    FnAssignToDS3(dsxml, "FASTxnID", drnew1("FASTxnID"), 1, 0)
                    FnAssignToDS3(dsxml, "ContraOprtnID", drnew1("ContraOprtnID"), 1, 0)
                    FnAssignToDS3(dsxml, "TxnBrID", drnew1("TxnBrID"), 1, 0)
                    FnAssignToDS3(dsxml, "TxnPrdID", drnew1("TxnPrdID"), 1, 0)
                    FnAssignToDS3(dsxml, "TxnACNo", drnew1("TxnACNo"), 1, 0)
                    FnAssignToDS3(dsxml, "TxnJVNo", drnew1("TxnJVNo"), 1, 0)
                    FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt)("InstrNo"), 1, 0)
                    FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt)("InstrDt"), 1, 0)
                    FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt)("DrawnBnk"), 1, 0)
                    FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt)("DrawnBr"), 1, 0)
                    FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, 0)
                    FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, 0)
                    FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, 0)
                    FnAssignToDS3(dsxml, "Narration", " ", 1, 0)
                    FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(IntHdrCnt)("InstrStat"), 1, 0)
                    FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, 0)
                    FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, 0)
                    FnAssignToDS3(dsxml, "HdrUnqID", drnew1("HdrUnqID"), 1, 0)
                    FnAssignToDS3(dsxml, "InsGrpSlNo", drnew1("InsGrpSlNo"), 1, 0)
                    FnAssignToDS3(dsxml, "MnLdgrInsGrpID", drnew1("MnLdgrInsGrpID"), 1, 0)
                    FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", drnew1("MnLdgrInsGrpSlNo"), 1, 0)
                    FnAssignToDS3(dsxml, "Ldgr", drnew1("Ldgr"), 1, 0)
                    FnAssignToDS3(dsxml, "TxnType", drnew1("TxnType"), 1, 0)
                End With
                Return True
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
    ''' Builds the opposite leg's header. Its BrID is read from the first main detail row in dsxml,
    ''' so it must run after FnFormDetailLdgr and before dsxml is cleared.
    ''' </summary>
    Private Function FnFormOppHeaderLdgr(ByRef dsOppxml As DataSet) As Boolean
        Try
            dsOppxml.Tables.Add("HeaderLdgr")
            Dim drnew As DataRow, strcoln As DataColumnCollection
            drnew = dsOppxml.Tables("HeaderLdgr").NewRow()
            dsOppxml.Tables("HeaderLdgr").Rows.Add(drnew)
            strcoln = dsOppxml.Tables("HeaderLdgr").Columns
            With strcoln
                FnAssignToDS2(dsOppxml, "BrID", dsxml.Tables("DetailLdgr").Rows(0)("TxnBrID"), 0)
                ' The product and account of the screen header, so the opposite entry posts to
                ' that account.
                FnAssignToDS2(dsOppxml, "PrdID", strTxnPrdID, 0)
                FnAssignToDS2(dsOppxml, "AcctID", strTxnAcctID, 0)
                FnAssignToDS2(dsOppxml, "OprBrID", dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), 0)
                ''---txn
                FnAssignToDS2(dsOppxml, "TxnID", strTxnID, 0)
                FnAssignToDS2(dsOppxml, "FASTxnID", strInsGrpID, 0)
                FnAssignToDS2(dsOppxml, "InsGrpID", strInsGrpID, 0)
                FnAssignToDS2(dsOppxml, "JVNo", ds.Tables(0).Rows(i)("JVNo"), 0)
                FnAssignToDS2(dsOppxml, "OprType", dsnew.Tables(0).Rows(j)("OprType"), 0)
                FnAssignToDS2(dsOppxml, "OprID", dsnew.Tables(0).Rows(j)("OprtnId"), 0)
                FnAssignToDS2(dsOppxml, "BusnsDt", strBusnDt, 0)
                FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                FnAssignToDS2(dsOppxml, "LstApprvdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "LstApprvdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "Approve", "Y", 0)
                FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                FnAssignToDS2(dsOppxml, "HdrUnqID", 2, 0)
                ' Unlike the main header, MnLdgrInsGrpID here carries the group number, which
                ' links this leg to the main leg.
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", strInsGrpID, 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", 0, 0)
                FnAssignToDS2(dsOppxml, "FrmIDH", "N", 0)
                ' The ledger code is fixed to BRS for the opposite header.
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
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds one opposite detail row for the full realised amount. It uses the GL heads looked up
    ''' for the opposite header's OprID with BCHK and the screen product. It returns True only when
    ''' that lookup gives "-1" and at least one row; other cases list the instrument as failed. It
    ''' overwrites the shared StrRet.
    ''' </summary>
    Private Function FnFormOppDetailLedger(ByRef dsOppxml As DataSet) As Boolean
        Dim blnTxnOppFlag As Boolean, intSlNo As Integer
        Try
            Dim dsSL As New DataSet, drnew As DataRow, strcoln As DataColumnCollection
            dsOppxml.Tables.Add("DetailLdgr")
            drnew = dsOppxml.Tables("DetailLdgr").NewRow()
            dsOppxml.Tables("DetailLdgr").Rows.Add(drnew)
            strcoln = dsOppxml.Tables("DetailLdgr").Columns
            '------
            StrRet = FnGetGLHeadDetl(strunqid, dsOppxml.Tables("HeaderLdgr").Rows(0)("OprID"), "BCHK", strTxnPrdID)
            ' The lookup just above reads OprID from the opposite HeaderLdgr, so
            ' FnFormOppHeaderLdgr must have run first.
            If StrRet(0) = "-1" Then
                dsSL = objTdll.FnXMLToDS(StrRet(1), "")
                If dsSL.Tables(0).Rows.Count > 0 Then
                    ' Shares the serial counter with FnFormDetailLdgr, so this row's InsGrpSlNo
                    ' follows the main rows' serials.
                    InsGrpSlNo = InsGrpSlNo + 1
                    With strcoln
                        'debit the bank account
                        FnAssignToDS2(dsOppxml, "TxnIDSubSlNo", dsxml.Tables("DetailLdgr").Rows.Count, 1)
                        ' The sub-serial written just above is the main leg's detail row count,
                        ' read from dsxml; two main rows give 2. intSlNo is never assigned, so row
                        ' 0 of the lookup is always used.
                        FnAssignToDS2(dsOppxml, "OptnType", dsSL.Tables(0).Rows(intSlNo)("OptnType"), 1)
                        FnAssignToDS2(dsOppxml, "OptnTypeID", dsSL.Tables(0).Rows(intSlNo)("OptnTypeID"), 1)
                        FnAssignToDS2(dsOppxml, "OptnName", dsSL.Tables(0).Rows(intSlNo)("GlHeadName"), 1)
                        FnAssignToDS2(dsOppxml, "OptnID", dsSL.Tables(0).Rows(intSlNo)("GLHeadId"), 1)
                        FnAssignToDS2(dsOppxml, "SetlmntID", dsSL.Tables(0).Rows(intSlNo)("SetlmntOptnID"), 1)
                        FnAssignToDS2(dsOppxml, "SetlmntOptnName", dsSL.Tables(0).Rows(intSlNo)("SetlmntOptnName"), 1)
                        ' The full realised amount, not reduced by dblPreClose.
                        FnAssignToDS2(dsOppxml, "Amount", dblAcctRealzAmt, 1)
                        FnAssignToDS2(dsOppxml, "TxnID", strTxnID, 1)
                        FnAssignToDS2(dsOppxml, "FASTxnID", strInsGrpID, 1)
                        FnAssignToDS2(dsOppxml, "ContraOprtnID", dsnew.Tables(0).Rows(j)("OprtnId"), 1)
                        ' BRDID links this row to the instrument. The main detail rows built by
                        ' FnFormDetailLdgr have no BRDID column.
                        FnAssignToDS2(dsOppxml, "BRDID", ds.Tables(0).Rows(i)("BRDID_BRS_tBillsReceivDet"), 1)
                        FnAssignToDS2(dsOppxml, "TxnBrID", dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), 1)
                        FnAssignToDS2(dsOppxml, "TxnPrdID", dsnew.Tables(0).Rows(j)("PrdID"), 1)
                        FnAssignToDS2(dsOppxml, "TxnACNo", dsnew.Tables(0).Rows(j)("AcctID"), 1)
                        FnAssignToDS2(dsOppxml, "TxnJVNo", ds.Tables(0).Rows(i)("JVNo"), 1)
                        FnAssignToDS2(dsOppxml, "TxnChqNo", ds.Tables(0).Rows(i)("InstrNo"), 1)
                        FnAssignToDS2(dsOppxml, "TxnChqDt", ds.Tables(0).Rows(i)("InstrDt"), 1)
                        FnAssignToDS2(dsOppxml, "TxnDraweeBnk", ds.Tables(0).Rows(i)("DrawnBnk"), 1)
                        FnAssignToDS2(dsOppxml, "TxnDraweeBrn", ds.Tables(0).Rows(i)("DrawnBr"), 1)
                        FnAssignToDS2(dsOppxml, "TxnInFavourof", " ", 1)
                        FnAssignToDS2(dsOppxml, "ValueDt", ds.Tables(0).Rows(i)("InstrStatDt"), 1)
                        FnAssignToDS2(dsOppxml, "AvailDt", strInputDate, 1)
                        FnAssignToDS2(dsOppxml, "Narration", " ", 1)
                        FnAssignToDS2(dsOppxml, "Realised", ds.Tables(0).Rows(i)("InstrStat"), 1)
                        FnAssignToDS2(dsOppxml, "RealisedDt", ds.Tables(0).Rows(i)("InstrStatDt"), 1)
                        FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 1)
                        FnAssignToDS2(dsOppxml, "HdrUnqID", 1, 1)
                        FnAssignToDS2(dsOppxml, "InsGrpSlNo", InsGrpSlNo, 1)
                        FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", strInsGrpID, 1)
                        FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", 0, 1)
                        FnAssignToDS2(dsOppxml, "Ldgr", "BRS", 1)
                        ' TxnType comes from the lookup's GlHeadIdCD. FnGetFASOppXml reads it to
                        ' choose the debit or credit side.
                        FnAssignToDS2(dsOppxml, "TxnType", dsSL.Tables(0).Rows(intSlNo)("GlHeadIdCD"), 1)
                    End With
                    blnTxnOppFlag = True
                End If
                If blnTxnOppFlag = True Then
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

    Private Function FnFormOppDetailLedger2(ByRef dsOppxml As DataSet) As Boolean
        Dim intUnqID As Integer
        Try
            Dim strOptnName As String, strOptnID As String, strOptnValue As Double, drnew As DataRow, strcoln As DataColumnCollection, strOptnTypeID As String, strOptnType As String, StrTxnBRID As String, intRow As Integer
            Dim dsGLHead As New DataSet, dsODAmt As New DataSet, StrRetGL(2) As String
            StrRetGL = objdal.FnGetGLHeadDetl(strunqid, dsxml.Tables("DetailLdgr").Rows(0)("ContraOprtnID"), dsxml.Tables("DetailLdgr").Rows(0)("SetlmntID"), dsxml.Tables("DetailLdgr").Rows(0)("TxnPrdID"))
            If StrRetGL(0) = "-1" Then
                dsGLHead = objTdll.FnXMLToDS(StrRetGL(1), "")
                dsOppxml.Tables.Add("DetailLdgr")
                Dim StrOverDueAmt As String = objdal.FnGetODAmt(strunqid, dsnew.Tables(0).Rows(j)("AcctID"), dsnew.Tables(0).Rows(j)("PrdID"), dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), dsnew.Tables(0).Rows(j)("AcctRealzAmt"), dsnew.Tables(0).Rows(j)("OprtnId"), strBusnDt, ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), dsnew.Tables(0).Rows(j)("OprType"))
                dsODAmt = objTdll.FnXMLToDS(StrOverDueAmt, "")
                For intRow = 0 To dsODAmt.Tables(0).Rows.Count - 1
                    strOptnValue = dsODAmt.Tables(0).Rows(intRow)("OptnAmt")
                    If strOptnValue > 0 Then ''--debit the outstanding amount
                        strOptnTypeID = dsODAmt.Tables(0).Rows(intRow)("OptnTypeID")
                        strOptnType = dsODAmt.Tables(0).Rows(intRow)("OptnType")
                        strOptnName = dsODAmt.Tables(0).Rows(intRow)("GLHeadName")
                        strOptnID = dsODAmt.Tables(0).Rows(intRow)("GLHeadID")
                        StrTxnBRID = dsnew.Tables(0).Rows(j)("OprtnId")

                        drnew = dsOppxml.Tables("DetailLdgr").NewRow()
                        dsOppxml.Tables("DetailLdgr").Rows.Add(drnew)
                        strcoln = dsOppxml.Tables("DetailLdgr").Columns
                        With strcoln
                            FnAssignToDS3(dsOppxml, "TxnIDSubSlNo", dsOppxml.Tables("DetailLdgr").Rows.Count, 1, intUnqID)
                            FnAssignToDS3(dsOppxml, "OptnType", strOptnType, 1, intUnqID)
                            FnAssignToDS3(dsOppxml, "OptnTypeID", strOptnTypeID, 1, intUnqID)
                            FnAssignToDS3(dsOppxml, "OptnName", strOptnName, 1, intUnqID)
                            FnAssignToDS3(dsOppxml, "OptnID", strOptnID, 1, intUnqID)
                            FnAssignToDS3(dsOppxml, "SetlmntID", dsGLHead.Tables(0).Rows(0)("SetlmntOptnID"), 1, intUnqID)
                            FnAssignToDS3(dsOppxml, "SetlmntOptnName", dsGLHead.Tables(0).Rows(0)("SetlmntOptnName"), 1, intUnqID)
                            'Amount
                            FnAssignToDS3(dsOppxml, "Amount", strOptnValue, 1, intUnqID)
                            FnAssignToDS3(dsOppxml, "TxnID", strTxnID, 1, intUnqID)
                            FnAssignToDS3(dsOppxml, "FASTxnID", strInsGrpID, 1, intUnqID)
                            FnAssignToDS3(dsOppxml, "ContraOprtnID", dsnew.Tables(0).Rows(j)("OprtnId"), 1, intUnqID)
                            FnAssignToDS3(dsOppxml, "TxnBrID", dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), 1, intUnqID)
                            FnAssignToDS3(dsOppxml, "TxnPrdID", dsnew.Tables(0).Rows(j)("PrdID"), 1, intUnqID)
                            FnAssignToDS3(dsOppxml, "TxnACNo", dsnew.Tables(0).Rows(j)("AcctID"), 1, intUnqID)
                            FnAssignToDS3(dsOppxml, "TxnJVNo", ds.Tables(0).Rows(IntHdrCnt)("JVNo"), 1, intUnqID)
                            FnAssignToDS3(dsOppxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt)("InstrNo"), 1, intUnqID)
                            FnAssignToDS3(dsOppxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt)("InstrDt"), 1, intUnqID)
                            FnAssignToDS3(dsOppxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt)("DrawnBnk"), 1, intUnqID)
                            FnAssignToDS3(dsOppxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt)("DrawnBr"), 1, intUnqID)
                            FnAssignToDS3(dsOppxml, "TxnInFavourof", " ", 1, intUnqID)
                            FnAssignToDS3(dsOppxml, "ValueDt", strInputDate, 1, intUnqID)
                            FnAssignToDS3(dsOppxml, "AvailDt", strInputDate, 1, intUnqID)
                            FnAssignToDS3(dsOppxml, "Narration", " ", 1, intUnqID)
                            FnAssignToDS3(dsOppxml, "Realised", ds.Tables(0).Rows(IntHdrCnt)("InstrStat"), 1, intUnqID)
                            FnAssignToDS3(dsOppxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, intUnqID)
                            FnAssignToDS3(dsOppxml, "GrdRecStatus", "I", 1, intUnqID)
                            FnAssignToDS3(dsOppxml, "HdrUnqID", 2, 1, intUnqID)
                            FnAssignToDS3(dsOppxml, "InsGrpSlNo", j, 1, intUnqID)
                            FnAssignToDS3(dsOppxml, "MnLdgrInsGrpID", strInsGrpID, 1, intUnqID)
                            FnAssignToDS3(dsOppxml, "MnLdgrInsGrpSlNo", 0, 1, intUnqID)
                            FnAssignToDS3(dsOppxml, "Ldgr", strPrdType, 1, intUnqID)
                            FnAssignToDS3(dsOppxml, "TxnType", dsGLHead.Tables(0).Rows(0)("GlHeadIdCD"), 1, intUnqID)
                        End With
                        intUnqID = intUnqID + 1
                    End If
                Next
                If intUnqID > 0 Then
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

    ''' <summary>
    ''' Opposite commission leg built from row 1 of dsComm tables 0 and 1, so dsComm must come from
    ''' FnFormCommLdgr for the same item. Any exception, including missing rows, lists the
    ''' instrument as failed.
    ''' </summary>
    Private Function FnFormOppCommLdgr(ByRef dsOppxml As DataSet) As Boolean
        Try
            Dim drnew As DataRow, strcoln As DataColumnCollection
            Dim StrRetGL(2) As String
            dsOppxml.Tables.Add("HeaderLdgr")
            drnew = dsOppxml.Tables("HeaderLdgr").NewRow()
            dsOppxml.Tables("HeaderLdgr").Rows.Add(drnew)
            strcoln = dsOppxml.Tables("HeaderLdgr").Columns
            ' Row 1 is the second header row, which FnFormCommLdgr checked exists.
            drnew = dsComm.Tables(0).Rows(1)
            With strcoln
                '----txn
                FnAssignToDS2(dsOppxml, "BrID", drnew("BrID"), 0)
                FnAssignToDS2(dsOppxml, "PrdID", drnew("PrdID"), 0)
                FnAssignToDS2(dsOppxml, "AcctID", drnew("AcctID"), 0)
                FnAssignToDS2(dsOppxml, "OprBrID", drnew("OprBrID"), 0)
                FnAssignToDS2(dsOppxml, "TxnID", drnew("TxnID"), 0)
                FnAssignToDS2(dsOppxml, "FASTxnID", drnew("FASTxnID"), 0)
                FnAssignToDS2(dsOppxml, "InsGrpID", drnew("InsGrpID"), 0)
                FnAssignToDS2(dsOppxml, "JVNo", "", 0)
                FnAssignToDS2(dsOppxml, "OprType", drnew("OprType"), 0)
                FnAssignToDS2(dsOppxml, "OprID", drnew("OprID"), 0)
                FnAssignToDS2(dsOppxml, "BusnsDt", strBusnDt, 0)
                FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                FnAssignToDS2(dsOppxml, "LstApprvdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "LstApprvdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "Approve", "0", 0)
                FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                FnAssignToDS2(dsOppxml, "HdrUnqID", 1, 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", drnew("MnLdgrInsGrpID"), 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", drnew("MnLdgrInsGrpSlNo"), 0)
                FnAssignToDS2(dsOppxml, "FrmIDH", drnew("FrmIDH"), 0)
                FnAssignToDS2(dsOppxml, "Ldgr", drnew("Ldgr"), 0)
                FnAssignToDS2(dsOppxml, "TxnSrc", drnew("TxnSrc"), 0)
                FnAssignToDS2(dsOppxml, "CrtdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "CrtdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "RVersion", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBrId", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBusnsDt", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevTxnId", "", 0)
                FnAssignToDS2(dsOppxml, "SunReversed", "", 0)
            End With
            dsOppxml.Tables.Add("DetailLdgr")
            drnew = dsOppxml.Tables("DetailLdgr").NewRow()
            dsOppxml.Tables("DetailLdgr").Rows.Add(drnew)
            strcoln = dsOppxml.Tables("DetailLdgr").Columns
            drnew = dsComm.Tables(1).Rows(1)
            With strcoln
                FnAssignToDS3(dsOppxml, "TxnIDSubSlNo", 1, 1, 0)
                FnAssignToDS3(dsOppxml, "OptnType", drnew("OptnType"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnTypeID", drnew("OptnTypeID"), 1, 0)
                ' OptnName takes the GL head name here, while the main commission row leaves it
                ' empty.
                FnAssignToDS3(dsOppxml, "OptnName", drnew("GLHeadName"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnID", drnew("GLHeadID"), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntID", drnew("SetlmntID"), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntOptnName", drnew("SetlmntOptnName"), 1, 0)
                'Amount
                FnAssignToDS3(dsOppxml, "Amount", dblCommChrg, 1, 0)
                FnAssignToDS3(dsOppxml, "TxnID", drnew("TxnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "FASTxnID", drnew("FASTxnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "ContraOprtnID", drnew("ContraOprtnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnBrID", drnew("TxnBrID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnPrdID", drnew("TxnPrdID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnACNo", drnew("TxnACNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnJVNo", drnew("TxnJVNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt)("InstrNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt)("InstrDt"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt)("DrawnBnk"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt)("DrawnBr"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnInFavourof", " ", 1, 0)
                FnAssignToDS3(dsOppxml, "ValueDt", strInputDate, 1, 0)
                FnAssignToDS3(dsOppxml, "AvailDt", strInputDate, 1, 0)
                FnAssignToDS3(dsOppxml, "Narration", " ", 1, 0)
                FnAssignToDS3(dsOppxml, "Realised", ds.Tables(0).Rows(IntHdrCnt)("InstrStat"), 1, 0)
                FnAssignToDS3(dsOppxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, 0)
                FnAssignToDS3(dsOppxml, "GrdRecStatus", "I", 1, 0)
                FnAssignToDS3(dsOppxml, "HdrUnqID", drnew("HdrUnqID"), 1, 0)
                FnAssignToDS3(dsOppxml, "InsGrpSlNo", drnew("InsGrpSlNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpID", drnew("MnLdgrInsGrpID"), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpSlNo", drnew("MnLdgrInsGrpSlNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "Ldgr", drnew("Ldgr"), 1, 0)
                FnAssignToDS3(dsOppxml, "BRDID", ds.Tables(0).Rows(IntHdrCnt)("BRDID_BRS_tBillsReceivDet"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnType", drnew("TxnType"), 1, 0)
            End With
            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Opposite OthBnkChrg leg built from row 1 of dsOBChrg tables 0 and 1, which FnFormOBChrgLdgr
    ''' filled for the same item.
    ''' </summary>
    Private Function FnFormOppOBChrgLdgr(ByRef dsOppxml As DataSet) As Boolean
        Try
            Dim drnew, drnew1 As DataRow, strcoln As DataColumnCollection
            Dim StrRetGL(2) As String
            dsOppxml.Tables.Add("HeaderLdgr")
            drnew = dsOppxml.Tables("HeaderLdgr").NewRow()
            dsOppxml.Tables("HeaderLdgr").Rows.Add(drnew)
            strcoln = dsOppxml.Tables("HeaderLdgr").Columns
            ' Second header row of the OthBnkChrg result, mirroring row 0 used by the main leg.
            drnew1 = dsOBChrg.Tables(0).Rows(1)
            With strcoln
                '----txn
                FnAssignToDS2(dsOppxml, "BrID", drnew1("BrID"), 0)
                FnAssignToDS2(dsOppxml, "PrdID", drnew1("PrdID"), 0)
                FnAssignToDS2(dsOppxml, "AcctID", drnew1("AcctID"), 0)
                FnAssignToDS2(dsOppxml, "OprBrID", drnew1("OprBrID"), 0)
                FnAssignToDS2(dsOppxml, "TxnID", drnew1("TxnID"), 0)
                FnAssignToDS2(dsOppxml, "FASTxnID", drnew1("FASTxnID"), 0)
                FnAssignToDS2(dsOppxml, "InsGrpID", drnew1("InsGrpID"), 0)
                FnAssignToDS2(dsOppxml, "JVNo", "", 0)
                FnAssignToDS2(dsOppxml, "OprType", drnew1("OprType"), 0)
                FnAssignToDS2(dsOppxml, "OprID", drnew1("OprID"), 0)
                FnAssignToDS2(dsOppxml, "BusnsDt", strBusnDt, 0)
                FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                FnAssignToDS2(dsOppxml, "LstApprvdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "LstApprvdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "Approve", "0", 0)
                FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                FnAssignToDS2(dsOppxml, "HdrUnqID", 1, 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", drnew1("MnLdgrInsGrpID"), 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", drnew1("MnLdgrInsGrpSlNo"), 0)
                FnAssignToDS2(dsOppxml, "FrmIDH", drnew1("FrmIDH"), 0)
                FnAssignToDS2(dsOppxml, "Ldgr", drnew1("Ldgr"), 0)
                FnAssignToDS2(dsOppxml, "TxnSrc", drnew1("TxnSrc"), 0)
                FnAssignToDS2(dsOppxml, "CrtdDt", strCrtdDt, 0)
                FnAssignToDS2(dsOppxml, "CrtdBy", strUsrID, 0)
                FnAssignToDS2(dsOppxml, "RVersion", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBrId", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevBusnsDt", "", 0)
                FnAssignToDS2(dsOppxml, "SunRevTxnId", "", 0)
                FnAssignToDS2(dsOppxml, "SunReversed", "", 0)
            End With
            dsOppxml.Tables.Add("DetailLdgr")
            drnew = dsOppxml.Tables("DetailLdgr").NewRow()
            dsOppxml.Tables("DetailLdgr").Rows.Add(drnew)
            strcoln = dsOppxml.Tables("DetailLdgr").Columns
            drnew1 = dsOBChrg.Tables(1).Rows(1)
            With strcoln
                FnAssignToDS3(dsOppxml, "TxnIDSubSlNo", 1, 1, 0)
                FnAssignToDS3(dsOppxml, "OptnType", drnew1("OptnType"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnTypeID", drnew1("OptnTypeID"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnName", drnew1("GLHeadName"), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnID", drnew1("GLHeadID"), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntID", drnew1("SetlmntID"), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntOptnName", drnew1("SetlmntOptnName"), 1, 0)
                'Amount
                FnAssignToDS3(dsOppxml, "Amount", dblOBChrg, 1, 0)
                FnAssignToDS3(dsOppxml, "TxnID", drnew1("TxnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "FASTxnID", drnew1("FASTxnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "ContraOprtnID", drnew1("ContraOprtnID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnBrID", drnew1("TxnBrID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnPrdID", drnew1("TxnPrdID"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnACNo", drnew1("TxnACNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnJVNo", drnew1("TxnJVNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnChqNo", ds.Tables(0).Rows(IntHdrCnt)("InstrNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnChqDt", ds.Tables(0).Rows(IntHdrCnt)("InstrDt"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnDraweeBnk", ds.Tables(0).Rows(IntHdrCnt)("DrawnBnk"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnDraweeBrn", ds.Tables(0).Rows(IntHdrCnt)("DrawnBr"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnInFavourof", " ", 1, 0)
                FnAssignToDS3(dsOppxml, "ValueDt", strInputDate, 1, 0)
                FnAssignToDS3(dsOppxml, "AvailDt", strInputDate, 1, 0)
                FnAssignToDS3(dsOppxml, "Narration", " ", 1, 0)
                FnAssignToDS3(dsOppxml, "Realised", ds.Tables(0).Rows(IntHdrCnt)("InstrStat"), 1, 0)
                FnAssignToDS3(dsOppxml, "RealisedDt", ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), 1, 0)
                FnAssignToDS3(dsOppxml, "GrdRecStatus", "I", 1, 0)
                FnAssignToDS3(dsOppxml, "HdrUnqID", drnew1("HdrUnqID"), 1, 0)
                FnAssignToDS3(dsOppxml, "InsGrpSlNo", drnew1("InsGrpSlNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpID", drnew1("MnLdgrInsGrpID"), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpSlNo", drnew1("MnLdgrInsGrpSlNo"), 1, 0)
                FnAssignToDS3(dsOppxml, "Ldgr", drnew1("Ldgr"), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnType", drnew1("TxnType"), 1, 0)
            End With
            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Appends a pre-close row to the main DetailLdgr from drPC, the OptnTypeID 15 appropriation
    ''' row found in FnSetToDB, and uses its OverDueAmt as the amount.
    ''' </summary>
    Private Function FnFormPreCloseChrgDet(ByRef dsxml As DataSet, ByVal drPC As DataRow) As Boolean
        Try
            Dim drnew As DataRow, strcoln As DataColumnCollection, intTxnCnt As Integer
            ' Index of the new row. It is never 0 because FnFormDetailLdgr made at least one row,
            ' so no columns are added and every name written here must already exist from that
            ' call.
            intTxnCnt = dsxml.Tables("DetailLdgr").Rows.Count
            drnew = dsxml.Tables("DetailLdgr").NewRow()
            dsxml.Tables("DetailLdgr").Rows.Add(drnew)
            strcoln = dsxml.Tables("DetailLdgr").Columns
            With strcoln
                FnAssignToDS3(dsxml, "OptnType", drPC("OptnType"), 1, intTxnCnt)
                FnAssignToDS3(dsxml, "OptnTypeID", drPC("OptnTypeID"), 1, intTxnCnt)
                FnAssignToDS3(dsxml, "OptnName", drPC("GlHeadName"), 1, intTxnCnt)
                FnAssignToDS3(dsxml, "OptnID", drPC("GLHeadId"), 1, intTxnCnt)
                FnAssignToDS3(dsxml, "TxnType", drPC("GLHeadIDCD"), 1, intTxnCnt)
                ' TxnIDSubSlNo is left empty for this row, unlike the numbered regular rows.
                FnAssignToDS3(dsxml, "TxnIDSubSlNo", "", 1, intTxnCnt)
                ' The settlement values are the ones FnFormDetailLdgr stored in fields from its GL
                ' lookup.
                FnAssignToDS3(dsxml, "SetlmntID", SetlmntID, 1, intTxnCnt)
                FnAssignToDS3(dsxml, "SetlmntOptnName", SetlmntOptnName, 1, intTxnCnt)
                ' The amount is the appropriation row's OverDueAmt, the same value FnSetToDB holds
                ' in dblPreClose.
                FnAssignToDS3(dsxml, "Amount", drPC("OverDueAmt"), 1, intTxnCnt)
                FnAssignToDS3(dsxml, "TxnID", strTxnID, 1, intTxnCnt)
                FnAssignToDS3(dsxml, "FASTxnID", strInsGrpID, 1, intTxnCnt)
                FnAssignToDS3(dsxml, "ContraOprtnID", dsnew.Tables(0).Rows(j)("OprtnId"), 1, intTxnCnt)
                FnAssignToDS3(dsxml, "GrdRecStatus", "I", 1, intTxnCnt)
                FnAssignToDS3(dsxml, "TxnBrID", dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), 1, intTxnCnt)
                FnAssignToDS3(dsxml, "TxnPrdID", dsnew.Tables(0).Rows(j)("PrdID"), 1, intTxnCnt)
                FnAssignToDS3(dsxml, "TxnACNo", dsnew.Tables(0).Rows(j)("AcctID"), 1, intTxnCnt)
                FnAssignToDS3(dsxml, "TxnJVNo", ds.Tables(0).Rows(i)("JVNo"), 1, intTxnCnt)
                FnAssignToDS3(dsxml, "TxnChqNo", ds.Tables(0).Rows(i)("InstrNo"), 1, intTxnCnt)
                FnAssignToDS3(dsxml, "TxnChqDt", ds.Tables(0).Rows(i)("InstrDt"), 1, intTxnCnt)
                FnAssignToDS3(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(i)("DrawnBnk"), 1, intTxnCnt)
                FnAssignToDS3(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(i)("DrawnBr"), 1, intTxnCnt)
                FnAssignToDS3(dsxml, "TxnInFavourof", " ", 1, intTxnCnt)
                FnAssignToDS3(dsxml, "ValueDt", strInputDate, 1, intTxnCnt)
                FnAssignToDS3(dsxml, "AvailDt", strInputDate, 1, intTxnCnt)
                FnAssignToDS3(dsxml, "Narration", " ", 1, intTxnCnt)
                FnAssignToDS3(dsxml, "Realised", ds.Tables(0).Rows(i)("InstrStat"), 1, intTxnCnt)
                FnAssignToDS3(dsxml, "RealisedDt", ds.Tables(0).Rows(i)("InstrStatDt"), 1, intTxnCnt)
                FnAssignToDS3(dsxml, "HdrUnqID", 1, 1, intTxnCnt)
                ' InsGrpSlNo is fixed at 1 rather than drawn from the shared counter.
                FnAssignToDS3(dsxml, "InsGrpSlNo", 1, 1, intTxnCnt)
                FnAssignToDS3(dsxml, "MnLdgrInsGrpID", strInsGrpID, 1, intTxnCnt)
                FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", 0, 1, intTxnCnt)
                ' The ledger code is fixed to LON for this row.
                FnAssignToDS3(dsxml, "Ldgr", "LON", 1, intTxnCnt)
            End With
            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Turns the main detail rows into voucher lines in TransactionDetails, one for each row. The
    ''' amount goes on the debit side for TxnType "D" and on the credit side otherwise. When
    ''' dblPreClose is positive, the last row (the pre-close row) is left to FnGetPreCloseFASXml.
    ''' </summary>
    Private Function FnGetFASXml(ByRef dsfas As DataSet) As Boolean
        Try
            Dim drnewfas As DataRow, strcoln As DataColumnCollection, intTxnCnt As Integer, intPosCnt, intRow As Integer
            ' Example: three detail rows with a pre-close give a last index of 1, so rows 0 and 1
            ' are turned into lines; without a pre-close the last index is 2.
            If dblPreClose > 0 Then intTxnCnt = dsxml.Tables("DetailLdgr").Rows.Count - 2 Else intTxnCnt = dsxml.Tables("DetailLdgr").Rows.Count - 1
            For intRow = 0 To intTxnCnt
                If intRow = 0 Then
                    ' TransactionDetails is added on the first pass, so dsfas must be empty when
                    ' this runs.
                    dsfas.Tables.Add("TransactionDetails")
                End If
                ' Index of the new line in dsfas. Columns are added only for the very first line.
                intPosCnt = dsfas.Tables("TransactionDetails").Rows.Count
                drnewfas = dsfas.Tables("TransactionDetails").NewRow()
                dsfas.Tables("TransactionDetails").Rows.Add(drnewfas)
                strcoln = dsfas.Tables("TransactionDetails").Columns
                With strcoln
                    ' Branch, product, account and currency come from the header, while GL head,
                    ' type and amount come from detail row intRow.
                    FnAssignToDS3(dsfas, "OprtngBrID", dsxml.Tables("HeaderLdgr").Rows(0)("BrID"), 0, intPosCnt)
                    FnAssignToDS3(dsfas, "VchType", "JV", 0, intPosCnt)
                    ''VchNo
                    FnAssignToDS3(dsfas, "VchNo", "", 0, intPosCnt)
                    ''PrdId
                    FnAssignToDS3(dsfas, "PrdID", dsxml.Tables("HeaderLdgr").Rows(0)("PrdID"), 0, intPosCnt)
                    ''GLHeadId
                    FnAssignToDS3(dsfas, "GLHeadID", dsxml.Tables("DetailLdgr").Rows(intRow)("OptnID"), 0, intPosCnt)
                    ''AcctId
                    FnAssignToDS3(dsfas, "AcctID", dsxml.Tables("HeaderLdgr").Rows(0)("AcctID"), 0, intPosCnt)
                    ''AcctBRID
                    FnAssignToDS3(dsfas, "AcctBrID", dsxml.Tables("HeaderLdgr").Rows(0)("BrID"), 0, intPosCnt)
                    ''ValDt
                    FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, intPosCnt)
                    ''AvalDt
                    FnAssignToDS3(dsfas, "AvalDt", "", 0, intPosCnt)
                    ''TxnType
                    FnAssignToDS3(dsfas, "TxnType", dsxml.Tables("DetailLdgr").Rows(intRow)("TxnType"), 0, intPosCnt)
                    If dsxml.Tables("DetailLdgr").Rows(intRow)("TxnType") = "D" Then
                        FnAssignToDS3(dsfas, "DrAmt", dsxml.Tables("DetailLdgr").Rows(intRow)("Amount"), 0, intPosCnt)
                        FnAssignToDS3(dsfas, "CrAmt", "0", 0, intPosCnt)
                    Else
                        FnAssignToDS3(dsfas, "DrAmt", "0", 0, intPosCnt)
                        FnAssignToDS3(dsfas, "CrAmt", dsxml.Tables("DetailLdgr").Rows(intRow)("Amount"), 0, intPosCnt)
                    End If
                    ''CyID
                    FnAssignToDS3(dsfas, "CyID", dsxml.Tables("HeaderLdgr").Rows(0)("CyFK"), 0, intPosCnt)
                    FnAssignToDS3(dsfas, "Narration", "", 0, intPosCnt)
                    ' With a commission, the final detail row is marked INT; otherwise InitFrom is
                    ' the header's ledger code. When a pre-close row exists it is the final row,
                    ' and this loop does not visit it.
                    If dblCommChrg > 0 And intRow = (dsxml.Tables("DetailLdgr").Rows.Count - 1) Then
                        FnAssignToDS3(dsfas, "InitFrom", "INT", 0, intPosCnt)
                    Else
                        FnAssignToDS3(dsfas, "InitFrom", dsxml.Tables("HeaderLdgr").Rows(0)("Ldgr"), 0, intPosCnt)
                    End If
                End With
                intPosCnt = intPosCnt + 1
            Next

            Return True
        Catch ex As Exception
            ' An exception lists the instrument as failed, and the function then ends with its
            ' default value, False.
            ProcFailedInstrNo(InstrNo)
        End Try
    End Function

    ''' <summary>
    ''' Adds one voucher line for the pre-close row, the last DetailLdgr row, with dblPreClose as
    ''' the amount on the side its TxnType selects. TransactionDetails must already exist from
    ''' FnGetFASXml.
    ''' </summary>
    Private Function FnGetPreCloseFASXml(ByRef dsfas As DataSet) As Boolean
        Try
            Dim drnewfas As DataRow, strcoln As DataColumnCollection, intTxnCnt As Integer, intPosCnt As Integer
            ' The line is appended after the existing ones, so its index is the current count.
            intPosCnt = dsfas.Tables("TransactionDetails").Rows.Count
            intTxnCnt = dsxml.Tables("DetailLdgr").Rows.Count - 1
            drnewfas = dsfas.Tables("TransactionDetails").NewRow()
            dsfas.Tables("TransactionDetails").Rows.Add(drnewfas)
            strcoln = dsfas.Tables("TransactionDetails").Columns
            With strcoln
                FnAssignToDS3(dsfas, "OprtngBrID", dsxml.Tables("HeaderLdgr").Rows(0)("BrID"), 0, intPosCnt)
                ''VchType
                FnAssignToDS3(dsfas, "VchType", "JV", 0, intPosCnt)
                ''VchNo
                FnAssignToDS3(dsfas, "VchNo", "", 0, intPosCnt)
                ''PrdId
                FnAssignToDS3(dsfas, "PrdID", dsxml.Tables("HeaderLdgr").Rows(0)("PrdID"), 0, intPosCnt)
                ''GLHeadId
                FnAssignToDS3(dsfas, "GLHeadID", dsxml.Tables("DetailLdgr").Rows(intTxnCnt)("OptnID"), 0, intPosCnt)
                ''AcctId
                FnAssignToDS3(dsfas, "AcctID", dsxml.Tables("HeaderLdgr").Rows(0)("AcctID"), 0, intPosCnt)
                ''AcctBRID
                FnAssignToDS3(dsfas, "AcctBrID", dsxml.Tables("HeaderLdgr").Rows(0)("BrID"), 0, intPosCnt)
                ''ValDt
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, intPosCnt)
                ''AvalDt
                FnAssignToDS3(dsfas, "AvalDt", "", 0, intPosCnt)
                ''TxnType
                FnAssignToDS3(dsfas, "TxnType", dsxml.Tables("DetailLdgr").Rows(intTxnCnt)("TxnType"), 0, intPosCnt)
                ' "D" puts the pre-close amount on the debit side, and any other type puts it on
                ' the credit side.
                If dsxml.Tables("DetailLdgr").Rows(intTxnCnt)("TxnType") = "D" Then
                    FnAssignToDS3(dsfas, "DrAmt", dblPreClose, 0, intPosCnt)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, intPosCnt)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, intPosCnt)
                    FnAssignToDS3(dsfas, "CrAmt", dblPreClose, 0, intPosCnt)
                End If
                ''CyID
                FnAssignToDS3(dsfas, "CyID", dsxml.Tables("HeaderLdgr").Rows(0)("CyFK"), 0, intPosCnt)
                FnAssignToDS3(dsfas, "Narration", "", 0, intPosCnt)
                FnAssignToDS3(dsfas, "InitFrom", dsxml.Tables("HeaderLdgr").Rows(0)("Ldgr"), 0, intPosCnt)
            End With
            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds one voucher line for row 0 of the opposite detail, so FnFormOppDetailLedger must have
    ''' run. The amount side follows that row's TxnType.
    ''' </summary>
    Private Function FnGetFASOppXml(ByRef dsfas As DataSet) As Boolean
        Try
            Dim drnewfas As DataRow, strcoln As DataColumnCollection, intPosCnt As Integer
            intPosCnt = dsfas.Tables("TransactionDetails").Rows.Count
            drnewfas = dsfas.Tables("TransactionDetails").NewRow()
            dsfas.Tables("TransactionDetails").Rows.Add(drnewfas)
            strcoln = dsfas.Tables("TransactionDetails").Columns
            With strcoln
                FnAssignToDS3(dsfas, "OprtngBrID", dsOppxml.Tables("HeaderLdgr").Rows(0)("BrID"), 0, intPosCnt)
                ''VchType
                FnAssignToDS3(dsfas, "VchType", "JV", 0, intPosCnt)
                ''VchNo
                FnAssignToDS3(dsfas, "VchNo", "", 0, intPosCnt)
                ''PrdId
                FnAssignToDS3(dsfas, "PrdID", dsOppxml.Tables("HeaderLdgr").Rows(0)("PrdID"), 0, intPosCnt)
                ''GLHeadId
                FnAssignToDS3(dsfas, "GLHeadID", dsOppxml.Tables("DetailLdgr").Rows(0)("OptnID"), 0, intPosCnt)
                ''AcctId
                FnAssignToDS3(dsfas, "AcctID", dsOppxml.Tables("HeaderLdgr").Rows(0)("AcctID"), 0, intPosCnt)
                ''AcctBRID
                FnAssignToDS3(dsfas, "AcctBrID", dsOppxml.Tables("HeaderLdgr").Rows(0)("BrID"), 0, intPosCnt)
                ''ValDt
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, intPosCnt)
                ''AvalDt
                FnAssignToDS3(dsfas, "AvalDt", "", 0, intPosCnt)
                ''TxnType
                FnAssignToDS3(dsfas, "TxnType", dsOppxml.Tables("DetailLdgr").Rows(0)("TxnType"), 0, intPosCnt)
                ' "D" means debit, and any other type credits the opposite leg's amount.
                If dsOppxml.Tables("DetailLdgr").Rows(0)("TxnType") = "D" Then
                    FnAssignToDS3(dsfas, "DrAmt", dsOppxml.Tables("DetailLdgr").Rows(0)("Amount"), 0, intPosCnt)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, intPosCnt)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, intPosCnt)
                    FnAssignToDS3(dsfas, "CrAmt", dsOppxml.Tables("DetailLdgr").Rows(0)("Amount"), 0, intPosCnt)
                End If
                ''CyID
                FnAssignToDS3(dsfas, "CyID", dsOppxml.Tables("HeaderLdgr").Rows(0)("CyFK"), 0, intPosCnt)
                FnAssignToDS3(dsfas, "Narration", " ", 0, intPosCnt)
                FnAssignToDS3(dsfas, "InitFrom", dsOppxml.Tables("HeaderLdgr").Rows(0)("Ldgr"), 0, intPosCnt)
            End With
            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds two voucher lines for the commission from rows 0 and 1 of dsComm table 2. Each puts
    ''' dblCommChrg on the credit side for TxnType "C" and on the debit side otherwise.
    ''' TransactionDetails is the only table in dsfas, so Tables(0) is that table.
    ''' </summary>
    Private Function FnFormCommRecpt(ByRef dsfas As DataSet) As Boolean
        Try
            Dim drnewfas As DataRow, drComm As DataRow, strcoln As DataColumnCollection, intPosCnt As Integer
            intPosCnt = dsfas.Tables(0).Rows.Count
            ' Table 2 is the voucher part of the FnFrameBRSComm result fetched by FnFormCommLdgr.
            drComm = dsComm.Tables(2).Rows(0)
            drnewfas = dsfas.Tables("TransactionDetails").NewRow()
            dsfas.Tables("TransactionDetails").Rows.Add(drnewfas)
            strcoln = dsfas.Tables("TransactionDetails").Columns
            With strcoln
                FnAssignToDS3(dsfas, "OprtngBrID", drComm("BrID"), 0, intPosCnt)
                FnAssignToDS3(dsfas, "VchType", drComm("VchType"), 0, intPosCnt)
                FnAssignToDS3(dsfas, "VchNo", drComm("VchNo"), 0, intPosCnt)
                FnAssignToDS3(dsfas, "PrdID", drComm("PrdID"), 0, intPosCnt)
                FnAssignToDS3(dsfas, "GLHeadID", drComm("GLHeadID"), 0, intPosCnt)
                FnAssignToDS3(dsfas, "AcctID", drComm("AcctID"), 0, intPosCnt)
                FnAssignToDS3(dsfas, "AcctBrID", drComm("AcctBrID"), 0, intPosCnt)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, intPosCnt)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, intPosCnt)
                FnAssignToDS3(dsfas, "TxnType", drComm("TxnType"), 0, intPosCnt)
                ' Here "C" selects credit, the reverse of the "D" test used for the ledger rows.
                If drComm("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, intPosCnt)
                    FnAssignToDS3(dsfas, "CrAmt", dblCommChrg, 0, intPosCnt)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblCommChrg, 0, intPosCnt)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, intPosCnt)
                End If
                FnAssignToDS3(dsfas, "CyID", drComm("CyID"), 0, intPosCnt)
                FnAssignToDS3(dsfas, "Narration", drComm("Narration"), 0, intPosCnt)
                FnAssignToDS3(dsfas, "InitFrom", drComm("InitFrom"), 0, intPosCnt)
            End With
            ' Recomputed because the first line raised the count.
            intPosCnt = dsfas.Tables(0).Rows.Count
            drnewfas = dsfas.Tables("TransactionDetails").NewRow()
            dsfas.Tables("TransactionDetails").Rows.Add(drnewfas)
            strcoln = dsfas.Tables("TransactionDetails").Columns
            drComm = dsComm.Tables(2).Rows(1)
            With strcoln
                FnAssignToDS3(dsfas, "OprtngBrID", drComm("BrID"), 0, intPosCnt)
                FnAssignToDS3(dsfas, "VchType", drComm("VchType"), 0, intPosCnt)
                FnAssignToDS3(dsfas, "VchNo", drComm("VchNo"), 0, intPosCnt)
                FnAssignToDS3(dsfas, "PrdID", drComm("PrdID"), 0, intPosCnt)
                FnAssignToDS3(dsfas, "GLHeadID", drComm("GLHeadID"), 0, intPosCnt)
                FnAssignToDS3(dsfas, "AcctID", drComm("AcctID"), 0, intPosCnt)
                FnAssignToDS3(dsfas, "AcctBrID", drComm("AcctBrID"), 0, intPosCnt)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, intPosCnt)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, intPosCnt)
                FnAssignToDS3(dsfas, "TxnType", drComm("TxnType"), 0, intPosCnt)
                If drComm("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, intPosCnt)
                    FnAssignToDS3(dsfas, "CrAmt", dblCommChrg, 0, intPosCnt)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblCommChrg, 0, intPosCnt)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, intPosCnt)
                End If
                FnAssignToDS3(dsfas, "CyID", drComm("CyID"), 0, intPosCnt)
                FnAssignToDS3(dsfas, "Narration", drComm("Narration"), 0, intPosCnt)
                FnAssignToDS3(dsfas, "InitFrom", drComm("InitFrom"), 0, intPosCnt)
            End With
            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same two-line pattern as FnFormCommRecpt, for the OthBnkChrg, using dsOBChrg table 2 with
    ''' dblOBChrg as the amount.
    ''' </summary>
    Private Function FnFormOBRecpt(ByRef dsfas As DataSet) As Boolean
        Try
            Dim drnewfas As DataRow, strcoln As DataColumnCollection, intPosCnt As Integer
            intPosCnt = dsfas.Tables(0).Rows.Count
            drnewfas = dsfas.Tables("TransactionDetails").NewRow()
            dsfas.Tables("TransactionDetails").Rows.Add(drnewfas)
            strcoln = dsfas.Tables("TransactionDetails").Columns
            ' drnewfas is reused: the new row is already added, and the variable now points at the
            ' source row.
            drnewfas = dsOBChrg.Tables(2).Rows(0)
            With strcoln
                FnAssignToDS3(dsfas, "OprtngBrID", drnewfas("BrID"), 0, intPosCnt)
                FnAssignToDS3(dsfas, "VchType", drnewfas("VchType"), 0, intPosCnt)
                FnAssignToDS3(dsfas, "VchNo", drnewfas("VchNo"), 0, intPosCnt)
                FnAssignToDS3(dsfas, "PrdID", drnewfas("PrdID"), 0, intPosCnt)
                FnAssignToDS3(dsfas, "GLHeadID", drnewfas("GLHeadID"), 0, intPosCnt)
                FnAssignToDS3(dsfas, "AcctID", drnewfas("AcctID"), 0, intPosCnt)
                FnAssignToDS3(dsfas, "AcctBrID", drnewfas("AcctBrID"), 0, intPosCnt)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, intPosCnt)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, intPosCnt)
                FnAssignToDS3(dsfas, "TxnType", drnewfas("TxnType"), 0, intPosCnt)
                ' "C" puts dblOBChrg on the credit side; any other type puts it on the debit side.
                If drnewfas("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, intPosCnt)
                    FnAssignToDS3(dsfas, "CrAmt", dblOBChrg, 0, intPosCnt)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblOBChrg, 0, intPosCnt)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, intPosCnt)
                End If
                FnAssignToDS3(dsfas, "CyID", drnewfas("CyID"), 0, intPosCnt)
                FnAssignToDS3(dsfas, "Narration", drnewfas("Narration"), 0, intPosCnt)
                FnAssignToDS3(dsfas, "InitFrom", drnewfas("InitFrom"), 0, intPosCnt)
            End With
            intPosCnt = dsfas.Tables(0).Rows.Count
            drnewfas = dsfas.Tables("TransactionDetails").NewRow()
            dsfas.Tables("TransactionDetails").Rows.Add(drnewfas)
            strcoln = dsfas.Tables("TransactionDetails").Columns
            drnewfas = dsOBChrg.Tables(2).Rows(1)
            With strcoln
                FnAssignToDS3(dsfas, "OprtngBrID", drnewfas("BrID"), 0, intPosCnt)
                FnAssignToDS3(dsfas, "VchType", drnewfas("VchType"), 0, intPosCnt)
                FnAssignToDS3(dsfas, "VchNo", drnewfas("VchNo"), 0, intPosCnt)
                FnAssignToDS3(dsfas, "PrdID", drnewfas("PrdID"), 0, intPosCnt)
                FnAssignToDS3(dsfas, "GLHeadID", drnewfas("GLHeadID"), 0, intPosCnt)
                FnAssignToDS3(dsfas, "AcctID", drnewfas("AcctID"), 0, intPosCnt)
                FnAssignToDS3(dsfas, "AcctBrID", drnewfas("AcctBrID"), 0, intPosCnt)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, intPosCnt)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, intPosCnt)
                FnAssignToDS3(dsfas, "TxnType", drnewfas("TxnType"), 0, intPosCnt)
                If drnewfas("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, intPosCnt)
                    FnAssignToDS3(dsfas, "CrAmt", dblOBChrg, 0, intPosCnt)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblOBChrg, 0, intPosCnt)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, intPosCnt)
                End If
                FnAssignToDS3(dsfas, "CyID", drnewfas("CyID"), 0, intPosCnt)
                FnAssignToDS3(dsfas, "Narration", drnewfas("Narration"), 0, intPosCnt)
                FnAssignToDS3(dsfas, "InitFrom", drnewfas("InitFrom"), 0, intPosCnt)
            End With
            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Initial screen. It parses the request with the schema, puts the user's branch into both the
    ''' control table and the header table, and returns "-1" with the rebuilt XML. No connection is
    ''' opened.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, ByVal allowoverride As Boolean) As String()
        Try
            Dim ds As New DataSet, Str(2) As String
            ds.DataSetName = "DETAIL"
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            ' The branch entity value goes to OprBrID here and to the header's BrID on the next
            ' line.
            ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            ds.Tables("BRS_tBillsReceivDet").Rows(0)("BrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID")
            Str(0) = "-1"
            Str(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return Str
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Screen event for picking instruments. It fills the request context itself, then, when
    ''' Multiselect is not empty, loads the chosen instruments with their account rows and stores
    ''' them as grid XML in GrdStatUpd_GrdXml for FnSetToDB. When that load does not return "1", it
    ''' treats Multiselect as a list of instruments and merges their pending records instead. The
    ''' reply code is "-1" on every path that returns normally.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal Allowoverride As Boolean)
        Dim ind As Integer
        Try
            Dim dunaresult As New DataSet, dsMulti As New DataSet, dsAcctdet As New DataSet, dtacct As New DataTable, dtChrg As New DataTable, dtGrid As New DataTable, dsinst As New DataSet, dsMultiSel As New DataSet
            Dim StrMultiselect As String, strAcctdet As String, StrCoreDetail As String, strBrsSel As String, inti As Integer, intj As Integer, dr As DataRow
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, dsobj, StrErrMsg, _ScrXmlSchema)
            strUsrID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strMnuID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            strmode = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            ' Same key formula as FnAssgnEvToStr, so objDATxn is addressed the same way by every
            ' method.
            strunqid = strUsrID & strMnuID & strCrtdDt
            strconn = objBConfg.GetCnStr
            objDATxn.FuncCreateConnection(strunqid, strconn)
            ' The selection sent by the screen; an empty value means there is nothing to load.
            StrMultiselect = dsobj.Tables("TBLCONTROL").Rows(0)("Multiselect")
            '---getting the instruments shown in grid only when picked from multiselect
            If StrMultiselect <> "" Then
                ''bringing the Appropriate Ledger details based on Instrument number
                StrLclRet = objdal.FnBRS_sBillsRecevdpost_Sel(strunqid, StrMultiselect, StrOprBrId)
                ' Here "1" marks found data and leads to building the grid with account details.
                If StrLclRet(0) = "1" Then
                    dsMulti = objthedll.FnXMLToDS(StrLclRet(1), "")
                    dtGrid = dsMulti.Tables(0).Copy
                    ' Table1 holds the account rows and Table2 the rows matched below. Both are
                    ' copied out and removed, so table 0 is the only table left for the grid XML.
                    If dsMulti.Tables.Contains("Table1") Then
                        dtacct = dsMulti.Tables("Table1").Copy  ''account table
                        ''removing account table Values
                        dsMulti.Tables.Remove("Table1")
                    End If
                    If dsMulti.Tables.Contains("Table2") Then
                        dtChrg = dsMulti.Tables("Table2").Copy ''Charge table
                        ''removing Charge table Values
                        dsMulti.Tables.Remove("Table2")
                    End If

                    ' Every grid row gets a hdnaccdet column to carry its account rows as XML.
                    dsMulti.Tables(0).Columns.Add("hdnaccdet")
                    dsMulti.Tables(0).TableName = "ITEMDET"

                    ''adding account table to the dataset
                    dsAcctdet.Tables.Add(dtacct)
                    dsAcctdet.Tables(0).TableName = "ITEMDET"

                    strAcctdet = objthedll.FnXMLInAttrFrmt(dsAcctdet)  'account table xml

                    ' The Table2 copy goes into the field ds, which FnSetToDB also uses for its
                    ' grid; the Finally below empties it again.
                    ds.Tables.Add(dtChrg)

                    ' For each grid row and each ds row with the same BRDID, the account rows of
                    ' that BRDID are serialised into the grid row's hdnaccdet. When Table2 is
                    ' absent, ds has no rows and every hdnaccdet stays empty.
                    For ind = 0 To dsMulti.Tables(0).Rows.Count - 1
                        For k As Integer = 0 To ds.Tables(0).Rows.Count - 1
                            Dim dv As DataView = New DataView(dsAcctdet.Tables(0))
                            ' The filter is set on the account table's DefaultView, and the rows
                            ' are read through that view; dv itself only provides the table.
                            dv.Table.DefaultView.RowFilter = "BRDID='" & ds.Tables(0).Rows(k).Item("BRDID") & "'"

                            ' Grid rows are matched by BRDID_BRS_tBillsReceivDet against the BRDID
                            ' of the ds row.
                            If dsMulti.Tables(0).Rows(ind).Item("BRDID_BRS_tBillsReceivDet") = ds.Tables(0).Rows(k).Item("BRDID") Then
                                Dim dsnew As New DataSet
                                dsnew.Tables.Add("ITEMDET")
                                For intRow As Integer = 0 To dv.Table.DefaultView.Count - 1
                                    dr = dsnew.Tables("ITEMDET").NewRow
                                    dsnew.Tables("ITEMDET").Rows.Add(dr)

                                    For intCol As Integer = 0 To dv.Table.Columns.Count - 1
                                        ' Row 0 creates the columns and later rows fill them, so
                                        ' each ITEMDET copy keeps the account table's column
                                        ' order.
                                        FnAssignToDS1(dsnew, dv.Table.Columns(intCol).ColumnName, dv.Table.DefaultView(intRow)(intCol), intRow)

                                    Next

                                Next
                                ' The filtered account rows, in attribute form, become this grid
                                ' row's hdnaccdet value.
                                Dim strAcctDetnew As String = objthedll.FnXMLInAttrFrmt(dsnew)
                                dsMulti.Tables(0).Rows(ind).Item("hdnaccdet") = strAcctDetnew
                            Else
                                Continue For

                            End If
                        Next
                    Next

                    StrMultiselect = objthedll.FnXMLInAttrFrmt(dsMulti)

                    ' This grid is what FnSetToDB later reads from GrdStatUpd_GrdXml.
                    dsobj.Tables("TBLCONTROL").Rows(0)("GrdStatUpd_GrdXml") = StrMultiselect
                    xmlstr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = xmlstr
                Else
                    ' Fallback path: Multiselect is parsed as XML with a Brdid column, one row for
                    ' each instrument.
                    dsinst = objthedll.FnXMLToDS(StrMultiselect, "")
                    For inti = 0 To dsinst.Tables(0).Rows.Count - 1
                        strScrMVal = dsinst.Tables(0).Rows(inti)("Brdid")
                        ' Fetches each instrument's pending record, keyed by its Brdid.
                        StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                        If StrLclRet(0) = "-1" Then
                            dunaresult = objthedll.FnXMLToDS(StrLclRet(1), "")
                            ' The stored screen sits in the first cell of the wrapper's first
                            ' table, and dsobj is replaced by it.
                            dsobj = objthedll.FnXMLToDS(dunaresult.Tables(0).Rows(0)(0), "")
                            ' The first record that is found becomes the base of the reply.
                            If inti = 0 Then
                                dunaresult = dsobj.Copy()
                            Else
                                ' For later records, the first grid row of their stored grid is
                                ' copied into the base grid at row index 1, and the base grid XML
                                ' is replaced. dsnew, a field shared with FnSetToDB, is reused for
                                ' this.
                                StrCoreDetail = dsobj.Tables("TBLCONTROL").Rows(0)("GrdStatUpd_GrdXml")
                                dsnew = objthedll.FnXMLToDS(StrCoreDetail, "")
                                strBrsSel = dunaresult.Tables("TBLCONTROL").Rows(0)("GrdStatUpd_GrdXml")
                                dsMultiSel = objthedll.FnXMLToDS(strBrsSel, "")
                                dr = dsMultiSel.Tables("ITEMDET").NewRow()
                                dsMultiSel.Tables("ITEMDET").Rows.Add(dr)
                                For intj = 0 To dsnew.Tables(0).Columns.Count - 1

                                    FnAssignToDS1(dsMultiSel, dsnew.Tables(0).Columns(intj).ColumnName, dsnew.Tables(0).Rows(0)(intj), 1)
                                Next
                                strBrsSel = objthedll.FnDSToXML(dsMultiSel)

                                dunaresult.Tables("TBLCONTROL").Rows(0)("GrdStatUpd_GrdXml") = strBrsSel
                            End If
                        End If

                    Next
                    ' The reply is built from the merged base. If no record returned "-1",
                    ' dunaresult is still an empty DataSet.
                    xmlstr = objxmlmsg.FuncSetXMLString(colnEntVar, dunaresult, StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = xmlstr
                End If
            Else
                ' With no selection, the screen is echoed back unchanged.
                xmlstr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                StrRet(0) = "-1"
                StrRet(1) = xmlstr
            End If

            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
            ' Empties ds because it is the field that FnSetToDB fills and reads as Tables(0).
            ProcClearDS(ds)
        End Try
    End Function

    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim dsres As New DataSet
            objsys.FuncInitComp()
            ' Uses the strunqid left by an earlier call on this object, and returns the list for
            ' strPurpose as XML.
            dsres = objsys.FnRtnListItem(strunqid, strPurpose, Nothing, Nothing)
            Return objthedll.FnDSToXML(dsres)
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

    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            Dim i As Integer
            For i = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(i)(ItmName) = ItmVal.ToString
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes one value into table 0. Only RowID 0 adds the column, as a string column, so the
    ''' first row defines the columns and later rows must use names that already exist. The row must
    ''' already exist, and adding an existing name at RowID 0 throws, which is rethrown.
    ''' </summary>
    Private Function FnAssignToDS1(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Integer)
        Try
            If RowID = 0 Then
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            End If
            DSet.Tables(0).Rows(RowID)(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' TableRow is a table index, not a row. The column is always added and row 0 is written, so
    ''' each name can be written only once per table and only single-row tables are filled this way.
    ''' </summary>
    Private Function FnAssignToDS2(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal TableRow As Integer)
        Try
            DSet.Tables(TableRow).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(TableRow).Rows(0)(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' TableRow is the table index and RowNo the row. The column is added only when RowNo is 0, so
    ''' multi-row tables get their columns from their first row.
    ''' </summary>
    Private Function FnAssignToDS3(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal TableRow As Integer, ByVal RowNo As Integer)
        Try
            If RowNo = 0 Then
                DSet.Tables(TableRow).Columns.Add(ItmName, System.Type.GetType("System.String"))
            End If
            DSet.Tables(TableRow).Rows(RowNo)(ItmName) = ItmVal.ToString

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Draws the next transaction ID for strPurp in two steps, get then set. strTxnID changes only
    ''' when both steps return "-1"; otherwise it keeps its previous value. The shared StrRet is
    ''' overwritten.
    ''' </summary>
    Private Function FnRtnTxnID(ByRef strTxnID As String, ByVal strUnqID As String, ByVal strPurp As String)
        Try
            StrRet = objBnkSys.FuncGetTxnID(strUnqID, strPurp, StrOprBrId, strBusnDt)
            If StrRet(0) = "-1" Then
                'WE SHOULD BE CAREFUL NOT TO CALL THIS FUNCTION WITH SAME PURPOSE IN
                'STRRET=FNGETTXNID
                ' AND STRRET=FNSETTXNID BECAUSE IT IS QUERY IN QUERY THAT WILL NOT WORK.
                StrRet = objBnkSys.FuncSetTxnID(strUnqID, strPurp, StrOprBrId, StrRet(1), strBusnDt)
                If StrRet(0) = "-1" Then
                    strTxnID = StrRet(1)
                End If
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''setting the autocode from SeqCreator here
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        ' Returns the next number of sequence strPurpose for branch strBrID. GetNextValue gives
        ' the candidate and SetNextValue stores it. With no table or no row returned, nothing is
        ' assigned and the function returns Nothing.
        Try
            Dim strAutoNo As String
            'AutoCode Operations
            Dim dsSeq As New DataSet, dstemp As New DataSet
            With objseq
                ' The sequence reply is XML whose first row's Value column holds the candidate
                ' number.
                dsSeq = objTdll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If dsSeq.Tables.Count > 0 Then
                    If dsSeq.Tables(0).Rows.Count > 0 Then
                        strAutoNo = dsSeq.Tables(0).Rows(0)("Value")
                        dstemp = objTdll.FnXMLToDS(.SetNextValue(strUnqID, strAutoNo, strPurpose, "", strBrID), "")
                        'if 0 then the value was not changed
                        If dstemp.Tables(0).Rows(0)("Changed") <> "0" Then
                            ' When SetNextValue reports a change, its returned Value replaces the
                            ' candidate.
                            strAutoNo = dstemp.Tables(0).Rows(0)("Value")
                        End If
                        FnSetAutoNum = strAutoNo
                        Exit Function
                    End If
                End If
            End With

        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property

    ''' <summary>
    ''' Parses the request twice: once into colnEntVar and DS with the screen schema, and once into
    ''' an event table read from its first row. It sets every context field the other methods rely
    ''' on, so it must run before them.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            ' A fresh DataSet, so nothing from the previous request remains in the caller's
            ' variable.
            DS = New DataSet
            Dim DSet As New DataSet
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strXML, DSet, DS, StrErrMsg)
            ' Screen, user, mode, menu and date-time come from the first row of the event table.
            strScrID = DSet.Tables(0).Rows(0)("evScrId")
            strUsrID = DSet.Tables(0).Rows(0)("evUsrId")
            strmode = DSet.Tables(0).Rows(0)("evOprtnTag")
            strMnuID = DSet.Tables(0).Rows(0)("evMnuId")
            strCrtdDt = DSet.Tables(0).Rows(0)("evDateTime")
            ' The business date comes from the entity collection, not from the event table.
            strBusnDt = objWELNONOGEN.FnRtnEntColValue(Coln, "EVBUSNSDT")
            strlang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            strTblName = DS.Tables(0).TableName
            ' strunqid joins user, menu and date-time; the same string keys the connection in
            ' objDATxn.
            strunqid = strUsrID & strMnuID & strCrtdDt
            strconn = objBConfg.GetCnStr
            ' Joins BrID, BRSPrdId, BRSAcctID and InstrDepDt with "|", for example "B1|P1|A1|D1".
            ' This is the pending-record key that FnFetchFrmDB passes to FnFetchFrmUnAuth.
            strScrMVal = DS.Tables(strTblName).Rows(0)("BrID") + "|" + DS.Tables(strTblName).Rows(0)("BRSPrdId") + "|" + DS.Tables(strTblName).Rows(0)("BRSAcctID") + "|" + DS.Tables(strTblName).Rows(0)("InstrDepDt")
            strscreenxml = objthedll.FnDSToXML(DS)
            ' TBLCONTROLDEF must be present; otherwise this line throws and the exception is
            ' rethrown to the caller.
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
        Catch ex As Exception
            Throw
        End Try
    End Function

    Private Function FnFormDetailLdgr2(ByRef dsxml As DataSet) As Boolean
        Try
            Dim drnew As DataRow, strcoln As DataColumnCollection, dsGLHead As New DataSet, intCnt As Integer
            dsxml.Tables.Add("DetailLdgr")
            drnew = dsxml.Tables("DetailLdgr").NewRow()
            dsxml.Tables("DetailLdgr").Rows.Add(drnew)
            strcoln = dsxml.Tables("DetailLdgr").Columns
            StrRet = objBnkSys.Fn_SAM_sSelOprsOptions(strunqid, dsxml.Tables("HeaderLdgr").Rows(0)("OprID"), "BCHK")
            If StrRet(0) = "-1" Then
                dsGLHead = objTdll.FnXMLToDS(StrRet(1), "")
                For intCnt = 0 To dsGLHead.Tables(0).Rows.Count - 1
                    If dsGLHead.Tables(0).Rows(intCnt)("MainHead") = "Y" Then
                        With strcoln
                            FnAssignToDS2(dsxml, "TxnIDSubSlNo", dsxml.Tables("DetailLdgr").Rows.Count, 1)
                            FnAssignToDS2(dsxml, "OptnType", dsGLHead.Tables(0).Rows(intCnt)("OptnType"), 1)
                            FnAssignToDS2(dsxml, "OptnTypeID", dsGLHead.Tables(0).Rows(intCnt)("OptnTypeID"), 1)
                            FnAssignToDS2(dsxml, "OptnName", dsGLHead.Tables(0).Rows(intCnt)("GlHeadName"), 1)
                            FnAssignToDS2(dsxml, "OptnID", dsGLHead.Tables(0).Rows(intCnt)("GLHeadId"), 1)
                            FnAssignToDS2(dsxml, "SetlmntID", dsGLHead.Tables(0).Rows(intCnt)("SetlmntOptnID"), 1)
                            FnAssignToDS2(dsxml, "SetlmntOptnName", dsGLHead.Tables(0).Rows(intCnt)("SetlmntOptnName"), 1)
                            FnAssignToDS2(dsxml, "Amount", dsnew.Tables(0).Rows(j)("AcctRealzAmt"), 1)
                            FnAssignToDS2(dsxml, "TxnID", strTxnID, 1)
                            FnAssignToDS2(dsxml, "FASTxnID", strInsGrpID, 1)
                            FnAssignToDS2(dsxml, "ContraOprtnID", dsnew.Tables(0).Rows(j)("OprtnId"), 1)
                            FnAssignToDS2(dsxml, "TxnBrID", dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), 1)
                            FnAssignToDS2(dsxml, "TxnPrdID", strTxnPrdID, 1)
                            FnAssignToDS2(dsxml, "TxnACNo", strTxnPrdID, 1)
                            FnAssignToDS2(dsxml, "TxnJVNo", ds.Tables(0).Rows(i)("JVNo"), 1)
                            FnAssignToDS2(dsxml, "TxnChqNo", ds.Tables(0).Rows(i)("InstrNo"), 1)
                            FnAssignToDS2(dsxml, "TxnChqDt", ds.Tables(0).Rows(i)("InstrDt"), 1)
                            FnAssignToDS2(dsxml, "TxnDraweeBnk", ds.Tables(0).Rows(i)("DrawnBnk"), 1)
                            FnAssignToDS2(dsxml, "TxnDraweeBrn", ds.Tables(0).Rows(i)("DrawnBr"), 1)
                            FnAssignToDS2(dsxml, "TxnInFavourof", " ", 1)
                            FnAssignToDS2(dsxml, "ValueDt", strInputDate, 1)
                            FnAssignToDS2(dsxml, "AvailDt", strInputDate, 1)
                            FnAssignToDS2(dsxml, "Narration", " ", 1)
                            FnAssignToDS2(dsxml, "Realised", ds.Tables(0).Rows(i)("InstrStat"), 1)
                            FnAssignToDS2(dsxml, "RealisedDt", ds.Tables(0).Rows(i)("InstrStatDt"), 1)
                            FnAssignToDS2(dsxml, "GrdRecStatus", "I", 1)
                            FnAssignToDS2(dsxml, "HdrUnqID", 1, 1)
                            FnAssignToDS2(dsxml, "InsGrpSlNo", 1, 1)
                            FnAssignToDS2(dsxml, "MnLdgrInsGrpID", 0, 1)
                            FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", 0, 1)
                            FnAssignToDS2(dsxml, "Ldgr", dsnew.Tables(0).Rows(j)("PrdType"), 1)
                            FnAssignToDS2(dsxml, "TxnType", dsGLHead.Tables(0).Rows(intCnt)("GlHeadIdCD"), 1)
                        End With
                        FnFormDetailLdgr2 = True
                    End If

                Next

            Else
                Return False
            End If
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function
End Class
End Namespace
