Imports System.Xml
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.DAL_BRS
Imports WELNONOFRW

Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN


Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTUnAuthorized

Imports TTDataAccess.FRW
Imports TTDataAccess.FRW.TTDataAccess

Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONO.BL_BRS

Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONO.BRValidation

Namespace OM_BRS
''' <summary>
''' Serves one inward clearing entry screen. Each public method decodes the request XML into shared
''' instance fields, then acts on the operation tag in strmode. Results are string arrays: element 0
''' is a status code and element 1 is the screen XML with any messages. Across this class, "-1" is
''' the code that leads to commit, "0" marks failure and "1" marks a validation result or no data.
''' Because the fields hold per-request state, one instance should serve one request at a time.
''' </summary>
Public Class OM_IW_EntryScreen

    ''' <summary>
    ''' Starts as an empty ERRMSG element. FuncAppendMessage calls add messages to it, and some
    ''' validation branches replace it wholesale with the message XML returned by a validator. It is
    ''' a field, so its content lives as long as the instance.
    ''' </summary>
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>" 'Private variable containing the error message.
    ''' <summary>
    ''' Passed to FuncGetXMLString when parsing the request, and copied onto objbl and objdal before
    ''' their validation or update calls. It must be set through ScrXmlSchema before any public
    ''' method runs.
    ''' </summary>
    Private _ScrXmlSchema As String 'Variable containing the screen's form schema
    Private _ScrXmlCaption As String
    Private strscreenxml As String
    Private strconn As String 'Variable to hold the coonection string
    ''' <summary>
    ''' Set in FnAssgnEvToStr by joining user ID, screen ID and event date-time. It keys the pooled
    ''' connection and transaction inside objDATxn, and every DAL call receives it. For example,
    ''' user "U1", screen "S9" and date-time "T" give "U1S9T".
    ''' </summary>
    Private strunqid As String 'For Connection pooling
    ''' <summary>
    ''' Result array returned by FnSetToDB and FnCallFrmUIEvent. Dim (2) gives indexes 0 to 2; only
    ''' 0 and 1 are filled here.
    ''' </summary>
    Private StrRet(2) As String
    Private strdraft As String
    Private strstatus As String
    ''' <summary>
    ''' Scratch result that each DAL or store call overwrites wholesale. A status test must
    ''' therefore follow the call whose result it means to check.
    ''' </summary>
    Private StrLclRet(2) As String 'Return value
    Private StrGrdRet(2) As String 'Return value
    ''' <summary>
    ''' Business-rule validation result from objbr. A "0" in element 0 stops a save or fetch, and
    ''' element 1 then carries that validator's message XML.
    ''' </summary>
    Private StrLclBR(2) As String 'Return value

    ''' <summary>
    ''' Operation tag read from evOprtnTag. It selects the branch in FnFetchFrmDB, FnSetToDB and
    ''' FnDeleteFrmDB, and decides which status FnSetToDB returns.
    ''' </summary>
    Private strmode As String 'Variable to hold current mode
    Private strCrtdBy As String
    Private strDtTime As String
    Private strScrChangXML As String
    ''' <summary>
    ''' Record key "LodgementDate|BRID|BatchID" built from the entry row, for example "D|B1|7". The
    ''' unauthorized store and the draft store address the record by this key, together with the
    ''' menu ID and operating branch.
    ''' </summary>
    Private strScrMVal As String
    Private strScrID As String 'Variable containing the screen ID 
    Private strUsrID As String
    Private strKyFlds As String
    Private strPKID As String
    Private strTblName As String
    Private strid As String
    Private strMsgID As String
    Private strlinkid As String
    Private stropbrid As String
    ''' <summary>
    ''' Starts empty and is passed unchanged as the display-field argument to the unauthorized and
    ''' draft store calls.
    ''' </summary>
    Private strdispfld As String = ""
    Private strtxnflag As String
    Private strMnuID As String
    Private strCrtdDt As String
    Private strnewxml As String
    Private strxml2 As String
    Private strbatch() As String
    Private purpose As String
    Private busnsdate As String
    Private strlogtime As String

    ''' <summary>
    ''' Filled by FuncGetXMLString with the request's event variables. FnRtnEntColValue reads values
    ''' such as evBusnsDt and evBrId from it, and FuncSetXMLString takes it to rebuild each
    ''' response.
    ''' </summary>
    Private colnEntVar() As Collection

    ''' <summary>
    ''' dsobj holds the parsed screen, ds is a working copy re-parsed from strscreenxml, and dsnew
    ''' is a copy stripped of the control tables. They are fields, so a branch that does not reset
    ''' one sees what an earlier step left in it.
    ''' </summary>
    Private dsnew, dsobj, dsapp, dsby, dsdraft, ds, dsHis, dssel, dsun As New DataSet
    Private dt As New DataTable
    ''' <summary>
    ''' True only between FuncBeginTransaction and the matching commit or rollback. The Finally
    ''' blocks roll back whenever it is still True, so an exception or an early exit never leaves a
    ''' transaction open on the pooled connection.
    ''' </summary>
    Private TxnFlag As Boolean
    Private StrMsgParam As String
    Private strerrmsg1 As String

    ''' <summary>
    ''' strBrID is taken from BRID in FnAssgnEvToStr. In modify fetch it is passed with strPrdID and
    ''' strAcctID to Fngetdata.
    ''' </summary>
    Private strBrID As String
    Private strPrdID As String
    Private strAcctID As String
    Private strBatchID As String
    Private strbusnsdt As String
    Private strmsgparam1 As String
    Private strmsgparam2 As String
    Private strerrmsgBR As String

    ''' <summary>
    ''' Screen data access, covering batch numbering, batch checks, grid rows, bookings, the bills
    ''' view and history.
    ''' </summary>
    Dim objdal As New DAL_IW_EntryScreen
    Dim objxmlmsg As New clsXMLMessage
    Dim objsys As New clsWELNONO
    ''' <summary>
    ''' Used only to read event variables out of colnEntVar by name.
    ''' </summary>
    Private objWELNONOGEN As New clsWELNONOGEN
    Private ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    Private objtheysdll As New StrManip
    Private objdraft As New DAL_Draft
    ''' <summary>
    ''' Unauthorized-record store. Its fetch, insert, update, approve, reject and delete calls are
    ''' keyed by menu ID, strScrMVal and operating branch, and a lookup by primary key is also used.
    ''' </summary>
    Private objuna As New TTUnAuthorized
    ''' <summary>
    ''' Connection and transaction control, all keyed by strunqid. FuncCreateConnection must run
    ''' after FnAssgnEvToStr has set strunqid and strconn.
    ''' </summary>
    Private objDATxn As New DAComCon
    ''' <summary>
    ''' Converts between XML and DataSets, flattens grids into attribute-format XML, and reads
    ''' localized message text by code and language.
    ''' </summary>
    Private objthedll As New StrManip
    Private objconfig As New CBS_Config
    ''' <summary>
    ''' Record-level validation. Each caller copies the schema and captions onto it immediately
    ''' before calling FnRecValdtn or FnRecValdtn_NC.
    ''' </summary>
    Private objbl As New BL_IW_EntryScreen
    ''' <summary>
    ''' Sequence generator used by FuncGenCode and FuncGenCodeChk.
    ''' </summary>
    Private objSeqGen As New DAComCon_SeqCreator

    Private strLang As String 'Language in which messages should be displayed
    Private strDispFields As String

    ''' <summary>
    ''' Business-rule validation driven by menu ID and mode. A "0" in element 0 of its result means
    ''' a rule failed.
    ''' </summary>
    Private objbr As New ClsBRValidation

    Private strScrMnVal As String
    ''' <summary>
    ''' Parent screen context. A non-empty _ParentMnuId makes the NC/GC maker path register
    ''' _ParentXML in the unauthorized store under the parent menu before this screen's own record.
    ''' </summary>
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String

    ''' <summary>
    ''' Loads data for display by mode. N prepares a new batch, M loads an existing batch or its
    ''' pending change, U loads an unauthorized record, V shows the bills view, H shows history and
    ''' G opens a draft. It opens a connection but starts no transaction, and the Finally block
    ''' closes it on every exit, including early Returns. If the mode matches no case, the method
    ''' returns the local array with its elements unset.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()


        Dim strXMLAppnd(2) As String
        Dim strRecMsgParam As String
        Dim strBranchID As String
        Dim strLodgementDt As String
        Dim strBatchID As String
        Dim datgrd As DataTable
        Dim datgrid As DataTable
        Dim dsGrdIns As DataSet
        Dim dsdg As DataSet
        Dim strFetch() As String
        Dim strUnAuth() As String
        Dim strHist() As String
        Dim strDraftRet() As String


        Try
            ' Parsing must come first, because it sets strunqid and strconn, which the connection
            ' needs, and fills dsobj, which the key below reads.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)


            strScrMVal = dsobj.Tables("BRS_tIWClrEntry").Rows(0).Item("LodgementDate") + "|" + dsobj.Tables("BRS_tIWClrEntry").Rows(0).Item("BRID") + "|" + dsobj.Tables("BRS_tIWClrEntry").Rows(0).Item("BatchID")
            Select Case strmode
                Case "N"

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' New-mode rules are checked against the screen XML serialized during parsing.
                    ' A failure returns status "0" with the validator's messages rendered over
                    ' dsobj.
                    StrLclBR = objbr.FnBrValidation(strMnuID, strscreenxml, strmode, strunqid, strLang)

                    If StrLclBR(0) = "0" Then
                        StrErrMsg = StrLclBR(1)
                        StrLclRet(0) = StrLclBR(0)
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    ' Takes the next batch number for purpose INWR on the business date from the
                    ' event variables. Element 1 of the result is written into the entry row, so
                    ' the new screen shows the allocated batch.
                    busnsdate = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")
                    purpose = "INWR"
                    strbatch = objdal.FnBRS_sSetNextVal(strunqid, purpose, busnsdate)
                    dsobj.Tables("BRS_tIWClrEntry").Rows(0).Item("BatchID") = strbatch(1)
                    ' Record validation runs on the request XML as received, not on dsobj with its
                    ' new batch ID.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    ' Marks the control row deleted in dsobj before dsobj is rendered back in the
                    ' branches below.
                    dsobj.Tables("TBLCONTROL").Rows(0).Delete()

                    ' Preset from ds and the validator's message part. It survives only when
                    ' record validation returns neither "-1" nor "1".
                    strXMLAppnd(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrLclRet(1))
                    ' A "-1" returns dsobj, now carrying the allocated batch, with status "-1". A
                    ' "1" appends the V023 validation message with parameter "Record" and returns
                    ' status "1".
                    If StrLclRet(0) = "-1" Then
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        strXMLAppnd(0) = "-1"
                        strXMLAppnd(1) = XMLStr
                    ElseIf StrLclRet(0) = "1" Then
                        strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                        strRecMsgParam = clsXMLMessage.FnAssgnMsgParam("Record", strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strRecMsgParam)
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        strXMLAppnd(0) = "1"
                        strXMLAppnd(1) = XMLStr
                    End If

                Case "M"


                    ' Re-parses the serialized screen into ds, so the modify steps work on a copy
                    ' separate from dsobj.
                    ds = objthedll.FnXMLToDS(strscreenxml)

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption

                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    strxml2 = objthedll.FnDSToXML(ds)

                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                    ' Modify-mode rules run on ds serialized as strxml2. A failure returns status
                    ' "0", with messages rendered over dsobj.
                    StrLclBR = objbr.FnBrValidation(strMnuID, strxml2, strmode, strunqid, strLang)

                    If StrLclBR(0) = "0" Then
                        StrErrMsg = StrLclBR(1)
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If

                    strBranchID = ds.Tables(0).Rows(0).Item("BrID")
                    strLodgementDt = ds.Tables("BRS_tIWClrEntry").Rows(0).Item("Lodgementdate")
                    strBatchID = ds.Tables(0).Rows(0).Item("BatchID")


                    ' The batch check selects the next step. "-1" loads the batch's grid rows; "0"
                    ' reports V017; any other code goes on to the unauthorized-store lookup below.
                    StrLclRet = objdal.FnCLRCHKBatch(strunqid, strBranchID, strLodgementDt, strBatchID)

                    If StrLclRet(0) = "-1" Then
                        ' Grid load for the same branch, date and batch. Only a "-1" result fills
                        ' the grid; any other result returns V017 with status "0".
                        StrGrdRet = objdal.FnCLR_sOWCGrdins(strunqid, strBranchID, strLodgementDt, strBatchID)

                        If StrGrdRet(0) = "-1" Then


                            dsGrdIns = New DataSet
                            datgrd = New DataTable
                            dsGrdIns = objthedll.FnXMLToDS(StrGrdRet(1))

                            datgrd = New DataTable
                            datgrd.Columns.Add("DataGrid1", Type.GetType("System.String"))
                            Dim drTbRow As DataRow = datgrd.NewRow
                            datgrd.Rows.Add(drTbRow)

                            datgrid = New DataTable

                            dsdg = New DataSet
                            ' Copy is required because a DataTable can belong to only one DataSet;
                            ' adding dsGrdIns's own table to dsdg would throw ArgumentException.
                            datgrid = dsGrdIns.Tables(0).Copy

                            dsdg.Tables.Add(datgrid)

                            ' The grid XML format expected in DataGrid1 uses a NewDataSet root
                            ' with ITEMDET rows, the same shape FnCallFrmUIEvent builds.
                            dsdg.Tables(0).TableName = "ITEMDET"
                            dsdg.DataSetName = "NewDataSet"

                            ' The grid is stored as one attribute-format XML string in the control
                            ' row. The key fields are then written back so the response keeps the
                            ' batch identity.
                            ds.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = objthedll.FnXMLInAttrFrmt(dsdg)
                            ds.Tables("BRS_tIWClrEntry").Rows(0).Item("Lodgementdate") = strLodgementDt
                            ds.Tables("BRS_tIWClrEntry").Rows(0).Item("BrID") = strBranchID
                            ds.Tables("BRS_tIWClrEntry").Rows(0).Item("BatchID") = strBatchID


                        Else
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"))
                            StrLclRet(0) = "0"
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            Return StrLclRet
                        End If

                    End If

                    ' After a successful grid load StrLclRet still holds the batch check's "-1",
                    ' because the grid result went to StrGrdRet. The "-1" branch below therefore
                    ' returns the filled ds. A "0" from the batch check returns V017 with status
                    ' "1".
                    If StrLclRet(0) = "0" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"))
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet
                    ElseIf StrLclRet(0) = "-1" Then
                        StrLclRet(0) = "-1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet


                    Else

                        ' Looks for a pending unauthorized change to this batch. A "6" appends
                        ' message P009 and falls through to the final Return with status "6". Any
                        ' other code except "0" means a stored copy exists; its screen XML sits in
                        ' the first cell of the first table and is returned when it has rows.
                        strXMLAppnd = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)

                        If strXMLAppnd(0) = "6" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", strLang, "MSG"))
                            strXMLAppnd(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        ElseIf strXMLAppnd(0) <> "0" Then
                            dsun = objthedll.FnXMLToDS(strXMLAppnd(1))
                            ds = objthedll.FnXMLToDS(CStr(dsun.Tables(0).Rows(0).Item(0)))

                            If ds.Tables(0).Rows.Count > 0 Then

                                objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                                strXMLAppnd(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                                Return strXMLAppnd
                            End If
                        Else
                            ' A "0" means no pending change exists, so the authorized data is
                            ' read. A result of "1" reports V017 with status "1". Any other result
                            ' returns the rows, plus a copy of TBLCONTROLDEF, with status "-1".
                            Dim dsGrdDetails As DataSet
                            Dim DtTable As DataTable

                            strFetch = objdal.Fngetdata(strunqid, strBrID, strPrdID, strAcctID)

                            dsGrdDetails = New DataSet
                            DtTable = New DataTable

                            If strFetch(0) <> "1" Then

                                dsGrdDetails = objthedll.FnXMLToDS(strFetch(1))
                                ' Copy is needed because TBLCONTROLDEF already belongs to dsobj,
                                ' and a table cannot join a second DataSet.
                                DtTable = dsobj.Tables("TBLCONTROLDEF").Copy
                                dsGrdDetails.Tables.Add(DtTable)


                                objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, "Y", "N", "N")
                                strXMLAppnd(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsGrdDetails, StrErrMsg)
                                strXMLAppnd(0) = "-1"

                                Return strXMLAppnd
                            Else


                                strXMLAppnd(0) = "1"

                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"))
                                strXMLAppnd(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                                Return strXMLAppnd

                            End If


                        End If

                    End If


                ' Loads an unauthorized record by the primary key held in TBLCONTROLDEF.HDU_PK_ID.
                ' The store returns a wrapper whose first cell holds the screen XML: dsobj takes
                ' the wrapper and dsun the screen, which is returned with status "-1".
                Case "U"

                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") ''get pk
                    strUnAuth = objuna.FnGETUnAuth(strunqid, strPKID)
                    dsobj = objthedll.FnXMLToDS(strUnAuth(1))
                    dsun = objthedll.FnXMLToDS(CStr(dsobj.Tables(0).Rows(0).Item(0)))
                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                    strXMLAppnd(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsun, StrErrMsg)
                    strXMLAppnd(0) = "-1"

                ' View mode reads its filters from TBLCONTROL and BRS_tBillsReceivDet, but only
                ' branch, to-cheque date, product and account reach FnBRS_sSelBillsView. A "0"
                ' result means no records and returns message P019 with status "1".
                Case "V"
                    Dim dtFinal As DataTable
                    Dim dtsFinal, dsTransitSource As DataSet
                    dtFinal = New DataTable
                    dtsFinal = New DataSet
                    dsTransitSource = New DataSet
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    Dim strhoapprovaldb As DataSet
                    strhoapprovaldb = New DataSet
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    Dim strViewBrID As String
                    Dim strProcessDt As String
                    Dim strFromChqDt As String
                    Dim strToChqDt As String
                    Dim strViewPrdID As String
                    Dim strViewAcctID As String
                    Dim arrstr() As String
                    strViewBrID = dsobj.Tables("TBLCONTROL").Rows(0).Item("BrID")
                    strProcessDt = dsobj.Tables("TBLCONTROL").Rows(0).Item("ProcessDt")
                    strFromChqDt = dsobj.Tables("TBLCONTROL").Rows(0).Item("FromChqDt")
                    strToChqDt = dsobj.Tables("TBLCONTROL").Rows(0).Item("ToChqDt")
                    strViewPrdID = dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSPrdId")
                    strViewAcctID = dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSAcctId")
                    arrstr = objdal.FnBRS_sSelBillsView(strunqid, strViewBrID, strToChqDt, strViewPrdID, strViewAcctID)
                    If arrstr(0) = "0" Then
                        strXMLAppnd(0) = "1" 'No Records Found
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"))
                        strXMLAppnd(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return strXMLAppnd
                    Else
                        ' The first result table becomes the ITEMDET grid, which is written only
                        ' when it has rows. TotalChequeAmount comes from the first row of Table1's
                        ' Amount, and ToChequeNo is set to the grid row count; for example, three
                        ' rows give 3.
                        dsHis = objthedll.FnXMLToDS(arrstr(1))
                        dtFinal = dsHis.Tables(0).Copy
                        dtsFinal.Tables.Add(dtFinal)
                        dtsFinal.Tables(0).TableName = "ITEMDET"
                        If dtsFinal.Tables.Count > 0 Then
                            If dtsFinal.Tables(0).Rows.Count > 0 Then
                                dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = dtsFinal.GetXml
                            End If
                        End If
                        dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("TotalChequeAmount") = dsHis.Tables("Table1").Rows(0).Item("Amount")
                        dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("ToChequeNo") = dtsFinal.Tables(0).Rows.Count

                        strXMLAppnd(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        ' The integer -1 is stored as the string "-1" through implicit conversion,
                        ' the same status the other branches set as text.
                        strXMLAppnd(0) = -1
                        Return strXMLAppnd
                    End If

                ' History mode loads records for the primary key. A "1" result means none and
                ' returns P019 with status "1". Otherwise the first table is renamed SAM_tPDC and
                ' a copy of TBLCONTROLDEF is appended before rendering.
                Case "H"

                    objbl.ScrXmlSchema = _ScrXmlSchema

                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") ''get pk

                    strHist = objdal.FnGetHist(strunqid, strPKID)

                    If strHist(0) <> "1" Then

                        dsHis = objthedll.FnXMLToDS(strHist(1))

                        dsHis.Tables(0).TableName = "SAM_tPDC"
                        dt = dsobj.Tables("TBLCONTROLDEF").Copy
                        dsHis.Tables.Add(dt)

                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                        strXMLAppnd(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsHis, StrErrMsg)
                        strXMLAppnd(0) = -1

                        Return strXMLAppnd
                    Else

                        strXMLAppnd(0) = "1" 'No Records Found
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"))
                        strXMLAppnd(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return strXMLAppnd

                    End If


                ' Opens a draft by primary key. The draft wrapper's first cell holds the saved
                ' screen XML, and the primary key is written back into TBLCONTROLDEF so a later GF
                ' or GC save addresses the same draft.
                Case "G"
                    Dim dsDrafts As New DataSet
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") ''get pk
                    strDraftRet = objdraft.FnGetDraft(strunqid, strPKID)
                    dsdraft = objthedll.FnXMLToDS(strDraftRet(1))
                    dsDrafts = objthedll.FnXMLToDS(CStr(dsdraft.Tables(0).Rows(0).Item(0)))
                    dsDrafts.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    strXMLAppnd(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsDrafts, StrErrMsg)
                    strXMLAppnd(0) = -1

            End Select

            ' Reached by N, U, G, the "6" code in M and the M case where a stored copy has no
            ' rows.
            Return strXMLAppnd

        Catch ex As Exception
            ' Rethrows with the original stack trace; the Finally block still closes the
            ' connection.
            Throw


        Finally

            objDATxn.FuncCloseConnection(strunqid)

        End Try
    End Function

    ''' <summary>
    ''' Persists the screen by mode. NC and GC save a new batch (GC from a draft), MC saves a
    ''' modification, A authorizes, R rejects, NF saves a new draft and GF updates a draft. Each
    ''' writing branch runs inside one ReadCommitted transaction that is committed only on a "-1"
    ''' outcome. NC/GC return early; the other modes reach the common tail, which rebuilds element 1
    ''' from dsobj.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Dim dtsnew As DataSet
        Dim arrstrapp() As String
        Dim STRXML3 As String
        Dim strRecStatus As String
        Dim strAppStatus As String
        Dim dsDtl As DataSet
        Dim i As Integer
        Dim strPResult As String
        Dim strXMLAppnd() As String
        Dim strScrVal As String
        Dim dsChqDtl As DataSet
        Dim intRow As Integer
        Dim strAuthBrID As String
        Dim strAppMsgID As String
        Dim arrstr() As String


        Try

            dtsnew = New DataSet
            ' Aggregate outcome for NC/GC. It stays "-1" only while every step succeeds; one step
            ' that returns something else sets it to "0", which forces a rollback. For example, a
            ' booking of "-1" followed by an unauthorized insert of "0" ends in rollback.
            Dim strRetval As String = "-1"
            StrRet(0) = "-1"
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)

            strScrMVal = dsobj.Tables("BRS_tIWClrEntry").Rows(0).Item("LodgementDate") + "|" + dsobj.Tables("BRS_tIWClrEntry").Rows(0).Item("BRID") + "|" + dsobj.Tables("BRS_tIWClrEntry").Rows(0).Item("BatchID")


            Select Case strmode

                Case "NC", "GC" 'Add mode

                    strRecStatus = "N"
                    strAppStatus = "Y"
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnRecValdtn_NC(strunqid, XMLStr)
                    ' The copy drops TBLCONTROLDEF and TBLOMTASK, so rules and the DAL see only
                    ' data tables. Remove by name throws ArgumentException when a table is absent,
                    ' so both tables must be present.
                    dsnew = ds.Copy
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    StrLclBR = objbr.FnBrValidation(strMnuID, strxml2, strmode, strunqid, strLang)
                    ' On a rule failure, objdal lists the invalid cheques, and each InstrNo is
                    ' appended followed by " |". For instruments 101 and 205 the list ends "101
                    ' |205 |". In VB the "\n" pairs are literal backslash-n text, not line breaks.
                    If StrLclBR(0) = "0" Then
                        dsDtl = New DataSet
                        dsDtl = objdal.FnBRS_sValidCheque(strunqid, strxml2)
                        StrMsgParam = "Enter Valid Instrument Numbers\n"
                        StrMsgParam &= "Invalid Instrument Numbers\n"
                        For i = 0 To dsDtl.Tables(0).Rows.Count - 1
                            StrMsgParam = StrMsgParam + dsDtl.Tables(0).Rows(i).Item("InstrNo") + " " + "|"
                        Next
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V572", "ERROR", StrMsgParam)
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If

                    ' Only a record-validation result of "-1" opens the transaction.
                    If StrLclRet(0) = "-1" Then
                        strScrMVal = dsobj.Tables("BRS_tIWClrEntry").Rows(0).Item("LodgementDate") + "|" + dsobj.Tables("BRS_tIWClrEntry").Rows(0).Item("BRID") + "|" + dsobj.Tables("BRS_tIWClrEntry").Rows(0).Item("BatchID")
                        objDATxn.FuncBeginTransaction(strunqid, IsolationLevel.ReadCommitted)
                        TxnFlag = True
                        ' A "0" from FnChkApprv takes the auto-authorize path. The first table is
                        ' stamped with approver "Auto" and the event date-time, then the booking
                        ' is inserted with status flags "Y"/"N" and step 1. On success the P020
                        ' message is added.
                        StrRet = objuna.FnChkApprv(strunqid, strMnuID)
                        If StrRet(0) = "0" Then
                            dsnew = ds.Copy
                            dsnew.Tables.Remove("TBLCONTROLDEF")
                            dsnew.Tables.Remove("TBLOMTASK")
                            strnewxml = objthedll.FnDSToXML(dsnew)
                            FnAssignToDS(ds, "LSTAPPRVDBY", "Auto")
                            FnAssignToDS(ds, "LSTAPPRVDDT", strDtTime)
                            STRXML3 = objthedll.FnDSToXML(ds)
                            StrLclRet = objdal.FnInsertINCHKBooking(strunqid, strMnuID, STRXML3, strDtTime, strUsrID, "Y", "N", 1, strmode, strLang, CStr(AllowOverride))
                            If StrLclRet(0) = "-1" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objthedll.FNReadResource("P020", strLang, "MSG"))
                            End If
                            If StrLclRet(0) <> "-1" Then
                                strRetval = "0"
                            End If
                        Else
                            ' Otherwise the maker path applies. The next batch number is taken
                            ' again, and if it differs from the batch in dsnew, ds gets the new
                            ' batch and the key and serialized screen are rebuilt. Message P010
                            ' then reports the caption and the new number.
                            busnsdate = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")
                            purpose = "INWR"
                            strbatch = objdal.FnBRS_sSetNextVal(strunqid, purpose, busnsdate)
                            If dsnew.Tables("BRS_tIWClrEntry").Rows(0).Item("BatchID") <> strbatch(1) Then
                                ds.Tables("BRS_tIWClrEntry").Rows(0).Item("BatchID") = strbatch(1)
                                strScrMVal = ds.Tables("BRS_tIWClrEntry").Rows(0).Item("LodgementDate") + "|" + ds.Tables("BRS_tIWClrEntry").Rows(0).Item("BRID") + "|" + ds.Tables("BRS_tIWClrEntry").Rows(0).Item("BatchID")
                                strscreenxml = objthedll.FnDSToXML(ds)
                                StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "BatchID")
                                StrMsgParam = clsXMLMessage.FnAssgnMsgParam(StrMsgParam & "|" & StrMsgParam, objthedll.FNReadResource("P010", strLang, "MSG"))
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", StrMsgParam & " : " & strbatch(1))
                            End If
                            dsnew = ds.Copy
                            dsnew.Tables.Remove("TBLCONTROLDEF")
                            dsnew.Tables.Remove("TBLOMTASK")
                            strnewxml = objthedll.FnDSToXML(dsnew)
                            STRXML3 = strnewxml
                            ' The maker booking uses record status "N", approval status "Y" and
                            ' step 0, followed by registration in the unauthorized store.
                            StrLclRet = objdal.FnInsertINCHKBooking(strunqid, strMnuID, STRXML3, strDtTime, strUsrID, strRecStatus, strAppStatus, 0, strmode, strLang, CStr(AllowOverride))
                            If StrLclRet(0) = "-1" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strLang, "MSG"))
                            End If
                            If StrLclRet(0) <> "-1" Then
                                strRetval = "0"
                            End If
                            ' With a parent menu, the parent's XML is inserted only when the
                            ' parent has no pending entry ("0"). This screen's own record is
                            ' inserted only after the parent insert returns "-1"; a failed parent
                            ' insert sets the outcome to "0". When the parent entry already
                            ' exists, only this screen's record is inserted.
                            If _ParentMnuId <> "" Then
                                StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid)
                                If StrLclRet(0) = "0" Then
                                    StrLclRet = objuna.FnInsertUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, _ParentXML)
                                    If StrLclRet(0) = "-1" Then
                                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                        If StrLclRet(0) <> "-1" Then
                                            strRetval = "0"
                                        End If
                                    Else
                                        strRetval = "0"
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                    If StrLclRet(0) <> "-1" Then
                                        strRetval = "0"
                                    End If
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                If StrLclRet(0) <> "-1" Then
                                    strRetval = "0"
                                End If
                            End If
                            If StrLclRet(0) <> "-1" Then
                                strRetval = "0"
                            End If
                        End If
                        ' A GC save deletes the draft it was opened from, inside the same
                        ' transaction, so the draft is removed only if everything commits.
                        If strmode = "GC" Then
                            StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                            If StrLclRet(0) <> "-1" Then
                                strRetval = "0"
                            End If
                        End If
                        ' StrRet(0) mirrors the outcome: "-1" after commit, "0" after rollback.
                        If strRetval = "-1" Then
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
                        strPResult = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strPResult)
                        StrLclRet(0) = "1"
                    Else
                        StrErrMsg = StrLclRet(1)
                    End If
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet


                ' Modify save. strxml2 is serialized before the created and approved stamps are
                ' added, so the rules and the update see unstamped data, while the stamped ds goes
                ' to strscreenxml for the unauthorized store.
                Case "MC"
                    Dim intupdstep As Integer
                    Dim strupdstatus As String

                    intupdstep = 0
                    strupdstatus = "Y"
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    dsnew = ds.Copy
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    FnAssignToDS(ds, "CrtdDt", strDtTime)
                    FnAssignToDS(ds, "CRTDBY", strUsrID)
                    FnAssignToDS(ds, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(ds, "LSTAPPRVDDT", strDtTime)
                    strScrVal = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    strscreenxml = objthedll.FnDSToXML(ds)
                    StrLclBR = objbr.FnBrValidation(strMnuID, strxml2, strmode, strunqid, strLang)
                    If StrLclBR(0) = "0" Then
                        dsChqDtl = New DataSet
                        dsChqDtl = objdal.FnBRS_sValidCheque(strunqid, strxml2)
                        StrMsgParam = "Enter Valid Instrument Numbers\n"
                        StrMsgParam &= "Invalid Instrument Numbers\n"
                        For intRow = 0 To dsChqDtl.Tables(0).Rows.Count - 1
                            StrMsgParam = StrMsgParam + dsChqDtl.Tables(0).Rows(intRow).Item("InstrNo") + " " + "|"
                        Next
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V572", "ERROR", StrMsgParam)
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    objDATxn.FuncBeginTransaction(strunqid, IsolationLevel.ReadCommitted)
                    TxnFlag = True
                    ' Updates the booking with status "Y" and step 0. A "0" rolls back and reports
                    ' V007 with the ChequeDt caption and the text "six months from current date."
                    StrLclRet = objdal.FnBRS_sUPDINCLRCashBooking(strMnuID, strunqid, strxml2, strDtTime, strUsrID, CStr(AllowOverride), strupdstatus, intupdstep, strmode, strLang)
                    If StrLclRet(0) = "0" Then
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        strmsgparam1 = clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tPDC", "ChequeDt")
                        strmsgparam2 = "six months from current date."
                        strmsgparam1 = clsXMLMessage.FnAssgnMsgParam(strmsgparam1 & "|" & strmsgparam2, objthedll.FNReadResource("V007", strLang, "MSG"))
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V007", "PROCESS", strmsgparam1)
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    ' When the unauthorized store holds no entry (any code but "-1"), a new one is
                    ' inserted; otherwise it is updated. Either way the date passed is the event
                    ' log date, strCrtdDt.
                    strXMLAppnd = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                    If strXMLAppnd(0) <> "-1" Then
                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strCrtdDt, strscreenxml)
                    Else
                        StrLclRet = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strCrtdDt)
                    End If
                    ' Any insert or update result other than "-1" rolls back and returns that
                    ' status.
                    If StrLclRet(0) <> "-1" Then
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    objDATxn.FuncCommitTransaction(strunqid)
                    TxnFlag = False
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strLang, "MSG"))
                    ' This message-only value is replaced by the rendered XML in the common tail.
                    StrLclRet(1) = StrErrMsg


                ' Authorize. The current user and date-time are stamped as creator and approver; a
                ' rule failure reports V007 and returns status "0" before any transaction opens.
                Case "A" 'Authorize mode
                    Dim dsDtlgrds As New DataSet
                    Dim dsttllgrds As New DataSet
                    Dim strbrstatus As String
                    Dim intstep As Integer

                    strbrstatus = "N"
                    intstep = 1
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    FnAssignToDS(ds, "CrtdDt", strDtTime)
                    FnAssignToDS(ds, "CRTDBY", strUsrID)
                    FnAssignToDS(ds, "LSTAPPRVDBY", strUsrID)
                    FnAssignToDS(ds, "LSTAPPRVDDT", strDtTime)
                    strAuthBrID = ds.Tables(0).Rows(0).Item("BrID")
                    dsnew = ds.Copy
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    StrLclBR = objbr.FnBrValidation(strMnuID, strxml2, strmode, strunqid, strLang)
                    If StrLclBR(0) = "0" Then
                        strmsgparam1 = clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tPDC", "ChequeDt")
                        strmsgparam2 = "six months from current date."
                        strmsgparam1 = clsXMLMessage.FnAssgnMsgParam(strmsgparam1 & "|" & strmsgparam2, objthedll.FNReadResource("V007", strLang, "MSG"))
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V007", "PROCESS", strmsgparam1)
                        StrLclRet(0) = StrLclBR(0)
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    objDATxn.FuncBeginTransaction(strunqid, IsolationLevel.ReadCommitted)
                    TxnFlag = True
                    ' FnApprove must return "1" before the booking is updated with status "N" and
                    ' step 1. Any other result appends P007, returns status "0" and leaves the
                    ' transaction for the Finally block to roll back.
                    arrstr = objuna.FnApprove(strunqid, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)
                    If arrstr(0) = "1" Then
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        STRXML3 = objthedll.FnDSToXML(ds)
                        STRXML3 = Replace(STRXML3, "&gt;", ">")
                        STRXML3 = Replace(STRXML3, "&lt;", "<")
                        StrLclRet = objdal.FnBRS_sUPDINCLRCashBooking(strMnuID, strunqid, strxml2, strDtTime, strUsrID, CStr(AllowOverride), strbrstatus, intstep, strmode, strLang)
                        ' Commit requires both the booking update and the removal of the
                        ' unauthorized entry to return "-1", which yields P003; otherwise the
                        ' method rolls back and sets E014 with status "0". When the update itself
                        ' fails, arrstr(0) is still "1", so the chain below ends in E014, and the
                        ' open transaction is rolled back by the Finally block.
                        If StrLclRet(0) = "-1" Then
                            arrstrapp = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                            If StrLclRet(0) = "-1" And arrstrapp(0) = "-1" Then
                                objDATxn.FuncCommitTransaction(strunqid)
                                TxnFlag = False
                            Else
                                objDATxn.FuncRollbackTransaction(strunqid)
                                TxnFlag = False
                            End If
                            If StrLclRet(0) = "-1" And arrstrapp(0) = "-1" Then
                                strAppMsgID = "P003"
                            Else
                                strAppMsgID = "E014"
                                StrLclRet(0) = "0"
                            End If
                        ElseIf arrstr(0) = "2" Then
                            strAppMsgID = "P003"
                        ElseIf arrstr(0) = "3" Then
                            strAppMsgID = "P009"
                        ElseIf arrstr(0) = "4" Then
                            strAppMsgID = "P010"
                        ElseIf arrstr(0) = "5" Then
                            strAppMsgID = "P007"
                        Else
                            strAppMsgID = "E014"
                        End If
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strAppMsgID, "PROCESS", objthedll.FNReadResource(strAppMsgID, strLang, "MSG"))
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P007", "ERROR", objthedll.FNReadResource("P007", strLang, "MSG"))
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet
                    End If

                ' Saves a new draft under the record key. A "-1" appends P005 and commits; any
                ' other result appends Err001 and rolls back.
                Case "NF" 'Save as Draft
                    objDATxn.FuncBeginTransaction(strunqid, IsolationLevel.ReadCommitted)
                    TxnFlag = True
                    StrRet = objdraft.FnInsertDraft(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"))
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "Err001", "validation", objthedll.FNReadResource("Err001", strLang, "MSG"))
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

                ' Overwrites the draft named by the primary key. A "-1" appends P005 and commits;
                ' any other result appends E001 and rolls back.
                Case "GF"
                    ds = New DataSet
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") ''get pk
                    objDATxn.FuncBeginTransaction(strunqid, IsolationLevel.ReadCommitted)
                    TxnFlag = True
                    StrRet = objdraft.FnUpdateDraft(strunqid, strPKID, strdispfld, strscreenxml, strUsrID, strDtTime)
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"))
                        StrRet(1) = StrErrMsg
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "validation", objthedll.FNReadResource("E001", strLang, "MSG"))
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

                ' Reject runs the store reject first; if that fails, it rolls back and returns
                ' before the booking is touched. The booking update then uses operator "R" and
                ' step 1; only a "-1" appends P004 and commits. Any other result leaves the
                ' transaction for the Finally block to roll back.
                Case "R" 'Reject mode
                    Dim stroperator As String
                    Dim intstepid As Integer

                    stroperator = "R"
                    intstepid = 1
                    objDATxn.FuncBeginTransaction(strunqid, IsolationLevel.ReadCommitted)
                    TxnFlag = True
                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)
                    If StrLclRet(0) <> "-1" Then
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    STRXML3 = objthedll.FnDSToXML(ds)
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    StrLclRet = objdal.FnBRS_sUPDINCLRCashBooking(strMnuID, strunqid, STRXML3, strDtTime, strUsrID, CStr(AllowOverride), stroperator, intstepid, strmode, strLang)
                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"))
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


            ' Common tail. Element 1 is always dsobj rendered with the collected messages. Element
            ' 0 comes from StrLclRet for MC, A and R, and from StrRet for NF and GF.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            If strmode = "MC" OrElse strmode = "A" OrElse strmode = "R" Then
                StrRet(0) = StrLclRet(0)
            End If
            StrRet(1) = StrLclRet(1)
            Return StrRet


        Catch Ex As Exception
            Throw
        Finally
            ' Rolls back any transaction a branch left open, for example after a rethrown
            ' exception or a failed booking update in A or R, before the connection is closed.
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try


    End Function
    ''' <summary>
    ''' Deletes only when the mode is "D". It reads AssetCode from the first table, then calls
    ''' FndeleteAst with the screen ID, record key, status "Y" and "False"; CStr turns the Boolean
    ''' blnMode into "False". Only a "-1" appends P004 and commits; otherwise the Finally block
    ''' rolls back. In any mode, element 1 of the result is dsobj rendered with the messages.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal blnAllowOverride As Boolean = False)

        Dim strAsSetCode As String
        Dim strXMLValdtn As String
        Dim strXMLAppnd(2) As String
        Dim blnMode As Boolean = False
        Dim strrecstatus As String

        Try

            FnAssgnEvToStr(strXML, colnEntVar, dsobj)
            strAsSetCode = dsobj.Tables(strTblName).Rows(0).Item("AssetCode")
            If strmode = "D" Then
                objDATxn.FuncCreateConnection(strunqid, strconn)
                objDATxn.FuncBeginTransaction(strunqid, IsolationLevel.ReadCommitted)
                TxnFlag = True


                ds = objthedll.FnXMLToDS(strscreenxml)
                strXMLValdtn = objthedll.FnDSToXML(ds)

                objdal.ScrXmlSchema = _ScrXmlSchema

                strrecstatus = "Y"

                StrLclRet = objdal.FndeleteAst(strunqid, strScrID, strScrMVal, strrecstatus, CStr(blnMode))
                If StrLclRet(0) = "-1" Then
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"))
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
            strXMLAppnd = StrLclRet

            Return strXMLAppnd


        Catch Ex As Exception
            Throw
        Finally

            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)

        End Try

    End Function

    ''' <summary>
    ''' Adds a string column to the first table and sets it on row 0. DataColumnCollection.Add
    ''' throws DuplicateNameException when the name exists, so each stamp can be added only once per
    ''' DataSet. This is why callers re-parse ds before stamping. With no declared return type, it
    ''' returns Nothing.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)

        Try

            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString

            'Set any default values here for the newly added items

        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Sets a value on a given row, adding the string column only if the scan below finds no column
    ''' of that name. RowID must be less than the row count; for example, RowID 2 needs at least 3
    ''' rows, or the row indexer throws IndexOutOfRangeException.
    ''' </summary>
    Private Function FnAssignToDS1(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Integer)

        Dim blncmncol As Boolean = False
        Dim dtccol As New DataColumn

        Try

            For i As Integer = 0 To DSet.Tables(0).Columns.Count - 1
                If DSet.Tables(0).Columns(i).ColumnName = ItmName Then
                    blncmncol = True
                    Exit For
                End If
            Next i
            If blncmncol = False Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If
            DSet.Tables(0).Rows(RowID).Item(ItmName) = ItmVal.ToString

            'Set any default values here for the newly added items

        Catch ex As Exception
            Throw
        End Try

    End Function

#Region "ParentsXml"
    ''' <summary>
    ''' Must be set before any public method runs, because parsing and the validators read the
    ''' schema.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        'Purpose:-To set the value of the XML Schema to this class object

        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set



    End Property

    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property

    ''' <summary>
    ''' A non-empty value switches the NC/GC maker save to register ParentXML under this menu first.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property

    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property
#End Region

#Region " Assign XML to DataString local "
    ''' <summary>
    ''' Parses the request twice. The first pass fills colnEntVar and dsScreen against the schema;
    ''' the second puts the event header in Dsxml's first table. It then sets the shared fields:
    ''' mode, user, menu, dates, language, unique ID, connection string, record key, branch,
    ''' serialized screen, primary key and operating branch. DataTableCollection returns Nothing for
    ''' an unknown name, so a request lacking BRS_tIWClrEntry or TBLCONTROLDEF fails with
    ''' NullReferenceException.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef dsScreen As DataSet)

        'Purpose:To assign the XML values to the DS and the local variables
        Dim Dsxml As DataSet
        Try

            'clear the DS
            dsScreen = New DataSet
            Dsxml = New DataSet
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, dsScreen, StrErrMsg, _ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strXML, Dsxml, dsScreen, StrErrMsg)
            strScrID = Dsxml.Tables(0).Rows(0).Item("evScrId")
            strUsrID = Dsxml.Tables(0).Rows(0).Item("evUsrId")
            strmode = Dsxml.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = Dsxml.Tables(0).Rows(0).Item("evMnuId")
            strCrtdDt = Dsxml.Tables(0).Rows(0).Item("evLogDt")
            strlogtime = Dsxml.Tables(0).Rows(0).Item("evLogTime")
            strDtTime = Dsxml.Tables(0).Rows(0).Item("evDateTime")
            strLang = Dsxml.Tables(0).Rows(0).Item("evUsrBrwLang")
            strTblName = dsScreen.Tables(0).TableName
            ' Two requests with the same user, screen and event date-time produce the same key and
            ' so share one pooled connection entry.
            strunqid = strUsrID & strScrID & strDtTime

            strconn = objconfig.GetCnStr

            strScrMVal = dsScreen.Tables("BRS_tIWClrEntry").Rows(0).Item("LodgementDate") + "|" + dsScreen.Tables("BRS_tIWClrEntry").Rows(0).Item("BRID") + "|" + dsScreen.Tables("BRS_tIWClrEntry").Rows(0).Item("BatchID")
            Dim strLodgDt As String
            Dim strbtch As String
            strLodgDt = dsScreen.Tables("BRS_tIWClrEntry").Rows(0).Item("Lodgementdate")
            strBrID = dsScreen.Tables("BRS_tIWClrEntry").Rows(0).Item("BRID")
            strbtch = dsScreen.Tables("BRS_tIWClrEntry").Rows(0).Item("BatchID")

            ' The mode branches re-parse this string into ds whenever they need a working copy
            ' separate from dsobj.
            strscreenxml = objthedll.FnDSToXML(dsScreen)
            strPKID = dsScreen.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") ''get pk

            stropbrid = Dsxml.Tables(0).Rows(0).Item("evBrId")


        Catch ex As Exception
            Throw
        Finally

        End Try

    End Function
#End Region
#Region " Code Generation - Private"


    ''' <summary>
    ''' Returns the Value field of the first row that GetNextValue produces for the purpose and
    ''' branch. When no table or row comes back, the function falls through and returns Nothing.
    ''' </summary>
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        'Purpose:To get the next number in sequence from the DB
        Dim DastNew As New DataSet
        Dim DastxmlTmp As New DataSet
        Dim newafacilityid As String


        Try

            With objSeqGen
                DastNew = objthedll.FnXMLToDS(.GetNextValue(strunqid, strPurpose, strBrID))
                If DastNew.Tables.Count > 0 Then
                    If DastNew.Tables(0).Rows.Count > 0 Then
                        'get the new code from the returned dataset and return the same
                        newafacilityid = DastNew.Tables(0).Rows(0).Item("Value")
                        Return newafacilityid
                    End If
                End If
            End With

        Catch ex As Exception
            Throw
        Finally

        End Try


    End Function
    ''' <summary>
    ''' Returns the list items for a purpose as XML. It does not parse a request, so strunqid must
    ''' already have been set by an earlier call on this instance; the result also replaces the
    ''' shared ds.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            ds = New DataSet
            ObjWELNONO.FuncInitComp()
            ds = ObjWELNONO.FnRtnListItem(strunqid, strPurpose)
            Return objthedll.FnDSToXML(ds)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Passes the user's value to SetNextValue. When the first row's Changed field is anything but
    ''' "0", the suggested Value replaces it. For example, entered "A5" with Changed "1" and Value
    ''' "A6" yields "A6"; with Changed "0", "A5" is kept.
    ''' </summary>
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        'Purpose:To check if the value entered by the user is available in the code. If not suggest a new code
        Dim dsTmpDS As New DataSet
        Dim dsTmpDS2 As New DataSet
        Dim strNewSugCode As String
        Try

            With objSeqGen
                dsTmpDS2 = objthedll.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID))
                If dsTmpDS2.Tables(0).Rows(0).Item("Changed") <> "0" Then
                    strNewSugCode = dsTmpDS2.Tables(0).Rows(0).Item("Value")
                Else
                    strNewSugCode = strCurVal
                End If
                Return strNewSugCode
            End With

        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function

#End Region

    ''' <summary>
    ''' Builds the blank entry screen. BRID comes from evBrId, LodgementDate and InstrDate from
    ''' evBusnsDt, and BatchID is set to "1"; the method returns status "-1". FnAssgnEvToStr runs
    ''' first so the connection key and event variables exist before the second parse into dsGrid.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As Boolean = False) As String()

        Dim dsGrid As DataSet
        Dim strResEnable(2) As String

        Try

            dsGrid = New DataSet
            dsGrid.DataSetName = "DETAIL"
            FnAssgnEvToStr(strxml, colnEntVar, dsobj)
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, dsGrid, StrErrMsg, _ScrXmlSchema)
            objDATxn.FuncCreateConnection(strunqid, strconn)


            dsGrid.Tables("BRS_tIWClrEntry").Rows(0).Item("BRID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            dsGrid.Tables("BRS_tIWClrEntry").Rows(0).Item("LodgementDate") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")
            dsGrid.Tables("BRS_tIWClrEntry").Rows(0).Item("BatchID") = "1"
            dsGrid.Tables("BRS_tIWClrEntry").Rows(0).Item("InstrDate") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")
            strResEnable(0) = "-1"
            strResEnable(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsGrid, StrErrMsg)
            Return strResEnable


        Catch ex As Exception
            Throw


        Finally

            objDATxn.FuncCloseConnection(strunqid)

        End Try


    End Function
    ''' <summary>
    ''' Handles grid buttons on the entry screen. The request is parsed straight into ds without
    ''' FnAssgnEvToStr, so only colnEntVar and ds are refreshed here. Any control name other than
    ''' the two buttons returns ds unchanged, and status is always "-1".
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As Boolean = False)
        Dim dtinner, dtinner1, dtinnew As DataTable
        Dim dsinner, dsinner1, dstotal As DataSet
        Try
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            If ctrlname = "BTNAddToGrid" Then
                dtinner = New DataTable
                dtinner = New DataTable
                dtinner.Columns.Add("DataGrid1", Type.GetType("System.String"))
                Dim drTbRow As DataRow
                dtinner1 = New DataTable
                dtinnew = New DataTable
                dsinner = New DataSet
                dsinner1 = New DataSet
                dstotal = New DataSet
                dsinner.DataSetName = "NewDataSet"
                ' An empty DataGrid1 means this is the first line. Otherwise the stored grid XML
                ' is parsed and one row is appended, with Rownum equal to the new row count (two
                ' existing rows give 3) and the entry fields copied from the first row of the
                ' first table.
                If ds.Tables("TBLCONTROL").Rows(0).Item("datagrid1") <> "" Then
                    dsinner = objthedll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0).Item("datagrid1"))
                    dstotal = ds.Copy


                    dsinner.Tables(0).TableName = "ITEMDET"
                    dsinner.DataSetName = "NewDataSet"
                    Dim drTbDownRow As DataRow = dsinner.Tables(0).NewRow
                    dsinner.Tables(0).Rows.Add(drTbDownRow)
                    Dim len As Long
                    len = dsinner.Tables(0).Rows.Count - 1
                    With dsinner.Tables(0).Rows(CInt(len))
                        .Item("Rownum") = dsinner.Tables(0).Rows.Count
                        .Item("AcctBrID") = ds.Tables(0).Rows(0).Item("AcctBrID")
                        .Item("AcctPrID") = ds.Tables(0).Rows(0).Item("AcctPrID")
                        .Item("AcctID") = ds.Tables(0).Rows(0).Item("AcctID")
                        .Item("DAcctID") = ds.Tables(0).Rows(0).Item("DAcctID")
                        .Item("InstrNo") = ds.Tables(0).Rows(0).Item("InstrNo")
                        .Item("InstrDate") = ds.Tables(0).Rows(0).Item("InstrDate")
                        .Item("TxnAmount") = ds.Tables(0).Rows(0).Item("TxnAmount")
                        .Item("Favouring") = ds.Tables(0).Rows(0).Item("Favouring")
                        .Item("DrawBankCode") = ds.Tables(0).Rows(0).Item("DrawBankCode")
                        .Item("DrawBankBranchCode") = ds.Tables(0).Rows(0).Item("DrawBankBranchCode")
                        .Item("FileSNo") = ds.Tables(0).Rows(0).Item("FileSNo")
                        .Item("FileBatchNo") = ds.Tables(0).Rows(0).Item("FileBatchNo")
                        .Item("FileSortCode") = ds.Tables(0).Rows(0).Item("FileSortCode")
                        .Item("FileTC") = ds.Tables(0).Rows(0).Item("FileTC")
                    End With

                Else
                    ' For the first line, the entry row gets Rownum "1" and a copy of the whole
                    ' entry table becomes the ITEMDET grid. Copy is required because that table
                    ' belongs to ds.
                    ds.Tables(0).Rows(0).Item("Rownum") = "1"
                    dtinner1 = ds.Tables(0).Copy
                    dsinner.Tables.Add(dtinner1)
                    dsinner.Tables(0).TableName = "ITEMDET"
                    dsinner.DataSetName = "NewDataSet"
                End If

                drTbRow = dtinner.NewRow
                dtinner.Rows.Add(drTbRow)
                dtinner.Rows(0).Item("DataGrid1") = objthedll.FnXMLInAttrFrmt(dsinner)
                dtinner.TableName = "TBLCONTROL"
                ' Replaces the control table with a one-column table holding only DataGrid1, so
                ' any other TBLCONTROL columns are absent from the response.
                ds.Tables.Remove("TBLCONTROL")
                ds.Tables.Add(dtinner)
            End If

            ' Overwrites the fields of every grid row whose Rownum matches the entry row's Rownum.
            ' When no row matches, the grid is written back unchanged.
            If ctrlname = "BTNUpdGrd" Then
                dtinner = New DataTable
                dtinner = New DataTable
                dtinner.Columns.Add("DataGrid1", Type.GetType("System.String"))
                Dim drTbRow As DataRow
                dtinner1 = New DataTable
                dtinnew = New DataTable
                dsinner = New DataSet
                dsinner1 = New DataSet
                dsinner.DataSetName = "NewDataSet"
                dsinner = objthedll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0).Item("datagrid1"))
                dsinner.Tables(0).TableName = "ITEMDET"
                dsinner.DataSetName = "NewDataSet"
                Dim len As Long
                len = dsinner.Tables(0).Rows.Count - 1
                For i As Long = 0 To len
                    If dsinner.Tables(0).Rows(CInt(i)).Item("Rownum") = ds.Tables("BRS_tIWClrEntry").Rows(0).Item("Rownum") Then
                        dsinner.Tables(0).Rows(CInt(i)).Item("AcctBrID") = ds.Tables("BRS_tIWClrEntry").Rows(0).Item("AcctBrID")
                        dsinner.Tables(0).Rows(CInt(i)).Item("AcctPrID") = ds.Tables("BRS_tIWClrEntry").Rows(0).Item("AcctPrID")
                        dsinner.Tables(0).Rows(CInt(i)).Item("AcctID") = ds.Tables("BRS_tIWClrEntry").Rows(0).Item("AcctID")
                        dsinner.Tables(0).Rows(CInt(i)).Item("DAcctID") = ds.Tables("BRS_tIWClrEntry").Rows(0).Item("DAcctID")
                        dsinner.Tables(0).Rows(CInt(i)).Item("InstrNo") = ds.Tables("BRS_tIWClrEntry").Rows(0).Item("InstrNo")
                        dsinner.Tables(0).Rows(CInt(i)).Item("InstrDate") = ds.Tables("BRS_tIWClrEntry").Rows(0).Item("InstrDate")
                        dsinner.Tables(0).Rows(CInt(i)).Item("TxnAmount") = ds.Tables("BRS_tIWClrEntry").Rows(0).Item("TxnAmount")
                        dsinner.Tables(0).Rows(CInt(i)).Item("Favouring") = ds.Tables("BRS_tIWClrEntry").Rows(0).Item("Favouring")
                        dsinner.Tables(0).Rows(CInt(i)).Item("DrawBankCode") = ds.Tables("BRS_tIWClrEntry").Rows(0).Item("DrawBankCode")
                        dsinner.Tables(0).Rows(CInt(i)).Item("DrawBankBranchCode") = ds.Tables("BRS_tIWClrEntry").Rows(0).Item("DrawBankBranchCode")
                        dsinner.Tables(0).Rows(CInt(i)).Item("FileSNo") = ds.Tables("BRS_tIWClrEntry").Rows(0).Item("FileSNo")
                        dsinner.Tables(0).Rows(CInt(i)).Item("FileBatchNo") = ds.Tables("BRS_tIWClrEntry").Rows(0).Item("FileBatchNo")
                        dsinner.Tables(0).Rows(CInt(i)).Item("FileSortCode") = ds.Tables("BRS_tIWClrEntry").Rows(0).Item("FileSortCode")
                        dsinner.Tables(0).Rows(CInt(i)).Item("FileTC") = ds.Tables("BRS_tIWClrEntry").Rows(0).Item("FileTC")
                    End If
                Next i
                drTbRow = dtinner.NewRow
                dtinner.Rows.Add(drTbRow)
                dtinner.Rows(0).Item("DataGrid1") = objthedll.FnXMLInAttrFrmt(dsinner)
                dtinner.TableName = "TBLCONTROL"
                ds.Tables.Remove("TBLCONTROL")
                ds.Tables.Add(dtinner)
            End If
            StrRet(0) = "-1"
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Captions are read for message parameters such as BatchID and ChequeDt, and copied onto objbl
    ''' before validation.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property
End Class
End Namespace
