' Posts realised bill-receivable instruments from a screen grid into instrument ledgers and
' voucher lines, and answers the screen's fetch, init, list and UI-event requests.
' FnCallFrmUIEvent builds the grid XML, giving each instrument row an hdnaccdet XML of its
' account-link rows. FnSetToDB merges those rows into dsnew and, inside one transaction, has the
' FnForm* and FnGet*Xml helpers fill dsxml, dsOppxml and dsfas for each matching link row before
' inserting them. The helpers take no row arguments: they read the class-level counters i and j,
' IntHdrCnt and the amount fields, so they only work when called from FnSetToDB's loops in the
' order it uses. FnFetchFrmDB, FnSetToDB and FnCallFrmUIEvent build strunqid from the event's
' user, menu and time, open a connection under it and close it in Finally.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Collections.ObjectModel
Imports System.Data.SqlDbType
Imports WELNONO.DAL_BRS
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace OM_BRS
Partial Public Class OM_BRSPosting_BRS
    ''' <summary>
    ''' Message container that FuncAppendMessage adds entries to and FuncSetXMLString returns inside
    ''' the screen XML. FnSetToDB can replace it outright with a validation or insert message before
    ''' it is sent back.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' Holds the P037 resource text that FnSetToDB combines with the comma-separated list of failed
    ''' instrument numbers.
    ''' </summary>
    Dim StrErrMsg1 As String = "<ERRMSG></ERRMSG>"
    Dim _ScrXmlSchema As String
    Dim _ScrXmlCaption As String
    Dim strscreenxml As String
    ''' <summary>
    ''' Connection string from CBS_Config; each public method that opens a connection reads it again
    ''' before calling FuncCreateConnection.
    ''' </summary>
    Dim strconn As String
    'Below Variables Used for TransactionSQmmand and ConnectionString
    Dim strunqid As String
    ''' <summary>
    ''' Shared result array of the data calls: element 0 is a status and element 1 usually carries
    ''' XML. Most calls here treat "-1" as success, but FnchkStat is tested against "1". FnRtnTxnID,
    ''' FnFormOppDetailLedger and FnSetToDB all overwrite it, so it must be read right after the
    ''' call that filled it.
    ''' </summary>
    Dim StrRet(2) As String
    Dim strdraft As String
    Dim strstatus As String
    ''' <summary>
    ''' Second shared result array; FnSetToDB and FnFetchFrmDB return it, with element 1 set to the
    ''' screen XML that carries StrErrMsg.
    ''' </summary>
    Dim StrLclRet(2) As String
    Dim strchanges As String
    ''' <summary>
    ''' Operation tag from the event. FnFetchFrmDB acts only on "N" and FnSetToDB posts only on "E";
    ''' in every other mode both skip their main branch.
    ''' </summary>
    Dim strmode As String
    Dim strCrtdDt As String
    Dim strScrChangXML As String
    Dim strScrMVal As String
    ''' <summary>
    ''' Screen key built by FnAssgnEvToStr as branch, product, account and deposit date joined by
    ''' "|". FnCallFrmUIEvent overwrites it with each selected Brdid before the unauthorised-record
    ''' lookup.
    ''' </summary>
    Dim strScrID As String
    Dim strUsrID As String
    Dim strPKID As String
    Dim strTblName As String
    Dim StrOprBrId As String
    Dim strlang As String
    Dim strMsgID As String
    Dim strlinkid As String
    Dim strtxnflag As String
    Dim strMnuID As String 'Mnu ID Added on 20101105
    Dim strxml As String
    ''' <summary>
    ''' Event values parsed from the request XML; FuncGetXMLString fills the collection and
    ''' FnRtnEntColValue reads single entries such as evBrId from it.
    ''' </summary>
    Dim colnEntVar() As Collection
    Dim colparam As Collection
    Dim colParamName As Collection
    Dim colln As Collection
    Dim objds As New DataSet
    ''' <summary>
    ''' Merged account-link rows of every instrument in the grid, one row per hdnaccdet entry. The
    ''' helpers read the current row through the class counter j.
    ''' </summary>
    Dim dsnew As New DataSet
    Dim dsobj As New DataSet
    ''' <summary>
    ''' Instrument rows of the grid, one per instrument, read through i or IntHdrCnt by the helpers.
    ''' FnCallFrmUIEvent also loads the leg table into it, and both methods clear it in Finally.
    ''' </summary>
    Dim ds As New DataSet
    ''' <summary>
    ''' Main ledger working set: HeaderLdgr is added as table 0 and DetailLdgr as table 1.
    ''' FnAssignToDS2 and FnAssignToDS3 address tables by index, so this order has to hold.
    ''' </summary>
    Dim dsxml As New DataSet
    ''' <summary>
    ''' Contra ledger working set, with the same table order as dsxml; FnGetFASOppXml and the insert
    ''' read it once FnFormOppHeaderLdgr and FnFormOppDetailLedger have filled it.
    ''' </summary>
    Dim dsOppxml As New DataSet
    ''' <summary>
    ''' Voucher working set holding the TransactionDetails table. Each link row's voucher lines, for
    ''' the ledger, pre-close, contra and charge receipts, are appended to it in turn.
    ''' </summary>
    Dim dsfas As New DataSet
    Dim dsfas2 As New DataSet
    ''' <summary>
    ''' Parsed FnFrameBRSComm result for commission. Row 0 of its first two tables feeds the main
    ''' charge ledger and row 1 the contra. Rows 0 and 1 of its third table feed the two receipt
    ''' voucher lines.
    ''' </summary>
    Dim dsComm As DataSet
    ''' <summary>
    ''' Parsed FnFrameBRSComm result for other-bank charges, with the same three-table, two-row
    ''' layout as dsComm.
    ''' </summary>
    Dim dsOBChrg As DataSet
    ''' <summary>
    ''' True while link row j belongs to instrument i, which lets charges and the insert run for
    ''' that row; ProcFailedInstrNo sets it to False.
    ''' </summary>
    Dim blnTxnFlag As Boolean
    ''' <summary>
    ''' Loop counters of FnSetToDB that the private helpers read to pick ds row i and dsnew row j.
    ''' Assigning them anywhere else changes which rows the helpers use.
    ''' </summary>
    Dim i, k, j As Integer
    ''' <summary>
    ''' Business date from the event's EVBUSNSDT entry, passed to ID generation, charge lookups and
    ''' every ledger header.
    ''' </summary>
    Dim strBusnDt As String
    ''' <summary>
    ''' Deposit date from the screen header; every ledger detail uses it as AvailDt, and the charge
    ''' and pre-close rows also use it as ValueDt.
    ''' </summary>
    Dim strInputDate As String
    ''' <summary>
    ''' Screen BRS product, account and branch; they form the contra side of each instrument and the
    ''' TxnPrdID, TxnACNo and TxnBrID of the main detail rows.
    ''' </summary>
    Dim strTxnPrdID As String
    Dim strTxnAcctID As String
    Dim strPrdType As String
    Dim InstrNo As String
    Dim strTxnBrID As String
    ''' <summary>
    ''' Transaction ID last issued by FnRtnTxnID. It is taken once for the main ledger and replaced
    ''' for the contra ledger before the contra rows read it.
    ''' </summary>
    Dim strTxnID As String
    ''' <summary>
    ''' Insert group ID drawn once per instrument. It becomes FASTxnID and InsGrpID of the main
    ''' rows, MnLdgrInsGrpID of the contra rows, and the FASTxnID of the ITEMDET row.
    ''' </summary>
    Dim strInsGrpID As String
    ''' <summary>
    ''' Result of FnInsertInstLdgrEntry kept across instruments; after the loop its element 0
    ''' decides between commit and rollback.
    ''' </summary>
    Dim StrRtnILP(4) As String
    ''' <summary>
    ''' Comma-separated numbers of failed instruments, grown by ProcFailedInstrNo. A non-empty value
    ''' makes FnSetToDB report P037 instead of clearing the screen fields.
    ''' </summary>
    Dim StrInstrNo As String = ""
    ''' <summary>
    ''' Copy of the instrument index i, set at the top of each instrument pass for helpers that
    ''' index ds through it.
    ''' </summary>
    Dim IntHdrCnt As Long
    ''' <summary>
    ''' Serial number shared by main and contra detail rows. It is raised in FnFormDetailLdgr and
    ''' FnFormOppDetailLedger, and none of the methods here reset it, so it keeps rising through a
    ''' run.
    ''' </summary>
    Dim InsGrpSlNo As Long
    ''' <summary>
    ''' Commission amount of the current instrument, taken from CommAmt; a positive value triggers
    ''' the commission ledgers and receipts.
    ''' </summary>
    Dim dblCommChrg As Double
    ''' <summary>
    ''' Other-bank charge amount, used only when blnWaiveOBChrg is "Y" and the amount is above zero.
    ''' </summary>
    Dim dblOBChrg As Double
    ''' <summary>
    ''' Pre-close charge amount. The charge loop sets it, FnFormDetailLdgr subtracts it from the
    ''' realised amount, and the voucher builders use it to set aside the last detail row.
    ''' </summary>
    Dim dblPreClose As Double
    ''' <summary>
    ''' Realised amount of the current link row. The main ledger uses it less dblPreClose, while the
    ''' contra row takes it in full.
    ''' </summary>
    Dim dblAcctRealzAmt As Double
    Dim blnWaiveOBChrg As String
    Dim StrXMLPost As String
    Dim StrFASPost As String
    Dim StrHdrXML As String
    Dim StrOppXML As String
    ''' <summary>
    ''' Settlement option ID and name that FnFormDetailLdgr takes from the GL lookup and
    ''' FnFormPreCloseChrgDet copies onto the pre-close row.
    ''' </summary>
    Dim SetlmntID As String
    Dim SetlmntOptnName As String
    Dim objdal As New WELNONO.DAL_BRS.DAL_BRSPosting
    Dim objxmlmsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage()
    Dim objsys As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objtheysdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized()
    ''' <summary>
    ''' Holds the connection, and the transaction in FnSetToDB, under the key strunqid; the data
    ''' calls receive the same key.
    ''' </summary>
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon()
    Dim objthedll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objbl As New WELNONO.BL_BRS.BL_BRSPosting_BRS
    Dim objBnkSys As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objILP As New clsInstLdgrPosting
    ''' <summary>
    ''' Sequence source that FnSetAutoNum reads and advances for the IGRP insert group IDs.
    ''' </summary>
    Dim objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim ObjChrgCal As New clsDmdChrgCalc
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objBRVld As New WELNONO.BRValidation.ClsBRValidation
    ''' <summary>
    ''' Handles the fetch for mode "N" only; in any other mode it returns StrRet as the class-level
    ''' array stands. It runs FnchkStat on the rebuilt XML, then looks for a pending unauthorised
    ''' record for strScrMVal. It returns that record's detail when the detail has rows, or the
    ''' screen XML with "-1" when no record is pending. The connection opened here is closed in
    ''' Finally on every path, exceptions included.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, ByVal allowoverride As Boolean) As String()
        Try
            Dim dsunauthorized As New DataSet
            Dim dssearchdata As New DataSet
            Dim dsdetail As New DataSet
            Dim dsstatdtls As New DataSet
            Dim StrRetLcl(2), StrLclRetLcl(2) As String

            ' Replaces dsobj and sets strmode, strunqid, strScrMVal and the other event fields
            ' that the Select and the unauthorised lookup below depend on.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            strconn = objBConfg.GetCnStr
            ' The key strunqid opens the connection used by FnchkStat and FnFetchFrmUnAuth.
            objDATxn.FuncCreateConnection(strunqid, strconn)

            Select Case strmode
                Case Is = "N"
                    Dim dsdraft As DataSet
                    Dim dsCount As New DataSet
                    Dim dsstatus As New DataSet

                    objbl.ScrXmlSchema = _ScrXmlSchema

                    '//validating without revalidating.
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrLclRet = objbl.FnchkStat(strunqid, XMLStr)
                    ' On any status other than "1", the V002 text plus the returned code is
                    ' appended to the message. The method then returns at once with element 0 set
                    ' to "1" and element 1 holding the screen XML with that message.
                    If StrLclRet(0) <> "1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", objthedll.FNReadResource("V002", "", "MSG") & "CODE" & StrLclRet(1), "")
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If

                    Dim dttsearch As DataSet = New DataSet

                    'to check all the records approved or not by that user before view mode
                    StrRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                    ' Status "6" adds the P010 text and builds the reply from dsdetail, which is
                    ' still the empty dataset created at the top; element 0 stays "6".
                    If StrRet(0) = "6" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", objthedll.FNReadResource("P010", "en-US", "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsdetail, StrErrMsg)
                    Else
                        ' Any status other than "0" and "6" carries a record. StrRet(1) parses to
                        ' a dataset whose first cell is itself XML, and that inner XML is the
                        ' saved screen. It is returned only when its first table has rows;
                        ' otherwise StrRet is returned unchanged.
                        If StrRet(0) <> "0" Then
                            dttsearch = objthedll.FnXMLToDS(StrRet(1), "")
                            dsdetail = objthedll.FnXMLToDS(CType(dttsearch.Tables(0).Rows(0)(0), String), "")
                            If dsdetail.Tables(0).Rows.Count > 0 Then
                                StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsdetail, StrErrMsg)
                                Return StrRet
                            End If
                        Else
                            ' Status "0" means no pending record, so the current screen XML goes
                            ' back with element 0 "-1".
                            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            StrRet(0) = "-1"
                            StrRet(1) = XMLStr
                        End If
                    End If
                    Return StrRet

            End Select
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    Public Function FnDeleteFrmDB(ByVal strXml As String, ByVal blnAllowOverride As Boolean) As String()

    End Function


    ''' <summary>
    ''' Posts every instrument in the grid XML inside one transaction opened before the loop. For
    ''' each instrument it forms the main ledger, its contra ledger, the voucher lines and the
    ''' ITEMDET row, and adds commission and other-bank charge ledgers. It then runs rule validation
    ''' and inserts through FnInsertInstLdgrEntry. The run commits where an insert succeeded and
    ''' rolls back where none did; an instrument whose insert fails is listed as failed.
    ''' A caught exception is passed on to the caller after rollback.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()

        Try
            Dim ret() As String
            Dim dsstatdtls As New DataSet
            Dim dsdetail As New DataSet
            Dim strCntctAddr As String
            Dim strInstrOprId As String
            Dim strLclInstrNo As String = "-1"
            Dim DsChrgs As New DataSet
            Dim dsApprRec As New DataSet
            Dim StrComm As String
            Dim dsStChngs As DataSet
            Dim rwEntitlmnts As DataRow
            Dim strdim As String
            Dim strdim1 As String
            Dim strOperBrID As String
            Dim strAcctNo As String
            Dim strDebitLdgr As String

            ' Parses the request into dsobj and the event fields; strTblName from it is replaced
            ' below for the BRSMPost menu.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            If strMnuID = "BRSMPost" Then
                strTblName = "BRS_tBillsReceivDet" 'procdure
            End If

            ' Header values for the whole run come from row 0 of the first table. A null in any of
            ' them throws on conversion, and the Catch below rolls back.
            strInputDate = dsobj.Tables(0).Rows(0)("InstrDepDt")
            strTxnPrdID = dsobj.Tables(0).Rows(0)("BRSPrdID")
            strTxnAcctID = dsobj.Tables(0).Rows(0)("BRSAcctID")
            strTxnBrID = dsobj.Tables(0).Rows(0)("BrID")
            strconn = objBConfg.GetCnStr
            objDATxn.FuncCreateConnection(strunqid, strconn)

            Select Case strmode
                ' Only edit mode "E" posts. Any other mode goes straight to the failed-list check
                ' below with StrLclRet as it stands.
                Case Is = "E"
                    Dim StrRetLcl(2) As String
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    'to insert in instrleg
                    strxml = dsobj.Tables("TBLCONTROL").Rows(0)("GrdStatUpd_GrdXml")
                    dsstatdtls = objthedll.FnXMLToDS(strxml, "")
                    ' A copy is needed because a DataTable can belong to only one DataSet, and
                    ' dsstatdtls still owns the original.
                    Dim dtable As DataTable = dsstatdtls.Tables(0).Copy

                    ds.Tables.Add(dtable)

                    ' The hdnaccdet column is dropped from the instrument table in ds but still
                    ' read from dsstatdtls, whose rows keep it.
                    If ds.Tables(0).Columns.Contains("hdnaccdet") Then

                        ds.Tables(0).Columns.Remove("hdnaccdet")
                        For i = 0 To dsstatdtls.Tables(0).Rows.Count - 1
                            strdim = CType(dsstatdtls.Tables(0).Rows(i)("hdnaccdet"), String)
                            dsdetail = objthedll.FnXMLToDS(strdim, "")

                            ' The first instrument's rows seed dsnew, columns included. Later rows
                            ' are copied by position into dsnew's columns, so every hdnaccdet XML
                            ' must list the same columns in the same order. Example: two rows from
                            ' the first instrument and one from the second give rows 0 and 1 by
                            ' copy, then row 2 written with strdim1 = 2.
                            If i = 0 Then

                                dsnew = dsdetail.Copy
                            Else
                                For k = 0 To dsdetail.Tables(0).Rows.Count - 1
                                    ' This is the row count before the add, so it equals the index
                                    ' the new row receives. Because the index is above zero here,
                                    ' FnAssignToDS1 writes into existing columns instead of adding
                                    ' them.
                                    strdim1 = dsnew.Tables(0).Rows.Count
                                    ' The new row is added to ITEMDET while the values are written
                                    ' to Tables(0), so ITEMDET has to be the first table of the
                                    ' parsed hdnaccdet XML.
                                    rwEntitlmnts = dsnew.Tables("ITEMDET").NewRow
                                    dsnew.Tables("ITEMDET").Rows.Add(rwEntitlmnts)
                                    For j = 0 To dsdetail.Tables(0).Columns.Count - 1
                                        FnAssignToDS1(dsnew, dsnew.Tables(0).Columns(j).ColumnName, CType(dsdetail.Tables(0).Rows(k)(j), String), CType(strdim1, Integer))
                                    Next
                                Next
                            End If
                        Next
                    End If
                    Dim blnHeadLdgr As Boolean = False
                    Dim blnPreCloseChrg As Boolean = False
                    StrXMLPost = ""
                    StrFASPost = ""

                    ' The transaction spans all instruments. Each FnInsertInstLdgrEntry call below
                    ' runs under it, and the single commit or rollback after the loop covers every
                    ' instrument at once.
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    For i = 0 To ds.Tables(0).Rows.Count - 1
                        IntHdrCnt = i
                        ' One insert group ID per instrument, drawn from the IGRP sequence of the
                        ' operating branch and shared by every ledger and voucher of that
                        ' instrument.
                        strInsGrpID = FnSetAutoNum(strunqid, "IGRP", StrOprBrId)
                        ' CommAmt is required in each grid row; a null there throws and the Catch
                        ' rolls the whole run back.
                        dblCommChrg = CType(ds.Tables(0).Rows(i)("CommAmt"), Double)
                        ' Both optional columns are read only when they exist and hold a value.
                        ' Otherwise the fields keep what an earlier instrument set, or Nothing and
                        ' 0 on a new instance, and Nothing does not equal "Y".
                        If ds.Tables(0).Columns.Contains("WaiveOthBnkChrg") Then
                            If Not IsDBNull(ds.Tables(0).Rows(i)("WaiveOthBnkChrg")) Then
                                blnWaiveOBChrg = CType(ds.Tables(0).Rows(i)("WaiveOthBnkChrg"), String)
                            End If
                        End If

                        If ds.Tables(0).Columns.Contains("OthBnkChrg") Then
                            If Not IsDBNull(ds.Tables(0).Rows(i)("OthBnkChrg")) Then
                                dblOBChrg = CType(ds.Tables(0).Rows(i)("OthBnkChrg"), Double)
                            End If
                        End If
                        ' Per-instrument buffers start empty here. They are also cleared after
                        ' every link row at the end of the inner loop.
                        StrHdrXML = ""
                        StrOppXML = ""
                        StrXMLPost = ""
                        StrFASPost = ""
                        Dim strITEMDET As String = ""
                        Dim strOprType As String
                        Dim lngBRDID As Integer

                        ' Every merged link row is visited for every instrument, and only rows
                        ' whose BRDID equals the instrument's BRDID_BRS_tBillsReceivDet are
                        ' posted. Each matching row forms its own ledgers and its own insert under
                        ' the instrument's group ID. An Exit For in this loop drops the
                        ' instrument's remaining link rows and moves on to the next instrument.
                        For j = 0 To dsnew.Tables(0).Rows.Count - 1
                            Dim StrHdrOpr As String
                            strOperBrID = CType(dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), String)

                            '' added check of detail row BRDID with BRDID of main detail 
                            strAcctNo = CType(ds.Tables(0).Rows(i)("BRDID_BRS_tBillsReceivDet"), String)
                            InstrNo = CType(ds.Tables(0).Rows(i)("InstrNo"), String)
                            StrHdrOpr = CType(dsnew.Tables(0).Rows(j)("OprtnId"), String)
                            lngBRDID = CType(ds.Tables(0).Rows(i)("BRDID_BRS_tBillsReceivDet"), Integer)
                            Dim intBRDID As Integer = CType(dsnew.Tables(0).Rows(j)("BRDID"), Integer)
                            dblAcctRealzAmt = CType(dsnew.Tables(0).Rows(j)("AcctRealzAmt"), Double)
                            ' The match decides both the ledger block below and whether charges
                            ' and the insert run further down.
                            blnTxnFlag = (lngBRDID = intBRDID)

                            If lngBRDID = intBRDID Then
                                ''//Start
                                ''//Header row 
                                Call FnRtnTxnID(strTxnID, strunqid, dsnew.Tables(0).Rows(j)("PrdType") & "TXN")
                                If Not FnFormHeaderLdgr(dsxml) Then Exit For

                                ''//Detail Rows
                                Dim strChrgs As String
                                Dim AdjChrgs As DataSet
                                Dim strPreClsApprXml As String
                                Dim drPreClose As DataRow

                                ' Fetches the charges for the "BCHK" option and the link row's
                                ' operation, product and account. An empty reply becomes an empty
                                ' DataSet, so Tables.Count is 0 and the charge block is skipped.
                                strChrgs = objBnkSys.Fn_SAM_sGetChrgs(strunqid, strMnuID, StrHdrOpr, "BCHK", CType(dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), String), CType(dsnew.Tables(0).Rows(j)("PrdID"), String), CType(dsnew.Tables(0).Rows(j)("AcctID"), String), strBusnDt)
                                If strChrgs <> "" Then
                                    DsChrgs = objTdll.FnXMLToDS(strChrgs, "")
                                Else
                                    DsChrgs = New DataSet
                                End If
                                If DsChrgs.Tables.Count > 0 Then
                                    If DsChrgs.Tables(0).Rows.Count > 0 Then
                                        For intChrg = 0 To DsChrgs.Tables(0).Rows.Count - 1
                                            AdjChrgs = ObjChrgCal.FnChrgRoutine(strunqid, CType(dsnew.Tables(0).Rows(j)("PrdID"), String), CType(DsChrgs.Tables(0).Rows(intChrg)("PrdChrgID"), String), CType(DsChrgs.Tables(0).Rows(intChrg)("Amt"), Double), CType(DsChrgs.Tables(0).Rows(intChrg)("Yrs"), Integer), CType(DsChrgs.Tables(0).Rows(intChrg)("Mnths"), Integer), CType(DsChrgs.Tables(0).Rows(intChrg)("Days"), Integer), CType(DsChrgs.Tables(0).Rows(intChrg)("CalcDays"), Integer))
                                            ' Each charge's amount is taken as the pre-close
                                            ' amount. The first is deducted from the realised
                                            ' amount before the appropriation is fetched, each
                                            ' later one from the main head of the previous result
                                            ' unless FnAppendAdjChrgs takes it as already added.
                                            dblPreClose = CType(AdjChrgs.Tables(0).Rows(0)("ChrgAmt"), Double)
                                            ' Worked example: a realised amount of 10000 and a
                                            ' first charge of 200 send 9800 to FnGetODAmt. The
                                            ' appropriation XML it returns is the starting point
                                            ' that FnAppendAdjChrgs adjusts.
                                            If intChrg = 0 Then
                                                strPreClsApprXml = objdal.FnGetODAmt(strunqid, CType(dsnew.Tables(0).Rows(j)("AcctID"), String), CType(dsnew.Tables(0).Rows(j)("PrdID"), String), CType(dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), String), CType(dblAcctRealzAmt - dblPreClose, String), CType(dsnew.Tables(0).Rows(j)("OprtnId"), String), strBusnDt, CType(ds.Tables(0).Rows(i)("InstrStatDt"), String), CType(dsnew.Tables(0).Rows(j)("OprType"), String))
                                            Else
                                                ' dsApprRec here is the dataset that
                                                ' FnAppendAdjChrgs returned for the previous charge.
                                                ' Example: with no row already listing a 50 charge,
                                                ' a MainHead OptnAmt of 9800 drops to 9750 before
                                                ' the XML is taken.
                                                If dsApprRec.Tables(0).Select("OverDueAmt = '" & dblPreClose & "' AND OptnTypeID = '" & AdjChrgs.Tables(0).Rows(0).Item("OptnTypeID") & "'").Length = 0 Then dsApprRec.Tables(0).Select("MainHead = 'Y'")(0).Item("OptnAmt") -= dblPreClose
                                                strPreClsApprXml = dsApprRec.GetXml()
                                            End If
                                            ' dsApprRec is replaced by the adjusted appropriation
                                            ' on each pass, so after the loop it reflects every
                                            ' charge.
                                            dsApprRec = FnAppendAdjChrgs(strunqid, DsChrgs, intChrg, CType(dsnew.Tables(0).Rows(j)("PrdID"), String), strPreClsApprXml)
                                            ProcClearDS(AdjChrgs)
                                        Next

                                        ' The dataset and table are renamed to Apprptn and ApprRec
                                        ' before serialising, so the appropriation XML placed in
                                        ' the Ledger element carries those names.
                                        dsApprRec.DataSetName = "Apprptn"
                                        dsApprRec.Tables(0).TableName = "ApprRec"
                                        strPreClsApprXml = objthedll.FnXMLInAttrFrmt(dsApprRec)
                                    End If

                                    ' Finds the first appropriation row with OptnTypeID "15" and a
                                    ' positive OverDueAmt. That row becomes drPreClose for
                                    ' FnFormPreCloseChrgDet and sets dblPreClose and
                                    ' blnPreCloseChrg. Without such a row dblPreClose is zeroed,
                                    ' and the detail ledger uses the full realised amount.
                                    For intChrg = 0 To dsApprRec.Tables(0).Rows.Count - 1
                                        If dsApprRec.Tables(0).Rows(intChrg)("OptnTypeID") = "15" Then
                                            drPreClose = dsApprRec.Tables(0).Rows(intChrg)
                                            dblPreClose = CType(drPreClose("OverDueAmt"), Double)
                                            If dblPreClose > 0 Then
                                                blnPreCloseChrg = True
                                                Exit For
                                            End If
                                        End If
                                    Next
                                    If Not blnPreCloseChrg Then dblPreClose = 0
                                    ' ProcClearDS removes the tables before clearing rows, so the
                                    ' detached table keeps its rows and drPreClose keeps its
                                    ' values.
                                    ProcClearDS(dsApprRec)
                                End If

                                ' Order matters here. FnFormDetailLdgr needs the header as table 0
                                ' and reads dblPreClose. The pre-close row is appended after the
                                ' appropriation rows, and the voucher builders rely on it being
                                ' the last row.
                                If Not FnFormDetailLdgr(dsxml) Then Exit For
                                If blnPreCloseChrg Then
                                    If Not FnFormPreCloseChrgDet(dsxml, drPreClose) Then Exit For
                                End If
                                Dim strdsxml As String
                                strdsxml = objthedll.FnXMLInAttrFrmt(dsxml)
                                ' Each Ledger element holds the main header and detail rows,
                                ' followed by the appropriation XML when charges were found.
                                StrHdrXML = StrHdrXML & "<Ledger>" & strdsxml & strPreClsApprXml & "</Ledger>"

                                ' Voucher lines for the main detail rows come first; the pre-close
                                ' line is added after them only when that row exists.
                                If Not FnGetFASXml(dsfas) Then Exit For
                                If blnPreCloseChrg Then
                                    If Not FnGetPreCloseFASXml(dsfas) Then Exit For
                                End If

                                'Category of Opposite product
                                StrRet = objdal.FnSAM_sGetPrdCatgy(strunqid, CType(dsxml.Tables("DetailLdgr").Rows(0)("TxnPrdID"), String))
                                If StrRet(0) = "-1" Then
                                    strPrdType = StrRet(2)
                                    'Header row Opposite
                                    Call FnRtnTxnID(strTxnID, strunqid, strPrdType & "TXN")

                                    ' FnFormOppHeaderLdgr reads the TxnBrID of dsxml's first
                                    ' detail row, so dsxml must still be filled at this point.
                                    If Not FnFormOppHeaderLdgr(dsOppxml) Then Exit For
                                    '//Detail Rows Opposite
                                    If Not FnFormOppDetailLedger(dsOppxml) Then Exit For
                                    strdsxml = objthedll.FnXMLInAttrFrmt(dsOppxml)
                                    StrOppXML = StrOppXML & "<Ledger>" & strdsxml & "</Ledger>"

                                    If Not FnGetFASOppXml(dsfas) Then Exit For
                                Else
                                    ProcFailedInstrNo(InstrNo)
                                    Exit For
                                End If
                                ' One ITEMDET element is added per posted link row, with branch,
                                ' business date, user, time and the insert group ID as FASTxnID.
                                strITEMDET &= "<ITEMDET BrID=" & ControlChars.Quote & StrOprBrId & ControlChars.Quote & " BusnDt=" & ControlChars.Quote & strBusnDt & ControlChars.Quote & " CrtdBy=" & ControlChars.Quote & strUsrID & ControlChars.Quote & " CrtdDt=" & ControlChars.Quote & strCrtdDt & ControlChars.Quote & " FASTxnID=" & ControlChars.Quote & strInsGrpID & ControlChars.Quote & " />"
                                'reset variable
                                dblAcctRealzAmt = 0
                                dblPreClose = 0
                                blnPreCloseChrg = False
                                strPreClsApprXml = ""
                                ' Read after the reset above, this still gives the realised
                                ' amount, because FnFormOppDetailLedger stored dblAcctRealzAmt in
                                ' the contra row before the reset. The value goes to
                                ' FnFormOppDetailLedger's caller, the insert, as strDebitLdgr.
                                strDebitLdgr = dsOppxml.Tables("DetailLdgr").Rows(0)("Amount")
                                ' Clearing here lets the charge ledgers below add HeaderLdgr and
                                ' DetailLdgr tables again without a duplicate-name error.
                                ProcClearDS(dsxml)
                                ProcClearDS(dsOppxml)
                            End If
                            ' Charges and the insert run only for the link row that has just
                            ' formed its ledgers. Rows of other instruments go straight to the
                            ' clean-up.
                            If blnTxnFlag Then
                                ' Commission is posted only when CommAmt is positive.
                                ' FnFormCommLdgr must run first because it loads dsComm, which the
                                ' contra ledger and the two receipt lines then read.
                                If dblCommChrg > 0 Then
                                    If Not FnFormCommLdgr(dsxml) Then Exit For
                                    If Not FnFormOppCommLdgr(dsOppxml) Then Exit For
                                    If Not FnFormCommRecpt(dsfas) Then Exit For

                                    If strDebitLdgr <> "" Then strDebitLdgr = dsOppxml.Tables("DetailLdgr").Rows(0)("Amount")
                                    StrHdrXML = StrHdrXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsxml) & "</Ledger>"
                                    StrOppXML = StrOppXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsOppxml) & "</Ledger>"

                                    ' The commission sets are cleared so the other-bank charge
                                    ' ledgers can add the same table names.
                                    ProcClearDS(dsxml)
                                    ProcClearDS(dsOppxml)
                                End If

                                ' Other-bank charges post only when the waive flag is "Y" and the
                                ' amount is positive. FnFormOBChrgLdgr loads dsOBChrg for the two
                                ' calls after it.
                                If blnWaiveOBChrg = "Y" And dblOBChrg > 0 Then
                                    If Not FnFormOBChrgLdgr(dsxml) Then Exit For
                                    If Not FnFormOppOBChrgLdgr(dsOppxml) Then Exit For
                                    If Not FnFormOBRecpt(dsfas) Then Exit For

                                    If strDebitLdgr <> "" Then strDebitLdgr = dsOppxml.Tables("DetailLdgr").Rows(0)("Amount")
                                    StrHdrXML = StrHdrXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsxml) & "</Ledger>"
                                    StrOppXML = StrOppXML & "<Ledger>" & objthedll.FnXMLInAttrFrmt(dsOppxml) & "</Ledger>"
                                End If

                                ' All main ledgers come first, then all contra ledgers, each in
                                ' the order they were built.
                                StrXMLPost = StrHdrXML & StrOppXML
                                StrFASPost = objthedll.FnXMLInAttrFrmt(dsfas)
                                strITEMDET = "<NewDataSet>" & strITEMDET & "</NewDataSet>"
                                Dim strBrValChnXMl As String
                                ' Rule validation sees every ledger of this link row wrapped in
                                ' one BRLedger element, with action "A" and channel "BO".
                                strBrValChnXMl = "<BRLedger>" & StrXMLPost & "</BRLedger>"

                                StrLclRet = objBRVld.FnBrValidation(strMnuID, strBrValChnXMl, "A", strunqid, strlang, AllowOverride, _ScrXmlSchema, strCrtdDt, strUsrID, "BO", StrOprBrId)
                                ' Any status other than "-1" returns the validation message at
                                ' once, leaving later link rows and instruments unprocessed.
                                If StrLclRet(0) <> "-1" Then
                                    StrErrMsg = StrLclRet(1)
                                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                    Return StrLclRet
                                End If

                                ' Inserts the ledger XML, the voucher XML and the ITEMDET rows in
                                ' one call with "MT". Element 0 "-1" means success; after the
                                ' loop, element 1 fills the P023 message and element 2 the P042
                                ' message.
                                StrRetLcl = objILP.FnInsertInstLdgrEntry(strunqid, StrXMLPost, "", StrFASPost, strITEMDET, "MT", strlang, StrErrMsg, True, strMnuID, strDebitLdgr) 'Mnu ID Added on 20101105
                                ' StrRtnILP(0) starts as Nothing, so the first result is always
                                ' kept. After that, a success replaces it but a failure does not.
                                ' Example: results fail, success, fail leave StrRtnILP as fail,
                                ' then success, then still success.
                                If StrRetLcl(0) = "-1" OrElse StrRtnILP(0) <> "-1" Then StrRtnILP = StrRetLcl
                                If StrRetLcl(0) <> "-1" Then
                                    ProcFailedInstrNo(InstrNo)
                                    Exit For
                                End If
                                ' Updates the instrument status for the operating branch and BRDID
                                ' only after that link row's insert succeeded.
                                objdal.FnBRS_sUpdInstrStatus(strunqid, strOperBrID, strAcctNo)
                            End If
                            ' The clean-up runs for every link row, matching or not, so the next
                            ' matching row starts with empty datasets and strings.
                            ProcClearDS(dsxml)
                            ProcClearDS(dsOppxml)
                            ProcClearDS(dsfas)
                            ProcClearDS(dsfas2)
                            StrXMLPost = ""
                            StrFASPost = ""
                            StrHdrXML = ""
                            StrOppXML = ""
                            strITEMDET = ""
                        Next
                    Next
                    ' The last successful insert's result decides, or the last failure where none
                    ' succeeded. "-1" commits every instrument posted in the loop, and anything
                    ' else rolls back all of them and adds the last instrument to the failed list.
                    If StrRtnILP(0) = "-1" Then
                        ' Element 0 "-1" goes back to the screen, element 1 becomes the P023
                        ' parameter, and P042 is added only when element 2 is not "0".
                        StrLclRet(0) = StrRtnILP(0)
                        Dim strParamList As String = clsXMLMessage.FnAssgnMsgParam(StrRtnILP(1).ToString(), objTdll.FNReadResource("P023", strlang, "MSG"))
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objTdll.FNReadResource("P020", strlang, "MSG"), "")
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P023", "Process", strParamList, "")
                        If StrRtnILP(2) <> "0" Then
                            Dim strExpParamList As String = clsXMLMessage.FnAssgnMsgParam(StrRtnILP(2).ToString(), objTdll.FNReadResource("P042", strlang, "MSG"))
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strExpParamList, "")
                        End If
                        objDATxn.FuncCommitTransaction(strunqid)
                    Else
                        StrErrMsg = StrRtnILP(1)
                        ProcFailedInstrNo(InstrNo)
                        objDATxn.FuncRollbackTransaction(strunqid)
                    End If
            End Select
            ' A failure from any helper is reported through P037 with the comma-separated numbers.
            ' Only a run without failures blanks the product, account, deposit date and grid
            ' fields, so the screen comes back empty.
            If StrInstrNo <> "" Then
                StrErrMsg1 = objTdll.FNReadResource("P037", strlang, "MSG")
                Dim strParamList As String = clsXMLMessage.FnAssgnMsgParam(StrInstrNo, StrErrMsg1)
                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P037", "PROCESS", strParamList, "")
            Else
                dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("BRSPrdId") = ""
                dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("BRSAcctID") = ""
                dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("InstrDepDt") = ""
                dsobj.Tables("TBLCONTROL").Rows(0)("GrdStatUpd_GrdXml") = ""
            End If
            ' The reply always carries the rebuilt screen XML with whatever messages StrErrMsg
            ' gathered.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            Return StrLclRet
        Catch Ex As Exception
            ' Any exception rolls back every instrument and is passed on to the caller.
            objDATxn.FuncRollbackTransaction(strunqid)
            Throw
        Finally
            ' Closes the connection and empties the class-level working sets on every path, so the
            ' next call on this instance starts with no tables.
            objDATxn.FuncCloseConnection(strunqid)
            ProcClearDS(dsxml)
            ProcClearDS(dsOppxml)
            ProcClearDS(dsfas)
            ProcClearDS(ds)
            ProcClearDS(dsnew)
            StrXMLPost = ""
            StrFASPost = ""
        End Try
    End Function

#Region "Functions FnSetToDB"
    ''' <summary>
    ''' Appends an instrument number to the comma-separated failed list and sets blnTxnFlag to
    ''' False. Example: an empty list with 101 gives "101", and then 205 gives "101,205". A number
    ''' that is already listed is appended again.
    ''' </summary>
    Private Sub ProcFailedInstrNo(ByVal InstrNo As String)
        If StrInstrNo = "" Then
            StrInstrNo = StrInstrNo & InstrNo
        Else
            StrInstrNo = StrInstrNo & "," & InstrNo
        End If
        blnTxnFlag = False
    End Sub
    '---------------------------------------------------------------------
    'To append the List of Adhoc Adjusted Charges with the Adjustment
    'proposed level Charges.
    'Adjustment charges are appended only before completion of processing
    'which seem to reduced the Queries to be executed in the Routine.
    'Adhoc Adjusted charges are appended based on the OptnTypeID
    '---------------------------------------------------------------------
    Private Function FnAppendAdjChrgs(ByVal StrUnqID As String, ByVal DsChrg As DataSet, ByVal intChrg As Integer, ByVal StrPrdID As String, ByRef StrApprXML As String) As DataSet
        ' Recomputes the charge at intChrg. For each appropriation row, it looks for a row with
        ' the same account, branch and product whose OverDueAmt equals the charge and whose
        ' OptnTypeID matches. Only when none exists is the charge added to that row, so a charge
        ' already present is not added twice. Example: OptnAmt 500, OverDueAmt 500 and a charge of
        ' 50 give 550 and 550, with PendAmt 0. Any exception is passed on to the caller.
        Dim DsChrgs, DsApprXML, DsAdjChrgs As New DataSet
        Dim DVChrgs As DataView
        Dim intRw As Integer
        Dim StrChrgType As String
        Try
            Dim StrRtnXML As String
            StrRtnXML = StrApprXML
            ' The charge is recomputed with FnChrgRoutine using the same charge-row fields
            ' FnSetToDB passes, and only row 0 of the result (ChrgAmt, OptnTypeID) is used.
            DsChrgs = ObjChrgCal.FnChrgRoutine(StrUnqID, StrPrdID, CType(DsChrg.Tables(0).Rows(intChrg)("PrdChrgID"), String), _
                             CType(DsChrg.Tables(0).Rows(intChrg)("Amt"), Double), CType(DsChrg.Tables(0).Rows(intChrg)("Yrs"), Integer), CType(DsChrg.Tables(0).Rows(intChrg)("Mnths"), Integer), _
                             CType(DsChrg.Tables(0).Rows(intChrg)("Days"), Integer), CType(DsChrg.Tables(0).Rows(intChrg)("CalcDays"), Integer))
            ' StrApprXML is only read; the adjusted appropriation goes back through the return
            ' value.
            DsApprXML = objTdll.FnXMLToDS(StrRtnXML, "")
            For intRw = 0 To DsApprXML.Tables(0).Rows.Count - 1
                DVChrgs = New DataView(DsApprXML.Tables(0))
                ' The filter takes AcctID, BrID and PrdID from row intRw but matches across the
                ' whole table. It compares OverDueAmt with the charge as text, so a charge of 50
                ' gives OverDueAmt='50'.
                StrChrgType = "AcctID='" & DsApprXML.Tables(0).Rows(intRw)("AcctID") & "' and BrID='" & DsApprXML.Tables(0).Rows(intRw)("BrID") & "' And PrdID='" & DsApprXML.Tables(0).Rows(intRw)("PrdID") & "' AND OverDueAmt='" & (CType(DsChrgs.Tables(0).Rows(0)("ChrgAmt"), Double)) & "' AND OptnTypeID='" & (DsChrgs.Tables(0).Rows(0)("OptnTypeID")) & "'"
                ' The RowFilter is set on the table's DefaultView, which is the same view the
                ' Count below reads.
                DVChrgs.Table.DefaultView.RowFilter = StrChrgType
                If DVChrgs.Table.DefaultView.Count = 0 Then
                    ' Even when no match exists, only rows whose OptnTypeID equals the charge's
                    ' OptnTypeID are raised; every other row stays as it is.
                    If DsChrgs.Tables(0).Rows(0)("OptnTypeID") = DsApprXML.Tables(0).Rows(intRw)("OptnTypeID") Then
                        DsApprXML.Tables(0).Rows(intRw)("OptnAmt") = (CType(DsApprXML.Tables(0).Rows(intRw)("OptnAmt"), Double) + CType(DsChrgs.Tables(0).Rows(0)("ChrgAmt"), Double))
                        DsApprXML.Tables(0).Rows(intRw)("OverDueAmt") = (CType(DsApprXML.Tables(0).Rows(intRw)("OverDueAmt"), Double) + CType(DsChrgs.Tables(0).Rows(0)("ChrgAmt"), Double))
                        DsApprXML.Tables(0).Rows(intRw)("PendAmt") = 0 'For ODCC/ODCSC's the Pending amount should be 0.
                    End If
                End If
            Next
            FnAppendAdjChrgs = DsApprXML
        Catch Ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Removes every table and then clears any remaining rows. This leaves an empty DataSet that
    ''' can take tables named HeaderLdgr, DetailLdgr or TransactionDetails again, since adding a
    ''' table under a name already present throws.
    ''' </summary>
    Private Sub ProcClearDS(ByRef DS As DataSet)
        DS.Tables.Clear()
        DS.Clear()
    End Sub
    ''' <summary>
    ''' Adds HeaderLdgr as the first table with one row, then adds one string column per field and
    ''' fills row 0 through FnAssignToDS2 with table index 0, so the dataset must be empty
    ''' beforehand. Values come from link row j of dsnew and instrument row i of ds. Any exception
    ''' lists the instrument as failed and returns False, and FnSetToDB then stops that instrument's
    ''' link rows.
    ''' </summary>
    Private Function FnFormHeaderLdgr(ByRef dsxml As DataSet) As Boolean
        Try
            'For ldgr
            Dim dcTemp As DataColumnCollection
            Dim rwTemp As DataRow

            dsxml.Tables.Add("HeaderLdgr")

            rwTemp = dsxml.Tables("HeaderLdgr").NewRow
            dsxml.Tables("HeaderLdgr").Rows.Add(rwTemp)

            dcTemp = dsxml.Tables("HeaderLdgr").Columns
            With dcTemp
                FnAssignToDS2(dsxml, "BrID", CType(dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), String), 0)
                FnAssignToDS2(dsxml, "PrdID", CType(dsnew.Tables(0).Rows(j)("PrdID"), String), 0)
                FnAssignToDS2(dsxml, "AcctID", CType(dsnew.Tables(0).Rows(j)("AcctID"), String), 0)
                FnAssignToDS2(dsxml, "OprBrID", CType(dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), String), 0)
                ' TxnID is the ID just issued by FnRtnTxnID, and FASTxnID and InsGrpID both carry
                ' the instrument's insert group ID.
                FnAssignToDS2(dsxml, "TxnID", CType(strTxnID, String), 0)
                FnAssignToDS2(dsxml, "FASTxnID", CType(strInsGrpID, String), 0)
                FnAssignToDS2(dsxml, "InsGrpID", CType(strInsGrpID, String), 0)
                FnAssignToDS2(dsxml, "JVNo", CType(ds.Tables(0).Rows(i)("JVNo"), String), 0)
                FnAssignToDS2(dsxml, "OprType", CType(dsnew.Tables(0).Rows(j)("OprType"), String), 0)
                FnAssignToDS2(dsxml, "OprID", CType(dsnew.Tables(0).Rows(j)("OprtnId"), String), 0)
                FnAssignToDS2(dsxml, "BusnsDt", CType(strBusnDt, String), 0)
                ' Fixed values for the main header: status "I", currency "INR", Approve "Y" and
                ' source "M". The main-ledger link fields are 0, because this header is itself the
                ' main ledger.
                FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                FnAssignToDS2(dsxml, "CyFK", "INR", 0)
                FnAssignToDS2(dsxml, "LstApprvdBy", CType(strUsrID, String), 0)
                FnAssignToDS2(dsxml, "LstApprvdDt", CType(strCrtdDt, String), 0)
                FnAssignToDS2(dsxml, "Approve", "Y", 0)
                FnAssignToDS2(dsxml, "Reject", "N", 0)
                FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
                FnAssignToDS2(dsxml, "HdrUnqID", CType(1, String), 0)
                FnAssignToDS2(dsxml, "MnLdgrInsGrpID", CType(0, String), 0)
                FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", CType(0, String), 0)
                FnAssignToDS2(dsxml, "FrmIDH", CType("N", String), 0)
                ' Ldgr is the link row's PrdType, and FnGetFASXml later copies it into InitFrom.
                FnAssignToDS2(dsxml, "Ldgr", CType(dsnew.Tables(0).Rows(j)("PrdType"), String), 0)
                FnAssignToDS2(dsxml, "TxnSrc", CType("M", String), 0)
                FnAssignToDS2(dsxml, "CrtdDt", CType(strCrtdDt, String), 0)
                FnAssignToDS2(dsxml, "CrtdBy", CType(strUsrID, String), 0)
                FnAssignToDS2(dsxml, "RVersion", CType("", String), 0)
                FnAssignToDS2(dsxml, "SunRevBrId", CType("", String), 0)
                FnAssignToDS2(dsxml, "SunRevBusnsDt", CType("", String), 0)
                FnAssignToDS2(dsxml, "SunRevTxnId", CType("", String), 0)
                FnAssignToDS2(dsxml, "SunReversed", CType("", String), 0)
            End With
            dcTemp = Nothing
            Return True
        Catch ex As Exception
            'Store the Failed Instrumnet No
            ProcFailedInstrNo(InstrNo)
            Return False
        Finally
        End Try
    End Function
    '----------------------------------------------------------
    'To Form Detail Ledger Part for particular Instrument
    'Calculated Amount : Instr Amt - Preclose Chrg Amt
    '----------------------------------------------------------
    Private Function FnFormDetailLdgr(ByRef dsxml As DataSet) As Boolean
        Try
            Dim dcTemp As DataColumnCollection
            Dim rwTemp As DataRow
            Dim dsLdgr, dsApprRec As New DataSet
            Dim GLHeadName, GLHeadId, OptnType, OptnTypeID, StrOprId, AcctRealzAmt As String
            Dim dblODAMt As Double
            Dim dblRealzAmt As Double
            Dim sdd As String
            Dim StrGLDtls(2) As String
            Dim intRw, blnTxnFlagCount As Integer

            ' Nothing in the methods here resets this class-level counter between instruments, so
            ' serial numbers keep rising through a run.
            InsGrpSlNo = InsGrpSlNo + 1
            ' Example: a realised amount of 10000 with a pre-close charge of 200 gives 9800, the
            ' amount FnGetODAmt splits into appropriation rows.
            dblRealzAmt = dblAcctRealzAmt - dblPreClose

            ' The GL lookup for the link row's operation under "BCHK" supplies the settlement
            ' option. A status other than "-1" goes to the failure path at the end without adding
            ' DetailLdgr.
            StrGLDtls = objdal.FnGetGLHeadDetl(strunqid, CType(dsnew.Tables(0).Rows(j)("OprtnId"), String), "BCHK", CType(dsnew.Tables(0).Rows(j)("PrdID"), String))
            If StrGLDtls(0) = "-1" Then
                dsLdgr = objTdll.FnXMLToDS(StrGLDtls(1), "")
                ' Settlement ID and name are kept in fields because FnFormPreCloseChrgDet copies
                ' them onto the pre-close row later.
                SetlmntID = CType(dsLdgr.Tables(0).Rows(0)("SetlmntOptnID"), String)
                SetlmntOptnName = CType(dsLdgr.Tables(0).Rows(0)("SetlmntOptnName"), String)
                'Added for forming Detail ledger
                dsxml.Tables.Add("DetailLdgr")
                ' The instrument row is picked through IntHdrCnt, which equals i during
                ' FnSetToDB's loop, and its InstrStatDt goes to the appropriation.
                sdd = objdal.FnGetODAmt(strunqid, CType(dsnew.Tables(0).Rows(j)("AcctID"), String), CType(dsnew.Tables(0).Rows(j)("PrdID"), String), CType(dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), String), CType(dblRealzAmt, String), CType(dsnew.Tables(0).Rows(j)("OprtnId"), String), strBusnDt, CType(ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), String), CType(dsnew.Tables(0).Rows(j)("OprType"), String))
                dsApprRec = objTdll.FnXMLToDS(sdd, "")
                For intRw = 0 To dsApprRec.Tables(0).Rows.Count - 1
                    dblODAMt = CType(dsApprRec.Tables(0).Rows(intRw)("OptnAmt"), Double)
                    ' Only positive amounts become rows. Example: OptnAmt values of 9800, 0 and
                    ' 150 give two detail rows, with TxnIDSubSlNo 1 and 2.
                    If dblODAMt > 0 Then
                        OptnTypeID = CType(dsApprRec.Tables(0).Rows(intRw)("OptnTypeID"), String)
                        OptnType = CType(dsApprRec.Tables(0).Rows(intRw)("OptnType"), String)
                        GLHeadName = CType(dsApprRec.Tables(0).Rows(intRw)("GLHeadName"), String)
                        GLHeadId = CType(dsApprRec.Tables(0).Rows(intRw)("GLHeadID"), String)
                        StrOprId = CType(dsApprRec.Tables(0).Rows(intRw)("GLHeadIDCD"), String)
                        AcctRealzAmt = CType(dsnew.Tables(0).Rows(j)("OprtnId"), String)
                        ''//Detail Row 
                        rwTemp = dsxml.Tables("DetailLdgr").NewRow
                        dsxml.Tables("DetailLdgr").Rows.Add(rwTemp)

                        dcTemp = dsxml.Tables("DetailLdgr").Columns
                        With dcTemp
                            ' blnTxnFlagCount is an Integer that counts rows written. Passed as
                            ' RowNo to FnAssignToDS3, it makes the first row create the DetailLdgr
                            ' columns and later rows reuse them.
                            FnAssignToDS3(dsxml, "TxnIDSubSlNo", CType((dsxml.Tables("DetailLdgr").Rows.Count), String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsxml, "OptnType", CType(OptnType, String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsxml, "OptnTypeID", CType(OptnTypeID, String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsxml, "OptnName", CType(GLHeadName, String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsxml, "OptnID", CType(GLHeadId, String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsxml, "SetlmntID", CType(dsLdgr.Tables(0).Rows(0)("SetlmntOptnID"), String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsxml, "SetlmntOptnName", CType(dsLdgr.Tables(0).Rows(0)("SetlmntOptnName"), String), 1, blnTxnFlagCount)
                            ' Each row's Amount is its own appropriation share, not the realised
                            ' total.
                            FnAssignToDS3(dsxml, "Amount", CType(dblODAMt, String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsxml, "TxnID", CType(strTxnID, String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsxml, "FASTxnID", CType(strInsGrpID, String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsxml, "ContraOprtnID", CType(dsnew.Tables(0).Rows(j)("OprtnId"), String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsxml, "TxnBrID", CType(strTxnBrID, String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsxml, "TxnPrdID", CType(strTxnPrdID, String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsxml, "TxnACNo", CType(strTxnAcctID, String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsxml, "TxnJVNo", CType(ds.Tables(0).Rows(IntHdrCnt)("JVNo"), String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsxml, "TxnChqNo", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrNo"), String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsxml, "TxnChqDt", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrDt"), String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsxml, "TxnDraweeBnk", CType(ds.Tables(0).Rows(IntHdrCnt)("DrawnBnk"), String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsxml, "TxnDraweeBrn", CType(ds.Tables(0).Rows(IntHdrCnt)("DrawnBr"), String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsxml, "TxnInFavourof", CType(" ", String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsxml, "ValueDt", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsxml, "AvailDt", CType(strInputDate, String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsxml, "Narration", CType(" ", String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsxml, "Realised", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrStat"), String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsxml, "RealisedDt", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsxml, "GrdRecStatus", CType("I", String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsxml, "HdrUnqID", CType(2, String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsxml, "InsGrpSlNo", CType(InsGrpSlNo, String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsxml, "MnLdgrInsGrpID", CType(0, String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", CType(0, String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsxml, "Ldgr", CType(dsnew.Tables(0).Rows(j)("PrdType"), String), 1, blnTxnFlagCount)
                            ' TxnType comes from GLHeadIDCD; the voucher builders test it for "D"
                            ' to choose between DrAmt and CrAmt.
                            FnAssignToDS3(dsxml, "TxnType", CType(StrOprId, String), 1, blnTxnFlagCount)
                        End With
                        dcTemp = Nothing
                        blnTxnFlagCount = blnTxnFlagCount + 1
                    End If
                Next
                ' Zero qualifying rows count as a failure even though the GL lookup succeeded.
                If blnTxnFlagCount > 0 Then
                    Return True
                Else
                    Call ProcFailedInstrNo(InstrNo)
                    Return False
                End If
            End If
            ProcFailedInstrNo(InstrNo)
            Return False
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Builds the main commission ledger in the emptied dsxml from FnFrameBRSComm under "BRSComm".
    ''' The header comes from row 0 of the first result table and the detail from row 0 of the
    ''' second, with dblCommChrg as the amount. The result stays in dsComm for FnFormOppCommLdgr and
    ''' FnFormCommRecpt. A missing table, fewer than two header rows, or an exception lists the
    ''' instrument as failed and returns False.
    ''' </summary>
    Private Function FnFormCommLdgr(ByRef dsxml As DataSet) As Boolean
        Try
            Dim dcTemp As DataColumnCollection
            Dim rwTemp As DataRow
            Dim rwSingle As DataRow

            'For ldgr
            Dim strOperBrID As String
            Dim StrRet(2) As String
            Dim TxnPrdID As String
            Dim strOpr As String

            dsxml.Tables.Add("HeaderLdgr")
            rwTemp = dsxml.Tables("HeaderLdgr").NewRow
            dsxml.Tables("HeaderLdgr").Rows.Add(rwTemp)

            dcTemp = dsxml.Tables("HeaderLdgr").Columns

            ' The branch comes from link row 0 of dsnew and the product from the screen's BRS
            ' product, with the insert group ID passed along.
            strOperBrID = CType(dsnew.Tables(0).Rows(0)("BRID_BRS_tInstrAcctLink"), String)
            TxnPrdID = strTxnPrdID
            strOpr = "BRSComm"

            'Comm Amt calculation for the Inst no
            strxml = objdal.FnFrameBRSComm(strunqid, strOperBrID, TxnPrdID, dblCommChrg, strBusnDt, strUsrID, strOpr, strInsGrpID)
            dsComm = objTdll.FnXMLToDS(strxml, "")
            If dsComm.Tables.Count > 0 Then
                ' At least two header rows are required because row 0 feeds this ledger and row 1
                ' the contra ledger built by FnFormOppCommLdgr.
                If dsComm.Tables(0).Rows.Count > 1 Then
                    rwSingle = dsComm.Tables(0).Rows(0)
                    With dcTemp
                        FnAssignToDS2(dsxml, "BrID", CType(rwSingle("BrID"), String), 0)
                        FnAssignToDS2(dsxml, "PrdID", CType(rwSingle("PrdID"), String), 0)
                        FnAssignToDS2(dsxml, "AcctID", CType(rwSingle("AcctID"), String), 0)
                        FnAssignToDS2(dsxml, "OprBrID", CType(rwSingle("OprBrID"), String), 0)
                        FnAssignToDS2(dsxml, "TxnID", CType(rwSingle("TxnID"), String), 0)
                        FnAssignToDS2(dsxml, "FASTxnID", CType(rwSingle("FASTxnID"), String), 0)
                        FnAssignToDS2(dsxml, "InsGrpID", CType(rwSingle("InsGrpID"), String), 0)
                        FnAssignToDS2(dsxml, "JVNo", CType("", String), 0)
                        FnAssignToDS2(dsxml, "OprType", CType(rwSingle("OprType"), String), 0)
                        FnAssignToDS2(dsxml, "OprID", CType(rwSingle("OprID"), String), 0)
                        FnAssignToDS2(dsxml, "BusnsDt", CType(strBusnDt, String), 0)
                        FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                        FnAssignToDS2(dsxml, "CyFK", "INR", 0)
                        FnAssignToDS2(dsxml, "LstApprvdBy", CType(strUsrID, String), 0)
                        FnAssignToDS2(dsxml, "LstApprvdDt", CType(strCrtdDt, String), 0)
                        ' Approve is "0" on charge headers, where the instrument's own headers use
                        ' "Y"; the link fields and source come from the framed row.
                        FnAssignToDS2(dsxml, "Approve", "0", 0)
                        FnAssignToDS2(dsxml, "Reject", "N", 0)
                        FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
                        FnAssignToDS2(dsxml, "HdrUnqID", CType(1, String), 0)
                        FnAssignToDS2(dsxml, "MnLdgrInsGrpID", CType(rwSingle("MnLdgrInsGrpID"), String), 0)
                        FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", CType(rwSingle("MnLdgrInsGrpSlNo"), String), 0)
                        FnAssignToDS2(dsxml, "FrmIDH", CType(rwSingle("FrmIDH"), String), 0)
                        FnAssignToDS2(dsxml, "Ldgr", CType(rwSingle("Ldgr"), String), 0)
                        FnAssignToDS2(dsxml, "TxnSrc", CType(rwSingle("TxnSrc"), String), 0)
                        FnAssignToDS2(dsxml, "CrtdDt", CType(strCrtdDt, String), 0)
                        FnAssignToDS2(dsxml, "CrtdBy", CType(strUsrID, String), 0)
                        FnAssignToDS2(dsxml, "RVersion", CType("", String), 0)
                        FnAssignToDS2(dsxml, "SunRevBrId", CType("", String), 0)
                        FnAssignToDS2(dsxml, "SunRevBusnsDt", CType("", String), 0)
                        FnAssignToDS2(dsxml, "SunRevTxnId", CType("", String), 0)
                        FnAssignToDS2(dsxml, "SunReversed", CType("", String), 0)
                    End With
                    dcTemp = Nothing

                    dsxml.Tables.Add("DetailLdgr")
                    rwTemp = dsxml.Tables("DetailLdgr").NewRow
                    dsxml.Tables("DetailLdgr").Rows.Add(rwTemp)
                    dcTemp = dsxml.Tables("DetailLdgr").Columns
                    rwSingle = dsComm.Tables(1).Rows(0)
                    With dcTemp
                        FnAssignToDS3(dsxml, "TxnIDSubSlNo", CType(1, String), 1, 0)
                        FnAssignToDS3(dsxml, "OptnType", CType(rwSingle("OptnType"), String), 1, 0)
                        FnAssignToDS3(dsxml, "OptnTypeID", CType(rwSingle("OptnTypeID"), String), 1, 0)
                        FnAssignToDS3(dsxml, "OptnName", CType("", String), 1, 0)
                        FnAssignToDS3(dsxml, "OptnID", CType(rwSingle("GLHeadID"), String), 1, 0)
                        FnAssignToDS3(dsxml, "SetlmntID", CType(rwSingle("SetlmntID"), String), 1, 0)
                        FnAssignToDS3(dsxml, "SetlmntOptnName", CType(rwSingle("SetlmntOptnName"), String), 1, 0)
                        ' The amount is the grid's commission, not a value from the framed result;
                        ' the receipt lines use the same figure.
                        FnAssignToDS3(dsxml, "Amount", CType(dblCommChrg, String), 1, 0)
                        FnAssignToDS3(dsxml, "TxnID", CType(rwSingle("TxnID"), String), 1, 0)
                        FnAssignToDS3(dsxml, "FASTxnID", CType(rwSingle("FASTxnID"), String), 1, 0)
                        FnAssignToDS3(dsxml, "ContraOprtnID", CType(rwSingle("ContraOprtnID"), String), 1, 0)
                        FnAssignToDS3(dsxml, "TxnBrID", CType(rwSingle("TxnBrID"), String), 1, 0)
                        FnAssignToDS3(dsxml, "TxnPrdID", CType(rwSingle("TxnPrdID"), String), 1, 0)
                        FnAssignToDS3(dsxml, "TxnACNo", CType(rwSingle("TxnACNo"), String), 1, 0)
                        FnAssignToDS3(dsxml, "TxnJVNo", CType(rwSingle("TxnJVNo"), String), 1, 0)
                        ' Instrument fields such as the cheque number, date and drawee come from
                        ' ds through IntHdrCnt, tying the charge to the current instrument.
                        FnAssignToDS3(dsxml, "TxnChqNo", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrNo"), String), 1, 0)
                        FnAssignToDS3(dsxml, "TxnChqDt", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrDt"), String), 1, 0)
                        FnAssignToDS3(dsxml, "TxnDraweeBnk", CType(ds.Tables(0).Rows(IntHdrCnt)("DrawnBnk"), String), 1, 0)
                        FnAssignToDS3(dsxml, "TxnDraweeBrn", CType(ds.Tables(0).Rows(IntHdrCnt)("DrawnBr"), String), 1, 0)
                        FnAssignToDS3(dsxml, "TxnInFavourof", CType(" ", String), 1, 0)
                        FnAssignToDS3(dsxml, "ValueDt", CType(strInputDate, String), 1, 0)
                        FnAssignToDS3(dsxml, "AvailDt", CType(strInputDate, String), 1, 0)
                        FnAssignToDS3(dsxml, "Narration", CType(" ", String), 1, 0)
                        FnAssignToDS3(dsxml, "Realised", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrStat"), String), 1, 0)
                        FnAssignToDS3(dsxml, "RealisedDt", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), String), 1, 0)
                        FnAssignToDS3(dsxml, "GrdRecStatus", CType("I", String), 1, 0)
                        FnAssignToDS3(dsxml, "HdrUnqID", CType(rwSingle("HdrUnqID"), String), 1, 0)
                        FnAssignToDS3(dsxml, "InsGrpSlNo", CType(rwSingle("InsGrpSlNo"), String), 1, 0)
                        FnAssignToDS3(dsxml, "MnLdgrInsGrpID", CType(rwSingle("MnLdgrInsGrpID"), String), 1, 0)
                        FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", CType(rwSingle("MnLdgrInsGrpSlNo"), String), 1, 0)
                        FnAssignToDS3(dsxml, "Ldgr", CType(rwSingle("Ldgr"), String), 1, 0)
                        ' The main commission detail carries the instrument's BRDID, which the
                        ' instrument ledger rows do not.
                        FnAssignToDS3(dsxml, "BRDID", CType(ds.Tables(0).Rows(IntHdrCnt)("BRDID_BRS_tBillsReceivDet"), String), 1, 0)
                        FnAssignToDS3(dsxml, "TxnType", CType(rwSingle("TxnType"), String), 1, 0)
                    End With
                    dcTemp = Nothing

                    Return True
                End If
                'Store the Failed Instrumnet No
                ProcFailedInstrNo(InstrNo)
                Return False
            End If
            ProcFailedInstrNo(InstrNo)
            Return False
        Catch ex As Exception
            'Store the Failed Instrumnet No
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the main other-bank charge ledger like FnFormCommLdgr, but under "BRSOthBnkCom",
    ''' loading dsOBChrg and using dblOBChrg as the detail amount. The same two-header-row check
    ''' applies, and failures list the instrument and return False.
    ''' </summary>
    Private Function FnFormOBChrgLdgr(ByRef dsxml As DataSet) As Boolean
        Try
            Dim dcTemp As DataColumnCollection
            Dim rwTemp As DataRow
            Dim rwSingle As DataRow

            'Added for Other Bank Charges
            Dim strOperBrID As String
            Dim StrRet(2) As String
            Dim TxnPrdID As String   ' for OtherBank charges added parms
            Dim strOpr As String

            dsxml.Tables.Add("HeaderLdgr")
            rwTemp = dsxml.Tables("HeaderLdgr").NewRow
            dsxml.Tables("HeaderLdgr").Rows.Add(rwTemp)

            dcTemp = dsxml.Tables("HeaderLdgr").Columns

            strOperBrID = CType(dsnew.Tables(0).Rows(0)("BRID_BRS_tInstrAcctLink"), String)
            TxnPrdID = strTxnPrdID
            strOpr = "BRSOthBnkCom" ' for OtherBank charges

            strxml = objdal.FnFrameBRSComm(strunqid, strOperBrID, TxnPrdID, dblCommChrg, strBusnDt, strUsrID, strOpr, strInsGrpID)

            dsOBChrg = objTdll.FnXMLToDS(strxml, "")
            'For Other Bank charges This Condtion is added
            If dsOBChrg.Tables.Count > 0 Then
                ' Row 0 feeds this ledger and row 1 the contra ledger built by
                ' FnFormOppOBChrgLdgr, so both rows have to be present.
                If dsOBChrg.Tables(0).Rows.Count > 1 Then
                    rwSingle = dsOBChrg.Tables(0).Rows(0)
                    With dcTemp
                        FnAssignToDS2(dsxml, "BrID", CType(rwSingle("BrID"), String), 0)
                        FnAssignToDS2(dsxml, "PrdID", CType(rwSingle("PrdID"), String), 0)
                        FnAssignToDS2(dsxml, "AcctID", CType(rwSingle("AcctID"), String), 0)
                        FnAssignToDS2(dsxml, "OprBrID", CType(rwSingle("OprBrID"), String), 0)
                        FnAssignToDS2(dsxml, "TxnID", CType(rwSingle("TxnID"), String), 0)
                        FnAssignToDS2(dsxml, "FASTxnID", CType(rwSingle("FASTxnID"), String), 0)
                        FnAssignToDS2(dsxml, "InsGrpID", CType(rwSingle("InsGrpID"), String), 0)
                        FnAssignToDS2(dsxml, "JVNo", CType("", String), 0)
                        FnAssignToDS2(dsxml, "OprType", CType(rwSingle("OprType"), String), 0)
                        FnAssignToDS2(dsxml, "OprID", CType(rwSingle("OprID"), String), 0)
                        FnAssignToDS2(dsxml, "BusnsDt", CType(strBusnDt, String), 0)
                        FnAssignToDS2(dsxml, "GrdRecStatus", "I", 0)
                        FnAssignToDS2(dsxml, "CyFK", "INR", 0)
                        FnAssignToDS2(dsxml, "LstApprvdBy", CType(strUsrID, String), 0)
                        FnAssignToDS2(dsxml, "LstApprvdDt", CType(strCrtdDt, String), 0)
                        FnAssignToDS2(dsxml, "Approve", "0", 0)
                        FnAssignToDS2(dsxml, "Reject", "N", 0)
                        FnAssignToDS2(dsxml, "SendToEdit", "N", 0)
                        FnAssignToDS2(dsxml, "HdrUnqID", CType(1, String), 0)
                        FnAssignToDS2(dsxml, "MnLdgrInsGrpID", CType(rwSingle("MnLdgrInsGrpID"), String), 0)
                        FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", CType(rwSingle("MnLdgrInsGrpSlNo"), String), 0)
                        FnAssignToDS2(dsxml, "FrmIDH", CType(rwSingle("FrmIDH"), String), 0)
                        FnAssignToDS2(dsxml, "Ldgr", CType(rwSingle("Ldgr"), String), 0)
                        FnAssignToDS2(dsxml, "TxnSrc", CType(rwSingle("TxnSrc"), String), 0)
                        FnAssignToDS2(dsxml, "CrtdDt", CType(strCrtdDt, String), 0)
                        FnAssignToDS2(dsxml, "CrtdBy", CType(strUsrID, String), 0)
                        FnAssignToDS2(dsxml, "RVersion", CType("", String), 0)
                        FnAssignToDS2(dsxml, "SunRevBrId", CType("", String), 0)
                        FnAssignToDS2(dsxml, "SunRevBusnsDt", CType("", String), 0)
                        FnAssignToDS2(dsxml, "SunRevTxnId", CType("", String), 0)
                        FnAssignToDS2(dsxml, "SunReversed", CType("", String), 0)
                    End With
                    dcTemp = Nothing

                    dsxml.Tables.Add("DetailLdgr")
                    rwTemp = dsxml.Tables("DetailLdgr").NewRow
                    dsxml.Tables("DetailLdgr").Rows.Add(rwTemp)
                    dcTemp = dsxml.Tables("DetailLdgr").Columns
                    rwSingle = dsOBChrg.Tables(1).Rows(0)
                    With dcTemp
                        FnAssignToDS3(dsxml, "TxnIDSubSlNo", CType(1, String), 1, 0)
                        FnAssignToDS3(dsxml, "OptnType", CType(rwSingle("OptnType"), String), 1, 0)
                        FnAssignToDS3(dsxml, "OptnTypeID", CType(rwSingle("OptnTypeID"), String), 1, 0)
                        FnAssignToDS3(dsxml, "OptnName", CType("", String), 1, 0)
                        FnAssignToDS3(dsxml, "OptnID", CType(rwSingle("GLHeadID"), String), 1, 0)
                        FnAssignToDS3(dsxml, "SetlmntID", CType(rwSingle("SetlmntID"), String), 1, 0)
                        FnAssignToDS3(dsxml, "SetlmntOptnName", CType(rwSingle("SetlmntOptnName"), String), 1, 0)
                        ' The detail amount is the grid's other-bank charge, the same figure
                        ' FnFormOBRecpt uses for its voucher lines.
                        FnAssignToDS3(dsxml, "Amount", CType(dblOBChrg, String), 1, 0)
                        FnAssignToDS3(dsxml, "TxnID", CType(rwSingle("TxnID"), String), 1, 0)
                        FnAssignToDS3(dsxml, "FASTxnID", CType(rwSingle("FASTxnID"), String), 1, 0)
                        FnAssignToDS3(dsxml, "ContraOprtnID", CType(rwSingle("ContraOprtnID"), String), 1, 0)
                        FnAssignToDS3(dsxml, "TxnBrID", CType(rwSingle("TxnBrID"), String), 1, 0)
                        FnAssignToDS3(dsxml, "TxnPrdID", CType(rwSingle("TxnPrdID"), String), 1, 0)
                        FnAssignToDS3(dsxml, "TxnACNo", CType(rwSingle("TxnACNo"), String), 1, 0)
                        FnAssignToDS3(dsxml, "TxnJVNo", CType(rwSingle("TxnJVNo"), String), 1, 0)
                        FnAssignToDS3(dsxml, "TxnChqNo", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrNo"), String), 1, 0)
                        FnAssignToDS3(dsxml, "TxnChqDt", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrDt"), String), 1, 0)
                        FnAssignToDS3(dsxml, "TxnDraweeBnk", CType(ds.Tables(0).Rows(IntHdrCnt)("DrawnBnk"), String), 1, 0)
                        FnAssignToDS3(dsxml, "TxnDraweeBrn", CType(ds.Tables(0).Rows(IntHdrCnt)("DrawnBr"), String), 1, 0)
                        FnAssignToDS3(dsxml, "TxnInFavourof", CType(" ", String), 1, 0)
                        FnAssignToDS3(dsxml, "ValueDt", CType(strInputDate, String), 1, 0)
                        FnAssignToDS3(dsxml, "AvailDt", CType(strInputDate, String), 1, 0)
                        FnAssignToDS3(dsxml, "Narration", CType(" ", String), 1, 0)
                        FnAssignToDS3(dsxml, "Realised", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrStat"), String), 1, 0)
                        FnAssignToDS3(dsxml, "RealisedDt", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), String), 1, 0)
                        FnAssignToDS3(dsxml, "GrdRecStatus", CType("I", String), 1, 0)
                        FnAssignToDS3(dsxml, "HdrUnqID", CType(rwSingle("HdrUnqID"), String), 1, 0)
                        FnAssignToDS3(dsxml, "InsGrpSlNo", CType(rwSingle("InsGrpSlNo"), String), 1, 0)
                        FnAssignToDS3(dsxml, "MnLdgrInsGrpID", CType(rwSingle("MnLdgrInsGrpID"), String), 1, 0)
                        FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", CType(rwSingle("MnLdgrInsGrpSlNo"), String), 1, 0)
                        FnAssignToDS3(dsxml, "Ldgr", CType(rwSingle("Ldgr"), String), 1, 0)
                        FnAssignToDS3(dsxml, "TxnType", CType(rwSingle("TxnType"), String), 1, 0)
                    End With
                    dcTemp = Nothing

                    Return True
                End If
                'Store the Failed Instrumnet No
                ProcFailedInstrNo(InstrNo)
                Return False
            End If
            ProcFailedInstrNo(InstrNo)
            Return False
        Catch ex As Exception
            'Store the Failed Instrumnet No
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the contra header in dsOppxml. The branch comes from the main detail's TxnBrID, the
    ''' product and account are the screen's BRS product and account, and the operation comes from
    ''' link row j. It must run before dsxml is cleared. MnLdgrInsGrpID holds the insert group ID,
    ''' linking it to the main ledger, whose header carries 0 there.
    ''' </summary>
    Private Function FnFormOppHeaderLdgr(ByRef dsOppxml As DataSet) As Boolean
        Try
            'For Opposite ldgr
            Dim dcTemp As DataColumnCollection
            Dim rwTemp As DataRow

            dsOppxml.Tables.Add("HeaderLdgr")
            rwTemp = dsOppxml.Tables("HeaderLdgr").NewRow
            dsOppxml.Tables("HeaderLdgr").Rows.Add(rwTemp)

            dcTemp = dsOppxml.Tables("HeaderLdgr").Columns
            With dcTemp
                FnAssignToDS2(dsOppxml, "BrID", CType(dsxml.Tables("DetailLdgr").Rows(0)("TxnBrID"), String), 0)
                FnAssignToDS2(dsOppxml, "PrdID", CType(strTxnPrdID, String), 0)
                FnAssignToDS2(dsOppxml, "AcctID", CType(strTxnAcctID, String), 0)
                FnAssignToDS2(dsOppxml, "OprBrID", CType(dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), String), 0)
                ' strTxnID is the second ID that FnSetToDB drew for the contra ledger, not the
                ' main ledger's ID.
                FnAssignToDS2(dsOppxml, "TxnID", CType(strTxnID, String), 0)
                FnAssignToDS2(dsOppxml, "FASTxnID", CType(strInsGrpID, String), 0)
                FnAssignToDS2(dsOppxml, "InsGrpID", CType(strInsGrpID, String), 0)
                FnAssignToDS2(dsOppxml, "JVNo", CType(ds.Tables(0).Rows(i)("JVNo"), String), 0)
                FnAssignToDS2(dsOppxml, "OprType", CType(dsnew.Tables(0).Rows(j)("OprType"), String), 0)
                FnAssignToDS2(dsOppxml, "OprID", CType(dsnew.Tables(0).Rows(j)("OprtnId"), String), 0)
                FnAssignToDS2(dsOppxml, "BusnsDt", CType(strBusnDt, String), 0)
                FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                FnAssignToDS2(dsOppxml, "LstApprvdBy", CType(strUsrID, String), 0)
                FnAssignToDS2(dsOppxml, "LstApprvdDt", CType(strCrtdDt, String), 0)
                FnAssignToDS2(dsOppxml, "Approve", "Y", 0)
                FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                FnAssignToDS2(dsOppxml, "HdrUnqID", CType(2, String), 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", CType(strInsGrpID, String), 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", CType(0, String), 0)
                FnAssignToDS2(dsOppxml, "FrmIDH", CType("N", String), 0)
                ' Ldgr is fixed to "BRS" here, and FnGetFASOppXml copies it into InitFrom.
                FnAssignToDS2(dsOppxml, "Ldgr", CType("BRS", String), 0)
                FnAssignToDS2(dsOppxml, "TxnSrc", CType("M", String), 0)
                FnAssignToDS2(dsOppxml, "CrtdDt", CType(strCrtdDt, String), 0)
                FnAssignToDS2(dsOppxml, "CrtdBy", CType(strUsrID, String), 0)
                FnAssignToDS2(dsOppxml, "RVersion", CType("", String), 0)
                FnAssignToDS2(dsOppxml, "SunRevBrId", CType("", String), 0)
                FnAssignToDS2(dsOppxml, "SunRevBusnsDt", CType("", String), 0)
                FnAssignToDS2(dsOppxml, "SunRevTxnId", CType("", String), 0)
                FnAssignToDS2(dsOppxml, "SunReversed", CType("", String), 0)
            End With
            dcTemp = Nothing

            Return True
        Catch ex As Exception
            'Store the Failed Instrumnet No
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds one contra detail row to dsOppxml with the full realised amount. Example: 10000
    ''' realised with a 200 pre-close charge gives a main appropriation fetched for 9800 plus a 200
    ''' pre-close row, while this row carries 10000. A failed GL lookup, an empty result or an
    ''' exception lists the instrument and returns False.
    ''' </summary>
    Private Function FnFormOppDetailLedger(ByRef dsOppxml As DataSet) As Boolean
        Try
            Dim dcTemp As DataColumnCollection
            Dim rwTemp As DataRow
            Dim blnRetn As Boolean
            Dim intRw As Integer
            Dim dsLdgr As New DataSet

            dsOppxml.Tables.Add("DetailLdgr")
            rwTemp = dsOppxml.Tables("DetailLdgr").NewRow
            dsOppxml.Tables("DetailLdgr").Rows.Add(rwTemp)

            dcTemp = dsOppxml.Tables("DetailLdgr").Columns

            ' The GL lookup uses the contra header's OprID under "BCHK" for the screen's product;
            ' StrRet is overwritten by it.
            StrRet = FnGetGLHeadDetl(strunqid, CType(dsOppxml.Tables("HeaderLdgr").Rows(0)("OprID"), String), "BCHK", strTxnPrdID)
            If StrRet(0) = "-1" Then
                dsLdgr = objTdll.FnXMLToDS(StrRet(1), "")
                If dsLdgr.Tables(0).Rows.Count > 0 Then
                    ' intRw is not assigned in this method, so every field below comes from row 0
                    ' of the lookup.
                    InsGrpSlNo = InsGrpSlNo + 1
                    ''//Detail Row 
                    With dcTemp
                        ' Using FnAssignToDS2 with table 1 writes row 0 only and adds each column,
                        ' which is fine because DetailLdgr was created just above.
                        FnAssignToDS2(dsOppxml, "TxnIDSubSlNo", CType((dsxml.Tables("DetailLdgr").Rows.Count), String), 1)
                        FnAssignToDS2(dsOppxml, "OptnType", CType(dsLdgr.Tables(0).Rows(intRw)("OptnType"), String), 1)
                        FnAssignToDS2(dsOppxml, "OptnTypeID", CType(dsLdgr.Tables(0).Rows(intRw)("OptnTypeID"), String), 1)
                        FnAssignToDS2(dsOppxml, "OptnName", CType(dsLdgr.Tables(0).Rows(intRw)("GlHeadName"), String), 1)
                        FnAssignToDS2(dsOppxml, "OptnID", CType(dsLdgr.Tables(0).Rows(intRw)("GLHeadId"), String), 1)
                        FnAssignToDS2(dsOppxml, "SetlmntID", CType(dsLdgr.Tables(0).Rows(intRw)("SetlmntOptnID"), String), 1)
                        FnAssignToDS2(dsOppxml, "SetlmntOptnName", CType(dsLdgr.Tables(0).Rows(intRw)("SetlmntOptnName"), String), 1)
                        ' The full realised amount, without the pre-close deduction used in
                        ' FnFormDetailLdgr.
                        FnAssignToDS2(dsOppxml, "Amount", CType(dblAcctRealzAmt, String), 1)
                        FnAssignToDS2(dsOppxml, "TxnID", CType(strTxnID, String), 1)
                        FnAssignToDS2(dsOppxml, "FASTxnID", CType(strInsGrpID, String), 1)
                        FnAssignToDS2(dsOppxml, "ContraOprtnID", CType(dsnew.Tables(0).Rows(j)("OprtnId"), String), 1)
                        FnAssignToDS2(dsOppxml, "BRDID", CType(ds.Tables(0).Rows(i)("BRDID_BRS_tBillsReceivDet"), String), 1)
                        FnAssignToDS2(dsOppxml, "TxnBrID", CType(dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), String), 1)
                        FnAssignToDS2(dsOppxml, "TxnPrdID", CType(dsnew.Tables(0).Rows(j)("PrdID"), String), 1)
                        FnAssignToDS2(dsOppxml, "TxnACNo", CType(dsnew.Tables(0).Rows(j)("AcctID"), String), 1)
                        FnAssignToDS2(dsOppxml, "TxnJVNo", CType(ds.Tables(0).Rows(i)("JVNo"), String), 1)
                        FnAssignToDS2(dsOppxml, "TxnChqNo", CType(ds.Tables(0).Rows(i)("InstrNo"), String), 1)
                        FnAssignToDS2(dsOppxml, "TxnChqDt", CType(ds.Tables(0).Rows(i)("InstrDt"), String), 1)
                        FnAssignToDS2(dsOppxml, "TxnDraweeBnk", CType(ds.Tables(0).Rows(i)("DrawnBnk"), String), 1)
                        FnAssignToDS2(dsOppxml, "TxnDraweeBrn", CType(ds.Tables(0).Rows(i)("DrawnBr"), String), 1)
                        FnAssignToDS2(dsOppxml, "TxnInFavourof", CType(" ", String), 1)
                        FnAssignToDS2(dsOppxml, "ValueDt", CType(ds.Tables(0).Rows(i)("InstrStatDt"), String), 1)
                        FnAssignToDS2(dsOppxml, "AvailDt", CType(strInputDate, String), 1)
                        FnAssignToDS2(dsOppxml, "Narration", CType(" ", String), 1)
                        FnAssignToDS2(dsOppxml, "Realised", CType(ds.Tables(0).Rows(i)("InstrStat"), String), 1)
                        FnAssignToDS2(dsOppxml, "RealisedDt", CType(ds.Tables(0).Rows(i)("InstrStatDt"), String), 1)
                        FnAssignToDS2(dsOppxml, "GrdRecStatus", CType("I", String), 1)
                        FnAssignToDS2(dsOppxml, "HdrUnqID", CType(1, String), 1)
                        FnAssignToDS2(dsOppxml, "InsGrpSlNo", CType(InsGrpSlNo, String), 1)
                        FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", CType(strInsGrpID, String), 1)
                        FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", CType(0, String), 1)
                        FnAssignToDS2(dsOppxml, "Ldgr", CType("BRS", String), 1)
                        FnAssignToDS2(dsOppxml, "TxnType", CType(dsLdgr.Tables(0).Rows(intRw)("GlHeadIdCD"), String), 1)
                    End With
                    dcTemp = Nothing
                    blnRetn = True
                End If

                If blnRetn Then
                    Return True
                End If
                'Store the Failed Instrumnet No
                ProcFailedInstrNo(InstrNo)
                Return False
            End If
            ProcFailedInstrNo(InstrNo)
            Return False
        Catch ex As Exception
            'Store the Failed Instrumnet No
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds the contra commission ledger from row 1 of dsComm's first two tables. It relies on
    ''' FnFormCommLdgr having loaded dsComm in the same pass. Any exception, including a missing row
    ''' 1, lists the instrument and returns False.
    ''' </summary>
    Private Function FnFormOppCommLdgr(ByRef dsOppxml As DataSet) As Boolean
        Try
            Dim dcTemp As DataColumnCollection
            Dim rwTemp As DataRow
            Dim rwSingle As DataRow
            Dim StrRet(2) As String

            dsOppxml.Tables.Add("HeaderLdgr")
            rwTemp = dsOppxml.Tables("HeaderLdgr").NewRow
            dsOppxml.Tables("HeaderLdgr").Rows.Add(rwTemp)

            dcTemp = dsOppxml.Tables("HeaderLdgr").Columns

            rwSingle = dsComm.Tables(0).Rows(1)

            With dcTemp
                FnAssignToDS2(dsOppxml, "BrID", CType(rwSingle("BrID"), String), 0)
                FnAssignToDS2(dsOppxml, "PrdID", CType(rwSingle("PrdID"), String), 0)
                FnAssignToDS2(dsOppxml, "AcctID", CType(rwSingle("AcctID"), String), 0)
                FnAssignToDS2(dsOppxml, "OprBrID", CType(rwSingle("OprBrID"), String), 0)
                FnAssignToDS2(dsOppxml, "TxnID", CType(rwSingle("TxnID"), String), 0)
                FnAssignToDS2(dsOppxml, "FASTxnID", CType(rwSingle("FASTxnID"), String), 0)
                FnAssignToDS2(dsOppxml, "InsGrpID", CType(rwSingle("InsGrpID"), String), 0)
                FnAssignToDS2(dsOppxml, "JVNo", CType("", String), 0)
                FnAssignToDS2(dsOppxml, "OprType", CType(rwSingle("OprType"), String), 0)
                FnAssignToDS2(dsOppxml, "OprID", CType(rwSingle("OprID"), String), 0)
                FnAssignToDS2(dsOppxml, "BusnsDt", CType(strBusnDt, String), 0)
                FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                FnAssignToDS2(dsOppxml, "LstApprvdBy", CType(strUsrID, String), 0)
                FnAssignToDS2(dsOppxml, "LstApprvdDt", CType(strCrtdDt, String), 0)
                FnAssignToDS2(dsOppxml, "Approve", "0", 0)
                FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                FnAssignToDS2(dsOppxml, "HdrUnqID", CType(1, String), 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", CType(rwSingle("MnLdgrInsGrpID"), String), 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", CType(rwSingle("MnLdgrInsGrpSlNo"), String), 0)
                FnAssignToDS2(dsOppxml, "FrmIDH", CType(rwSingle("FrmIDH"), String), 0)
                FnAssignToDS2(dsOppxml, "Ldgr", CType(rwSingle("Ldgr"), String), 0)
                FnAssignToDS2(dsOppxml, "TxnSrc", CType(rwSingle("TxnSrc"), String), 0)
                FnAssignToDS2(dsOppxml, "CrtdDt", CType(strCrtdDt, String), 0)
                FnAssignToDS2(dsOppxml, "CrtdBy", CType(strUsrID, String), 0)
                FnAssignToDS2(dsOppxml, "RVersion", CType("", String), 0)
                FnAssignToDS2(dsOppxml, "SunRevBrId", CType("", String), 0)
                FnAssignToDS2(dsOppxml, "SunRevBusnsDt", CType("", String), 0)
                FnAssignToDS2(dsOppxml, "SunRevTxnId", CType("", String), 0)
                FnAssignToDS2(dsOppxml, "SunReversed", CType("", String), 0)
            End With
            dcTemp = Nothing
            dsOppxml.Tables.Add("DetailLdgr")
            rwTemp = dsOppxml.Tables("DetailLdgr").NewRow
            dsOppxml.Tables("DetailLdgr").Rows.Add(rwTemp)
            dcTemp = dsOppxml.Tables("DetailLdgr").Columns
            rwSingle = dsComm.Tables(1).Rows(1)
            With dcTemp
                FnAssignToDS3(dsOppxml, "TxnIDSubSlNo", CType(1, String), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnType", CType(rwSingle("OptnType"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnTypeID", CType(rwSingle("OptnTypeID"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnName", CType(rwSingle("GLHeadName"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnID", CType(rwSingle("GLHeadID"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntID", CType(rwSingle("SetlmntID"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntOptnName", CType(rwSingle("SetlmntOptnName"), String), 1, 0)
                ' The amount is dblCommChrg, the same figure as the main commission detail.
                FnAssignToDS3(dsOppxml, "Amount", CType(dblCommChrg, String), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnID", CType(rwSingle("TxnID"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "FASTxnID", CType(rwSingle("FASTxnID"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "ContraOprtnID", CType(rwSingle("ContraOprtnID"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnBrID", CType(rwSingle("TxnBrID"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnPrdID", CType(rwSingle("TxnPrdID"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnACNo", CType(rwSingle("TxnACNo"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnJVNo", CType(rwSingle("TxnJVNo"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnChqNo", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrNo"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnChqDt", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrDt"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnDraweeBnk", CType(ds.Tables(0).Rows(IntHdrCnt)("DrawnBnk"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnDraweeBrn", CType(ds.Tables(0).Rows(IntHdrCnt)("DrawnBr"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnInFavourof", CType(" ", String), 1, 0)
                FnAssignToDS3(dsOppxml, "ValueDt", CType(strInputDate, String), 1, 0)
                FnAssignToDS3(dsOppxml, "AvailDt", CType(strInputDate, String), 1, 0)
                FnAssignToDS3(dsOppxml, "Narration", CType(" ", String), 1, 0)
                FnAssignToDS3(dsOppxml, "Realised", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrStat"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "RealisedDt", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "GrdRecStatus", CType("I", String), 1, 0)
                FnAssignToDS3(dsOppxml, "HdrUnqID", CType(rwSingle("HdrUnqID"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "InsGrpSlNo", CType(rwSingle("InsGrpSlNo"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpID", CType(rwSingle("MnLdgrInsGrpID"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpSlNo", CType(rwSingle("MnLdgrInsGrpSlNo"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "Ldgr", CType(rwSingle("Ldgr"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "BRDID", CType(ds.Tables(0).Rows(IntHdrCnt)("BRDID_BRS_tBillsReceivDet"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnType", CType(rwSingle("TxnType"), String), 1, 0)
            End With
            dcTemp = Nothing

            Return True
        Catch ex As Exception
            'Store the Failed Instrumnet No
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the contra other-bank charge ledger from row 1 of dsOBChrg's first two tables, using
    ''' dblOBChrg as the amount. It relies on FnFormOBChrgLdgr having run first in the same pass.
    ''' </summary>
    Private Function FnFormOppOBChrgLdgr(ByRef dsOppxml As DataSet) As Boolean
        Try
            Dim dcTemp As DataColumnCollection
            Dim rwTemp As DataRow
            Dim rwSingle As DataRow
            Dim StrRet(2) As String

            dsOppxml.Tables.Add("HeaderLdgr")
            rwTemp = dsOppxml.Tables("HeaderLdgr").NewRow
            dsOppxml.Tables("HeaderLdgr").Rows.Add(rwTemp)

            dcTemp = dsOppxml.Tables("HeaderLdgr").Columns

            rwSingle = dsOBChrg.Tables(0).Rows(1)

            With dcTemp
                FnAssignToDS2(dsOppxml, "BrID", CType(rwSingle("BrID"), String), 0)
                FnAssignToDS2(dsOppxml, "PrdID", CType(rwSingle("PrdID"), String), 0)
                FnAssignToDS2(dsOppxml, "AcctID", CType(rwSingle("AcctID"), String), 0)
                FnAssignToDS2(dsOppxml, "OprBrID", CType(rwSingle("OprBrID"), String), 0)
                FnAssignToDS2(dsOppxml, "TxnID", CType(rwSingle("TxnID"), String), 0)
                FnAssignToDS2(dsOppxml, "FASTxnID", CType(rwSingle("FASTxnID"), String), 0)
                FnAssignToDS2(dsOppxml, "InsGrpID", CType(rwSingle("InsGrpID"), String), 0)
                FnAssignToDS2(dsOppxml, "JVNo", CType("", String), 0)
                FnAssignToDS2(dsOppxml, "OprType", CType(rwSingle("OprType"), String), 0)
                FnAssignToDS2(dsOppxml, "OprID", CType(rwSingle("OprID"), String), 0)
                FnAssignToDS2(dsOppxml, "BusnsDt", CType(strBusnDt, String), 0)
                FnAssignToDS2(dsOppxml, "GrdRecStatus", "I", 0)
                FnAssignToDS2(dsOppxml, "CyFK", "INR", 0)
                FnAssignToDS2(dsOppxml, "LstApprvdBy", CType(strUsrID, String), 0)
                FnAssignToDS2(dsOppxml, "LstApprvdDt", CType(strCrtdDt, String), 0)
                FnAssignToDS2(dsOppxml, "Approve", "0", 0)
                FnAssignToDS2(dsOppxml, "Reject", "N", 0)
                FnAssignToDS2(dsOppxml, "SendToEdit", "N", 0)
                FnAssignToDS2(dsOppxml, "HdrUnqID", CType(1, String), 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpID", CType(rwSingle("MnLdgrInsGrpID"), String), 0)
                FnAssignToDS2(dsOppxml, "MnLdgrInsGrpSlNo", CType(rwSingle("MnLdgrInsGrpSlNo"), String), 0)
                FnAssignToDS2(dsOppxml, "FrmIDH", CType(rwSingle("FrmIDH"), String), 0)
                FnAssignToDS2(dsOppxml, "Ldgr", CType(rwSingle("Ldgr"), String), 0)
                FnAssignToDS2(dsOppxml, "TxnSrc", CType(rwSingle("TxnSrc"), String), 0)
                FnAssignToDS2(dsOppxml, "CrtdDt", CType(strCrtdDt, String), 0)
                FnAssignToDS2(dsOppxml, "CrtdBy", CType(strUsrID, String), 0)
                FnAssignToDS2(dsOppxml, "RVersion", CType("", String), 0)
                FnAssignToDS2(dsOppxml, "SunRevBrId", CType("", String), 0)
                FnAssignToDS2(dsOppxml, "SunRevBusnsDt", CType("", String), 0)
                FnAssignToDS2(dsOppxml, "SunRevTxnId", CType("", String), 0)
                FnAssignToDS2(dsOppxml, "SunReversed", CType("", String), 0)
            End With
            dcTemp = Nothing
            dsOppxml.Tables.Add("DetailLdgr")
            rwTemp = dsOppxml.Tables("DetailLdgr").NewRow
            dsOppxml.Tables("DetailLdgr").Rows.Add(rwTemp)
            dcTemp = dsOppxml.Tables("DetailLdgr").Columns
            rwSingle = dsOBChrg.Tables(1).Rows(1)
            With dcTemp
                FnAssignToDS3(dsOppxml, "TxnIDSubSlNo", CType(1, String), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnType", CType(rwSingle("OptnType"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnTypeID", CType(rwSingle("OptnTypeID"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnName", CType(rwSingle("GLHeadName"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "OptnID", CType(rwSingle("GLHeadID"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntID", CType(rwSingle("SetlmntID"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "SetlmntOptnName", CType(rwSingle("SetlmntOptnName"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "Amount", CType(dblOBChrg, String), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnID", CType(rwSingle("TxnID"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "FASTxnID", CType(rwSingle("FASTxnID"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "ContraOprtnID", CType(rwSingle("ContraOprtnID"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnBrID", CType(rwSingle("TxnBrID"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnPrdID", CType(rwSingle("TxnPrdID"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnACNo", CType(rwSingle("TxnACNo"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnJVNo", CType(rwSingle("TxnJVNo"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnChqNo", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrNo"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnChqDt", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrDt"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnDraweeBnk", CType(ds.Tables(0).Rows(IntHdrCnt)("DrawnBnk"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnDraweeBrn", CType(ds.Tables(0).Rows(IntHdrCnt)("DrawnBr"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnInFavourof", CType(" ", String), 1, 0)
                FnAssignToDS3(dsOppxml, "ValueDt", CType(strInputDate, String), 1, 0)
                FnAssignToDS3(dsOppxml, "AvailDt", CType(strInputDate, String), 1, 0)
                FnAssignToDS3(dsOppxml, "Narration", CType(" ", String), 1, 0)
                FnAssignToDS3(dsOppxml, "Realised", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrStat"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "RealisedDt", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "GrdRecStatus", CType("I", String), 1, 0)
                FnAssignToDS3(dsOppxml, "HdrUnqID", CType(rwSingle("HdrUnqID"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "InsGrpSlNo", CType(rwSingle("InsGrpSlNo"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpID", CType(rwSingle("MnLdgrInsGrpID"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "MnLdgrInsGrpSlNo", CType(rwSingle("MnLdgrInsGrpSlNo"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "Ldgr", CType(rwSingle("Ldgr"), String), 1, 0)
                FnAssignToDS3(dsOppxml, "TxnType", CType(rwSingle("TxnType"), String), 1, 0)
            End With
            dcTemp = Nothing

            Return True
        Catch ex As Exception
            'Store the Failed Instrumnet No
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Appends the pre-close charge row to DetailLdgr, using the appropriation row drPC for the
    ''' option fields and OverDueAmt as the amount. It needs the rows written by FnFormDetailLdgr
    ''' and the settlement fields it stored.
    ''' </summary>
    Private Function FnFormPreCloseChrgDet(ByRef dsxml As DataSet, ByVal drPC As DataRow) As Boolean
        Try
            ''//Charges Detail Row for Pre Close Charges
            Dim dcTemp As DataColumnCollection
            Dim rwTemp As DataRow
            Dim intDetRwCnt As Integer

            ' This is the index of the row about to be added. FnFormDetailLdgr has already written
            ' at least one row, so the index is above zero and FnAssignToDS3 writes into existing
            ' columns.
            intDetRwCnt = dsxml.Tables("DetailLdgr").Rows.Count
            rwTemp = dsxml.Tables("DetailLdgr").NewRow
            dsxml.Tables("DetailLdgr").Rows.Add(rwTemp)

            dcTemp = dsxml.Tables("DetailLdgr").Columns
            With dcTemp
                FnAssignToDS3(dsxml, "OptnType", CType(drPC("OptnType"), String), 1, intDetRwCnt)
                FnAssignToDS3(dsxml, "OptnTypeID", CType(drPC("OptnTypeID"), String), 1, intDetRwCnt)
                FnAssignToDS3(dsxml, "OptnName", CType(drPC("GlHeadName"), String), 1, intDetRwCnt)
                FnAssignToDS3(dsxml, "OptnID", CType(drPC("GLHeadId"), String), 1, intDetRwCnt)
                FnAssignToDS3(dsxml, "TxnType", CType(drPC("GLHeadIDCD"), String), 1, intDetRwCnt)

                ''//Detail row Static Values, Do not change the Values
                FnAssignToDS3(dsxml, "TxnIDSubSlNo", CType("", String), 1, intDetRwCnt)
                ' Settlement values come from the fields that FnFormDetailLdgr set during the GL
                ' lookup.
                FnAssignToDS3(dsxml, "SetlmntID", CType(SetlmntID, String), 1, intDetRwCnt)
                FnAssignToDS3(dsxml, "SetlmntOptnName", CType(SetlmntOptnName, String), 1, intDetRwCnt)
                ' The amount is the OverDueAmt of the appropriation row; dblPreClose holds the
                ' same value.
                FnAssignToDS3(dsxml, "Amount", CType(drPC("OverDueAmt"), String), 1, intDetRwCnt)
                FnAssignToDS3(dsxml, "TxnID", CType(strTxnID, String), 1, intDetRwCnt)
                FnAssignToDS3(dsxml, "FASTxnID", CType(strInsGrpID, String), 1, intDetRwCnt)
                FnAssignToDS3(dsxml, "ContraOprtnID", CType(dsnew.Tables(0).Rows(j)("OprtnId"), String), 1, intDetRwCnt)
                FnAssignToDS3(dsxml, "GrdRecStatus", CType("I", String), 1, intDetRwCnt)
                FnAssignToDS3(dsxml, "TxnBrID", CType(dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), String), 1, intDetRwCnt)
                FnAssignToDS3(dsxml, "TxnPrdID", CType(dsnew.Tables(0).Rows(j)("PrdID"), String), 1, intDetRwCnt)
                FnAssignToDS3(dsxml, "TxnACNo", CType(dsnew.Tables(0).Rows(j)("AcctID"), String), 1, intDetRwCnt)
                FnAssignToDS3(dsxml, "TxnJVNo", CType(ds.Tables(0).Rows(i)("JVNo"), String), 1, intDetRwCnt)
                FnAssignToDS3(dsxml, "TxnChqNo", CType(ds.Tables(0).Rows(i)("InstrNo"), String), 1, intDetRwCnt)
                FnAssignToDS3(dsxml, "TxnChqDt", CType(ds.Tables(0).Rows(i)("InstrDt"), String), 1, intDetRwCnt)
                FnAssignToDS3(dsxml, "TxnDraweeBnk", CType(ds.Tables(0).Rows(i)("DrawnBnk"), String), 1, intDetRwCnt)
                FnAssignToDS3(dsxml, "TxnDraweeBrn", CType(ds.Tables(0).Rows(i)("DrawnBr"), String), 1, intDetRwCnt)
                FnAssignToDS3(dsxml, "TxnInFavourof", CType(" ", String), 1, intDetRwCnt)
                FnAssignToDS3(dsxml, "ValueDt", CType(strInputDate, String), 1, intDetRwCnt)
                FnAssignToDS3(dsxml, "AvailDt", CType(strInputDate, String), 1, intDetRwCnt)
                FnAssignToDS3(dsxml, "Narration", CType(" ", String), 1, intDetRwCnt)
                FnAssignToDS3(dsxml, "Realised", CType(ds.Tables(0).Rows(i)("InstrStat"), String), 1, intDetRwCnt)
                FnAssignToDS3(dsxml, "RealisedDt", CType(ds.Tables(0).Rows(i)("InstrStatDt"), String), 1, intDetRwCnt)
                FnAssignToDS3(dsxml, "HdrUnqID", CType(1, String), 1, intDetRwCnt)
                ' Fixed values for this row: InsGrpSlNo 1, MnLdgrInsGrpID set to the insert group
                ' and Ldgr "LON", unlike the appropriation rows above it.
                FnAssignToDS3(dsxml, "InsGrpSlNo", CType(1, String), 1, intDetRwCnt)
                FnAssignToDS3(dsxml, "MnLdgrInsGrpID", CType(strInsGrpID, String), 1, intDetRwCnt)
                FnAssignToDS3(dsxml, "MnLdgrInsGrpSlNo", CType(0, String), 1, intDetRwCnt)
                FnAssignToDS3(dsxml, "Ldgr", CType("LON", String), 1, intDetRwCnt)
            End With
            dcTemp = Nothing

            Return True
        Catch ex As Exception
            'Store the Failed Instrumnet No
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds one voucher line per main detail row, except a trailing pre-close row, taking branch,
    ''' product, account and currency from HeaderLdgr. It must be the first voucher builder for a
    ''' link row because it creates TransactionDetails. Any exception lists the instrument and
    ''' returns False.
    ''' </summary>
    Private Function FnGetFASXml(ByRef dsfas As DataSet) As Boolean
        Try
            Dim dcAutoSeq As DataColumnCollection
            Dim rwFASEntitlmnts As DataRow
            Dim intRwCnt As Integer
            Dim intAcSet As Integer
            Dim intLdgrCnt As Integer

            ' With a pre-close charge, the last detail row is left for FnGetPreCloseFASXml.
            ' Example: three detail rows give lines for rows 0 and 1 with a pre-close charge, and
            ' for rows 0 to 2 without one.
            If dblPreClose > 0 Then
                intLdgrCnt = dsxml.Tables("DetailLdgr").Rows.Count - 2
            Else
                intLdgrCnt = dsxml.Tables("DetailLdgr").Rows.Count - 1
            End If

            For intAcSet = 0 To intLdgrCnt
                ' The table is added only on the first pass, so dsfas has to be empty when this
                ' runs.
                If intAcSet = 0 Then
                    dsfas.Tables.Add("TransactionDetails")
                End If
                intRwCnt = dsfas.Tables("TransactionDetails").Rows.Count
                rwFASEntitlmnts = dsfas.Tables("TransactionDetails").NewRow
                dsfas.Tables("TransactionDetails").Rows.Add(rwFASEntitlmnts)
                dcAutoSeq = dsfas.Tables("TransactionDetails").Columns
                With dcAutoSeq
                    FnAssignToDS3(dsfas, "OprtngBrID", CType(dsxml.Tables("HeaderLdgr").Rows(0)("BrID"), String), 0, intRwCnt)
                    FnAssignToDS3(dsfas, "VchType", CType("JV", String), 0, intRwCnt)
                    FnAssignToDS3(dsfas, "VchNo", CType("", String), 0, intRwCnt)
                    FnAssignToDS3(dsfas, "PrdID", CType(dsxml.Tables("HeaderLdgr").Rows(0)("PrdID"), String), 0, intRwCnt)
                    FnAssignToDS3(dsfas, "GLHeadID", CType(dsxml.Tables("DetailLdgr").Rows(intAcSet)("OptnID"), String), 0, intRwCnt)
                    FnAssignToDS3(dsfas, "AcctID", CType(dsxml.Tables("HeaderLdgr").Rows(0)("AcctID"), String), 0, intRwCnt)
                    FnAssignToDS3(dsfas, "AcctBrID", CType(dsxml.Tables("HeaderLdgr").Rows(0)("BrID"), String), 0, intRwCnt)
                    FnAssignToDS3(dsfas, "ValDt", CType(strInputDate, String), 0, intRwCnt)
                    FnAssignToDS3(dsfas, "AvalDt", CType("", String), 0, intRwCnt)
                    FnAssignToDS3(dsfas, "TxnType", CType(dsxml.Tables("DetailLdgr").Rows(intAcSet)("TxnType"), String), 0, intRwCnt)
                    ' TxnType "D" puts the amount in DrAmt; any other value puts it in CrAmt.
                    ' Example: Amount 9800 with "C" gives DrAmt 0 and CrAmt 9800.
                    If dsxml.Tables("DetailLdgr").Rows(intAcSet)("TxnType") = "D" Then
                        FnAssignToDS3(dsfas, "DrAmt", CType(dsxml.Tables("DetailLdgr").Rows(intAcSet)("Amount"), String), 0, intRwCnt)
                        FnAssignToDS3(dsfas, "CrAmt", CType("0", String), 0, intRwCnt)
                    Else
                        FnAssignToDS3(dsfas, "DrAmt", CType("0", String), 0, intRwCnt)
                        FnAssignToDS3(dsfas, "CrAmt", CType(dsxml.Tables("DetailLdgr").Rows(intAcSet)("Amount"), String), 0, intRwCnt)
                    End If
                    FnAssignToDS3(dsfas, "CyID", CType(dsxml.Tables("HeaderLdgr").Rows(0)("CyFK"), String), 0, intRwCnt)
                    FnAssignToDS3(dsfas, "Narration", CType("", String), 0, intRwCnt)

                    ' InitFrom is "INT" only on the last detail row while a commission amount is
                    ' set. The loop stops before that row when a pre-close charge exists, so this
                    ' happens only without one; every other line takes the header's Ldgr.
                    If dblCommChrg > 0 And intAcSet = dsxml.Tables("DetailLdgr").Rows.Count - 1 Then
                        FnAssignToDS3(dsfas, "InitFrom", CType("INT", String), 0, intRwCnt)
                    Else
                        FnAssignToDS3(dsfas, "InitFrom", CType(dsxml.Tables("HeaderLdgr").Rows(0)("Ldgr"), String), 0, intRwCnt)
                    End If
                End With
                dcAutoSeq = Nothing
                intRwCnt = intRwCnt + 1
            Next
            Return True
        Catch ex As Exception
            'Store the Failed Instrumnet No
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds one voucher line for the last detail row, which is the pre-close row, with dblPreClose
    ''' as the amount. TransactionDetails must already exist from FnGetFASXml.
    ''' </summary>
    Private Function FnGetPreCloseFASXml(ByRef dsfas As DataSet) As Boolean
        Try
            Dim dcAutoSeq As DataColumnCollection
            Dim rwFASEntitlmnts As DataRow
            Dim intRwCnt As Integer
            Dim intRowNo As Integer

            ' The table already has rows, so this index is above zero and no columns are added.
            intRwCnt = dsfas.Tables("TransactionDetails").Rows.Count
            intRowNo = dsxml.Tables("DetailLdgr").Rows.Count - 1
            rwFASEntitlmnts = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(rwFASEntitlmnts)
            dcAutoSeq = dsfas.Tables("TransactionDetails").Columns
            With dcAutoSeq
                FnAssignToDS3(dsfas, "OprtngBrID", CType(dsxml.Tables("HeaderLdgr").Rows(0)("BrID"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "VchType", CType("JV", String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "VchNo", CType("", String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "PrdID", CType(dsxml.Tables("HeaderLdgr").Rows(0)("PrdID"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "GLHeadID", CType(dsxml.Tables("DetailLdgr").Rows(intRowNo)("OptnID"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "AcctID", CType(dsxml.Tables("HeaderLdgr").Rows(0)("AcctID"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "AcctBrID", CType(dsxml.Tables("HeaderLdgr").Rows(0)("BrID"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "ValDt", CType(strInputDate, String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "AvalDt", CType("", String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "TxnType", CType(dsxml.Tables("DetailLdgr").Rows(intRowNo)("TxnType"), String), 0, intRwCnt)
                If dsxml.Tables("DetailLdgr").Rows(intRowNo)("TxnType") = "D" Then
                    FnAssignToDS3(dsfas, "DrAmt", CType(dblPreClose, String), 0, intRwCnt)
                    FnAssignToDS3(dsfas, "CrAmt", CType("0", String), 0, intRwCnt)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", CType("0", String), 0, intRwCnt)
                    FnAssignToDS3(dsfas, "CrAmt", CType(dblPreClose, String), 0, intRwCnt)
                End If
                FnAssignToDS3(dsfas, "CyID", CType(dsxml.Tables("HeaderLdgr").Rows(0)("CyFK"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "Narration", CType("", String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "InitFrom", CType(dsxml.Tables("HeaderLdgr").Rows(0)("Ldgr"), String), 0, intRwCnt)
            End With
            dcAutoSeq = Nothing
            Return True
        Catch ex As Exception
            'Store the Failed Instrumnet No
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Adds one voucher line for the contra detail row, with the debit or credit side chosen by
    ''' that row's TxnType as in FnGetFASXml. TransactionDetails must already exist.
    ''' </summary>
    Private Function FnGetFASOppXml(ByRef dsfas As DataSet) As Boolean
        Try
            Dim dcAutoSeq As DataColumnCollection
            Dim rwFASCrEntitlmnts As DataRow
            Dim intRwCnt As Integer
            Dim intAcSet As Integer
            Dim intLdgrCnt As Integer


            intRwCnt = dsfas.Tables("TransactionDetails").Rows.Count
            rwFASCrEntitlmnts = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(rwFASCrEntitlmnts)
            dcAutoSeq = dsfas.Tables("TransactionDetails").Columns
            With dcAutoSeq
                FnAssignToDS3(dsfas, "OprtngBrID", CType(dsOppxml.Tables("HeaderLdgr").Rows(0)("BrID"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "VchType", CType("JV", String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "VchNo", CType("", String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "PrdID", CType(dsOppxml.Tables("HeaderLdgr").Rows(0)("PrdID"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "GLHeadID", CType(dsOppxml.Tables("DetailLdgr").Rows(0)("OptnID"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "AcctID", CType(dsOppxml.Tables("HeaderLdgr").Rows(0)("AcctID"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "AcctBrID", CType(dsOppxml.Tables("HeaderLdgr").Rows(0)("BrID"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "ValDt", CType(strInputDate, String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "AvalDt", CType("", String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "TxnType", CType(dsOppxml.Tables("DetailLdgr").Rows(0)("TxnType"), String), 0, intRwCnt)
                If dsOppxml.Tables("DetailLdgr").Rows(0)("TxnType") = "D" Then
                    FnAssignToDS3(dsfas, "DrAmt", CType(dsOppxml.Tables("DetailLdgr").Rows(0)("Amount"), String), 0, intRwCnt)
                    FnAssignToDS3(dsfas, "CrAmt", CType("0", String), 0, intRwCnt)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", CType("0", String), 0, intRwCnt)
                    FnAssignToDS3(dsfas, "CrAmt", CType(dsOppxml.Tables("DetailLdgr").Rows(0)("Amount"), String), 0, intRwCnt)
                End If
                FnAssignToDS3(dsfas, "CyID", CType(dsOppxml.Tables("HeaderLdgr").Rows(0)("CyFK"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "Narration", CType(" ", String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "InitFrom", CType(dsOppxml.Tables("HeaderLdgr").Rows(0)("Ldgr"), String), 0, intRwCnt)
            End With
            dcAutoSeq = Nothing
            Return True
        Catch ex As Exception
            'Store the Failed Instrumnet No
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Adds two voucher lines from rows 0 and 1 of dsComm's third table. Each row's TxnType "C"
    ''' credits dblCommChrg and any other value debits it. Example: rows "D" and "C" with a
    ''' commission of 500 give DrAmt 500 on the first line and CrAmt 500 on the second. The other
    ''' fields come from the framed rows.
    ''' </summary>
    Private Function FnFormCommRecpt(ByRef dsfas As DataSet) As Boolean
        Try
            Dim dcAutoSeq As DataColumnCollection
            Dim rwFASDrEntitlmnts As DataRow
            Dim rwFASCrEntitlmnts As DataRow
            Dim intRwCnt As Integer
            Dim rwSingle As DataRow


            ' Tables(0) of dsfas is TransactionDetails, which already holds the ledger lines, so
            ' the count is the new row's index and no columns are added.
            intRwCnt = dsfas.Tables(0).Rows.Count
            rwSingle = dsComm.Tables(2).Rows(0)
            rwFASDrEntitlmnts = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(rwFASDrEntitlmnts)
            dcAutoSeq = dsfas.Tables("TransactionDetails").Columns
            With dcAutoSeq
                FnAssignToDS3(dsfas, "OprtngBrID", CType(rwSingle("BrID"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "VchType", CType(rwSingle("VchType"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "VchNo", CType(rwSingle("VchNo"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "PrdID", CType(rwSingle("PrdID"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "GLHeadID", CType(rwSingle("GLHeadID"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "AcctID", CType(rwSingle("AcctID"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "AcctBrID", CType(rwSingle("AcctBrID"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "ValDt", CType(strInputDate, String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "AvalDt", CType("", String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "TxnType", CType(rwSingle("TxnType"), String), 0, intRwCnt)
                If rwSingle("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", CType("0", String), 0, intRwCnt)
                    FnAssignToDS3(dsfas, "CrAmt", CType(dblCommChrg, String), 0, intRwCnt)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", CType(dblCommChrg, String), 0, intRwCnt)
                    FnAssignToDS3(dsfas, "CrAmt", CType("0", String), 0, intRwCnt)
                End If
                FnAssignToDS3(dsfas, "CyID", CType(rwSingle("CyID"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "Narration", CType(rwSingle("Narration"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "InitFrom", CType(rwSingle("InitFrom"), String), 0, intRwCnt)
            End With
            dcAutoSeq = Nothing

            'BankChrg
            intRwCnt = dsfas.Tables(0).Rows.Count
            rwFASCrEntitlmnts = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(rwFASCrEntitlmnts)
            dcAutoSeq = dsfas.Tables("TransactionDetails").Columns
            rwSingle = dsComm.Tables(2).Rows(1)
            With dcAutoSeq
                FnAssignToDS3(dsfas, "OprtngBrID", CType(rwSingle("BrID"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "VchType", CType(rwSingle("VchType"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "VchNo", CType(rwSingle("VchNo"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "PrdID", CType(rwSingle("PrdID"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "GLHeadID", CType(rwSingle("GLHeadID"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "AcctID", CType(rwSingle("AcctID"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "AcctBrID", CType(rwSingle("AcctBrID"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "ValDt", CType(strInputDate, String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "AvalDt", CType("", String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "TxnType", CType(rwSingle("TxnType"), String), 0, intRwCnt)
                If rwSingle("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", CType("0", String), 0, intRwCnt)
                    FnAssignToDS3(dsfas, "CrAmt", CType(dblCommChrg, String), 0, intRwCnt)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", CType(dblCommChrg, String), 0, intRwCnt)
                    FnAssignToDS3(dsfas, "CrAmt", CType("0", String), 0, intRwCnt)
                End If
                FnAssignToDS3(dsfas, "CyID", CType(rwSingle("CyID"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "Narration", CType(rwSingle("Narration"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "InitFrom", CType(rwSingle("InitFrom"), String), 0, intRwCnt)
            End With
            dcAutoSeq = Nothing

            Return True
        Catch ex As Exception
            'Store the Failed Instrumnet No
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Adds the two other-bank charge voucher lines from rows 0 and 1 of dsOBChrg's third table,
    ''' with dblOBChrg credited on "C" rows and debited otherwise. It follows the same pattern as
    ''' FnFormCommRecpt.
    ''' </summary>
    Private Function FnFormOBRecpt(ByRef dsfas As DataSet) As Boolean
        Try
            Dim dcAutoSeq As DataColumnCollection
            Dim rwFASDrEntitlmnts As DataRow
            Dim rwFASCrEntitlmnts As DataRow
            Dim intRwCnt As Integer
            Dim rwSingle As DataRow


            intRwCnt = dsfas.Tables(0).Rows.Count
            rwFASDrEntitlmnts = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(rwFASDrEntitlmnts)
            dcAutoSeq = dsfas.Tables("TransactionDetails").Columns
            rwSingle = dsOBChrg.Tables(2).Rows(0)
            With dcAutoSeq
                FnAssignToDS3(dsfas, "OprtngBrID", CType(rwSingle("BrID"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "VchType", CType(rwSingle("VchType"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "VchNo", CType(rwSingle("VchNo"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "PrdID", CType(rwSingle("PrdID"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "GLHeadID", CType(rwSingle("GLHeadID"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "AcctID", CType(rwSingle("AcctID"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "AcctBrID", CType(rwSingle("AcctBrID"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "ValDt", CType(strInputDate, String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "AvalDt", CType("", String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "TxnType", CType(rwSingle("TxnType"), String), 0, intRwCnt)
                If rwSingle("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", CType("0", String), 0, intRwCnt)
                    FnAssignToDS3(dsfas, "CrAmt", CType(dblOBChrg, String), 0, intRwCnt)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", CType(dblOBChrg, String), 0, intRwCnt)
                    FnAssignToDS3(dsfas, "CrAmt", CType("0", String), 0, intRwCnt)
                End If
                FnAssignToDS3(dsfas, "CyID", CType(rwSingle("CyID"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "Narration", CType(rwSingle("Narration"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "InitFrom", CType(rwSingle("InitFrom"), String), 0, intRwCnt)
            End With
            dcAutoSeq = Nothing

            'BankChrg
            intRwCnt = dsfas.Tables(0).Rows.Count
            rwFASCrEntitlmnts = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(rwFASCrEntitlmnts)
            dcAutoSeq = dsfas.Tables("TransactionDetails").Columns
            rwSingle = dsOBChrg.Tables(2).Rows(1)
            With dcAutoSeq
                FnAssignToDS3(dsfas, "OprtngBrID", CType(rwSingle("BrID"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "VchType", CType(rwSingle("VchType"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "VchNo", CType(rwSingle("VchNo"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "PrdID", CType(rwSingle("PrdID"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "GLHeadID", CType(rwSingle("GLHeadID"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "AcctID", CType(rwSingle("AcctID"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "AcctBrID", CType(rwSingle("AcctBrID"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "ValDt", CType(strInputDate, String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "AvalDt", CType("", String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "TxnType", CType(rwSingle("TxnType"), String), 0, intRwCnt)
                If rwSingle("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", CType("0", String), 0, intRwCnt)
                    FnAssignToDS3(dsfas, "CrAmt", CType(dblOBChrg, String), 0, intRwCnt)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", CType(dblOBChrg, String), 0, intRwCnt)
                    FnAssignToDS3(dsfas, "CrAmt", CType("0", String), 0, intRwCnt)
                End If
                FnAssignToDS3(dsfas, "CyID", CType(rwSingle("CyID"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "Narration", CType(rwSingle("Narration"), String), 0, intRwCnt)
                FnAssignToDS3(dsfas, "InitFrom", CType(rwSingle("InitFrom"), String), 0, intRwCnt)
            End With
            dcAutoSeq = Nothing

            Return True
        Catch ex As Exception
            'Store the Failed Instrumnet No
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Parses the screen into a dataset named DETAIL and returns it with "-1". Before returning, it
    ''' sets the control OprBrID and the header BrID to the user's branch from the event values.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, ByVal allowoverride As Boolean) As String()
        Try
            Dim dsobj1 As New DataSet
            Dim StrRet(2) As String

            dsobj1.DataSetName = "DETAIL"
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, dsobj1, StrErrMsg, _ScrXmlSchema)
            dsobj1.Tables("TBLCONTROL").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            dsobj1.Tables("BRS_tBillsReceivDet").Rows(0)("BrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID")
            StrRet(0) = "-1"
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj1, StrErrMsg)
            Return StrRet
        Catch
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Handles a UI event by rebuilding the grid XML from the Multiselect value. When the selection
    ''' query returns "1", it attaches to each grid row, in hdnaccdet, the account-link rows of its
    ''' BRDID. Otherwise it reads the selection as XML and merges the saved unauthorised records. An
    ''' empty selection echoes the screen. The connection is closed and ds cleared in Finally.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal Allowoverride As Boolean)
        Try
            Dim ds1 As New DataSet
            Dim dsMultiSelval As New DataSet
            Dim dsdetail As New DataSet
            Dim dttMultiSelTxnVal As New DataTable
            Dim dttMultiSelTxnGrid As New DataTable
            Dim dttInstrLeg As New DataTable
            Dim dsFasSel As New DataSet
            Dim dssearchdata As New DataSet
            Dim strMultselvalue As String
            Dim MulValXML As String
            Dim GridXml As String
            Dim InstrLegxml As String
            Dim GridRowxml As String
            Dim gridReord, GrdWthOutRowFlg, j, k As Integer
            Dim strConsltve As String
            Dim dv As DataView
            Dim drFasSel As DataRow
            Dim dsNew As DataSet
            Dim dblConsAmt, dblAmt As Double
            Dim dsReadScrATDt As New DataSet
            Dim dsReadScrATHdr As New DataSet
            Dim rwStAtDt As DataRow

            FnAssgnEvToStr(xmlstr, colnEntVar, dsobj)
            strUsrID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strMnuID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            strmode = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            ' The same key format as FnAssgnEvToStr: user, menu and time joined with nothing
            ' between them.
            strunqid = strUsrID & strMnuID & strCrtdDt
            strconn = objBConfg.GetCnStr
            objDATxn.FuncCreateConnection(strunqid, strconn)
            strMultselvalue = CType(dsobj.Tables("TBLCONTROL").Rows(0)("Multiselect"), String)
            If strMultselvalue <> "" Then
                'Sending the values of multiselect to picktransaction value function to get values
                StrLclRet = objdal.FnBRS_sBillsRecevdpost_Sel(strunqid, strMultselvalue, StrOprBrId)
                If StrLclRet(0) = "1" Then
                    dsMultiSelval = objthedll.FnXMLToDS(StrLclRet(1))
                    dttMultiSelTxnGrid = dsMultiSelval.Tables(0).Copy
                    If (dsMultiSelval.Tables.Contains("Table1")) Then
                        dttMultiSelTxnVal = dsMultiSelval.Tables("Table1").Copy
                        dsMultiSelval.Tables.Remove("Table1")
                    End If
                    If (dsMultiSelval.Tables.Contains("Table2")) Then
                        dttInstrLeg = dsMultiSelval.Tables("Table2").Copy
                        dsMultiSelval.Tables.Remove("Table2")
                    End If
                    ' The hdnaccdet column is added before the rename so each grid row can carry
                    ' its link rows as XML.
                    dsMultiSelval.Tables(0).Columns.Add("hdnaccdet")
                    dsMultiSelval.Tables(0).TableName = "ITEMDET"
                    ds1.Tables.Add(dttMultiSelTxnVal)
                    ds1.Tables(0).TableName = "ITEMDET"
                    MulValXML = objthedll.FnXMLInAttrFrmt(ds1)
                    ' ds here is the class field; it receives the leg table and is cleared in
                    ' Finally.
                    ds.Tables.Add(dttInstrLeg)

                    For i = 0 To dsMultiSelval.Tables(0).Rows.Count - 1
                        For m = 0 To ds.Tables(0).Rows.Count - 1
                            dv = New DataView(ds1.Tables(0))
                            ' The filter is set on ds1's table DefaultView, so the view lists only
                            ' link rows with the leg's BRDID.
                            dv.Table.DefaultView.RowFilter = "BRDID='" & ds.Tables(0).Rows(m)("BRDID") & "'"
                            ' A grid row gets XML only from a leg with its BRDID. Example: a grid
                            ' row with BRDID 7 and two link rows with BRDID 7 stores a two-row
                            ' ITEMDET XML.
                            If dsMultiSelval.Tables(0).Rows(i)("BRDID_BRS_tBillsReceivDet") = ds.Tables(0).Rows(m)("BRDID") Then
                                dsNew = New DataSet
                                dsNew.Tables.Add("ITEMDET")
                                For j = 0 To dv.Table.DefaultView.Count - 1
                                    drFasSel = dsNew.Tables("ITEMDET").NewRow
                                    dsNew.Tables("ITEMDET").Rows.Add(drFasSel)
                                    For k = 0 To dv.Table.Columns.Count - 1
                                        ' Row index j starting at 0 lets the first link row create
                                        ' the ITEMDET columns.
                                        FnAssignToDS1(dsNew, dv.Table.Columns(k).ColumnName, CType(dv.Table.DefaultView.Item(j).Item(k), String), j)
                                    Next
                                Next
                                strConsltve = objthedll.FnXMLInAttrFrmt(dsNew)
                                dsMultiSelval.Tables(0).Rows(i)("hdnaccdet") = strConsltve
                            End If
                        Next
                    Next
                    strMultselvalue = objthedll.FnXMLInAttrFrmt(dsMultiSelval)
                    ' The finished grid goes back in GrdStatUpd_GrdXml, which FnSetToDB reads when
                    ' posting.
                    dsobj.Tables("TBLCONTROL").Rows(0)("GrdStatUpd_GrdXml") = strMultselvalue
                    xmlstr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = xmlstr
                Else
                    ' On any other status, Multiselect is read as XML of selected rows, each with
                    ' a Brdid that is used as the screen key for the unauthorised-record lookup.
                    dsFasSel = objthedll.FnXMLToDS(strMultselvalue)
                    For i = 0 To dsFasSel.Tables(0).Rows.Count - 1
                        strScrMVal = dsFasSel.Tables(0).Rows(i)("Brdid")
                        StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                        If StrLclRet(0) = "-1" Then
                            ds = objthedll.FnXMLToDS(StrLclRet(1))
                            ' The record XML sits in the first cell of the first table and becomes
                            ' the new dsobj.
                            dsobj = objthedll.FnXMLToDS(ds.Tables(0).Rows(0)(0))
                            If i = 0 Then
                                ' The first record found becomes the reply dataset, and later
                                ' records are merged into its grid.
                                ds = dsobj.Copy
                            Else
                                ' The later record's first grid row is written, column by column,
                                ' into row 1 of the first record's ITEMDET grid.
                                strConsltve = dsobj.Tables("TBLCONTROL").Rows(0)("GrdStatUpd_GrdXml")
                                dsNew = objthedll.FnXMLToDS(strConsltve)
                                strdraft = ds.Tables("TBLCONTROL").Rows(0)("GrdStatUpd_GrdXml")
                                dsReadScrATDt = objthedll.FnXMLToDS(strdraft)
                                rwStAtDt = dsReadScrATDt.Tables("ITEMDET").NewRow
                                dsReadScrATDt.Tables("ITEMDET").Rows.Add(rwStAtDt)
                                For m = 0 To dsNew.Tables(0).Columns.Count - 1
                                    FnAssignToDS1(dsReadScrATDt, dsNew.Tables(0).Columns(m).ColumnName, CType(dsNew.Tables(0).Rows(0)(m), String), 1)
                                Next
                                strConsltve = objthedll.FnDSToXML(dsReadScrATDt)
                                ds.Tables("TBLCONTROL").Rows(0)("GrdStatUpd_GrdXml") = strConsltve
                            End If
                        End If
                    Next
                    xmlstr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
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
            ProcClearDS(ds)
        End Try
    End Function

    ''' <summary>
    ''' Returns list items for strPurpose as XML. It uses the strunqid left by an earlier call on
    ''' this instance, so a call that parses an event has to come first.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim ds As New DataSet
            objsys.FuncInitComp()
            ds = objsys.FnRtnListItem(strunqid, strPurpose, Nothing, Nothing)
            FnRtnListItem = objthedll.FnDSToXML(ds)
        Catch ex As Exception
            Throw
        End Try
    End Function


    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property


    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            Dim j As Integer
            For j = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(j)(ItmName) = ItmVal.ToString
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Writes a value into row RowID of the first table, adding the string column only when RowID
    ''' is 0. Row 0 must therefore be written first for each column; a name with no column at a
    ''' later row throws, and so does a second add at row 0.
    ''' </summary>
    Private Function FnAssignToDS1(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Integer)
        Try
            If RowID = 0 Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If
            DSet.Tables(0).Rows(RowID)(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds the column every time, then writes row 0 of the table at index TableRow. Each field
    ''' name can be written once per table, which is why the working datasets are cleared between
    ''' ledgers.
    ''' </summary>
    Private Function FnAssignToDS2(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal TableRow As Integer)
        Try
            DSet.Tables(TableRow).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(TableRow).Rows(0)(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds the column only when RowNo is 0, then writes row RowNo of the table at index TableRow.
    ''' Callers keep to that order: the first row creates the columns and later rows reuse them.
    ''' </summary>
    Private Function FnAssignToDS3(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal TableRow As Integer, ByVal RowNo As Integer)
        Try
            If RowNo = 0 Then
                DSet.Tables(TableRow).Columns.Add(ItmName, Type.GetType("System.String"))
            End If
            DSet.Tables(TableRow).Rows(RowNo)(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Takes the next transaction ID for the purpose and branch, then registers it with
    ''' FuncSetTxnID. strTxnID changes only when both calls return "-1"; otherwise it keeps its
    ''' earlier value. StrRet is overwritten either way.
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
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads the next sequence value for the purpose and branch, then advances it with
    ''' SetNextValue. When the reply's Changed is not "0", the value it returns is used instead.
    ''' With no table or no row the function returns Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dsTmp As New DataSet
            Dim dsORtb As New DataSet
            Dim strVal As String
            With objseq
                dsTmp = objTdll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If dsTmp.Tables.Count > 0 Then
                    If dsTmp.Tables(0).Rows.Count > 0 Then
                        strVal = dsTmp.Tables(0).Rows(0)("Value")
                        dsORtb = objTdll.FnXMLToDS(.SetNextValue(strUnqID, strVal, strPurpose, "", strBrID), "")
                        If dsORtb.Tables(0).Rows(0)("Changed") <> "0" Then
                            strVal = dsORtb.Tables(0).Rows(0)("Value")
                        End If
                        Return strVal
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
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property

    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        ' DS is ByRef, so the caller's dataset, dsobj in every call here, is replaced with a new
        ' one before parsing.
        DS = New DataSet
        Dim dsevent As New DataSet
        ' The first parse fills colnEntVar and DS under the screen schema; the second fills
        ' dsevent, whose first row supplies the event fields below.
        objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
        objxmlmsg.FuncGetXMLString(strXML, dsevent, DS, StrErrMsg)
        strScrID = dsevent.Tables(0).Rows(0)("evScrId")
        strUsrID = dsevent.Tables(0).Rows(0)("evUsrId")
        strmode = dsevent.Tables(0).Rows(0)("evOprtnTag")
        strMnuID = dsevent.Tables(0).Rows(0)("evMnuId")
        strCrtdDt = dsevent.Tables(0).Rows(0)("evDateTime")
        ' The business date is read from Coln while the other values come from colnEntVar; every
        ' caller here passes colnEntVar.
        strBusnDt = objWELNONOGEN.FnRtnEntColValue(Coln, "EVBUSNSDT")
        strlang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
        StrOprBrId = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
        strTblName = DS.Tables(0).TableName
        ' Example: user "U1", menu "M1" and time "T1" give "U1M1T1", the key for the connection
        ' and every data call.
        strunqid = strUsrID & strMnuID & strCrtdDt
        strconn = objBConfg.GetCnStr
        ' Requires the first table to hold BrID, BRSPrdId, BRSAcctID and InstrDepDt. Example:
        ' "B1", "P1", "A1" and "D1" give "B1|P1|A1|D1".
        strScrMVal = DS.Tables(strTblName).Rows(0)("BrID") + "|" + DS.Tables(strTblName).Rows(0)("BRSPrdId") + "|" + DS.Tables(strTblName).Rows(0)("BRSAcctID") + "|" + DS.Tables(strTblName).Rows(0)("InstrDepDt")
        strscreenxml = objthedll.FnDSToXML(DS)
        ' The primary key ID comes from the TBLCONTROLDEF table, which every parsed request is
        ' expected to contain.
        strPKID = CType(DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"), String)
    End Function

    Private Function FnFormDetailLdgr2(ByRef dsxml As DataSet) As Boolean
        Try
            Dim dcTemp As DataColumnCollection
            Dim rwTemp, rwSingle As DataRow
            Dim dsLdgr As New DataSet
            Dim intRw As Integer
            Dim blnTxnFlagCount As Boolean

            dsxml.Tables.Add("DetailLdgr")

            rwTemp = dsxml.Tables("DetailLdgr").NewRow
            dsxml.Tables("DetailLdgr").Rows.Add(rwTemp)

            dcTemp = dsxml.Tables("DetailLdgr").Columns

            StrRet = objBnkSys.Fn_SAM_sSelOprsOptions(strunqid, CType(dsxml.Tables("HeaderLdgr").Rows(0)("OprID"), String), "BCHK")
            If StrRet(0) = "-1" Then
                dsLdgr = objTdll.FnXMLToDS(StrRet(1), "") ' This Ds cantains all the Charge component relate Details
                For intRw = 0 To dsLdgr.Tables(0).Rows.Count - 1
                    If dsLdgr.Tables(0).Rows(intRw)("MainHead") = "Y" Then
                        With dcTemp
                            FnAssignToDS2(dsxml, "TxnIDSubSlNo", CType((dsxml.Tables("DetailLdgr").Rows.Count), String), 1)
                            FnAssignToDS2(dsxml, "OptnType", CType(dsLdgr.Tables(0).Rows(intRw)("OptnType"), String), 1)
                            FnAssignToDS2(dsxml, "OptnTypeID", CType(dsLdgr.Tables(0).Rows(intRw)("OptnTypeID"), String), 1)
                            FnAssignToDS2(dsxml, "OptnName", CType(dsLdgr.Tables(0).Rows(intRw)("GlHeadName"), String), 1)
                            FnAssignToDS2(dsxml, "OptnID", CType(dsLdgr.Tables(0).Rows(intRw)("GLHeadId"), String), 1)
                            FnAssignToDS2(dsxml, "SetlmntID", CType(dsLdgr.Tables(0).Rows(intRw)("SetlmntOptnID"), String), 1)
                            FnAssignToDS2(dsxml, "SetlmntOptnName", CType(dsLdgr.Tables(0).Rows(intRw)("SetlmntOptnName"), String), 1)
                            FnAssignToDS2(dsxml, "Amount", CType(dsnew.Tables(0).Rows(j)("AcctRealzAmt"), String), 1)
                            FnAssignToDS2(dsxml, "TxnID", CType(strTxnID, String), 1)
                            FnAssignToDS2(dsxml, "FASTxnID", CType(strInsGrpID, String), 1)
                            FnAssignToDS2(dsxml, "ContraOprtnID", CType(dsnew.Tables(0).Rows(j)("OprtnId"), String), 1)
                            FnAssignToDS2(dsxml, "TxnBrID", CType(dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), String), 1)
                            FnAssignToDS2(dsxml, "TxnPrdID", CType(strTxnPrdID, String), 1)
                            FnAssignToDS2(dsxml, "TxnACNo", CType(strTxnPrdID, String), 1)
                            FnAssignToDS2(dsxml, "TxnJVNo", CType(ds.Tables(0).Rows(i)("JVNo"), String), 1)
                            FnAssignToDS2(dsxml, "TxnChqNo", CType(ds.Tables(0).Rows(i)("InstrNo"), String), 1)
                            FnAssignToDS2(dsxml, "TxnChqDt", CType(ds.Tables(0).Rows(i)("InstrDt"), String), 1)
                            FnAssignToDS2(dsxml, "TxnDraweeBnk", CType(ds.Tables(0).Rows(i)("DrawnBnk"), String), 1)
                            FnAssignToDS2(dsxml, "TxnDraweeBrn", CType(ds.Tables(0).Rows(i)("DrawnBr"), String), 1)
                            FnAssignToDS2(dsxml, "TxnInFavourof", CType(" ", String), 1)
                            FnAssignToDS2(dsxml, "ValueDt", CType(strInputDate, String), 1)
                            FnAssignToDS2(dsxml, "AvailDt", CType(strInputDate, String), 1)
                            FnAssignToDS2(dsxml, "Narration", CType(" ", String), 1)
                            FnAssignToDS2(dsxml, "Realised", CType(ds.Tables(0).Rows(i)("InstrStat"), String), 1)
                            FnAssignToDS2(dsxml, "RealisedDt", CType(ds.Tables(0).Rows(i)("InstrStatDt"), String), 1)
                            FnAssignToDS2(dsxml, "GrdRecStatus", CType("I", String), 1)
                            FnAssignToDS2(dsxml, "HdrUnqID", CType(1, String), 1)
                            FnAssignToDS2(dsxml, "InsGrpSlNo", CType(1, String), 1)
                            FnAssignToDS2(dsxml, "MnLdgrInsGrpID", CType(0, String), 1)
                            FnAssignToDS2(dsxml, "MnLdgrInsGrpSlNo", CType(0, String), 1)
                            FnAssignToDS2(dsxml, "Ldgr", CType(dsnew.Tables(0).Rows(j)("PrdType"), String), 1)
                            FnAssignToDS2(dsxml, "TxnType", CType(dsLdgr.Tables(0).Rows(intRw)("GlHeadIdCD"), String), 1)
                        End With
                        dcTemp = Nothing
                        blnTxnFlagCount = True
                    End If
                Next
                If blnTxnFlagCount Then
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

    'formoppdetailledger for instr leg.

    Private Function FnFormOppDetailLedger2(ByRef dsOppxml As DataSet) As Boolean
        Try
            Dim dcTemp As DataColumnCollection
            Dim rwTemp As DataRow
            Dim dsLdgr, dsApprRec As New DataSet

            Dim GLHeadName, GLHeadId, OptnType, OptnTypeID, StrOprId As String
            Dim dblODAMt As Double
            Dim AcctOpr As String
            Dim StrRet(2) As String
            Dim intRw, blnTxnFlagCount As Integer

            StrRet = objdal.FnGetGLHeadDetl(strunqid, CType(dsxml.Tables("DetailLdgr").Rows(0)("ContraOprtnID"), String), CType(dsxml.Tables("DetailLdgr").Rows(0)("SetlmntID"), String), CType(dsxml.Tables("DetailLdgr").Rows(0)("TxnPrdID"), String))
            If StrRet(0) = "-1" Then
                dsLdgr = objTdll.FnXMLToDS(StrRet(1), "")

                dsOppxml.Tables.Add("DetailLdgr")

                AcctOpr = objdal.FnGetODAmt(strunqid, CType(dsnew.Tables(0).Rows(j)("AcctID"), String), CType(dsnew.Tables(0).Rows(j)("PrdID"), String), CType(dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), String), CType(dsnew.Tables(0).Rows(j)("AcctRealzAmt"), String), CType(dsnew.Tables(0).Rows(j)("OprtnId"), String), strBusnDt, CType(ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), String), CType(dsnew.Tables(0).Rows(j)("OprType"), String))
                dsApprRec = objTdll.FnXMLToDS(AcctOpr, "")

                For intRw = 0 To dsApprRec.Tables(0).Rows.Count - 1
                    dblODAMt = CType(dsApprRec.Tables(0).Rows(intRw)("OptnAmt"), Double)
                    If dblODAMt > 0 Then
                        OptnTypeID = CType(dsApprRec.Tables(0).Rows(intRw)("OptnTypeID"), String)
                        OptnType = CType(dsApprRec.Tables(0).Rows(intRw)("OptnType"), String)
                        GLHeadName = CType(dsApprRec.Tables(0).Rows(intRw)("GLHeadName"), String)
                        GLHeadId = CType(dsApprRec.Tables(0).Rows(intRw)("GLHeadID"), String)
                        StrOprId = CType(dsnew.Tables(0).Rows(j)("OprtnId"), String)
                        ''//Detail Row 
                        rwTemp = dsOppxml.Tables("DetailLdgr").NewRow
                        dsOppxml.Tables("DetailLdgr").Rows.Add(rwTemp)

                        dcTemp = dsOppxml.Tables("DetailLdgr").Columns
                        With dcTemp
                            FnAssignToDS3(dsOppxml, "TxnIDSubSlNo", CType((dsOppxml.Tables("DetailLdgr").Rows.Count), String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsOppxml, "OptnType", CType(OptnType, String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsOppxml, "OptnTypeID", CType(OptnTypeID, String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsOppxml, "OptnName", CType(GLHeadName, String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsOppxml, "OptnID", CType(GLHeadId, String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsOppxml, "SetlmntID", CType(dsLdgr.Tables(0).Rows(0)("SetlmntOptnID"), String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsOppxml, "SetlmntOptnName", CType(dsLdgr.Tables(0).Rows(0)("SetlmntOptnName"), String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsOppxml, "Amount", CType(dblODAMt, String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsOppxml, "TxnID", CType(strTxnID, String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsOppxml, "FASTxnID", CType(strInsGrpID, String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsOppxml, "ContraOprtnID", CType(dsnew.Tables(0).Rows(j)("OprtnId"), String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsOppxml, "TxnBrID", CType(dsnew.Tables(0).Rows(j)("BRID_BRS_tInstrAcctLink"), String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsOppxml, "TxnPrdID", CType(dsnew.Tables(0).Rows(j)("PrdID"), String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsOppxml, "TxnACNo", CType(dsnew.Tables(0).Rows(j)("AcctID"), String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsOppxml, "TxnJVNo", CType(ds.Tables(0).Rows(IntHdrCnt)("JVNo"), String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsOppxml, "TxnChqNo", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrNo"), String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsOppxml, "TxnChqDt", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrDt"), String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsOppxml, "TxnDraweeBnk", CType(ds.Tables(0).Rows(IntHdrCnt)("DrawnBnk"), String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsOppxml, "TxnDraweeBrn", CType(ds.Tables(0).Rows(IntHdrCnt)("DrawnBr"), String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsOppxml, "TxnInFavourof", CType(" ", String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsOppxml, "ValueDt", CType(strInputDate, String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsOppxml, "AvailDt", CType(strInputDate, String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsOppxml, "Narration", CType(" ", String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsOppxml, "Realised", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrStat"), String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsOppxml, "RealisedDt", CType(ds.Tables(0).Rows(IntHdrCnt)("InstrStatDt"), String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsOppxml, "GrdRecStatus", CType("I", String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsOppxml, "HdrUnqID", CType(2, String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsOppxml, "InsGrpSlNo", CType(j, String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsOppxml, "MnLdgrInsGrpID", CType(strInsGrpID, String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsOppxml, "MnLdgrInsGrpSlNo", CType(0, String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsOppxml, "Ldgr", CType(strPrdType, String), 1, blnTxnFlagCount)
                            FnAssignToDS3(dsOppxml, "TxnType", CType(dsLdgr.Tables(0).Rows(0)("GlHeadIdCD"), String), 1, blnTxnFlagCount)

                        End With
                        dcTemp = Nothing
                        blnTxnFlagCount = blnTxnFlagCount + 1
                    End If
                Next

                If blnTxnFlagCount > 0 Then
                    Return True
                End If
                'Store the Failed Instrumnet No
                ProcFailedInstrNo(InstrNo)
                Return False
            End If
        Catch ex As Exception
            'Store the Failed Instrumnet No
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

End Class
End Namespace
