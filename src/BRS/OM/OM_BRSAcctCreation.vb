Imports System.Xml
Imports WELNONOFRW.FRW
Imports WELNONO.BRS.BL
Namespace BRS.OM
Public Class OM_BRSAcctCreation
    'Declaration
    Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Business-rule object; ScrXmlSchema and ScrXmlCaption are copied into it before each
    ''' validation call, and FnSetToDB also calls its FuncInitComp before FnRecordValidation.
    ''' </summary>
    Dim objBL As New WELNONO.BRS.BL.BL_BRSAcctCreation
    ''' <summary>
    ''' Data access for the account table: insert, update, select (current, history and view),
    ''' delete, existence check and record-status fetch, each called with struniqueid so it runs on
    ''' the connection opened under that key.
    ''' </summary>
    Dim objdal As New WELNONO.BRS.DAL.DAL_BRSAcctCreation
    Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' objTDll and objthedll are two instances of the same type and are used interchangeably for
    ''' DataSet/XML conversion, element/attribute reformatting and resource message lookup.
    ''' </summary>
    Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objthedll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' Draft store used by the save-as-draft, update-draft and fetch-draft paths and by the draft
    ''' deletion that follows a "GC" save; drafts are addressed by strPKID or by the menu and key
    ''' values.
    ''' </summary>
    Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    ''' <summary>
    ''' Handles the approval check and the pending (unauthorised) copies of a record: check, fetch,
    ''' insert, update, approve, reject and delete.
    ''' </summary>
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    ''' <summary>
    ''' Turns request XML into ColnEntVar plus a DataSet, turns them back into reply XML, and
    ''' appends coded messages to strerrmsg.
    ''' </summary>
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' objtxn and objDATxn are two separate DAComCon instances; both are called with struniqueid as
    ''' the key, objtxn in the save and fetch paths and objDATxn for commit, rollback and close in
    ''' the delete path.
    ''' </summary>
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    ''' <summary>
    ''' Sequence generator behind FuncGenCode, FuncGenCodeChk and FuncGenAcctID; GetNextValue reads
    ''' a value and SetNextValue stores one and reports whether it changed.
    ''' </summary>
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    ''' <summary>
    ''' mode holds evOprtnTag and picks the branch in FnSetToDB and FnDeleteFrmDB; strerrmsg
    ''' collects appended messages across steps and ends up inside the reply XML.
    ''' </summary>
    Dim mode, strerrmsg As String
    Dim _ScrXmlSchema As String
    Dim _ScrXmlCaption As String
    Dim strconn As String
    Dim passval As String
    ''' <summary>
    ''' Each array has indexes 0 to 2; they are mostly replaced wholesale by the arrays that called
    ''' methods return, and element 0 carries the status code.
    ''' </summary>
    Dim StrRet(2), StrLRet(2), StrLclRet(2) As String
    ''' <summary>
    ''' struniqueid is rebuilt on every public call and must be set before any DAL or transaction
    ''' call, since all of them use it as the connection key.
    ''' </summary>
    Dim strScreen, strCrtdBy, strCrtdDt, struniqueid As String
    ''' <summary>
    ''' strScrMnVal is the pipe-joined key BrID|PrdID|AcctID, e.g. "B1|P1|ACC9"; it identifies the
    ''' record in the unauthorised, draft and address stores.
    ''' </summary>
    Dim strMnuid, strScrMnVal, strTblName, strlang, strtxnflag As String
    Dim strCrtdDtTm, strapprove, strPKID, strDispFields, strscreenxml As String
    Dim StrOprBrID, strbrid, strprdid, stracctid As String
    Dim strPrdtID(2), strMsgID As String
    Dim StringXml As String
    Dim Ret(2) As String
    ''' <summary>
    ''' The parent fields are set through the properties; a non-empty _ParentMnuId makes FnSetToDB
    ''' also store _ParentXML as a pending record under the parent menu.
    ''' </summary>
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String
    Dim tranmode1 As Boolean
    Dim tranmode2 As Boolean
    ''' <summary>
    ''' Used by FnDeleteFrmDB to mark an open transaction; while it is True when the Finally block
    ''' runs, that block rolls the transaction back.
    ''' </summary>
    Dim TxnFlag As Boolean = False
    ''' <summary>
    ''' Set True by any failing step in FnSetToDB and checked once at the end of a branch to choose
    ''' rollback or commit; FnSetToDB resets it at entry because the field outlives each call.
    ''' </summary>
    Dim EFlag As Boolean
    Dim strXML As String
    Dim strretval As String
    Dim StrMsgParam As String
    Dim straddxml As String
    ''' <summary>
    ''' Scratch state for address rows: dsAddRef holds the parsed address list, dsadd a one-row
    ''' ITEMDET table used to serialise one address at a time, stradd the combined XML, and dsAddUpd
    ''' the copy whose STATUS values are rewritten.
    ''' </summary>
    Dim dsAddRef As New DataSet
    Dim dsadd As New DataSet
    Dim dradd As DataRow
    Dim stradd As String
    ''' <summary>
    ''' Loop counters kept as fields and shared by every address loop in FnSetToDB.
    ''' </summary>
    Dim count, i, j As Int32
    Dim StrAddRet(2) As String
    Dim StrCommitFld As String
    Dim dsAddUpd As New DataSet
    ''' <summary>
    ''' Address store: FuncSetToDB saves a NewDataSet document of address rows, FuncFetchAddDetail
    ''' and FuncViewAddDetail read them back by purpose "BRS" and strScrMnVal.
    ''' </summary>
    Dim objadd As New DAL_Address
    Dim dsby As New DataSet
    Dim ds1, dss1 As New DataSet
    Dim dssupd As New DataSet
    Dim Dsparam, dsdraft As New DataSet
    Dim dss As New DataSet
    Dim dshdr, dssnew, ds, dsstat As New DataSet
    Dim dsreturn, DsSel, dsDesc As New DataSet
    Dim colparam As Collection
    ''' <summary>
    ''' Filled by FuncGetXMLString from the request and read through FnRtnEntColValue for session
    ''' values such as evUsrId, evBrId and evOprtnTag; the fetch paths also write status values back
    ''' into it.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim dsobj As New DataSet

    'PROCEDURE TO INITIALIZE ALL THE FIELDS IN THE SCREEN
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Prepares the first load of the screen: the XML is parsed once with the schema to fill
        ' ColnEntVar and dsXml and once more with dshdr, then branch and business date are stamped
        ' in and "-1" is returned with the rebuilt XML.
        Try
            Dim dsXml As New DataSet
            Dim StrArr(2) As String
            dsXml.DataSetName = "DETAIL"
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsXml, strerrmsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strXml, dshdr, dsXml, strerrmsg)
            ' The user's evBrId is written both as the operating branch in TBLCONTROL and as BrID
            ' of the account row, so a new entry starts on the user's branch.
            dsXml.Tables("TBLCONTROL").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsXml.Tables("BRS_tInstEnt").Rows(0)("BrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsXml.Tables("TBLCONTROL").Rows(0)("BusnsDt") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ' AddressRO is set to "N" in the control row before the page is returned.
            dsXml.Tables("TBLCONTROL").Rows(0)("AddressRO") = "N"
            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' Example: menu "MNU1", user "USR1" and time "T 1" give "MNU1USR1T1" after spaces are
            ' removed; no connection is opened here.
            struniqueid = strMnuid & strCrtdBy & strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")
            ' "-1" tells the caller the page was prepared; element 1 carries the XML with the
            ' stamped values.
            StrArr(0) = "-1"
            StrArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsXml, strerrmsg)
            Return StrArr
        Catch
            Throw
        End Try
    End Function

    'PROCEDURE TO SET THE DETAILS INTO THE CORRESPONDING TABLES
    Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
        ' Saves the screen according to evOprtnTag: "NC"/"GC", "MC", "NF", "GF", "R" and "A" each
        ' begin a read-committed transaction on the connection opened below and end in commit or
        ' rollback before returning. A mode matching none of these leaves the function result
        ' unset, so it returns Nothing; the Finally block closes the connection on every exit,
        ' including each Exit Function.
        Try
            EFlag = False
            ' A new DataSet is needed on each call because the address steps add an ITEMDET table
            ' to dsadd, and adding a table of the same name twice would throw.
            dsadd = New DataSet
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            'Procedure to get header details
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            ' HDU_PK_ID identifies the draft or pending row; the "GC" draft deletion and the "GF"
            ' draft update use it.
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            ' BrID doubles as the display-field value passed to draft and pending-record inserts.
            strDispFields = ds.Tables("BRS_tInstEnt").Rows(0)("BrID")
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            struniqueid = strMnuid & strCrtdBy & strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")
            ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = StrOprBrID
            stracctid = ds.Tables("BRS_tInstEnt").Rows(0)("AcctID")
            passval = objTDll.FnDSToXML(ds)
            strScrMnVal = ds.Tables("BRS_tInstEnt").Rows(0)("BrID") & "|" & ds.Tables("BRS_tInstEnt").Rows(0)("PrdID") & "|" & ds.Tables("BRS_tInstEnt").Rows(0)("AcctID")
            passval = objTDll.FnDSToXML(ds)
            'pipe concattion of primary keys
            strconn = objBbkConfig.GetCnStr
            ' Later calls pass the same struniqueid so they run on this connection and on the
            ' transaction begun on it.
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            'ADD MODE
            If mode = "NC" Or mode = "GC" Then
                'Loading WES properties into the BL class
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                objBL.FuncInitComp()
                'Server side validation
                StrLclRet = objBL.FnRecordValidation(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    FnSetToDB = StrLclRet
                    Exit Function
                End If
                ' Only a "-1" validation result proceeds to saving; any other code skips the whole
                ' save branch.
                If StrLclRet(0) = "-1" Then
                    strtxnflag = "Y"
                    TxnFlag = True
                    strbrid = ds.Tables("BRS_tInstEnt").Rows(0)("BrID")


                    ' FuncGenCodeChk offers the sequence part of the entered AcctID back to the
                    ' sequence store; when the store reports a change, the returned value replaces
                    ' AcctID, the key string and screen XML are rebuilt with it, and a P010
                    ' message naming the new id is appended.
                    stracctid = FuncGenCodeChk(struniqueid, ds.Tables(0).Rows(0)("AcctID"), "BRS1", strbrid)
                    If ds.Tables(0).Rows(0)("AcctID") <> stracctid Then
                        ds.Tables(0).Rows(0)("AcctID") = (CStr(stracctid))
                        strscreenxml = objthedll.FnDSToXML(ds)
                        strScrMnVal = strbrid & "|" & ds.Tables(0).Rows(0)("PrdID") & "|" & stracctid
                        Dim StrCaption As String = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "AcctID")
                        ' The caption is joined with itself by "|" to fill the parameters of the
                        ' P010 resource text.
                        StrCaption = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrCaption & "|" & StrCaption, objthedll.FNReadResource("P010", strlang, "MSG"))
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", StrCaption & " : " & stracctid, "")
                    End If

                    ' FnChkApprv decides the path: "0" writes the record directly, and
                    ' FnAssignAddsToDS stamps its addresses as auto-approved; any other result
                    ' also writes a pending copy for later approval.
                    StrLclRet = objuna.FnChkApprv(struniqueid, strMnuid)
                    'Begin Transaction
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.levelReadCommitted)
                    'Procedure to check autoapprove and data insertion
                    If StrLclRet(0) = "0" Then
                        strapprove = "0"
                        dsby = ds.Copy

                        FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                        FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)

                        'Inserting XML DATA to BRS_tInstEnt table in DB
                        StrLclRet = objdal.FuncBRS_sINSAcctCreation(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), allowoverride)
                        If (StrLclRet(0) = "0") Then EFlag = True
                        ' strerrmsg is replaced, not appended, by the insert's element 1, so a
                        ' P010 message added above does not survive this assignment.
                        strerrmsg = StrLclRet(1)
                        If StrLclRet(0) = "-1" Then
                            dsAddUpd = ds.Copy
                            ' The address XML is read from the first column of the control row by
                            ' position, so that column must stay first; an empty string skips all
                            ' address saving.
                            straddxml = dsAddUpd.Tables("TBLCONTROL").Rows(0)(0)
                            If straddxml <> "" Then
                                ' The addresses are converted to element format and parsed again
                                ' so that dsAddRef.Tables(0) holds one row per address with one
                                ' column per field.
                                dsAddRef = objTDll.FnXMLToDS(straddxml, "")
                                straddxml = objTDll.FnXMLInEltFrmt(dsAddRef)
                                dsAddRef = objTDll.FnXMLToDS(straddxml, "")
                                ' A single-row ITEMDET table is reused: columns are copied only
                                ' while handling the first address, and row 0 is overwritten for
                                ' each address, so every address must share the first one's column
                                ' layout.
                                dsadd.Tables.Add("ITEMDET")
                                dradd = dsadd.Tables("ITEMDET").NewRow()
                                dsadd.Tables("ITEMDET").Rows.Add(dradd)
                                stradd = ""
                                For count = 0 To dsAddRef.Tables(0).Rows.Count - 1
                                    For j = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                        If count = 0 Then
                                            dsadd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(j).ColumnName)
                                        End If
                                        dsadd.Tables("ITEMDET").Rows(0)(j) = dsAddRef.Tables(0).Rows(count)(j)
                                    Next
                                    straddxml = objTDll.FnXMLInAttrFrmt(dsadd)
                                    ' Each address is stamped with purpose "BRS", the record key,
                                    ' SUBID "1", creator and time, plus approval or modification
                                    ' fields that depend on mode.
                                    StringXml = FnAssignAddsToDS("BRS", strScrMnVal, "1", straddxml, strCrtdDtTm, strCrtdBy, mode)
                                    stradd = stradd & StringXml
                                Next
                                ' Each piece is its own NewDataSet document, so inner wrappers are
                                ' stripped and one outer pair is added;
                                ' "<NewDataSet><A/></NewDataSet>" and
                                ' "<NewDataSet><B/></NewDataSet>" become
                                ' "<NewDataSet><A/><B/></NewDataSet>".
                                stradd = Replace(stradd, "<NewDataSet>", "")
                                stradd = Replace(stradd, "</NewDataSet>", "")
                                stradd = "<NewDataSet>" & stradd & "</NewDataSet>"
                                ' The address save passes "N" here, while the modify path passes
                                ' "Y"; any result other than "-1" sets EFlag so the whole
                                ' transaction rolls back.
                                StrAddRet = objadd.FuncSetToDB(struniqueid, stradd, "N", "")
                                If StrAddRet(0) <> "-1" Then
                                    EFlag = True
                                End If
                                ' The original address XML is reread and rows with STATUS "I" are
                                ' changed to "U", and the result is written to the Address column
                                ' so the reply XML carries the saved addresses as "U".
                                stradd = dsAddUpd.Tables("TBLCONTROL").Rows(0)(0)
                                If stradd <> "" Then
                                    dsAddUpd = objTDll.FnXMLToDS(stradd, "")
                                    dsAddUpd.Tables(0).TableName = "ITEMDET"
                                    For i = 0 To dsAddUpd.Tables("ITEMDET").Rows.Count - 1
                                        If dsAddUpd.Tables("ITEMDET").Rows(i)("STATUS") = "I" Then
                                            dsAddUpd.Tables("ITEMDET").Rows(i)("STATUS") = "U"
                                        End If
                                    Next
                                    stradd = objTDll.FnXMLInAttrFrmt(dsAddUpd)
                                End If
                                ds.Tables("TBLCONTROL").Rows(0).Item("Address") = stradd
                            End If
                        End If
                    Else
                        ' Path for records that need approval: the same insert and address steps
                        ' run, followed by pending-record inserts.
                        StrLclRet = objdal.FuncBRS_sINSAcctCreation(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), allowoverride)
                        If (StrLclRet(0) = "0") Then EFlag = True
                        If StrLclRet(0) = "-1" Then
                            dsAddUpd = ds.Copy
                            straddxml = dsAddUpd.Tables("TBLCONTROL").Rows(0)(0)
                            If straddxml <> "" Then
                                dsAddRef = objTDll.FnXMLToDS(straddxml, "")
                                straddxml = objTDll.FnXMLInEltFrmt(dsAddRef)
                                dsAddRef = objTDll.FnXMLToDS(straddxml, "")
                                dsadd.Tables.Add("ITEMDET")
                                dradd = dsadd.Tables("ITEMDET").NewRow()
                                dsadd.Tables("ITEMDET").Rows.Add(dradd)
                                stradd = ""
                                For count = 0 To dsAddRef.Tables(0).Rows.Count - 1
                                    For j = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                        If count = 0 Then
                                            dsadd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(j).ColumnName)
                                        End If
                                        dsadd.Tables("ITEMDET").Rows(0)(j) = dsAddRef.Tables(0).Rows(count)(j)
                                    Next
                                    straddxml = objTDll.FnXMLInAttrFrmt(dsadd)
                                    StringXml = FnAssignAddsToDS("BRS", strScrMnVal, "1", straddxml, strCrtdDtTm, strCrtdBy, mode)
                                    stradd = stradd & StringXml
                                Next
                                stradd = Replace(stradd, "<NewDataSet>", "")
                                stradd = Replace(stradd, "</NewDataSet>", "")
                                stradd = "<NewDataSet>" & stradd & "</NewDataSet>"
                                StrAddRet = objadd.FuncSetToDB(struniqueid, stradd, "N", "")
                                If StrAddRet(0) <> "-1" Then
                                    EFlag = True
                                End If
                                stradd = dsAddUpd.Tables("TBLCONTROL").Rows(0)(0)
                                If stradd <> "" Then
                                    dsAddUpd = objTDll.FnXMLToDS(stradd, "")
                                    dsAddUpd.Tables(0).TableName = "ITEMDET"
                                    For i = 0 To dsAddUpd.Tables("ITEMDET").Rows.Count - 1
                                        If dsAddUpd.Tables("ITEMDET").Rows(i)("STATUS") = "I" Then
                                            dsAddUpd.Tables("ITEMDET").Rows(i)("STATUS") = "U"
                                        End If
                                    Next
                                    stradd = objTDll.FnXMLInAttrFrmt(dsAddUpd)
                                End If
                                ds.Tables("TBLCONTROL").Rows(0).Item("Address") = stradd
                            End If
                        End If


                        ' The screen XML is serialised after the Address column is updated, so the
                        ' pending copy holds the rewritten address statuses.
                        strscreenxml = objTDll.FnDSToXML(ds)
                        'This section inserts a record into the un auth table if and only if there a child screen calls this screen
                        If _ParentMnuId <> "" Then

                            StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, _ParentMnuId, strScrMnVal, StrOprBrID)
                            If StrLclRet(0) = "0" Then

                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, _ParentMnuId, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, _ParentXML)
                                If StrLclRet(0) = "0" Then EFlag = True
                                If StrLclRet(0) = "-1" Then
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)

                                    If StrLclRet(0) = "0" Then EFlag = True
                                    If StrLclRet(0) <> "-1" Then
                                        strretval = "0"
                                    End If
                                Else
                                    strretval = "0"
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                                If StrLclRet(0) = "0" Then EFlag = True
                                If StrLclRet(0) <> "-1" Then
                                    strretval = "0"
                                End If
                            End If
                        Else
                            'This section inserts a record into the un auth_ table if there is no parent 
                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)

                            If StrLclRet(0) = "0" Then EFlag = True
                            If StrLclRet(0) <> "-1" Then
                                strretval = "0"
                            End If
                        End If
                    End If

                    'IF mode is GC THEN DEL FROM DRAFT TABLE

                    If mode = "GC" Then
                        ' The draft is deleted inside the same transaction, so a failure anywhere
                        ' in the save also restores the draft.
                        StrRet = objdraft.FnDeleteDraft(struniqueid, strPKID)
                        If (StrRet(0) = "0") Then EFlag = True
                    End If

                    'EFlag=true rollback otherwise commit

                    If (EFlag) Then
                        ' EFlag is set by any failing step above, so one failure rolls back
                        ' everything in the transaction.
                        objtxn.FuncRollbackTransaction(struniqueid)
                        ' The rollback reply reports "0", appends E001 after any earlier messages,
                        ' and still returns the screen XML so the user's input is kept.
                        StrLclRet(0) = "0"

                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        FnSetToDB = StrLclRet
                        Exit Function
                    Else
                        ' On success P006 is appended and the reply is built before the commit; an
                        ' exception from the commit would reach the Catch block and its rollback.
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "PROCESS", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "-1"
                        objtxn.FuncCommitTransaction(struniqueid)
                    End If
                    FnSetToDB = StrLclRet
                    Exit Function
                End If
            End If
            'MODIFY MODE
            If mode = "MC" Then
                'Loading WES properties into the BL class
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                objBL.FuncInitComp()
                ' Modify mode does not call FnRecordValidation; the approval check chooses between
                ' updating the table directly and updating through a pending copy.
                StrLclRet = objuna.FnChkApprv(struniqueid, strMnuid)
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.levelReadCommitted)
                If StrLclRet(0) = "0" Then

                    dsby = ds.Copy
                    FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                    FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)

                    ' The update receives the request XML as sent, not XML rebuilt from ds.
                    StrLclRet = objdal.FuncBRS_sUpdAcctCreation(struniqueid, strXml, allowoverride)
                    If (StrLclRet(0) = "0") Then EFlag = True

                    ' Unlike the insert path, this address step runs without checking the address
                    ' string for empty.
                    dsAddUpd = ds.Copy
                    straddxml = dsAddUpd.Tables("TBLCONTROL").Rows(0)(0)
                    dsAddRef = objTDll.FnXMLToDS(straddxml, "")
                    straddxml = objTDll.FnXMLInEltFrmt(dsAddRef)
                    dsAddRef = objTDll.FnXMLToDS(straddxml, "")
                    dsadd.Tables.Add("ITEMDET")
                    dradd = dsadd.Tables("ITEMDET").NewRow()
                    dsadd.Tables("ITEMDET").Rows.Add(dradd)
                    stradd = ""
                    For count = 0 To dsAddRef.Tables(0).Rows.Count - 1
                        For j = 0 To dsAddRef.Tables(0).Columns.Count - 1
                            If count = 0 Then
                                dsadd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(j).ColumnName)
                            End If
                            dsadd.Tables("ITEMDET").Rows(0)(j) = dsAddRef.Tables(0).Rows(count)(j)
                        Next
                        straddxml = objTDll.FnXMLInAttrFrmt(dsadd)
                        ' With mode "MC", FnAssignAddsToDS adds only modifier and time fields, not
                        ' purpose, id or approval fields.
                        StringXml = FnAssignAddsToDS("BRS", strScrMnVal, "1", straddxml, strCrtdDtTm, strCrtdBy, mode)
                        stradd = stradd & StringXml
                    Next
                    stradd = Replace(stradd, "<NewDataSet>", "")
                    stradd = Replace(stradd, "</NewDataSet>", "")
                    stradd = "<NewDataSet>" & stradd & "</NewDataSet>"
                    StrAddRet = objadd.FuncSetToDB(struniqueid, stradd, "Y", "")
                    If StrAddRet(0) <> "-1" Then
                        EFlag = True
                    End If

                Else
                    ' Approval-required modify: the screen is serialised first, then the record's
                    ' own pending entry is looked up; a "0" result updates the main table and
                    ' addresses and inserts pending entries, while any other result updates the
                    ' existing pending entry and saves only new addresses.
                    strscreenxml = objTDll.FnDSToXML(ds)
                    StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID)
                    If StrRet(0) = "0" Then

                        dsby = ds.Copy
                        FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                        FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)

                        StrLclRet = objdal.FuncBRS_sUpdAcctCreation(struniqueid, strXml, allowoverride)
                        If (StrLclRet(0) = "0") Then EFlag = True

                        dsAddUpd = ds.Copy
                        straddxml = dsAddUpd.Tables("TBLCONTROL").Rows(0)(0)
                        dsAddRef = objTDll.FnXMLToDS(straddxml, "")
                        straddxml = objTDll.FnXMLInEltFrmt(dsAddRef)
                        dsAddRef = objTDll.FnXMLToDS(straddxml, "")
                        dsadd.Tables.Add("ITEMDET")
                        dradd = dsadd.Tables("ITEMDET").NewRow()
                        dsadd.Tables("ITEMDET").Rows.Add(dradd)
                        stradd = ""
                        For count = 0 To dsAddRef.Tables(0).Rows.Count - 1
                            For j = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                If count = 0 Then
                                    dsadd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(j).ColumnName)
                                End If
                                dsadd.Tables("ITEMDET").Rows(0)(j) = dsAddRef.Tables(0).Rows(count)(j)
                            Next
                            straddxml = objTDll.FnXMLInAttrFrmt(dsadd)
                            StringXml = FnAssignAddsToDS("BRS", strScrMnVal, "1", straddxml, strCrtdDtTm, strCrtdBy, mode)
                            stradd = stradd & StringXml
                        Next
                        stradd = Replace(stradd, "<NewDataSet>", "")
                        stradd = Replace(stradd, "</NewDataSet>", "")
                        stradd = "<NewDataSet>" & stradd & "</NewDataSet>"
                        StrAddRet = objadd.FuncSetToDB(struniqueid, stradd, "Y", "")
                        If StrAddRet(0) <> "-1" Then
                            EFlag = True
                        End If

                        If _ParentMnuId <> "" Then
                            StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, _ParentMnuId, strScrMnVal, StrOprBrID)
                            If StrLclRet(0) = "0" Then
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, _ParentMnuId, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, _ParentXML)
                                If StrLclRet(0) = "0" Then EFlag = True
                                If StrLclRet(0) = "-1" Then
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                                    If StrLclRet(0) = "0" Then EFlag = True
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                                If StrLclRet(0) = "0" Then EFlag = True
                            End If
                        Else
                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                            If StrLclRet(0) = "0" Then EFlag = True
                        End If
                    Else
                        ' The existing pending entry is overwritten with the new screen XML and
                        ' audit values.
                        StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strscreenxml, strCrtdBy, strCrtdDt)
                        If StrLclRet(0) = "0" Then EFlag = True

                        dsAddUpd = ds.Copy
                        ' HAddTr rows with STATUS "I" become "U" in ds, which changes only the
                        ' reply; strscreenxml was captured earlier and still holds the "I" rows
                        ' used below.
                        stradd = dsAddUpd.Tables("TBLCONTROL").Rows(0)("HAddTr")
                        dsAddUpd = objTDll.FnXMLToDS(stradd, "")
                        dsAddUpd.Tables(0).TableName = "ITEMDET"
                        For i = 0 To dsAddUpd.Tables("ITEMDET").Rows.Count - 1
                            If dsAddUpd.Tables("ITEMDET").Rows(i)("STATUS") = "I" Then
                                dsAddUpd.Tables("ITEMDET").Rows(i)("STATUS") = "U"
                            End If
                        Next
                        stradd = objTDll.FnXMLInAttrFrmt(dsAddUpd)

                        ds.Tables("TBLCONTROL").Rows(0).Item("HAddTr") = stradd

                        ' The addresses as sent, whose new rows still carry STATUS "I".
                        dsAddUpd = objTDll.FnXMLToDS(strscreenxml, "")
                        straddxml = dsAddUpd.Tables("TBLCONTROL").Rows(0)("HAddTr")
                        dsAddRef = objTDll.FnXMLToDS(straddxml, "")
                        straddxml = objTDll.FnXMLInEltFrmt(dsAddRef)
                        dsAddRef = objTDll.FnXMLToDS(straddxml, "")
                        dsadd.Tables.Add("ITEMDET")
                        dradd = dsadd.Tables("ITEMDET").NewRow()
                        dsadd.Tables("ITEMDET").Rows.Add(dradd)
                        stradd = ""
                        For count = 0 To dsAddRef.Tables(0).Rows.Count - 1
                            For j = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                If count = 0 Then
                                    dsadd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(j).ColumnName)
                                End If
                                ' Only addresses with STATUS "I" are copied into the scratch row;
                                ' the lookup by table name requires the parsed address table to be
                                ' called ITEMDET.
                                If dsAddRef.Tables("ITEMDET").Rows(count)("STATUS") = "I" Then
                                    If dsadd.Tables("ITEMDET").Rows.Count < 1 Then
                                        dradd = dsadd.Tables("ITEMDET").NewRow()
                                        dsadd.Tables("ITEMDET").Rows.Add(dradd)
                                    End If
                                    dsadd.Tables("ITEMDET").Rows(0)(j) = dsAddRef.Tables(0).Rows(count)(j)
                                End If
                            Next
                            If dsAddRef.Tables("ITEMDET").Rows(count)("STATUS") = "I" Then
                                straddxml = objTDll.FnXMLInAttrFrmt(dsadd)

                                ' "NC" is passed instead of the current mode so these new
                                ' addresses receive insert-style stamping (purpose, id, approval
                                ' fields) although the screen is in modify mode.
                                StringXml = FnAssignAddsToDS("BRS", strScrMnVal, "1", straddxml, strCrtdDtTm, strCrtdBy, "NC")
                                stradd = stradd & StringXml
                            End If
                        Next
                        stradd = Replace(stradd, "<NewDataSet>", "")
                        stradd = Replace(stradd, "</NewDataSet>", "")
                        stradd = "<NewDataSet>" & stradd & "</NewDataSet>"
                        StrAddRet = objadd.FuncSetToDB(struniqueid, stradd, "N", "")
                        If StrAddRet(0) <> "-1" Then
                            EFlag = True
                        End If

                    End If
                End If

                ' The reply status follows only the last StrLclRet value of the chosen path, while
                ' commit or rollback follows EFlag, which also reflects address and earlier
                ' failures.
                If StrLclRet(0) = "-1" Then
                    ' Messages in this branch are read with the fixed language "en-US", not the
                    ' user's evUsrBrwLang.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTDll.FNReadResource("P001", "en-US", "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"

                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", "en-US", "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                End If
                If EFlag = True Then
                    objtxn.FuncRollbackTransaction(struniqueid)
                Else
                    objtxn.FuncCommitTransaction(struniqueid)
                End If
                FnSetToDB = StrLclRet
                Exit Function
            End If
            'FOR SAVE AS DRAFT
            If mode = "NF" Then
                ' Draft save writes the whole screen XML to the draft store under the menu, key
                ' and branch; no validation runs first.
                strscreenxml = objTDll.FnDSToXML(ds)
                ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = StrOprBrID
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.levelReadCommitted)
                ' A "-1" result reports P005; any other result reports E001, and EFlag is set only
                ' when the result is exactly "0".
                StrLclRet = objdraft.FnInsertDraft(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strscreenxml, strCrtdBy, strCrtdDt)
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                    If StrLclRet(0) = "0" Then EFlag = True
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    If StrLclRet(0) = "0" Then EFlag = True
                End If
                If EFlag = True Then
                    objtxn.FuncRollbackTransaction(struniqueid)
                Else
                    objtxn.FuncCommitTransaction(struniqueid)
                End If
                FnSetToDB = StrLclRet
                Exit Function
            End If
            'FOR UPDATE DRAFT 
            If mode = "GF" Then
                strscreenxml = objTDll.FnDSToXML(ds)
                ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = StrOprBrID
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.levelReadCommitted)
                ' Draft update addresses the draft by strPKID and replaces its screen XML and
                ' audit values.
                StrLclRet = objdraft.FnUpdateDraft(struniqueid, strPKID, strDispFields, strscreenxml, strCrtdBy, strCrtdDt)
                If StrLclRet(0) = "0" Then EFlag = True
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If

                If EFlag = True Then
                    objtxn.FuncRollbackTransaction(struniqueid)
                Else
                    objtxn.FuncCommitTransaction(struniqueid)
                End If
                FnSetToDB = StrLclRet
                Exit Function
            End If

            'For Reject Mode
            If mode = "R" Then
                ' Reject marks the pending entry through FnReject and then updates the main record
                ' with the request XML; a "0" from either sets EFlag.
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.levelReadCommitted)
                strtxnflag = "Y"
                StrLclRet = objuna.FnReject(struniqueid, strMnuid, strScrMnVal, StrOprBrID)
                If StrLclRet(0) = "0" Then EFlag = True

                StrLclRet = objdal.FuncBRS_sUpdAcctCreation(struniqueid, strXml, allowoverride)
                If (StrLclRet(0) = "0") Then EFlag = True
                If StrLclRet(0) = "-1" Then

                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "PROCESS", objTDll.FNReadResource("P004", "en-US", "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", "en-US", "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
                If EFlag = True Then
                    objtxn.FuncRollbackTransaction(struniqueid)
                Else
                    objtxn.FuncCommitTransaction(struniqueid)
                    ' After a commit the reply status is forced to "-1", even when the update's
                    ' own result was neither "0" nor "-1".
                    StrLclRet(0) = "-1"
                End If

                FnSetToDB = StrLclRet
                Exit Function
            End If

            'Appoved
            If mode = "A" Then
                strtxnflag = "Y"
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.levelReadCommitted)

                ' FnApprove codes: "1" applies the approved data; "2" reports P014 and is returned
                ' as "-1"; "3", "4" and "5" map to P007, V040 and P008, and since they are neither
                ' "1" nor "2" they set EFlag and roll back.
                StrLclRet = objuna.FnApprove(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strCrtdBy, strCrtdDt)
                If StrLclRet(0) <> "1" And StrLclRet(0) <> "2" Then EFlag = True

                If StrLclRet(0) = "1" Then
                    ' Element 1 is XML whose first cell holds the stored screen XML; it is parsed
                    ' twice to get the record, which replaces ds.
                    dssupd = objTDll.FnXMLToDS(StrLclRet(1), "")
                    ds1 = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0)(0), "")
                    ds = ds1.Copy()

                    ' Columns from index 1 on are the extra values returned with the approval;
                    ' each is added to ds's first table as a new string column, so none of these
                    ' names may already exist there.
                    For colIdx As Integer = 1 To dssupd.Tables(0).Columns.Count - 1

                        FnAssignToDS(ds, (dssupd.Tables(0).Columns(colIdx).ToString), dssupd.Tables(0).Rows(0)(colIdx))
                    Next

                    ' The DAL receives the schema before this update, then the update uses XML
                    ' rebuilt from the approved data.
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    StrLclRet = objdal.FuncBRS_sUpdAcctCreation(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), allowoverride)
                    If (StrLclRet(0) = "0") Then EFlag = True

                    ' The pending entry is removed in the same transaction; P003 is chosen only
                    ' when that removal returns "-1".
                    StrLclRet = objuna.FnDeleteUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID)
                    If StrLclRet(0) = "0" Then EFlag = True
                    If StrLclRet(0) = "-1" Then
                        strMsgID = "P003"
                    End If
                ElseIf StrLclRet(0) = "2" Then
                    strMsgID = "P014"
                    StrLclRet(0) = "-1"
                ElseIf StrLclRet(0) = "3" Then
                    strMsgID = "P007"
                ElseIf StrLclRet(0) = "4" Then
                    strMsgID = "V040"
                ElseIf StrLclRet(0) = "5" Then
                    strMsgID = "P008"
                End If

                ' The message is appended whatever the outcome, using the code picked above and
                ' the language "en-US".
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "PROCESS", objTDll.FNReadResource(strMsgID, "en-US", "MSG"), "")

                If EFlag = True Then
                    objtxn.FuncRollbackTransaction(struniqueid)
                Else
                    objtxn.FuncCommitTransaction(struniqueid)
                End If

                ' The reply is built after commit or rollback from ds, which on code "1" now holds
                ' the approved record.
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                FnSetToDB = StrLclRet
                Exit Function
            End If
        Catch
            ' Any exception rolls back the open transaction before being rethrown; the connection
            ' is still closed in Finally.
            objtxn.FuncRollbackTransaction(struniqueid)
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function

    'PROCEDURE TO RETIEVE DETAILS FROM THE DATABASE
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Loads data into the screen according to evOprtnTag: "M" modify, "N" new id, "G" draft,
        ' "U" pending entry, "H" by strPKID and "V" view. A connection is opened but no
        ' transaction; Finally closes it. A tag that matches none of these, or a branch whose
        ' condition fails (such as a draft with no rows), leaves the result unset and returns
        ' Nothing.
        Try
            colparam = New Collection
            Dim StrVal, strtrns As String
            Dim DT As New DataTable
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            StrVal = ds.Tables("BRS_tInstEnt").Rows(0)("AcctID")
            strtrns = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strDispFields = ds.Tables("BRS_tInstEnt").Rows(0)("BrID")
            struniqueid = strMnuid & strCrtdBy & strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")
            ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = StrOprBrID
            strScrMnVal = ds.Tables("BRS_tInstEnt").Rows(0)("BrID") & "|" & ds.Tables("BRS_tInstEnt").Rows(0)("PrdID") & "|" & ds.Tables("BRS_tInstEnt").Rows(0)("AcctID")
            strbrid = ds.Tables("BRS_tInstEnt").Rows(0)("BrID")
            strprdid = ds.Tables("BRS_tInstEnt").Rows(0)("PrdID")
            stracctid = ds.Tables("BRS_tInstEnt").Rows(0)("AcctID")

            strconn = objBbkConfig.GetCnStr
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            ' The pending-record object is initialised before any of its calls in this method.
            objuna.FuncInitComp()
            If strtrns = "M" Then
                'Loading WES properties into the BL class
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                ' Key-field validation gets the original request XML; a "0" result is parsed back
                ' into ColnEntVar and ds and returned unchanged.
                StrLclRet = objBL.FnKeyFieldValdtion(struniqueid, strXml)

                If StrLclRet(0) = "0" Then
                    objXMLMsg.FuncGetXMLString(StrLclRet(1), ColnEntVar, ds, strerrmsg, "")
                    FnFetchFrmDB = StrLclRet
                    Exit Function
                ElseIf StrLclRet(0) = "-1" Then

                    ' The pending entry decides the source: "6" appends P010; any other non-"0"
                    ' result shows the pending copy; "0" reads the stored record from the main
                    ' table.
                    StrLRet = objuna.FnFetchFrmUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID)
                    If StrLRet(0) = "6" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", objTDll.FNReadResource("P010", "en-US", "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Else
                        If StrLRet(0) <> "0" Then
                            ' The pending XML is nested: element 1 is a document whose first cell
                            ' holds the screen XML saved with the pending entry.
                            dsreturn = objTDll.FnXMLToDS(StrLRet(1), "")
                            dss1 = objTDll.FnXMLToDS(dsreturn.Tables(0).Rows(0)(0), "")

                            ' Ten named fields are copied from the pending copy into ds's first
                            ' table by position, so that table must be BRS_tInstEnt; fields not
                            ' listed keep the request's values.
                            ds.Tables(0).Rows(0)("BrID") = dss1.Tables(0).Rows(0)("BrID")
                            ds.Tables(0).Rows(0)("PrdID") = dss1.Tables(0).Rows(0)("PrdID")
                            ds.Tables(0).Rows(0)("AcctID") = dss1.Tables(0).Rows(0)("AcctID")
                            ds.Tables(0).Rows(0)("OBnkID") = dss1.Tables(0).Rows(0)("OBnkID")
                            ds.Tables(0).Rows(0)("OBrID") = dss1.Tables(0).Rows(0)("OBrID")
                            ds.Tables(0).Rows(0)("AcctName") = dss1.Tables(0).Rows(0)("AcctName")
                            ds.Tables(0).Rows(0)("SigAuthority") = dss1.Tables(0).Rows(0)("SigAuthority")
                            ds.Tables(0).Rows(0)("BnkAcctID") = dss1.Tables(0).Rows(0)("BnkAcctID")
                            ds.Tables(0).Rows(0)("AcctOpeningDate") = dss1.Tables(0).Rows(0)("AcctOpeningDate")
                            ds.Tables(0).Rows(0)("Status") = dss1.Tables(0).Rows(0)("Status")


                            Dim dsAdd As New DataSet
                            ' Stored addresses for purpose "BRS" and this key go into HAddTr in
                            ' attribute format; if the fetch does not return "-1", HAddTr keeps
                            ' the request's value.
                            Dim StrAddRet() As String = objadd.FuncFetchAddDetail(struniqueid, strScrMnVal, "BRS", "")
                            If StrAddRet(0) = "-1" Then
                                dsAdd = New DataSet
                                dsAdd = objTDll.FnXMLToDS(StrAddRet(1), "")
                                ds.Tables("TBLCONTROL").Rows(0)("HAddTr") = objTDll.FnXMLInAttrFrmt(dsAdd)
                            End If

                            ' The record status is written into ColnEntVar, after which three
                            ' entries are overwritten from the status row's SendToEdit, LstModBy
                            ' and LstModDt.
                            ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strtrns, StrOprBrID, "N", "N")

                            StrLclRet = objdal.FnFetchRecStatus(struniqueid, ds.Tables(0).Rows(0)("BrID"), ds.Tables(0).Rows(0)("PrdID"), ds.Tables(0).Rows(0)("AcctID"))
                            If StrLclRet(0) = "-1" Then
                                dsstat = objthedll.FnXMLToDS(StrLclRet(1), "")

                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsstat.Tables(0).Rows(0)("SendToEdit"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsstat.Tables(0).Rows(0)("LstModBy"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsstat.Tables(0).Rows(0)("LstModDt"))

                            End If
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Else
                            ' The selected row is reshaped into the screen layout: its table
                            ' becomes BRS_tInstEnt, a copy of TBLCONTROLDEF is added as the second
                            ' table and renamed TBLCONTROL, and that table's first column is
                            ' renamed HAddTr; this expects the select to return exactly one table.
                            DsSel = objTDll.FnXMLToDS(objdal.FuncBRS_sSelAcctCreation(struniqueid, strbrid, strprdid, stracctid), "")
                            If DsSel.Tables.Count > 0 Then

                                dss = DsSel.Copy
                                DT = ds.Tables("TBLCONTROLDEF").Copy
                                dss.Tables.Add(DT)
                                dss.Tables(0).TableName = "BRS_tInstEnt"
                                dss.DataSetName = "DETAIL"
                                dss.Tables(1).TableName = "TBLCONTROL"
                                dss.Tables(1).Columns(0).ColumnName = "HAddTr"
                                Dim dsadd As New DataSet
                                Dim StrAddRet() As String = objadd.FuncFetchAddDetail(struniqueid, strScrMnVal, "BRS", "")
                                If StrAddRet(0) = "-1" Then
                                    dsadd = New DataSet
                                    dsadd = objTDll.FnXMLToDS(StrAddRet(1), "")
                                    dss.Tables("TBLCONTROL").Rows(0)("HAddTr") = objTDll.FnXMLInAttrFrmt(dsadd)
                                End If
                                ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strtrns, StrOprBrID, "N", "N")

                                StrLclRet = objdal.FnFetchRecStatus(struniqueid, dss.Tables(0).Rows(0)("BrID"), dss.Tables(0).Rows(0)("PrdID"), dss.Tables(0).Rows(0)("AcctID"))
                                If StrLclRet(0) = "-1" Then
                                    dsstat = objthedll.FnXMLToDS(StrLclRet(1), "")

                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsstat.Tables(0).Rows(0)("SendToEdit"))
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsstat.Tables(0).Rows(0)("LstModBy"))
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsstat.Tables(0).Rows(0)("LstModDt"))

                                End If
                                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                                ' A stored record and the no-record case both report "-1"; the
                                ' no-record case returns the request data unchanged.
                                StrLclRet(0) = "-1"
                            Else
                                ' No Record Found
                                StrLclRet(0) = "-1"
                                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                            End If
                        End If
                    End If
                End If
                FnFetchFrmDB = StrLclRet
                Exit Function

            End If

            If strtrns = "N" Then
                'Loading WES properties into the BL class
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                strbrid = ds.Tables("BRS_tInstEnt").Rows(0)("BrID")
                ' The next sequence value is read without being stored; AcctID becomes BrID &
                ' PrdID & value, e.g. "B1" & "P1" & "000123" gives "B1P1000123". FuncGenCodeChk
                ' compares the value again when the record is saved.
                Dim id As String = FuncGenCode(struniqueid, "BRS1", strbrid)
                strbrid = ds.Tables("BRS_tInstEnt").Rows(0)("BrID")
                strprdid = ds.Tables("BRS_tInstEnt").Rows(0)("PrdID")
                stracctid = strbrid & strprdid & id
                ds.Tables("BRS_tInstEnt").Rows(0)("AcctID") = stracctid
                ' Validation receives the request XML as sent, while the reply carries ds with the
                ' generated AcctID.
                StrLclRet = objBL.FnKeyFieldValdtion(struniqueid, strXml)

                If StrLclRet(0) = "0" Then
                    objXMLMsg.FuncGetXMLString(StrLclRet(1), ColnEntVar, ds, strerrmsg, "")

                    FnFetchFrmDB = StrLclRet
                    Exit Function
                ElseIf StrLclRet(0) = "-1" Then

                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    FnFetchFrmDB = StrLclRet
                    Exit Function
                End If
            End If

            If strtrns = "G" Then

                ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                ' The draft is fetched by strPKID; its stored screen XML sits in the first cell,
                ' and HDU_PK_ID is written back so a later draft update or "GC" save targets the
                ' same draft.
                StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)
                dsdraft = objTDll.FnXMLToDS(StrLclRet(1), "")
                If dsdraft.Tables(0).Rows.Count > 0 Then
                    dsdraft = objTDll.FnXMLToDS(dsdraft.Tables(0).Rows(0)(0), "")
                    dsdraft.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsdraft, strerrmsg)
                    FnFetchFrmDB = StrLclRet
                    Exit Function
                End If
            End If


            If strtrns = "U" Then
                ' The pending entry is fetched by strPKID and its stored screen XML is returned;
                ' the status lookup uses the keys from that stored XML, not from the request.
                StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)
                dss = objTDll.FnXMLToDS(StrLclRet(1), "")
                dssnew = objTDll.FnXMLToDS(dss.Tables(0).Rows(0)(0), "")
                strScrMnVal = ds.Tables("BRS_tInstEnt").Rows(0)("BrID") & "|" & ds.Tables("BRS_tInstEnt").Rows(0)("PrdID") & "|" & ds.Tables("BRS_tInstEnt").Rows(0)("AcctID")
                ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strtrns, StrOprBrID, "N", "N")

                StrLclRet = objdal.FnFetchRecStatus(struniqueid, dssnew.Tables(0).Rows(0)("BrID"), dssnew.Tables(0).Rows(0)("PrdID"), dssnew.Tables(0).Rows(0)("AcctID"))
                If StrLclRet(0) = "-1" Then
                    dsstat = objthedll.FnXMLToDS(StrLclRet(1), "")


                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsstat.Tables(0).Rows(0)("SendToEdit"))
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsstat.Tables(0).Rows(0)("LstModBy"))
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsstat.Tables(0).Rows(0)("LstModDt"))

                End If

                StrLclRet(0) = "-1"
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dssnew, strerrmsg)

                FnFetchFrmDB = StrLclRet
                Exit Function


            End If

            If strtrns = "H" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                ' Reads a row by strPKID; the request's BrID, PrdID and AcctID are added as new
                ' columns, which must not already exist in that row's table.
                DsSel = objTDll.FnXMLToDS(objdal.FuncBRS_sSelAcctCreation_H(struniqueid, strPKID), "")
                If DsSel.Tables.Count > 0 Then

                    dss = DsSel.Copy()
                    FnAssignToDS(dss, "BrID", strbrid)
                    FnAssignToDS(dss, "PrdID", strprdid)
                    FnAssignToDS(dss, "AcctID", stracctid)
                    dss.Tables(0).TableName = "BRS_tInstEnt"
                    dss.DataSetName = "DETAIL"
                    Dim dsadd As New DataSet
                    Dim StrAddRet() As String = objadd.FuncFetchAddDetail(struniqueid, strScrMnVal, "BRS", "")
                    If StrAddRet(0) = "-1" Then
                        dsadd = New DataSet
                        dsadd = objTDll.FnXMLToDS(StrAddRet(1), "")
                        ' The address XML fetched here is written into ds, while the reply below
                        ' is built from dss.
                        ds.Tables("TBLCONTROL").Rows(0)("HAddTr") = objTDll.FnXMLInAttrFrmt(dsadd)
                    End If
                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strtrns, StrOprBrID, "N", "N")

                    StrLclRet = objdal.FnFetchRecStatus(struniqueid, dss.Tables(0).Rows(0)("BrID"), dss.Tables(0).Rows(0)("PrdID"), dss.Tables(0).Rows(0)("AcctID"))
                    If StrLclRet(0) = "-1" Then
                        dsstat = objthedll.FnXMLToDS(StrLclRet(1), "")

                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsstat.Tables(0).Rows(0)("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsstat.Tables(0).Rows(0)("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsstat.Tables(0).Rows(0)("LstModDt"))

                    End If
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)

                End If
                FnFetchFrmDB = StrLclRet
                Exit Function
            End If

            'For View History Details
            If strtrns = "V" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                ' The validation result is parsed into ColnEntVar and ds before the status is
                ' tested, so ds already reflects it on both branches.
                StrLclRet = objBL.FnKeyFieldValdtion(struniqueid, strXml)
                objXMLMsg.FuncGetXMLString(StrLclRet(1), ColnEntVar, ds, strerrmsg, "")

                If StrLclRet(0) = "0" Then
                    objXMLMsg.FuncGetXMLString(StrLclRet(1), ColnEntVar, ds, strerrmsg, "")

                    FnFetchFrmDB = StrLclRet
                    Exit Function
                ElseIf StrLclRet(0) = "-1" Then
                    ' The view select and FuncViewAddDetail are used here instead of the
                    ' current-record calls; the result must contain a TBLCONTROL table for the
                    ' HAddTr assignment.
                    DsSel = objTDll.FnXMLToDS(objdal.FuncBRS_sSelAcctCreationVW(struniqueid, strbrid, strprdid, stracctid), "")
                    If DsSel.Tables.Count > 0 Then

                        dss = DsSel.Copy
                        dss.Tables(0).TableName = "BRS_tInstEnt"
                        dss.DataSetName = "DETAIL"

                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTDll.FNReadResource("P001", "en-US", "MSG"), "")

                        Dim dsadd As New DataSet
                        Dim StrAddRet() As String = objadd.FuncViewAddDetail(struniqueid, strScrMnVal, "BRS", "")
                        If StrAddRet(0) = "-1" Then
                            dsadd = New DataSet
                            dsadd = objTDll.FnXMLToDS(StrAddRet(1), "")
                            dss.Tables("TBLCONTROL").Rows(0)("HAddTr") = objTDll.FnXMLInAttrFrmt(dsadd)
                        End If
                        ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strtrns, StrOprBrID, "N", "N")

                        StrLclRet = objdal.FnFetchRecStatus(struniqueid, dss.Tables(0).Rows(0)("BrID"), dss.Tables(0).Rows(0)("PrdID"), dss.Tables(0).Rows(0)("AcctID"))
                        If StrLclRet(0) = "-1" Then
                            dsstat = objthedll.FnXMLToDS(StrLclRet(1), "")

                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsstat.Tables(0).Rows(0)("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsstat.Tables(0).Rows(0)("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsstat.Tables(0).Rows(0)("LstModDt"))

                        End If
                        StrLclRet(0) = "-1"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                    Else
                        ' An empty view result returns "0" with message P019 in the user's
                        ' language.
                        StrLclRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                    FnFetchFrmDB = StrLclRet
                    Exit Function
                End If
            End If

        Catch ex As Exception
            Throw
        Finally
            ' Closes the connection for every exit path, including the early returns above.
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function


    'PROCEDURE TO DELETE DETAILS FROM THE DATABASE
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Deletes a record: it parses the request, opens a connection and transaction under
        ' struniqueid, and handles only mode "D"; with any other mode the Select does nothing,
        ' "-1" is returned, and Finally rolls back because TxnFlag is still True.
        Try

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            StringXml = objthedll.FnDSToXML(ds)
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strDispFields = ds.Tables("BRS_tInstEnt").Rows(0)("BrID")
            struniqueid = strMnuid & strCrtdBy & strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")
            ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = StrOprBrID
            strbrid = ds.Tables("BRS_tInstEnt").Rows(0)("BrID")
            strprdid = ds.Tables("BRS_tInstEnt").Rows(0)("PrdID")
            stracctid = ds.Tables("BRS_tInstEnt").Rows(0)("AcctID")
            strScrMnVal = ds.Tables("BRS_tInstEnt").Rows(0)("BrID") & "|" & ds.Tables("BRS_tInstEnt").Rows(0)("PrdID") & "|" & ds.Tables("BRS_tInstEnt").Rows(0)("AcctID")
            passval = objTDll.FnDSToXML(ds)
            strconn = objBbkConfig.GetCnStr
            ' Preset to "-1"; only the rollback path below changes it to "0", and this element
            ' becomes the reply's status.
            StrRet(0) = "-1"
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.levelReadCommitted)
            TxnFlag = True
            Dim dsxml As New DataSet
            dsxml = objthedll.FnXMLToDS(passval, "")
            strXML = objthedll.FnDSToXML(dsxml)
            Select Case mode

                Case "D"
                    'Loading WES properties into the BL class
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' When FnChkDelBRSAcctCreation returns "-1", pending entries are removed and
                    ' then the record; otherwise FnBRSAcctCreationChk gets a second check and only
                    ' its "-1" leads to deletion.
                    StrLclRet = objBL.FnChkDelBRSAcctCreation(struniqueid, XMLStr)
                    If (StrLclRet(0) = "-1") Then
                        StrLclRet = objuna.FnDelUnAuthRecs(struniqueid, strMnuid, strScrMnVal, strlang)
                        ' A failed pending-entry removal jumps straight to the commit/rollback
                        ' step, skipping the record delete, and leads to rollback.
                        If Not StrLclRet(0) = "-1" Then GoTo Compfind
                        StrLclRet = objdal.FuncBRS_sDelAcctCreation(struniqueid, XMLStr, strbrid, strprdid, stracctid)
                        If StrLclRet(0) = "-1" Then

                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strlang, "MSG"), "")
                            StrLclRet(1) = strerrmsg

                        Else
                            ' The DAL's message replaces strerrmsg and the status becomes "0",
                            ' which leads to rollback.
                            strerrmsg = StrLclRet(1)
                            StrLclRet(0) = "0"
                        End If
                    Else

                        StrLclRet(0) = objdal.FnBRSAcctCreationChk(struniqueid, strbrid, strprdid, stracctid)
                        If (StrLclRet(0) = "-1") Then
                            StrLclRet = objuna.FnDelUnAuthRecs(struniqueid, strMnuid, strScrMnVal, strlang)
                            If Not StrLclRet(0) = "-1" Then GoTo Compfind
                            StrLclRet = objdal.FuncBRS_sDelAcctCreation(struniqueid, XMLStr, strbrid, strprdid, stracctid)

                            If StrLclRet(0) = "-1" Then
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strlang, "MSG"), "")
                                StrLclRet(1) = strerrmsg

                            Else
                                strerrmsg = StrLclRet(1)
                                StrLclRet(0) = "0"
                            End If
                        End If
                    End If

Compfind:
                    ' TxnFlag is cleared after commit or rollback so the Finally block does not
                    ' roll back a second time.
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(struniqueid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(struniqueid)
                        TxnFlag = False
                        StrRet(0) = "0"
                    End If

            End Select
            ' Status comes from StrRet, the reply XML from ds with whatever message the chosen
            ' path left.
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
            StrRet(1) = StrLclRet(1)
            FnDeleteFrmDB = StrRet

        Catch ex As Exception
            Throw
        Finally
            ' Still True only after an exception or a mode other than "D", in which case the open
            ' transaction is rolled back before the connection is closed.
            If TxnFlag Then
                objDATxn.FuncRollbackTransaction(struniqueid)
            End If
            objDATxn.FuncCloseConnection(struniqueid)
        End Try
    End Function

    'PROCEDURE TO RETIEVE LIST CONTROLS AND OTHER COMBO OPTIONS FROM THE  DATABASE
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String
        ' Fetches list items for strPurpose and returns them as plain XML rather than an array;
        ' the parse runs before the Try, and no connection is opened in this method.
        Dim DsReturn As New DataSet
        objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, DsReturn, strerrmsg, _ScrXmlSchema)
        Try

            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

            StringXml = objthedll.FnDSToXML(DsReturn)
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            struniqueid = strMnuid & strCrtdBy & strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")
            ' The parsed request DataSet is replaced by the list items; only struniqueid and
            ' strPurpose are passed on.
            DsReturn = ObjWELNONO.FnRtnListItem(struniqueid, strPurpose, Nothing, Nothing)
            Return objthedll.FnDSToXML(DsReturn)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Sets evTASKNAME from the IsParent value in the first row of ds's first table, then returns
    ''' the rebuilt XML with status "-1".
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False) As Object
        objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
        If ds.Tables(0).Rows(0)("IsParent") = True Then
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevel D")
        Else
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevelEn")
        End If

        ' The StrRet field array itself is returned, so an array an earlier call received from
        ' FnDeleteFrmDB is the same object and sees these writes.
        StrRet(0) = "-1"
        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

        Return StrRet
    End Function

    ''' <summary>
    ''' Copied into objBL before validation and used for caption lookup when an account id is
    ''' replaced.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property

    ''' <summary>
    ''' Passed to each request parse in this class and copied into objBL and, for approval, into
    ''' objdal.
    ''' </summary>
    Public Property ScrXmlSchema() As String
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
    ''' A non-empty value makes the save paths look up and store a pending entry under this menu id
    ''' as well as the screen's own.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property
    ''' <summary>
    ''' Screen XML stored as the parent's pending entry when the parent lookup returns "0".
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property
    ''' <summary>
    ''' Reads the next value for strPurpose with an empty branch, stores it back through
    ''' SetNextValue, and returns the Value from that call's result; with no table or no rows the
    ''' function returns Nothing.
    ''' </summary>
    Public Function FuncGenAcctID(ByVal strunqid As String, ByVal strPurpose As String) As String
        Try
            Dim Dsid, dsvalue As New DataSet
            Dim strgetid As String
            Dsid = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strunqid, strPurpose, ""), "")
            If Dsid.Tables.Count > 0 Then
                If Dsid.Tables(0).Rows.Count > 0 Then
                    strgetid = Dsid.Tables(0).Rows(0)("Value")
                    dsvalue = objthedll.FnXMLToDS(objSeqGen.SetNextValue(strunqid, strgetid, strPurpose, "", ""), "")
                    Return dsvalue.Tables(0).Rows(0)("Value")
                End If
            End If
        Catch
            Throw
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Stamps one address document with audit and approval columns. "NC"/"GC" choose auto-approved
    ''' or pending values from FnChkApprv and add PURPOSE, ID and SUBID; "MC" adds only modifier
    ''' fields; "A" adds approval fields either way; every mode gets CRTDBY and CRTDDT. It reads
    ''' struniqueid and strMnuid from the fields, so FnSetToDB must have set them first, and the
    ''' address XML must not already contain these columns.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Try

            Dim dsAdds As New DataSet
            Dim StrLclRet() As String
            Dim strreturn As String
            Dim dtAdd As New DataTable
            StrLclRet = New String(2) {}
            dsAdds = objTDll.FnXMLToDS(strAddsXml, "")
            If Oprtn = "NC" Or Oprtn = "GC" Then
                ' The approval check runs once per address, on the connection keyed by
                ' struniqueid.
                StrLclRet = objuna.FnChkApprv(struniqueid, strMnuid)
                If StrLclRet(0) = "0" Then
                    FnAssignToDS(dsAdds, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsAdds, "LSTAPPRVDDT", AccessdDt)
                    FnAssignToDS(dsAdds, "APPROVE", "Y")
                    FnAssignToDS(dsAdds, "REJECT", "N")
                    FnAssignToDS(dsAdds, "SENDTOEDIT", "N")
                Else
                    FnAssignToDS(dsAdds, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsAdds, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsAdds, "APPROVE", "N")
                    FnAssignToDS(dsAdds, "REJECT", "")
                    FnAssignToDS(dsAdds, "SENDTOEDIT", "Y")
                End If

                FnAssignToDS(dsAdds, "PURPOSE", Purp)
                FnAssignToDS(dsAdds, "ID", KeyFldID)
                FnAssignToDS(dsAdds, "SUBID", SubID)
            ElseIf Oprtn = "MC" Then
                FnAssignToDS(dsAdds, "LSTMODBY", AccessdBy)
                FnAssignToDS(dsAdds, "LSTMODDT", AccessdDt)
            ElseIf Oprtn = "A" Then
                StrLclRet = objuna.FnChkApprv(struniqueid, strMnuid)
                If StrLclRet(0) = "0" Then
                    FnAssignToDS(dsAdds, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsAdds, "LSTAPPRVDDT", AccessdDt)
                    FnAssignToDS(dsAdds, "APPROVE", "Y")
                    FnAssignToDS(dsAdds, "REJECT", "N")
                    FnAssignToDS(dsAdds, "SENDTOEDIT", "N")
                Else
                    FnAssignToDS(dsAdds, "APPROVE", "Y")
                    FnAssignToDS(dsAdds, "REJECT", "N")
                    FnAssignToDS(dsAdds, "SENDTOEDIT", "N")
                End If

                FnAssignToDS(dsAdds, "PURPOSE", Purp)
                FnAssignToDS(dsAdds, "ID", KeyFldID)
                FnAssignToDS(dsAdds, "SUBID", SubID)
            End If


            FnAssignToDS(dsAdds, "CRTDBY", AccessdBy)
            FnAssignToDS(dsAdds, "CRTDDT", AccessdDt)
            strreturn = objTDll.FnXMLInAttrFrmt(dsAdds)
            Return strreturn
        Catch
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Returns the next sequence value for the purpose and branch without storing it; with no table
    ''' or no rows the function returns Nothing.
    ''' </summary>
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim Dsid, dsvalue As New DataSet
            Dim strgetid As String
            Dsid = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strunqid, strPurpose, strBrID), "")
            If Dsid.Tables.Count > 0 Then
                If Dsid.Tables(0).Rows.Count > 0 Then

                    strgetid = Dsid.Tables(0).Rows(0)("Value")
                    Return strgetid
                End If
            End If
        Catch
            Throw
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Offers the sequence part of strCurVal to the sequence store and returns the store's Value
    ''' when it reports "Changed" other than "0", otherwise strCurVal unchanged; the returned Value
    ''' then becomes the whole AcctID in FnSetToDB.
    ''' </summary>
    Private Function FuncGenCodeChk(ByVal strUnqId As String, ByVal strCurVal As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try 'Try for whole Function
            Dim Dsid, dsvalue As New DataSet
            Dim strgetid As String
            ' Mid is one-based: Mid("ABCDEFGHIJKL", 7, 6) gives "GHIJKL", so for an id built as
            ' BrID & PrdID & value this picks out the value only when BrID and PrdID together are
            ' six characters long; a string shorter than seven characters gives "".
            dsvalue = objthedll.FnXMLToDS(objSeqGen.SetNextValue(strUnqId, Mid(strCurVal, 7, 6), strPurpose, "", strBrID), "")
            If dsvalue.Tables(0).Rows(0)("Changed") <> "0" Then
                strgetid = dsvalue.Tables(0).Rows(0)("Value")
            Else
                strgetid = strCurVal
            End If
            Return strgetid

        Catch

            Throw

        Finally

        End Try
    End Function
    ''' <summary>
    ''' Adds a string column to the first table and sets it on row 0 only, so other rows get DBNull;
    ''' a column name already in that table makes Columns.Add throw, and a table without rows fails
    ''' on Rows(0).
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString()
        Catch ex As Exception
            Throw
        End Try
    End Function
End Class
End Namespace
