Imports System.Xml
Imports WELNONO.DAL_BRS
Imports WELNONO.WELNONOGEN
Imports WELNONO.DAL_WELNONO
Imports WELNONO.BL_BRS
Imports WELNONO.BRValidation
Imports WELNONOFRW.FRW

Namespace OM_BRS

    ''' <summary>
    ''' Serves one outward-clearing entry screen. Each public method takes the screen's request XML,
    ''' runs FnAssgnEvToStr to fill the shared fields below (mode, user, menu, table name,
    ''' connection key), then branches on the operation tag. Because those fields persist between
    ''' calls, an instance carries the state of the last request it parsed. FnInitPage,
    ''' FnCallFrmUIEvent and FnRtnListItem do not call FnAssgnEvToStr themselves, so strunqid and
    ''' strconn there hold whatever an earlier call on the same instance left behind.
    ''' </summary>
    Public Class OM_OWClrEntry


        ''' <summary>
        ''' Starts as an empty ERRMSG element, and FuncAppendMessage adds entries to it. The shown
        ''' code never sets it back to the empty element, so messages build up across calls on one
        ''' instance unless a branch replaces the whole string with a business-rule result.
        ''' </summary>
        Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
#Region " Class Instances "
        ''' <summary>
        ''' Data layer for this screen: batch check, grid fetch, cash-booking insert and update,
        ''' history, bills view and asset delete all go through this object.
        ''' </summary>
        Private objdal As New DAL_OWClrEntry
        Private objxmlmsg As New TTXMLMessage.clsXMLMessage
        Private objsys As New DAL_WELNONO.clsWELNONO
        Private objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
        Private ObjWELNONO As New DAL_WELNONO.clsWELNONO
        Private objtheysdll As New TTDeveloper.StrManip
        Private objdraft As New TTDraft.DAL_Draft
        Private objuna As New TTUnAuthorized.TTUnAuthorized
        ''' <summary>
        ''' Connection and transaction helper keyed by strunqid. Every method that creates a
        ''' connection on it closes that connection in its Finally block, so early Return paths
        ''' still release it.
        ''' </summary>
        Private objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objthedll As New TTDeveloper.StrManip
        Private objconfig As New CBS_Config.CBS_Config
        Private objbl As New BL_OWClrEntry
        ''' <summary>
        ''' Sequence source for batch numbers. FuncGenCode draws a new value from it and
        ''' FuncGenCodeChk checks a value against it, both with the purpose key "OWCBR".
        ''' </summary>
        Private objSeqGen As New TTSeqCreator.DAComCon_SeqCreator
        'Property Variables and other global variables

#End Region
        Private strLang As String
        Private strDispFields As String
#Region " Other Variables "
        Dim objbr As New BRValidation.ClsBRValidation
        ''' <summary>
        ''' Class-level result arrays. Dim X(2) gives three slots (0 to 2), but only slot 0 (status)
        ''' and slot 1 (reply XML) are used. StrLclRet is usually replaced by the array a callee
        ''' returns, so its size after a call depends on that callee.
        ''' </summary>
        Dim StrRet(2) As String
        Dim StrLclRet(2) As String
        Dim StrGrdRet(2) As String
        Dim StrLclBR(2) As String
        Dim strdraft As String
        Dim strstatus As String
        Dim strmode As String
        Dim strCrtdBy As String
        Dim strDtTime As String
        ''' <summary>
        ''' Serialised snapshot of the parsed screen, taken in FnAssgnEvToStr. Later edits to dsobj
        ''' do not reach it unless it is rebuilt with FnDSToXML, as the batch-renumbering step in
        ''' FnSetToDB does.
        ''' </summary>
        Dim strscreenxml As String
        Dim strScrChangXML As String
        ''' <summary>
        ''' Record key used for unauthorized and draft records: Lodgementdate|Type|BrID|BatchID from
        ''' the first row of the screen's first table. For example, type GeneralClearing, branch BR1
        ''' and batch 42 give "&lt;date&gt;|GeneralClearing|BR1|42".
        ''' </summary>
        Dim strScrMVal As String
        Private strScrID As String
        Private strUsrID As String
        Private strKyFlds As String
        Private strPKID As String
        Private strTblName As String
        Private strid As String
        Private strMsgID As String
        Private strlinkid As String
        ''' <summary>
        ''' Operator branch taken from the event's evBrId. It is passed with strScrMVal to every
        ''' unauthorized-record call.
        ''' </summary>
        Private stropbrid As String
        Private strdispfld As String = ""
        Private strtxnflag As String
        Private strMnuID As String
        ''' <summary>
        ''' Connection key built as user ID + screen ID + event date-time. Every objDATxn call for a
        ''' request uses it, so two requests from the same user and screen at the same timestamp
        ''' share a key.
        ''' </summary>
        Private strunqid As String
        Private strCrtdDt As String
        Private strxml As String
        Private strxml2 As String
        Private strlogtime As String
        Private strconn As String
        ''' <summary>
        ''' Filled from the request XML by FuncGetXMLString and passed into every FuncSetXMLString
        ''' reply build.
        ''' </summary>
        Private colnEntVar() As Collection
        Private dsnew As New DataSet
        ''' <summary>
        ''' dsobj holds the parsed request. ds is the working copy, which most branches re-parse
        ''' from strscreenxml before they change it.
        ''' </summary>
        Private dsobj As New DataSet
        Private dsapp As New DataSet
        Private dsby As New DataSet
        Private dsdraft As New DataSet
        Private ds As New DataSet
        Private dsHis As New DataSet
        Private dssel As New DataSet
        Private dsun As New DataSet
        Private dt As New DataTable
        ''' <summary>
        ''' Set to True right after each BeginTransaction and to False after each commit or
        ''' rollback. The Finally blocks of FnSetToDB and FnDeleteFrmDB roll back while it is still
        ''' True. That covers exceptions and branches that leave the Select without closing their
        ''' transaction.
        ''' </summary>
        Private TxnFlag As Boolean
        Private StrMsgParam As String
        Private strerrmsg1 As String
        Private strBrID, strPrdID, strAcctID, strBatchID, strbusnsdt As String
        Private strmsgparam1 As String
        Private strmsgparam2 As String
        Private strScrMnVal As String
        Private strerrmsgBR As String
#End Region

#Region " Class Methods "

        'Function to Fetch Record to Modify
        Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()

            ' Loads a record for display according to the mode tag: N (new), M (modify), U
            ' (pending unauthorized copy), V (bills view), H (history) or G (draft). Returns a
            ' string array whose slot 0 is a status ("-1" on the normal load paths, "0" or "1"
            ' with a message) and whose slot 1 is the reply XML.
            Dim i As Integer
            Dim Validate As String
            Dim StrLclRet1() As String

            ' New String(2){} has three slots, all Nothing. A mode that matches no Case returns
            ' this array unchanged.
            StrLclRet1 = New String(2) {}
            Try
                Dim MsgParam As String

                ' Must run first. It fills dsobj, colnEntVar, strmode and strunqid, and the
                ' connection call below depends on strunqid and strconn.
                FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
                'Fetch Record 
                objDATxn.FuncCreateConnection(strunqid, strconn)

                ' Rebuilds the same record key FnAssgnEvToStr already set. The M branch uses it
                ' for the unauthorized-record lookup.
                strScrMVal = dsobj.Tables(strTblName).Rows(0).Item("Lodgementdate") + "|" + dsobj.Tables(strTblName).Rows(0).Item("Type") + "|" + dsobj.Tables(strTblName).Rows(0).Item("BrID") + "|" + dsobj.Tables(strTblName).Rows(0).Item("BatchID")

                '       Form Binding Data according to Message
                Select Case strmode

                    '                   For New And Save
                    '                   ----------------

                    Case "N"


                        ' objbl receives this instance's schema and caption strings before it is
                        ' called, so both properties must be set on this object beforehand.
                        objbl.ScrXmlSchema = _ScrXmlSchema
                        objbl.ScrXmlCaption = _ScrXmlCaption


                        ' Business-rule check on the raw screen XML. A "0" in slot 0 ends the
                        ' request here with the V439 message, and the reply is built from the
                        ' request as received.
                        StrLclBR = objbr.FnBrValidation(strMnuID, strscreenxml, strmode, strunqid, strLang, False, "", "", "", "", "")
                        If StrLclBR(0) = "0" Then

                            strmsgparam1 = " "
                            strmsgparam1 = objthedll.FNReadResource("V439", strLang, "MSG")
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V439", "PROCESS", strmsgparam1, "")

                            StrLclRet(0) = StrLclBR(0)
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet
                        End If
                        ' Draws a fresh batch number and writes it, with sub-batch 1, into the
                        ' first row of the header and detail tables. These writes go to dsobj: the
                        ' -1 and 1 branches below reply from dsobj, while the reply built right
                        ' after validation comes from ds, which is parsed from strscreenxml.
                        strBatchID = FuncGenCode(strunqid, "OWCBR")
                        dsobj.Tables("BRS_tOWClrEntryHdr").Rows(0).Item("BatchID") = strBatchID
                        dsobj.Tables("BRS_tOWClrEntryHdr").Rows(0).Item("SubBatchID") = 1
                        dsobj.Tables("BRS_tOWClrEntrydtl").Rows(0).Item("SubBatchID") = 1

                        ' Arrays are reference types, so StrLclRet1 and StrLclRet now point to the
                        ' same array. Writing StrLclRet1(1) also changes StrLclRet(1).
                        StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                        StrLclRet1 = StrLclRet
                        ds = objthedll.FnXMLToDS(strscreenxml, "")
                        StrLclRet1(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrLclRet(1))

                        ' "-1" sends back dsobj with the new batch number. "1" adds V023 with
                        ' "Record" as its parameter. Any other status keeps the reply built from
                        ' ds just above.
                        If StrLclRet(0) = "-1" Then
                            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            StrLclRet1(0) = "-1"
                            StrLclRet1(1) = XMLStr
                        ElseIf StrLclRet(0) = "1" Then
                            strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                            MsgParam = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("Record", strerrmsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", MsgParam, "")

                            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                            StrLclRet1(0) = "1"
                            StrLclRet1(1) = XMLStr
                        End If


                    ' Modify: validates, checks whether the batch already exists, and either loads
                    ' its grid or falls through to the unauthorized and entity lookups.
                    Case "M"
                        '                   For Modify 
                        '                   -----------
                        ds = objthedll.FnXMLToDS(strscreenxml, "")

                        objbl.ScrXmlSchema = _ScrXmlSchema
                        objbl.ScrXmlCaption = _ScrXmlCaption
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                        ' On a business-rule failure the whole message string is replaced with the
                        ' validator's own message, not appended to it.
                        StrLclBR = objbr.FnBrValidation(strMnuID, strscreenxml, strmode, strunqid, strLang, False, "", "", "", "", "")
                        If StrLclBR(0) = "0" Then

                            StrErrMsg = StrLclBR(1)

                            Validate = "0"
                            StrLclRet(0) = Validate

                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet
                        End If

                        Dim BrID As String
                        Dim InstrType As String
                        Dim BatchID As String
                        Dim Issuedt As String
                        ' The four batch key fields come from the first row of the screen's first
                        ' table, the same table strScrMVal is built from.
                        BrID = ds.Tables(0).Rows(0).Item("BrID")
                        Issuedt = ds.Tables(0).Rows(0).Item("Lodgementdate")
                        BatchID = ds.Tables(0).Rows(0).Item("BatchID")
                        InstrType = ds.Tables(0).Rows(0).Item("Type")
                        ' How the batch-check status steers the rest of this branch. "-1" loads
                        ' the grid and then returns "-1" at the check further down. "0" returns
                        ' V017 with status "1". Only other values reach the unauthorized lookup
                        ' below.
                        StrLclRet = objdal.FnCLRCHKBatch(strunqid, BrID, Issuedt, BatchID, InstrType)
                        If StrLclRet(0) = "-1" Then

                            ' When grid rows exist, the first row supplies PrdID, AcctID and
                            ' BatchTotalAmount to the header, and the rows become the ITEMDET grid
                            ' serialised into TBLCONTROL.DataGrid1.
                            StrGrdRet = objdal.FnCLR_sOWCGrdins(strunqid, BrID, Issuedt, BatchID, InstrType)
                            If StrGrdRet(0) = "-1" Then
                                Dim grdDs As New DataSet
                                Dim grdtble As New DataTable
                                grdDs = objthedll.FnXMLToDS(StrGrdRet(1), "")
                                grdtble = New DataTable
                                grdtble.Columns.Add("DataGrid1", System.Type.GetType("System.String"))
                                Dim RwGrd As DataRow
                                RwGrd = grdtble.NewRow
                                grdtble.Rows.Add(RwGrd)
                                Dim itemtable As New DataTable
                                Dim itemdst As New DataSet
                                itemtable = grdDs.Tables(0).Copy
                                itemdst.Tables.Add(itemtable)
                                ' ITEMDET and NewDataSet are the same names FnCallFrmUIEvent uses
                                ' for the grid, so both build grid XML of the same shape.
                                itemdst.Tables(0).TableName = "ITEMDET"
                                itemdst.DataSetName = "NewDataSet"
                                ds.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = objthedll.FnXMLInAttrFrmt(itemdst)
                                ds.Tables("BRS_tOWClrEntryHdr").Rows(0).Item("PrdID") = itemdst.Tables(0).Rows(0).Item("PrdID")
                                ds.Tables("BRS_tOWClrEntryHdr").Rows(0).Item("AcctID") = itemdst.Tables(0).Rows(0).Item("AcctID")
                                ds.Tables("BRS_tOWClrEntryHdr").Rows(0).Item("BatchTotalAmount") = itemdst.Tables(0).Rows(0).Item("BatchTotalAmount")

                                ' The loop keeps the SubBatchID of the last row, and the next
                                ' sub-batch is that value plus one. Rows 1, 2, 3 give 4. The
                                ' result depends on row order: rows 1, 3, 2 give 3.
                                Dim subbatid As Integer
                                For i = 0 To grdDs.Tables(0).Rows.Count - 1
                                    subbatid = grdDs.Tables(0).Rows(i).Item("SubBatchID")
                                Next
                                ds.Tables("BRS_tOWClrEntryHdr").Rows(0).Item("SubBatchID") = subbatid + 1
                                ds.Tables("BRS_tOWClrEntryHdr").Rows(0).Item("HdnSubBatchID") = subbatid + 1

                                ds.Tables("BRS_tOWClrEntrydtl").Rows(0).Item("SubBatchID") = subbatid + 1
                            Else
                                ' The batch exists but returned no grid rows, so the reply is V017
                                ' with status "1".
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"), "")

                                StrGrdRet(0) = "1"
                                StrLclRet(0) = "1"
                                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                                Return StrLclRet
                            End If
                        End If

                        If StrLclRet(0) = "0" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                            StrLclRet(0) = "1"
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            Return StrLclRet
                        End If
                        If StrLclRet(0) = "-1" Then

                            StrLclRet(0) = "-1"
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            Return StrLclRet
                        End If


                        ' Looks for a pending unauthorized copy under this menu and record key.
                        ' "6" adds P009 and returns at the end of the method. "0" means there is
                        ' none. Any other value means the first cell of the result holds nested
                        ' screen XML, which is parsed a second time.
                        StrLclRet1 = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)

                        If StrLclRet1(0) = "6" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", strLang, "MSG"), "")
                            StrLclRet1(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Else
                            If StrLclRet1(0) <> "0" Then

                                dsun = objthedll.FnXMLToDS(StrLclRet1(1), "")
                                ds = objthedll.FnXMLToDS(dsun.Tables(0).Rows(0).Item(0), "")

                                ' An unwrapped copy with no rows returns nothing from here.
                                ' Control falls to the end of the method, and the array from the
                                ' lookup is returned unchanged.
                                If ds.Tables(0).Rows.Count <= 0 Then
                                Else
                                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")

                                    StrLclRet1(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                                    Return StrLclRet1

                                End If
                            Else
                                Dim StrRecData() As String
                                ' No pending copy, so the entity data is read by branch, product
                                ' and account. TBLCONTROLDEF is copied because a DataTable can
                                ' belong to only one DataSet.
                                StrRecData = objdal.Fngetdata(strunqid, strBrID, strPrdID, strAcctID)
                                Dim DsEnt As New DataSet, DtEnt As New DataTable
                                If StrRecData(0) <> "1" Then
                                    DsEnt = objthedll.FnXMLToDS(StrRecData(1), "")
                                    DtEnt = dsobj.Tables("TBLCONTROLDEF").Copy
                                    DsEnt.Tables.Add(DtEnt)
                                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, "Y", "N", "N")
                                    StrLclRet1(1) = objxmlmsg.FuncSetXMLString(colnEntVar, DsEnt, StrErrMsg)
                                    StrLclRet1(0) = "-1"
                                    Return StrLclRet1
                                Else
                                    ' Fngetdata returned "1": V017 and status "1".
                                    StrLclRet1(0) = "1"
                                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                                    StrLclRet1(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                                    Return StrLclRet1

                                End If



                            End If
                        End If

                    ' Pending-copy view. The primary key comes from TBLCONTROLDEF. The outer
                    ' result replaces dsobj, and the screen XML nested in its first cell is parsed
                    ' into dsun for the reply.
                    Case "U"

                        Dim StrUnAuth() As String

                        strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                        StrUnAuth = objuna.FnGETUnAuth(strunqid, strPKID)
                        dsobj = objthedll.FnXMLToDS(StrUnAuth(1), "")
                        dsun = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0).Item(0), "")
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                        StrLclRet1(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsun, StrErrMsg)
                        StrLclRet1(0) = "-1"

                    ' Bills view. It reads the filter from TBLCONTROL and the bills detail table,
                    ' fetches matching rows, puts them into DataGrid1 as an ITEMDET grid via
                    ' GetXml, and fills the total and count fields.
                    Case "V"

                        Dim HistDs As DataSet
                        Dim HistoryDs As DataSet
                        Dim SelGridDS As DataSet
                        Dim Grddt As DataTable
                        Dim GrdView() As String
                        Dim BrId As String
                        Dim ProcessDate As String
                        Dim ScrFrmChqDate As String
                        Dim ScrToChqDate As String
                        Dim InstrType As String
                        Dim AcctId As String

                        Grddt = New DataTable
                        SelGridDS = New DataSet
                        HistDs = New DataSet
                        objbl.ScrXmlSchema = _ScrXmlSchema
                        objbl.ScrXmlCaption = _ScrXmlCaption


                        HistoryDs = New DataSet

                        objbl.ScrXmlSchema = _ScrXmlSchema

                        BrId = dsobj.Tables("TBLCONTROL").Rows(0).Item("BrID")
                        ProcessDate = dsobj.Tables("TBLCONTROL").Rows(0).Item("ProcessDt")
                        ScrFrmChqDate = dsobj.Tables("TBLCONTROL").Rows(0).Item("FromChqDt")
                        ScrToChqDate = dsobj.Tables("TBLCONTROL").Rows(0).Item("ToChqDt")
                        InstrType = dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSPrdId")
                        AcctId = dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSAcctId")

                        ' Only branch, to-cheque date, product and account are passed to the
                        ' query.
                        GrdView = objdal.FnBRS_sSelBillsView(strunqid, BrId, ScrToChqDate, InstrType, AcctId)
                        ' "0" means no matching rows. The reply carries P019 with status "1" and
                        ' the request's data as received.
                        If GrdView(0) = "0" Then
                            StrLclRet1(0) = "1"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"), "")
                            StrLclRet1(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet1
                        End If
                        dsHis = objthedll.FnXMLToDS(GrdView(1), "")
                        Grddt = dsHis.Tables(0).Copy
                        SelGridDS.Tables.Add(Grddt)
                        SelGridDS.Tables(0).TableName = "ITEMDET"
                        If SelGridDS.Tables.Count > 0 Then
                            If SelGridDS.Tables(0).Rows.Count > 0 Then
                                dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = SelGridDS.GetXml()

                            End If
                        End If

                        ' The total comes from the second result table, named Table1. ToChequeNo
                        ' receives the row count, so five rows give 5.
                        dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("TotalChequeAmount") = dsHis.Tables("Table1").Rows(0).Item("Amount")
                        dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("ToChequeNo") = SelGridDS.Tables(0).Rows.Count

                        StrLclRet1(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        ' The integer -1 is converted to the string "-1" on assignment, which
                        ' matches the other branches.
                        StrLclRet1(0) = -1
                        Return StrLclRet1

                    ' History for the primary key in TBLCONTROLDEF. Any status other than "1"
                    ' renames the first history table to SAM_tPDC and appends a copy of
                    ' TBLCONTROLDEF so the key travels with the reply.
                    Case "H"

                        Dim HisRecord() As String

                        objbl.ScrXmlSchema = _ScrXmlSchema

                        'Check Wheather the Id Exists Or Not
                        strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                        HisRecord = objdal.FnGetHist(strunqid, strPKID)
                        If HisRecord(0) <> "1" Then

                            dsHis = objthedll.FnXMLToDS(HisRecord(1), "")
                            dsHis.Tables(0).TableName = "SAM_tPDC"
                            dt = dsobj.Tables("TBLCONTROLDEF").Copy
                            dsHis.Tables.Add(dt)

                            objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                            StrLclRet1(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsHis, StrErrMsg)
                            StrLclRet1(0) = "-1"
                            Return StrLclRet1


                        Else

                            ' FnGetHist returned "1": P019 with status "1".
                            StrLclRet1(0) = "1"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"), "")
                            StrLclRet1(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet1

                        End If


                    ' Draft load. The draft result wraps the screen XML in its first cell, which
                    ' is parsed a second time. The primary key is written back into the draft's
                    ' TBLCONTROLDEF so that a later GF save in FnSetToDB updates this same draft.
                    Case "G"

                        Dim StrDraft() As String
                        Dim DraftDs As New DataSet

                        'Check Wheather the Id Exists Or Not
                        strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                        StrDraft = objdraft.FnGetDraft(strunqid, strPKID)
                        dsdraft = objthedll.FnXMLToDS(StrDraft(1), "")
                        DraftDs = objthedll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0), "")
                        DraftDs.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                        StrLclRet1(1) = objxmlmsg.FuncSetXMLString(colnEntVar, DraftDs, StrErrMsg)
                        StrLclRet1(0) = "-1"
                End Select

                ' N, U and G, plus the M paths that set no return of their own, end here.
                Return StrLclRet1

            Catch
                Throw
            Finally
                ' Runs on every path, early Returns and rethrown exceptions included, so the
                ' connection opened at the start is always closed.
                objDATxn.FuncCloseConnection(strunqid)

            End Try
        End Function

        'Set Record Based on Opereation passed from screen
        'strmode variable indicates Operation
        '   Passed
        '   =================
        '   Add
        '   Mod
        '   Del
        '   Seek
        Public Function FnSetToDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()


            ' Errormsg works as a failure latch: it stays "-1" while every step succeeds and is
            ' set to "0" as soon as a step does not return "-1". In the NC/GC branch only "-1"
            ' leads to a commit.
            Dim dsxml As New DataSet
            Dim masterXml As String
            Dim Errormsg As String

            Try
                Errormsg = "-1"
                StrRet(0) = "-1"
                ' Fills the shared request fields, including strmode and strunqid. Everything
                ' after this depends on them.
                FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)

                'Creating Connection
                objDATxn.FuncCreateConnection(strunqid, strconn)

                strScrMVal = dsobj.Tables(strTblName).Rows(0).Item("Lodgementdate") + "|" + dsobj.Tables(strTblName).Rows(0).Item("Type") + "|" + dsobj.Tables(strTblName).Rows(0).Item("BrID") + "|" + dsobj.Tables(strTblName).Rows(0).Item("BatchID")


                Select Case strmode
                    ' NC saves a new record and GC saves a draft as a real record. Both run record
                    ' validation, then business rules, then batch-number reconciliation, then the
                    ' insert, all inside one transaction.
                    Case "NC", "GC"
                        '                   For New And Save
                        '                   ----------------
                        Dim strTxnchr As String
                        Dim BusnDt As String

                        strTxnchr = "N"
                        BusnDt = "Y"
                        ' ds is re-parsed from the snapshot so audit and batch changes do not
                        ' touch dsobj, which is used for the reply.
                        ds = objthedll.FnXMLToDS(strscreenxml, "")

                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                        objbl.ScrXmlSchema = _ScrXmlSchema
                        objbl.ScrXmlCaption = _ScrXmlCaption

                        StrLclRet = objbl.FnRecValdtn_NC(strunqid, XMLStr)

                        ' The control tables TBLCONTROLDEF and TBLOMTASK are removed from a copy,
                        ' so the business rules and the data layer see only data tables.
                        ' DataTableCollection.Remove throws when a named table is missing, so both
                        ' tables must be present in the screen XML.
                        dsnew = ds.Copy
                        dsnew.Tables.Remove("TBLCONTROLDEF")
                        dsnew.Tables.Remove("TBLOMTASK")
                        strxml2 = objthedll.FnDSToXML(dsnew)

                        ' A business-rule failure returns before any transaction has started. The
                        ' status is "0", and the message is the validator's.
                        StrLclBR = objbr.FnBrValidation(strMnuID, strxml2, strmode, strunqid, strLang, False, "", "", "", "", "")
                        If StrLclBR(0) = "0" Then
                            StrErrMsg = StrLclBR(1)
                            StrLclRet(0) = "0"

                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet


                        End If

                        If StrLclRet(0) = "-1" Then
                            ' Checks the screen's batch number against the sequence. When the
                            ' sequence reports a change, ds, strscreenxml and the record key are
                            ' all rebuilt with the new value, and P010 tells the user the assigned
                            ' number. For example, screen 41 becomes 42, and the message ends ":
                            ' 42".
                            strBatchID = FuncGenCodeChk(strunqid, ds.Tables(0).Rows(0).Item("BatchID"), "OWCBR")

                            If ds.Tables(0).Rows(0).Item("BatchID") <> strBatchID Then
                                ds.Tables(0).Rows(0).Item("BatchID") = strBatchID
                                strscreenxml = objthedll.FnDSToXML(ds)
                                strScrMVal = ds.Tables(strTblName).Rows(0).Item("Lodgementdate") + "|" + ds.Tables(strTblName).Rows(0).Item("Type") + "|" + ds.Tables(strTblName).Rows(0).Item("BrID") + "|" + ds.Tables(0).Rows(0).Item("BatchID")
                                Dim fldCaption As String
                                fldCaption = TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "BatchID")
                                fldCaption = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(fldCaption + "|" + fldCaption, objthedll.FNReadResource("P010", strLang, "MSG"))
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", fldCaption & " : " & strBatchID, "")
                            End If

                            '   if validation passes goes ahead and inserts record


                            'Begining Transaction
                            objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatRead)
                            ' From here until a commit or rollback, an exception or early exit is
                            ' rolled back by the Finally block.
                            TxnFlag = True

                            ' "0" from the approval check means the record is inserted directly
                            ' with auto-approval stamps and flags "Y", "N", 1. Any other value
                            ' inserts with "N", "Y", 0 and then files a pending unauthorized copy.
                            StrRet = objuna.FnChkApprv(strunqid, strMnuID)
                            If StrRet(0) = "0" Then
                                dsnew = ds.Copy
                                dsnew.Tables.Remove("TBLCONTROLDEF")
                                dsnew.Tables.Remove("TBLOMTASK")
                                strxml = objthedll.FnDSToXML(dsnew)

                                ' FnAssignToDS adds a new column each time. The screen's first
                                ' table must therefore not already contain LSTAPPRVDBY or
                                ' LSTAPPRVDDT.
                                FnAssignToDS(ds, "LSTAPPRVDBY", "Auto")
                                FnAssignToDS(ds, "LSTAPPRVDDT", strDtTime)
                                masterXml = objthedll.FnDSToXML(ds)

                                StrLclRet = objdal.FnInsertOWCCHKBooking(strunqid, strMnuID, masterXml, strDtTime, strUsrID, "Y", "N", 1, strmode, strLang, AllowOverride)

                                If StrLclRet(0) = "-1" Then
                                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objthedll.FNReadResource("P020", strLang, "MSG"), "")
                                End If
                                If StrLclRet(0) <> "-1" Then

                                    Errormsg = "0"
                                End If
                            Else
                                dsnew = ds.Copy
                                dsnew.Tables.Remove("TBLCONTROLDEF")
                                dsnew.Tables.Remove("TBLOMTASK")
                                strxml = objthedll.FnDSToXML(dsnew)
                                masterXml = strxml
                                StrLclRet = objdal.FnInsertOWCCHKBooking(strunqid, strMnuID, masterXml, strDtTime, strUsrID, strTxnchr, BusnDt, 0, strmode, strLang, AllowOverride)
                                If StrLclRet(0) = "-1" Then
                                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strLang, "MSG"), "")
                                End If

                                If StrLclRet(0) <> "-1" Then
                                    Errormsg = "0"
                                End If
                                ' With a parent menu set: if the parent has no pending copy yet
                                ' ("0"), ParentXML is filed under the parent menu first and this
                                ' screen's copy after it. Otherwise only this screen's copy is
                                ' filed. A step that does not return "-1" sets the failure latch.
                                If _ParentMnuId <> "" Then


                                    StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid)
                                    If StrLclRet(0) = "0" Then
                                        StrLclRet = objuna.FnInsertUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, _ParentXML)

                                        If StrLclRet(0) = "-1" Then
                                            StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                            If StrLclRet(0) <> "-1" Then

                                                Errormsg = "0"
                                            End If
                                        Else
                                            Errormsg = "0"
                                        End If
                                    Else
                                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                        If StrLclRet(0) <> "-1" Then

                                            Errormsg = "0"
                                        End If
                                    End If

                                Else

                                    StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                    If StrLclRet(0) <> "-1" Then

                                        Errormsg = "0"
                                    End If
                                End If

                                ' Checks the last call made in this path again, so a failed final
                                ' insert still sets the latch.
                                If StrLclRet(0) <> "-1" Then

                                    Errormsg = "0"
                                End If

                            End If

                            ' GC removes the draft it was loaded from, using the primary key from
                            ' TBLCONTROLDEF. If the delete fails, the latch is set and the whole
                            ' save is rolled back.
                            If strmode = "GC" Then

                                StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)

                                If StrLclRet(0) <> "-1" Then

                                    Errormsg = "0"

                                End If
                            End If

                            ' Commits only if no step set the latch.
                            If Errormsg = "-1" Then
                                objDATxn.FuncCommitTransaction(strunqid)
                                TxnFlag = False
                                StrRet(0) = "-1"
                            Else
                                objDATxn.FuncRollbackTransaction(strunqid)
                                TxnFlag = False
                                StrRet(0) = "0"
                            End If

                        ElseIf StrLclRet(0) = "1" Then
                            StrMsgParam = "Record"

                            strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                            Dim errMsgPram As String
                            errMsgPram = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", errMsgPram, "")
                            StrLclRet(0) = "1"

                        Else

                            StrErrMsg = StrLclRet(1)

                        End If
                        ' The caller receives StrLclRet. Its slot 0 is the status of the last call
                        ' made in this branch, while the commit outcome stays in the StrRet field.
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet

                    ' Modify commit. It updates the booking and files or refreshes the pending
                    ' unauthorized copy in one transaction.
                    Case "MC"
                        Dim strTxnchr As String
                        Dim StrLclRet1() As String


                        Dim i As Integer = 0


                        strTxnchr = "Y"
                        ds = objthedll.FnXMLToDS(strscreenxml, "")

                        dsnew = ds.Copy
                        dsnew.Tables.Remove("TBLCONTROLDEF")
                        dsnew.Tables.Remove("TBLOMTASK")
                        ' strxml2 is serialised before the audit columns are added. Business rules
                        ' and the update therefore see the data without them, while strscreenxml,
                        ' rebuilt afterwards, carries them into the unauthorized copy.
                        strxml2 = objthedll.FnDSToXML(dsnew)

                        FnAssignToDS(ds, "CrtdDt", strDtTime)
                        FnAssignToDS(ds, "CRTDBY", strUsrID)
                        FnAssignToDS(ds, "LSTAPPRVDBY", "Auto")
                        FnAssignToDS(ds, "LSTAPPRVDDT", strDtTime)

                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        objbl.ScrXmlSchema = _ScrXmlSchema
                        objbl.ScrXmlCaption = _ScrXmlCaption

                        strscreenxml = objthedll.FnDSToXML(ds)
                        StrLclBR = objbr.FnBrValidation(strMnuID, strxml2, strmode, strunqid, strLang, False, "", "", "", "", "")

                        If StrLclBR(0) = "0" Then

                            StrErrMsg = StrLclBR(1)
                            StrLclRet(0) = "0"

                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet


                        End If


                        'Begining Transaction
                        objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatRead)
                        TxnFlag = True


                        ' "0" from the update rolls back and returns V007, whose parameters are
                        ' the ChequeDt caption and a fixed text.
                        StrLclRet = objdal.FnBRS_sUPDOWCLRCashBooking(strMnuID, strunqid, strxml2, strDtTime, strUsrID, AllowOverride, strTxnchr, i, strmode, strLang)
                        If StrLclRet(0) = "0" Then
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            strmsgparam1 = TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tPDC", "ChequeDt")
                            strmsgparam2 = "six months from current date."
                            strmsgparam1 = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strmsgparam1 + "|" + strmsgparam2, objthedll.FNReadResource("V007", strLang, "MSG"))

                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V007", "PROCESS", strmsgparam1, "")

                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet

                        End If

                        ' Any status from the pending-copy lookup other than "-1" inserts a new
                        ' pending copy. "-1" updates the existing one.
                        StrLclRet1 = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)

                        If StrLclRet1(0) <> "-1" Then
                            StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strCrtdDt, strscreenxml)
                        Else
                            StrLclRet = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strCrtdDt)
                        End If
                        ' Leaves the Select without committing, with TxnFlag still True, so the
                        ' Finally block rolls back the update. The reply is still built after the
                        ' Select.
                        If StrLclRet(0) <> "-1" Then Exit Select

                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        ' The reply text set here is overwritten when the reply is built after the
                        ' Select.
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strLang, "MSG"), "")
                        StrLclRet(1) = StrErrMsg

                    ' Approve. It stamps the approver, applies business rules, marks the pending
                    ' copy approved, writes the booking and removes the pending copy, all in one
                    ' transaction.
                    Case "A"
                        '                   For Approve
                        '                   -----------

                        Dim dsMoneyMkt As New DataSet, dsEnt As New DataSet
                        Dim VesselNum As Integer
                        Dim solFlag As String
                        Dim StrApprvRet() As String
                        Dim ErrStr As String
                        solFlag = "N"
                        VesselNum = 1

                        ds = objthedll.FnXMLToDS(strscreenxml, "")
                        FnAssignToDS(ds, "CrtdDt", strDtTime)
                        FnAssignToDS(ds, "CRTDBY", strUsrID)
                        FnAssignToDS(ds, "LSTAPPRVDBY", strUsrID)
                        FnAssignToDS(ds, "LSTAPPRVDDT", strDtTime)

                        Dim strBrId As String
                        strBrId = ds.Tables(0).Rows(0).Item("BrID")

                        dsnew = ds.Copy
                        dsnew.Tables.Remove("TBLCONTROLDEF")
                        dsnew.Tables.Remove("TBLOMTASK")
                        strxml2 = objthedll.FnDSToXML(dsnew)

                        ' A business-rule failure returns V007 with the cheque-date caption, and
                        ' slot 0 keeps the validator's status.
                        StrLclBR = objbr.FnBrValidation(strMnuID, strxml2, strmode, strunqid, strLang, False, "", "", "", "", "")

                        If StrLclBR(0) = "0" Then

                            strmsgparam1 = TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tPDC", "ChequeDt")
                            strmsgparam2 = "six months from current date."
                            strmsgparam1 = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strmsgparam1 + "|" + strmsgparam2, objthedll.FNReadResource("V007", strLang, "MSG"))

                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V007", "PROCESS", strmsgparam1, "")
                            StrLclRet(0) = StrLclBR(0)

                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet


                        End If

                        'Begining Transaction
                        objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatRead)
                        TxnFlag = True

                        ' "1" means approval may proceed. Any other value is answered with P007 as
                        ' an ERROR, status "0", and a return that leaves the transaction for the
                        ' Finally block to roll back.
                        StrApprvRet = objuna.FnApprove(strunqid, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)

                        If StrApprvRet(0) = "1" Then
                            objdal.ScrXmlSchema = _ScrXmlSchema
                            masterXml = objthedll.FnDSToXML(ds)
                            masterXml = Replace(masterXml, "&gt;", ">")
                            masterXml = Replace(masterXml, "&lt;", "<")
                            StrLclRet = objdal.FnBRS_sUPDOWCLRCashBooking(strMnuID, strunqid, strxml2, strDtTime, strUsrID, AllowOverride, solFlag, VesselNum, strmode, strLang)
                            Dim ErrorStr1() As String
                            ' Commits only if both the update and the pending-copy delete return
                            ' "-1", which gives P003. Otherwise it rolls back and reports E014
                            ' with status "0".
                            If StrLclRet(0) = "-1" Then
                                ErrorStr1 = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                                If StrLclRet(0) = "-1" And ErrorStr1(0) = "-1" Then
                                    objDATxn.FuncCommitTransaction(strunqid)
                                    TxnFlag = False
                                Else
                                    objDATxn.FuncRollbackTransaction(strunqid)
                                    TxnFlag = False
                                End If
                                If StrLclRet(0) = "-1" And ErrorStr1(0) = "-1" Then
                                    ErrStr = "P003"
                                Else
                                    ErrStr = "E014"
                                    StrLclRet(0) = "0"
                                End If
                            ElseIf StrApprvRet(0) = "2" Then
                                ErrStr = "P003"
                            ElseIf StrApprvRet(0) = "3" Then
                                ErrStr = "P009"
                            ElseIf StrApprvRet(0) = "4" Then
                                ErrStr = "P010"
                            ElseIf StrApprvRet(0) = "5" Then
                                ErrStr = "P007"
                            Else
                                ErrStr = "E014"
                            End If
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, ErrStr, "PROCESS", objthedll.FNReadResource(ErrStr, strLang, "MSG"), "")
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Else
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P007", "ERROR", objthedll.FNReadResource("P007", strLang, "MSG"), "")

                            StrLclRet(0) = "0"
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            Return StrLclRet
                        End If


                    ' Saves the screen as a new draft under the record key. "-1" commits with
                    ' P005. Anything else adds Err001 and rolls back.
                    Case "NF"
                        '                   For Save As New Draft --Add Mode
                        '                   --------------------------------
                        objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatRead)
                        TxnFlag = True


                        StrRet = objdraft.FnInsertDraft(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)

                        If StrRet(0) = "-1" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"), "")
                            StrRet(1) = StrErrMsg

                            ' ds is not reloaded in this branch, so the reply is built from
                            ' whatever ds last held on this instance, for example the result of
                            ' FnRtnListItem.
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            StrRet(0) = "-1"
                        Else

                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "Err001", "validation", objthedll.FNReadResource("Err001", strLang, "MSG"), "")
                            StrRet(1) = StrErrMsg
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                        End If

                        If StrRet(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False


                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                        End If

                    ' Updates the existing draft found by the primary key in TBLCONTROLDEF. "-1"
                    ' commits with P005. Anything else adds E001 and rolls back.
                    Case "GF"
                        '                   For Modify Draft
                        '                   ----------------
                        ds = New DataSet
                        strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                        objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatRead)
                        TxnFlag = True

                        StrRet = objdraft.FnUpdateDraft(strunqid, strPKID, strdispfld, strscreenxml, strUsrID, strDtTime)

                        If StrRet(0) = "-1" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"), "")
                            StrRet(1) = StrErrMsg

                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            StrRet(0) = "-1"
                        Else

                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "validation", objthedll.FNReadResource("E001", strLang, "MSG"), "")
                            StrRet(1) = StrErrMsg
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        End If

                        If StrRet(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                        End If


                    ' Reject. The pending copy must be rejected first, and any status other than
                    ' "-1" rolls back and returns at once. The booking is then updated with flag
                    ' "R" and 1.
                    Case "R"
                        '                   For reject
                        '                   ----------
                        Dim ValidFlag As String
                        Dim solFlag As Integer
                        ValidFlag = "R"
                        solFlag = 1

                        objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatRead)

                        TxnFlag = True

                        StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)
                        If StrLclRet(0) <> "-1" Then
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet
                        End If

                        ds = objthedll.FnXMLToDS(strscreenxml, "")
                        masterXml = objthedll.FnDSToXML(ds)
                        objdal.ScrXmlSchema = _ScrXmlSchema

                        StrLclRet = objdal.FnBRS_sUPDOWCLRCashBooking(strMnuID, strunqid, masterXml, strDtTime, strUsrID, AllowOverride, ValidFlag, solFlag, strmode, strLang)


                        ' "-1" adds P004 and commits. Any other status leaves TxnFlag True, so the
                        ' Finally block rolls back.
                        If StrLclRet(0) = "-1" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"), "")
                            StrLclRet(1) = StrErrMsg

                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            If StrLclRet(0) = "-1" Then
                                objDATxn.FuncCommitTransaction(strunqid)
                                TxnFlag = False

                                StrLclRet(0) = "-1"
                            Else
                                objDATxn.FuncRollbackTransaction(strunqid)
                                TxnFlag = False
                            End If
                        End If
                End Select


                ' Every branch without its own return ends here. The reply is rebuilt from dsobj
                ' with all messages gathered so far. Only MC, A and R copy their status into
                ' StrRet. NF and GF set StrRet directly, and for them only slot 1 is replaced
                ' here.
                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                If strmode = "MC" OrElse strmode = "A" OrElse strmode = "R" Then
                    StrRet(0) = StrLclRet(0)
                End If
                StrRet(1) = StrLclRet(1)
                FnSetToDB = StrRet
                Exit Function

            Catch objExp As Exception
                Throw
            Finally
                ' Rolls back any transaction a branch left open, whether through Exit Select, a
                ' return or an exception.
                If TxnFlag = True Then
                    objDATxn.FuncRollbackTransaction(strunqid)
                End If
                objDATxn.FuncCloseConnection(strunqid)
            End Try
        End Function

        ''' <summary>
        ''' Acts only when the mode tag is "D": it opens a connection and a transaction, then
        ''' deletes by screen ID and record key with the delete flag "Y". "-1" adds P004 and
        ''' commits. Any other status is rolled back by the Finally block. For other modes it
        ''' returns the StrLclRet field with only its reply slot rebuilt.
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal blnAllowOverride As Boolean = False)
            Try

                Dim NickName As String
                Dim Delflag As String
                Dim AllowOverride As Boolean = False
                Dim StrRet(2) As String

                FnAssgnEvToStr(strXML, colnEntVar, dsobj)
                ' The screen's first table must contain an AssetCode column, because DataRow.Item
                ' throws for an unknown column name.
                NickName = dsobj.Tables(strTblName).Rows(0).Item("AssetCode")

                If strmode = "D" Then

                    objDATxn.FuncCreateConnection(strunqid, strconn)
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatRead)
                    TxnFlag = True
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    Dim strDelXML As String = objthedll.FnDSToXML(ds)
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    Delflag = "Y"

                    StrLclRet = objdal.FndeleteAst(strunqid, strScrID, strScrMVal, Delflag, AllowOverride)

                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        If StrLclRet(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False

                            StrLclRet(0) = "-1"
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                        End If
                    End If
                End If

                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                StrRet(1) = StrLclRet(1)
                Return StrLclRet

            Catch objExp As Exception
                Throw
            Finally
                If TxnFlag Then objDATxn.FuncRollbackTransaction(strunqid)
                objDATxn.FuncCloseConnection(strunqid)
            End Try
        End Function

        ''' <summary>
        ''' Adds a string column with this name to the first table and sets it on row 0.
        ''' DataColumnCollection.Add throws when the name already exists, so each name can be
        ''' assigned only once per DataSet, and callers apply it to a freshly parsed ds.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Try
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
                DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
                Exit Function
            Catch objExp As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Like FnAssignToDS, but it first checks whether the column exists and adds it only if
        ''' missing. This lets it overwrite a value, and it writes the row given by RowID rather
        ''' than row 0.
        ''' </summary>
        Private Function FnAssignToDS1(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Integer)
            Try
                Dim found As Boolean = False
                Dim col As New DataColumn
                For i As Integer = 0 To DSet.Tables(0).Columns.Count - 1

                    If DSet.Tables(0).Columns(i).ColumnName = ItmName Then
                        found = True
                        Exit For

                    End If

                Next
                If Not found Then
                    DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
                End If

                DSet.Tables(0).Rows(RowID).Item(ItmName) = ItmVal.ToString
                Exit Function

            Catch objExp As Exception
                Throw
            End Try
        End Function


        ''' <summary>
        ''' Parses the request twice: once with the screen schema into colnEntVar and DS, once into
        ''' DSevent for the event fields. It then derives the connection key, connection string,
        ''' table name, record key, snapshot XML and primary key that every other method relies on.
        ''' </summary>
        Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
            Try

                DS = New DataSet
                Dim DSevent As New DataSet
                ' Writes the class field colnEntVar directly.
                objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
                objxmlmsg.FuncGetXMLString(strXML, DSevent, DS, StrErrMsg)
                strScrID = DSevent.Tables(0).Rows(0).Item("evScrId")
                strUsrID = DSevent.Tables(0).Rows(0).Item("evUsrId")
                strmode = DSevent.Tables(0).Rows(0).Item("evOprtnTag")
                strMnuID = DSevent.Tables(0).Rows(0).Item("evMnuId")
                strCrtdDt = DSevent.Tables(0).Rows(0).Item("evLogDt")
                strlogtime = DSevent.Tables(0).Rows(0).Item("evLogTime")
                strDtTime = DSevent.Tables(0).Rows(0).Item("evDateTime")
                strLang = DSevent.Tables(0).Rows(0).Item("evUsrBrwLang")
                ' The first parsed table counts as the header. Lodgementdate, Type, BrID and
                ' BatchID must exist in its first row, or the item reads below throw.
                strTblName = DS.Tables(0).TableName
                ' Example: user "U1", screen "S9" and event date-time "T" give the key "U1S9T".
                strunqid = strUsrID + strScrID + strDtTime
                strconn = objconfig.GetCnStr
                strScrMVal = DS.Tables(strTblName).Rows(0).Item("Lodgementdate") + "|" + DS.Tables(strTblName).Rows(0).Item("Type") + "|" + DS.Tables(strTblName).Rows(0).Item("BrID") + "|" + DS.Tables(strTblName).Rows(0).Item("BatchID")
                Dim Lodgementdate As String
                Dim [Type] As String
                Dim Batchid As String
                Lodgementdate = DS.Tables(strTblName).Rows(0).Item("Lodgementdate")
                [Type] = DS.Tables(strTblName).Rows(0).Item("Type")
                ' strBrID is kept in a field because the M branch of FnFetchFrmDB passes it to
                ' Fngetdata.
                strBrID = DS.Tables(strTblName).Rows(0).Item("BrID")
                Batchid = DS.Tables(strTblName).Rows(0).Item("BatchID")

                strscreenxml = objthedll.FnDSToXML(DS)
                ' TBLCONTROLDEF with an HDU_PK_ID column is required, so every request routed
                ' through here must carry it.
                strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                ' The operator branch is read last, so if an earlier read throws, stropbrid keeps
                ' its value from the previous request.
                stropbrid = DSevent.Tables(0).Rows(0).Item("evBrId")

            Catch objExp As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Asks the sequence for its next value for the purpose and branch, and returns the Value
        ''' column of the first row. If the result has no table or no rows, the function ends
        ''' without a Return and yields Nothing.
        ''' </summary>
        Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
            Try
                Dim GenDs As New DataSet
                Dim TempDs As New DataSet
                GenDs = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strunqid, strPurpose, strBrID), "")
                If GenDs.Tables.Count > 0 Then
                    If GenDs.Tables(0).Rows.Count > 0 Then
                        Dim GenCode As String
                        GenCode = GenDs.Tables(0).Rows(0).Item("Value")
                        Return GenCode
                    End If
                End If
            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Fetches list items for a purpose through ObjWELNONO, after FuncInitComp has been called
        ''' on it. It uses strunqid from the last parsed request. The shared ds field is replaced,
        ''' which affects later branches that reply from ds without reloading it.
        ''' </summary>
        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
            Try
                ds = New DataSet
                ObjWELNONO.FuncInitComp()
                ds = ObjWELNONO.FnRtnListItem(strunqid, strPurpose, Nothing, Nothing)
                FnRtnListItem = objthedll.FnDSToXML(ds)
            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Offers the current value to the sequence. When the result's Changed column is anything
        ''' other than "0", the sequence's Value is returned in its place. For example, current "42"
        ''' with Changed "1" and Value "43" returns "43". Changed "0" returns "42".
        ''' </summary>
        Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
            Try
                Dim GenDs As New DataSet
                Dim GenChkDs As New DataSet
                GenChkDs = objthedll.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
                Dim GenCode As String
                If GenChkDs.Tables(0).Rows(0).Item("Changed") <> "0" Then
                    GenCode = GenChkDs.Tables(0).Rows(0).Item("Value")
                Else
                    GenCode = strCurVal
                End If
                Return GenCode
            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Builds the defaults for an empty screen. The lodgement date and the detail issue date
        ''' come from the event's business date, BrID comes from the event branch, and Type is set
        ''' to GeneralClearing. The status is "-1".
        ''' </summary>
        Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
            Try
                Dim DsPageLoad As New DataSet
                Dim strPageLoad(2) As String
                DsPageLoad.DataSetName = "DETAIL"
                objxmlmsg.FuncGetXMLString(strxml, colnEntVar, DsPageLoad, StrErrMsg, _ScrXmlSchema)
                ' strunqid and strconn here are the values left by an earlier request on this
                ' instance, because this method does not call FnAssgnEvToStr.
                objDATxn.FuncCreateConnection(strunqid, strconn)
                DsPageLoad.Tables("BRS_tOWClrEntryHdr").Rows(0).Item("Lodgementdate") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")
                DsPageLoad.Tables("BRS_tOWClrEntryHdr").Rows(0).Item("BrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                DsPageLoad.Tables("BRS_tOWClrEntrydtl").Rows(0).Item("IssueDate") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")
                DsPageLoad.Tables("BRS_tOWClrEntryHdr").Rows(0).Item("Type") = "GeneralClearing"

                strPageLoad(0) = "-1"
                strPageLoad(1) = objxmlmsg.FuncSetXMLString(colnEntVar, DsPageLoad, StrErrMsg)
                Return strPageLoad

            Catch objExp As Exception
                Throw
            Finally
                objDATxn.FuncCloseConnection(strunqid)
            End Try
        End Function

        ''' <summary>
        ''' Handles two grid buttons. BTNAddToGrid appends the detail row to the ITEMDET grid, and
        ''' BTNUpdGrd overwrites the grid row whose Rownum matches. Both serialise the grid back
        ''' into a newly built TBLCONTROL. Any other control name gets the parsed request back with
        ''' status "-1".
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As Boolean = False)
            Try
                objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
                If ctrlname = "BTNAddToGrid" Then
                    Dim TblTable As DataTable
                    TblTable = New DataTable
                    TblTable = New DataTable
                    TblTable.Columns.Add("DataGrid1", System.Type.GetType("System.String"))
                    Dim GridDt As New DataTable
                    Dim tempdt As New DataTable
                    Dim GridDs As New DataSet
                    Dim tempds As New DataSet
                    Dim tempdss As New DataSet
                    GridDs.DataSetName = "NewDataSet"
                    ' An empty DataGrid1 means no grid yet. In that case the detail table, the
                    ' second parsed table, is copied in as the first row with Rownum "1".
                    If ds.Tables("TBLCONTROL").Rows(0).Item("datagrid1") <> "" Then
                        GridDs = objthedll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0).Item("datagrid1"), "")
                        tempdss = ds.Copy
                        GridDs.Tables(0).TableName = "ITEMDET"
                        GridDs.DataSetName = "NewDataSet"
                        Dim NewDr As DataRow
                        NewDr = GridDs.Tables(0).NewRow
                        GridDs.Tables(0).Rows.Add(NewDr)
                        Dim lrow As Long
                        lrow = GridDs.Tables(0).Rows.Count - 1
                        With GridDs.Tables(0).Rows(lrow)
                            ' Rownum is the row count after the add, so a grid of 2 rows gets a
                            ' new row numbered 3. After a row has been removed, this can repeat an
                            ' existing number.
                            .Item("Rownum") = GridDs.Tables(0).Rows.Count
                            .Item("InstrType") = ds.Tables(1).Rows(0).Item("InstrType")
                            .Item("InstrNo") = ds.Tables(1).Rows(0).Item("InstrNo")
                            .Item("IssueDate") = ds.Tables(1).Rows(0).Item("IssueDate")
                            .Item("TxnAmount") = ds.Tables(1).Rows(0).Item("TxnAmount")
                            .Item("DrawBankCode") = ds.Tables(1).Rows(0).Item("DrawBankCode")
                            .Item("DrawBankBranchCode") = ds.Tables(1).Rows(0).Item("DrawBankBranchCode")
                            .Item("Drawername") = ds.Tables(1).Rows(0).Item("Drawername")
                            .Item("AcctID") = ds.Tables(1).Rows(0).Item("AcctID")
                            .Item("DAcctID") = ds.Tables(1).Rows(0).Item("DAcctID")
                            .Item("PrdID") = ds.Tables(1).Rows(0).Item("PrdID")
                            .Item("SubBatchID") = ds.Tables(1).Rows(0).Item("SubBatchID")
                            .Item("BatchTotalAmount") = ds.Tables(1).Rows(0).Item("BatchTotalAmount")

                        End With


                    Else

                        ds.Tables(1).Rows(0).Item("Rownum") = "1"

                        tempdt = ds.Tables(1).Copy
                        GridDs.Tables.Add(tempdt)
                        GridDs.Tables(0).TableName = "ITEMDET"
                        GridDs.DataSetName = "NewDataSet"

                    End If

                    Dim drow As DataRow
                    drow = TblTable.NewRow
                    TblTable.Rows.Add(drow)
                    ' The replacement TBLCONTROL has only the DataGrid1 column, so any other
                    ' TBLCONTROL columns from the request are left out of the reply.
                    TblTable.Rows(0).Item("DataGrid1") = objthedll.FnXMLInAttrFrmt(GridDs)
                    TblTable.TableName = "TBLCONTROL"
                    ds.Tables.Remove("TBLCONTROL")
                    ds.Tables.Add(TblTable)
                End If


                If ctrlname = "BTNUpdGrd" Then
                    Dim TblTable As DataTable
                    TblTable = New DataTable
                    TblTable = New DataTable
                    TblTable.Columns.Add("DataGrid1", System.Type.GetType("System.String"))
                    Dim GridDt As New DataTable
                    Dim tempdt As New DataTable
                    Dim GridDs As New DataSet
                    Dim tempds As New DataSet
                    GridDs.DataSetName = "NewDataSet"
                    GridDs = objthedll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0).Item("datagrid1"), "")
                    GridDs.Tables(0).TableName = "ITEMDET"
                    GridDs.DataSetName = "NewDataSet"
                    Dim count As Long = GridDs.Tables(0).Rows.Count - 1
                    Dim i As Long
                    For i = 0 To count
                        ' Every grid row whose Rownum equals the detail row's Rownum receives the
                        ' detail values, so a duplicated number updates every row that carries it.
                        If GridDs.Tables(0).Rows(i).Item("Rownum") = ds.Tables("BRS_tOWClrEntrydtl").Rows(0).Item("Rownum") Then
                            GridDs.Tables(0).Rows(i).Item("PrdID") = ds.Tables("BRS_tOWClrEntrydtl").Rows(0).Item("PrdID")
                            GridDs.Tables(0).Rows(i).Item("AcctID") = ds.Tables("BRS_tOWClrEntrydtl").Rows(0).Item("AcctID")
                            GridDs.Tables(0).Rows(i).Item("DAcctID") = ds.Tables("BRS_tOWClrEntrydtl").Rows(0).Item("DAcctID")
                            GridDs.Tables(0).Rows(i).Item("SubBatchID") = ds.Tables("BRS_tOWClrEntrydtl").Rows(0).Item("SubBatchID")
                            GridDs.Tables(0).Rows(i).Item("BatchTotalAmount") = ds.Tables("BRS_tOWClrEntrydtl").Rows(0).Item("BatchTotalAmount")
                            GridDs.Tables(0).Rows(i).Item("InstrType") = ds.Tables("BRS_tOWClrEntrydtl").Rows(0).Item("InstrType")
                            GridDs.Tables(0).Rows(i).Item("InstrNo") = ds.Tables("BRS_tOWClrEntrydtl").Rows(0).Item("InstrNo")
                            GridDs.Tables(0).Rows(i).Item("IssueDate") = ds.Tables("BRS_tOWClrEntrydtl").Rows(0).Item("IssueDate")
                            GridDs.Tables(0).Rows(i).Item("TxnAmount") = ds.Tables("BRS_tOWClrEntrydtl").Rows(0).Item("TxnAmount")
                            GridDs.Tables(0).Rows(i).Item("DrawBankCode") = ds.Tables("BRS_tOWClrEntrydtl").Rows(0).Item("DrawBankCode")
                            GridDs.Tables(0).Rows(i).Item("DrawBankBranchCode") = ds.Tables("BRS_tOWClrEntrydtl").Rows(0).Item("DrawBankBranchCode")
                            GridDs.Tables(0).Rows(i).Item("Drawername") = ds.Tables("BRS_tOWClrEntrydtl").Rows(0).Item("Drawername")
                        End If

                    Next
                    Dim drow As DataRow
                    drow = TblTable.NewRow
                    TblTable.Rows.Add(drow)
                    TblTable.Rows(0).Item("DataGrid1") = objthedll.FnXMLInAttrFrmt(GridDs)
                    TblTable.TableName = "TBLCONTROL"
                    ds.Tables.Remove("TBLCONTROL")
                    ds.Tables.Add(TblTable)
                End If
                ' Status "-1" is returned in every case, including control names that match
                ' neither button.
                StrRet(0) = "-1"
                StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                Return StrRet
            Catch
                Throw
            End Try
        End Function

#End Region

#Region " Property Procedures"

        'Property Procedure to Screen Schema
        Dim _ScrXmlSchema As String
        ''' <summary>
        ''' Screen schema string. FnAssgnEvToStr, FnInitPage and FnCallFrmUIEvent use it to parse
        ''' requests, and it is copied onto objbl and objdal, so it must be set before any of them
        ''' is called.
        ''' </summary>
        Public Property ScrXmlSchema() As String
            Get
                Return _ScrXmlSchema
            End Get
            Set(ByVal Value As String)
                _ScrXmlSchema = Value
            End Set
        End Property

        'Property Procedure to Parent Screen Identifier
        Dim _ParentScrId As String
        Public Property ParentScrId() As String
            Get
                Return _ParentScrId
            End Get
            Set(ByVal Value As String)
                _ParentScrId = Value
            End Set
        End Property

        'Property Procedure to Parent Menu Identifier
        Dim _ParentMnuId As String
        ''' <summary>
        ''' When not empty, the NC/GC save also files ParentXML as a pending copy under this parent
        ''' menu if the parent has none yet.
        ''' </summary>
        Public Property ParentMnuId() As String
            Get
                Return _ParentMnuId
            End Get
            Set(ByVal Value As String)
                _ParentMnuId = Value
            End Set
        End Property

        'Property Procedure to Parent XML
        Dim _ParentXML As String
        ''' <summary>
        ''' Screen XML filed for the parent menu during an NC/GC save when ParentMnuId is set.
        ''' </summary>
        Public Property ParentXML() As String
            Get
                Return _ParentXML
            End Get
            Set(ByVal Value As String)
                _ParentXML = Value
            End Set
        End Property
        'Property Procedure to Screen Caption
        Dim _ScrXmlCaption As String
        ''' <summary>
        ''' Caption source used with FnReadCaption to name fields in messages (BatchID, ChequeDt).
        ''' It is also copied onto objbl before validation.
        ''' </summary>
        Public Property ScrXmlCaption() As String
            Get
                Return _ScrXmlCaption
            End Get
            Set(ByVal Value As String)
                _ScrXmlCaption = Value
            End Set
        End Property

#End Region

    End Class
End Namespace
