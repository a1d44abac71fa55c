' Handles a screen that marks outward clearing instruments as returned and then approves the
' marking. Each public entry point parses the incoming screen XML into the shared dataset dsOM and
' the entity collection ColnEntVar. It builds a connection key, opens a connection under that key
' and closes it in Finally. FnCallFrmUIEvent does the maker side: "BTNfilter" loads matching
' instruments into a grid, and "BTNupdate" keeps the rows flagged "Y", generates a number, writes
' the marking and stores the screen as an unauthorised record. FnSetToDB with tag "A" approves
' that record inside a transaction, and FnFetchFrmDB views data or reloads a pending record. Much
' of this flow passes through class fields, so FnAssgnEvToStr must run before the approval code
' reads strscreenxml, strScrMVal and stropbrid.
Imports System.Xml
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
Imports System.Math
Imports System.DateTime
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONO.BRS_DAL
Imports WELNONO.BRS_BL
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONO.WELNONOGEN
Imports WELNONO.DAL_WELNONO

Imports WELNONO.BRValidation

Namespace OM_BRS
Public Class OM_owclearing
    ''' <summary>
    ''' Screen dataset filled by each FuncGetXMLString call and read by later steps; FnInitPage,
    ''' FnRtnListItem and FnChkRtnDS replace it outright.
    ''' </summary>
    Private dsOM As DataSet
    Dim dsnew As New DataSet
    Dim dsobj As DataSet
    Dim dsun As New DataSet
    Dim strscreenxml As String
    Dim strBRxml As String

    Dim strscreenxml1 As String
    ''' <summary>
    ''' Entity values (user, menu, branch, times) parsed from the request header; FnRtnEntColValue
    ''' reads single values out of it by name.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Private strLang As String
    Private strDtTime As String
    Private strTxnFlg As String = "N"
    ''' <summary>
    ''' Message envelope that FuncAppendMessage extends. Because it is a field, messages pile up
    ''' across calls on the same instance; only the BTNupdate failure path resets it to the empty
    ''' envelope.
    ''' </summary>
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Private strKeyID As String
    ''' <summary>
    ''' Record key in the form lodgement date|clearing type|branch|generated number|return date. It
    ''' is built in FnAssgnEvToStr and in BTNupdate, and passed to the unauthorised-record and
    ''' status calls.
    ''' </summary>
    Private strScrMVal As String
    Private strConn As String
    Dim XMLSchema, ScrCaptnSchema As String
    Dim strScrID, strUsrID, OprBrID As String, strOPRTN As String
    Dim strMnuID, strLogDt, strUnqID As String, strBRSID, strPKID, strLyears, strLMon, stropbrid As String
    Dim TxnFlag As Boolean
    Dim strLDay, strBusnDt As String, ds As New DataSet
    Dim strUYears As String, strGENID As String, strClrOptn As String, strClrType As String, strPurpose As String, strOPRTN1 As String
    ''' <summary>
    ''' StrLclRet here is shared: FnSetToDB and FnCallFrmUIEvent fill and return this array. The
    ''' other methods declare a local of the same name that hides it.
    ''' </summary>
    Dim StrLclRet(2), StrLclRet1(2), StrLclBR(2) As String
    Private strUmon As String, strUday As String, strLAmt As String, strUAmt As String
    Private strxml, strxml2 As String
    Dim dsUna As New DataSet
    Private strLper As String
    Private strUper As String
    Private strslabdet As String
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String
    Dim strOprBrID, strTName, strUniqueID, strstringxml, strUserID As String
    Dim strmsgparam1 As String
    Dim strmsgparam2 As String
    Dim strerrmsgBR As String

    '=======================================class declarations
    Dim objBSyGen As New clsWELNONOGEN
    Dim objDALBSy As New clsWELNONO
    Dim objBL As New BL_owclearing
    Dim objDAL As New DAL_owclearing
    Dim objTxn As New DAComCon
    Dim objXMLMsg As New clsXMLMessage
    Dim objBConfg As New CBS_Config
    Dim objSeqGen As New DAComCon_SeqCreator
    Dim objUnAuth As New TTUnAuthorized
    Dim objTTDepr As New StrManip
    Dim objDrafts As New DAL_Draft
    Dim objDALBills As New DAL_BillsEnty
    Dim objBnkSysGen As New clsWELNONOGEN
    Dim objbr As New ClsBRValidation
    Dim objthedll As New StrManip
    '======================================================================
    Dim objconfig As New CBS_Config
    Dim objSeqGen1 As New DAComCon_SeqCreator
    Dim objDALComm As New clsYrEndRoutine
    '=======================================
    Public Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal Value As String)
            XMLSchema = Value
        End Set
    End Property
    '=====================================================================
    'To Read Captions From XML

    Public Property ScrXmlCaption() As String
        Get
            Return ScrCaptnSchema
        End Get
        Set(ByVal Value As String)
            ScrCaptnSchema = Value
        End Set
    End Property

    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property

    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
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


    ''' <summary>
    ''' Read-side entry point that returns a status/XML pair chosen by the operation tag. "V" goes
    ''' through FnView, and "U" reloads a pending unauthorised screen by its primary key. Any other
    ''' tag returns the empty local array.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try

            Dim StrLclRet(2) As String

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            '=========================================================
            '[ to read the data from ColnEntVar ]
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' Connection key built as menu + user + log time, for example "M1" + "U1" + "T1" gives
            ' "M1U1T1". The same key must be used for create and close.
            strUnqID = strMnuID & strUsrID & strLogDt
            ' ========================================================
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)

            Select Case strOPRTN
                Case "V".ToString

                    ' FnView parses the request again and runs key validation before fetching
                    ' details.
                    StrLclRet = FnView(strUnqID, XMLStr)
                Case "U"

                    ' HDU_PK_ID from the control definition table identifies which stored
                    ' unauthorised record to fetch.
                    strPKID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    Dim StrRetArray() As String
                    StrRetArray = objUnAuth.FnGETUnAuth(strUnqID, strPKID)
                    ' Slot 1 of the FnGETUnAuth result is XML whose first table's first cell holds
                    ' the stored screen XML, so it is parsed twice to reach the screen dataset.
                    dsobj = objthedll.FnXMLToDS(StrRetArray(1), "")
                    dsun = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0).Item(0), "")

                    ' The stored screen is wrapped with the current request's entity values and
                    ' the accumulated messages, and returned with status "-1".
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsun, StrErrMsg)
                    StrLclRet(0) = "-1"

                Case Else

            End Select
            Return StrLclRet

        Catch ex As Exception

            Throw

        Finally
            ' Runs on success and on exception, so the connection opened under strUnqID is always
            ' released.
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Write-side entry point. Only tag "A" (approve) does work here; it validates the pending
    ''' return marking, approves it, updates it, posts the ledger and removes the unauthorised
    ''' record.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try

            Dim StrRetLcl(2) As String
            Dim StrMsgCode As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' Must come before the values below are read. It replaces dsobj and sets strscreenxml,
            ' strScrMVal and stropbrid from the request. It also sets strLogDt from evLogTime,
            ' which the next lines overwrite with evDateTime.
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            '=========================================================
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strUnqID = strMnuID & strUsrID & strLogDt
            ' ========================================================
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)

            Select Case strOPRTN
                ' A VB Case never falls through, so these tags reach no statements. For them the
                ' method returns the shared StrLclRet as it already stands.
                Case "NC".ToString
                Case "MC".ToString
                Case "GC".ToString
                Case "R".ToString
                Case "NF".ToString
                Case "GF".ToString
                Case "A".ToString
                    '====================================================================================

                    Dim dtTemp As New DataSet
                    Dim IssueDate As String
                    Dim strReturnCharges As String
                    Dim rettime As Integer
                    Dim strBrID, StRetDate As String
                    Dim strRetReason, strRetAmt As String


                    Dim strArr() As String
                    Dim dtnew As New DataSet
                    IssueDate = "N"
                    rettime = 1
                    ' Works on the screen captured by FnAssgnEvToStr rather than dsOM, and
                    ' rebuilds XMLStr from it with the current entity values.
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    strClrType = ds.Tables("SAM_tGeneral").Rows(0).Item("Descr")
                    ' Clearing option and purpose are fixed to OUTWARD/RETURN; together with the
                    ' lodgement date and clearing type they drive the ledger posting further down.
                    strClrOptn = "OUTWARD"
                    strPurpose = "RETURN"
                    strBusnDt = ds.Tables("BRS_tOWClrEntryHdr").Rows(0).Item("Lodgementdate")
                    StRetDate = ds.Tables("BRS_tOWClrEntrydtl").Rows(0).Item("returndate")
                    strRetReason = ds.Tables("BRS_tOWClrEntrydtl").Rows(0).Item("ReturnReason")

                    strReturnCharges = ds.Tables("TBLCONTROL").Rows(0).Item("ReturnCharge")

                    ' Each FnAssignToDS call adds a new column to table 0, so these audit columns
                    ' must not already exist in the screen, or Columns.Add throws.
                    FnAssignToDS(ds, "CrtdDt", CStr(strLogDt))
                    FnAssignToDS(ds, "CRTDBY", CStr(strUsrID))

                    FnAssignToDS(ds, "LSTAPPRVDBY", CStr(strUsrID))
                    FnAssignToDS(ds, "LSTAPPRVDDT", CStr(strLogDt))
                    strBrID = ds.Tables(0).Rows(0).Item("BrID")

                    ' Validation works on a copy without TBLCONTROLDEF and TBLOMTASK.
                    ' Tables.Remove throws if either table is absent, so the screen XML must
                    ' contain both.
                    dsnew = ds.Copy

                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    StrLclBR = objbr.FnBrValidation(strMnuID, strxml2, strOPRTN, strUnqID, strLang, False)
                    ' A "0" from the business-rule check stops the approval before any transaction
                    ' starts. The V007 message is filled with the cheque-date caption and the
                    ' six-month text, and the screen from dsobj is returned.
                    If StrLclBR(0) = "0" Then
                        strmsgparam1 = clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tPDC", "ChequeDt")
                        strmsgparam2 = "six months from current date."
                        strmsgparam1 = clsXMLMessage.FnAssgnMsgParam(strmsgparam1 + "|" + strmsgparam2, objthedll.FNReadResource("V007", strLang, "MSG"))
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V007", "PROCESS", strmsgparam1)
                        StrLclRet(0) = StrLclBR(0)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    ' The transaction starts only after validation passes, so the approve, update,
                    ' ledger post and delete all happen under strUnqID inside it.
                    objTxn.FuncBeginTransaction(strUnqID, System.Data.IsolationLevel.ReadCommitted)
                    TxnFlag = True
                    Dim StrRetFnApp() As String
                    ' The approval looks up the pending record by the same strScrMVal key and
                    ' branch that FnAssgnEvToStr derived. Result "1" means approved, and codes "2"
                    ' to "5" are turned into messages below.
                    StrRetFnApp = objUnAuth.FnApprove(strUnqID, strMnuID, strScrMVal, stropbrid, strUsrID, strLogDt)

                    If StrRetFnApp(0) = "1" Then
                        objDAL.ScrXmlSchema = _ScrXmlSchema
                        strstringxml = objthedll.FnDSToXML(ds)

                        ' The same update routine that BTNupdate calls, but with the operation tag
                        ' "A" instead of "MC".
                        StrLclRet = objDAL.FnBRS_sRetMark_Upd(strUnqID, strstringxml, strOPRTN)
                        Dim strUnAuthRet() As String

                        If StrLclRet(0) = "-1" Then
                            ' Ledger posting for the lodgement date, clearing type, OUTWARD/RETURN
                            ' and branch. It is given strUnqID while the transaction is still
                            ' open.
                            objDALComm.FNAutoLdgrPost(strUnqID, strBusnDt, strClrOptn, strClrType, strPurpose, strOprBrID, strUsrID)

                            strUnAuthRet = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, stropbrid)
                            ' Commit happens only when both the update and the removal of the
                            ' unauthorised record return "-1"; otherwise everything is rolled
                            ' back.
                            If StrLclRet(0) = "-1" And strUnAuthRet(0) = "-1" Then
                                objTxn.FuncCommitTransaction(strUnqID)
                                TxnFlag = False
                            Else
                                objTxn.FuncRollbackTransaction(strUnqID)
                                TxnFlag = False
                            End If
                            ' P003 reports success. E014 reports a failed commit condition and
                            ' forces the status to "0".
                            If StrLclRet(0) = "-1" And strUnAuthRet(0) = "-1" Then
                                StrMsgCode = "P003"
                            Else
                                StrMsgCode = "E014"
                                StrLclRet(0) = "0"
                            End If
                        Else
                            ' When the update fails, the E001 text is appended and the screen
                            ' built from ds is returned at once with status "0".
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", "en-US", "MSG"))
                            StrLclRet(0) = "0"
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                            Return StrLclRet

                        End If

                    Else
                        ' The approval did not return "1"; each known code picks its own process
                        ' message and the status is "0".
                        StrLclRet(0) = "0"
                        If StrRetFnApp(0) = "2" Then
                            StrMsgCode = "P003"
                        ElseIf StrRetFnApp(0) = "3" Then
                            StrMsgCode = "P009"
                        ElseIf StrRetFnApp(0) = "4" Then
                            StrMsgCode = "P010"
                        ElseIf StrRetFnApp(0) = "5" Then
                            StrMsgCode = "P007"
                        End If
                    End If
                    ' The chosen message is read in the user's language and the screen from ds is
                    ' returned with it.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrMsgCode, "PROCESS", objthedll.FNReadResource(StrMsgCode, strLang, "MSG"))
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)

            End Select
            Return StrLclRet
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Parses the request into dsOM. It then opens and closes a connection under whatever strUnqID
    ''' and strConn earlier calls left in the fields, since this method sets neither. A rollback is
    ''' attempted on exception.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal Xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try

            Dim StrLclRet(2) As String


            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            '=========================================================
            objTxn.FuncCreateConnection(strUnqID, strConn)
            ' ========================================================

        Catch ex As Exception
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Captures the request into class state. It reads the entity header as a table, replaces the
    ''' caller's DS (ByRef) with the screen dataset and serialises that screen into strscreenxml for
    ''' FnSetToDB.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)

        Dim ColnLcl() As Collection

        Try
            Dim dtTemp As DataSet
            Dim StrLclRet() As String
            DS = New DataSet
            Dim ds2 As New DataSet
            ' The request is parsed twice: once with the schema into DS, and once through the
            ' overload that puts the header values into ds2 table 0.
            objXMLMsg.FuncGetXMLString(strXML, ColnLcl, DS, StrErrMsg, XMLSchema)
            objXMLMsg.FuncGetXMLString(strXML, ds2, DS, StrErrMsg)
            strScrID = ds2.Tables(0).Rows(0).Item("evScrId")
            strUsrID = ds2.Tables(0).Rows(0).Item("evUsrId")
            strMnuID = ds2.Tables(0).Rows(0).Item("evMnuId")
            ' strLogDt comes from evLogTime here, while strDtTime keeps evDateTime.
            ' FnCallFrmUIEvent builds its connection key from strDtTime.
            strLogDt = ds2.Tables(0).Rows(0).Item("evLogTime")
            strDtTime = ds2.Tables(0).Rows(0).Item("evDateTime")
            strLang = ds2.Tables(0).Rows(0).Item("evUsrBrwLang")
            Dim strTName As String = DS.Tables(0).TableName
            strConn = objconfig.GetCnStr
            ' Joins five screen values with "|". For example, lodgement L, type GeneralClearing,
            ' branch B1, number G7 and return date R give "L|GeneralClearing|B1|G7|R". GenNum must
            ' already be in TBLCONTROL for this key to match the one stored by BTNupdate.
            strScrMVal = DS.Tables("BRS_tOWClrEntryHdr").Rows(0).Item("Lodgementdate") + "|" + DS.Tables("SAM_tGeneral").Rows(0).Item("Descr") + "|" + DS.Tables("BRS_tOWClrEntrydtl").Rows(0).Item("BrID") + "|" + DS.Tables("TBLCONTROL").Rows(0).Item("GenNum") + "|" + DS.Tables("BRS_tOWClrEntrydtl").Rows(0).Item("ReturnDate")
            ' These locals hide the class fields strBusnDt and strClrType, so the fields are not
            ' set by this method.
            Dim strbrid, strBusnDt, strClrType, StrInstrdate, StrInstrNumber As String
            StrInstrdate = DS.Tables("BRS_tOWClrEntryHdr").Rows(0).Item("Lodgementdate")
            strClrType = DS.Tables("SAM_tGeneral").Rows(0).Item("Descr")
            strbrid = DS.Tables("BRS_tOWClrEntrydtl").Rows(0).Item("BrID")


            strscreenxml = objthedll.FnDSToXML(DS)
            ' The operator branch used by FnApprove in FnSetToDB comes only from here.
            stropbrid = ds2.Tables(0).Rows(0).Item("evBrId")
        Catch ex As Exception

            Throw
        End Try
    End Function

    ''' <summary>
    ''' Handles screen button events named by Ctrl. It always returns a fresh two-slot array with
    ''' the status and the screen rebuilt from dsOM.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim DsMarking As DataSet
            Dim StrVal, strTxnAmt, strInstrNumber, StrBnk, StrBr, StrDtls As String
            Dim InstrDate, InstrNum, InstrAmt As String, tblstr1 As String
            Dim StrRetArray(2) As String
            DsMarking = New DataSet
            Dim OprBrID As String

            Dim strArrRet(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            ' The connection key here is user + screen + evDateTime, a different order and source
            ' from strUnqID. It must match the key used in Finally.
            strUniqueID = strUsrID + strScrID + strDtTime
            strUserID = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            OprBrID = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")

            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)

            Select Case Ctrl
                Case "BTNfilter"
                    ' Filter criteria are the first-row values of the date, type, instrument
                    ' number, bank and amount fields on the screen.
                    InstrDate = dsOM.Tables("BRS_tOWClrEntryHdr").Rows(0).Item("Lodgementdate")
                    StrDtls = dsOM.Tables("SAM_tGeneral").Rows(0).Item("Descr")
                    InstrNum = dsOM.Tables("BRS_tOWClrEntrydtl").Rows(0).Item("InstrNo")
                    StrBnk = dsOM.Tables("BRS_tOBanks").Rows(0).Item("BnkID")
                    InstrAmt = dsOM.Tables("BRS_tOWClrEntrydtl").Rows(0).Item("TxnAmount")

                    DsMarking = objDAL.FnBRS_sRetnMarking(strUniqueID, InstrDate, StrDtls, InstrNum, StrBnk, InstrAmt)
                    ' Only a non-empty first table fills the grid; an empty result gives V017 with
                    ' status "0".
                    If DsMarking.Tables.Count > 0 Then
                        If DsMarking.Tables(0).Rows.Count > 0 Then
                            Dim dtTemp As New DataTable
                            Dim td As DataTable

                            dtTemp = New System.Data.DataTable
                            dtTemp.Columns.Add("DataGrid1", System.Type.GetType("System.String"))
                            Dim rtemp As DataRow = dtTemp.NewRow


                            dtTemp.Rows.Add(rtemp)

                            td = New DataTable
                            Dim TestDatatool As New DataSet

                            ' The result table is copied into a dataset named NewDataSet with
                            ' table ITEMDET. FnXMLInAttrFrmt turns that into the attribute-style
                            ' grid XML stored in DataGrid1.
                            td = DsMarking.Tables(0).Copy
                            TestDatatool.Tables.Add(td)
                            TestDatatool.Tables(0).TableName = "ITEMDET"
                            TestDatatool.DataSetName = "NewDataSet"
                            dsOM.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = objTTDepr.FnXMLInAttrFrmt(TestDatatool)
                            StrLclRet(0) = "-1"
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG")) 'READ STRING FROM RESOURCE
                            StrLclRet(1) = StrErrMsg
                            StrLclRet(0) = "0"
                        End If

                    End If
                Case "BTNupdate"
                    ' FuncGenCode takes the next sequence value, and FuncGenCodeChk may replace it
                    ' if the sequence reports a change. The final value goes into both the record
                    ' key and GenNum.
                    strGENID = FuncGenCode(strUniqueID, "OWCBRGEN")
                    strGENID = FuncGenCodeChk(strUniqueID, strGENID, "OWCBRGEN")
                    strScrMVal = dsOM.Tables("BRS_tOWClrEntryHdr").Rows(0).Item("Lodgementdate") + "|" + dsOM.Tables("SAM_tGeneral").Rows(0).Item("Descr") + "|" + dsOM.Tables("BRS_tOWClrEntrydtl").Rows(0).Item("BrID") + "|" + strGENID + "|" + dsOM.Tables("BRS_tOWClrEntrydtl").Rows(0).Item("ReturnDate")
                    strOPRTN1 = "MC"
                    Dim strMsg As String = ""
                    Dim DsTempDS, DsTempDS2 As New DataSet
                    Dim int As Integer
                    Dim DsDelDS As New DataSet
                    Dim strTxn As String = ""
                    Dim strbrid As String
                    Dim vdate, remark, retcharge As String

                    TxnFlag = True

                    vdate = dsOM.Tables("BRS_tOWClrEntrydtl").Rows(0).Item("returndate")
                    remark = dsOM.Tables("BRS_tOWClrEntrydtl").Rows(0).Item("ReturnReason")
                    retcharge = dsOM.Tables("TBLCONTROL").Rows(0).Item("ReturnCharge")

                    ' Serialises the screen and turns escaped angle brackets back into markup in
                    ' that string.
                    strBRxml = objthedll.FnDSToXML(dsOM)
                    strBRxml = Replace(strBRxml, "&gt;", ">")
                    strBRxml = Replace(strBRxml, "&lt;", "<")

                    Dim tabstr As String
                    tabstr = dsOM.Tables("TBLCONTROL").Rows(0).Item("DataGrid1")
                    ' DataGrid1 holds the grid as XML; it is parsed so that unselected rows can be
                    ' dropped.
                    DsDelDS = objthedll.FnXMLToDS(tabstr, "")

                    Dim d As Integer

                    ' Walks backwards so that deleting a row does not shift the rows still to be
                    ' checked. Every row, row 0 included, is tested.
                    ' Any row whose first column is not "Y" is dropped.
                    For d = DsDelDS.Tables(0).Rows.Count - 1 To 0 Step -1

                        ' Column 0 of each grid row is its selection flag; only "Y" keeps the row.
                        If DsDelDS.Tables(0).Rows(d).Item(0) <> "Y" Then
                            DsDelDS.Tables(0).Rows(d).Delete()
                        End If
                    Next

                    dsOM.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = objthedll.FnDSToXML(DsDelDS)

                    ' Storing the generated number in GenNum makes the saved screen yield the same
                    ' strScrMVal key when FnAssgnEvToStr reads it back at approval.
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("GenNum") = strGENID
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption


                    strscreenxml = objthedll.FnDSToXML(dsOM)

                    strscreenxml1 = strscreenxml
                    ' Writes the marking with tag "MC". On "-1" it commits and returns status "0",
                    ' with P001 and V563 messages; the V563 text carries the generated number.
                    StrLclRet = objDAL.FnBRS_sRetMark_Upd(strUniqueID, strscreenxml1, strOPRTN1)

                    If StrLclRet(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUniqueID)
                        TxnFlag = False

                        strmsgparam1 = clsXMLMessage.FnAssgnMsgParam(strGENID, objthedll.FNReadResource("V563", strLang, "MSG"))
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "Process", objthedll.FNReadResource("P001", strLang, "MSG"))
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V563", "Process", strmsgparam1)
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(0) = "0"
                    End If
                    ' The full screen XML is stored as an unauthorised record under strScrMVal and
                    ' the operator branch, which is what the approval path later looks up.
                    StrRetArray = objUnAuth.FnInsertUnAuth(strUniqueID, strMnuID, strScrMVal, OprBrID, strTxn, strUserID, strLogDt, strscreenxml)

                    ' If storing fails, all earlier messages are discarded and replaced by E001,
                    ' and the status becomes "0".
                    If StrRetArray(0) <> "-1" Then

                        tblstr1 = "0"
                        StrErrMsg = "<ERRMSG></ERRMSG>"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strLang, "MSG"))
                        StrLclRet(0) = "0"

                    End If
            End Select

            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            strArrRet(0) = StrLclRet(0)
            strArrRet(1) = StrLclRet(1)


            Return strArrRet
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

    ''' <summary>
    ''' Confirms a generated value with the sequence service. When the returned Changed column is
    ''' anything but "0", the returned Value is used instead of strCurVal.
    ''' </summary>
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim DsSeqGenChk As New DataSet
            Dim DsRetChk As New DataSet
            Dim strNextValChk As String
            DsRetChk = objthedll.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
            If DsRetChk.Tables(0).Rows(0).Item("Changed") <> "0" Then
                strNextValChk = DsRetChk.Tables(0).Rows(0).Item("Value")
            Else
                strNextValChk = strCurVal
            End If
            Return strNextValChk
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the Value of the first row the sequence service gives back. With no table or no row,
    ''' the function ends without a Return and yields Nothing.
    ''' </summary>
    Private Function FuncGenCode(ByVal strUniqueID As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim DsSeqGen As New DataSet
            Dim DsRet As New DataSet
            Dim strNextVal As String

            DsSeqGen = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strUniqueID, strPurpose, strBrID), "")
            If DsSeqGen.Tables.Count > 0 Then
                If DsSeqGen.Tables(0).Rows.Count > 0 Then
                    strNextVal = DsSeqGen.Tables(0).Rows(0).Item("Value")
                    Return strNextVal
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Prepares a blank screen. Lodgement and return dates take the business date, the branch comes
    ''' from evBrId, the type defaults to GeneralClearing and the return charge to 0, and the status
    ''' is "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try

            Dim StrLclRet(2) As String

            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            dsOM.Tables("BRS_tOWClrEntryHdr").Rows(0).Item("Lodgementdate") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("BRS_tOWClrEntrydtl").Rows(0).Item("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsOM.Tables("SAM_tGeneral").Rows(0).Item("Descr") = "GeneralClearing"
            dsOM.Tables("BRS_tOWClrEntrydtl").Rows(0).Item("ReturnDate") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("TBLCONTROL").Rows(0).Item("returncharge") = 0

            StrLclRet(0) = "-1"
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Return StrLclRet
        Catch ex As Exception

            Throw
        End Try
    End Function

    ''' <summary>
    ''' Fetches a list for the given purpose with empty filter collections and returns it as XML.
    ''' dsOM is replaced by that list, so later calls rely on their own parse.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String
        Try
            dsOM = New DataSet
            Dim CollEvFldName As New Collection
            Dim CollEvFldVal As New Collection
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strUnqID = strMnuID & strUsrID & strLogDt
            objDALBSy.FuncInitComp()
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, CollEvFldName, CollEvFldVal)
            Return objTTDepr.FnDSToXML(dsOM)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds ItmName as a string column to table 0 and sets it on every row. For example, three rows
    ''' with "U1" each get "U1". An empty ItmVal leaves the new column unset, and an existing column
    ''' name makes Columns.Add throw.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As Data.DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim int As Integer
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))

            For int = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(int).Item(ItmName) = ItmVal.ToString
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Only "V" does work. It fetches the group ID for the screen, runs key-field validation
    ''' through objBL, and fetches details only when validation returns "-1". "G", "U" and "H"
    ''' return the empty array.
    ''' </summary>
    Private Function FnView(ByVal strUnqID As String, ByVal XMLStr As String) As String()
        Dim StrLclRet(2) As String
        Dim strAuth As String
        Try

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            Select Case strOPRTN
                Case "V".ToString

                    objBL.ScrXmlSchema = XMLSchema
                    objBL.ScrXmlCaption = ScrCaptnSchema
                    strAuth = objDALBills.FnFetchGroupID(strUnqID, strScrID)
                    StrLclRet = objBL.FnKeyFiledValdtion(strUnqID, XMLStr, strAuth)
                    If StrLclRet(0) = "-1" Then
                        StrLclRet = FnFetchDetls(strUnqID, XMLStr)
                    End If

                Case "G"

                Case "U"

                Case "H"

            End Select
            Return StrLclRet
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the payment-detail grid for the branch, product, account and date range on the
    ''' screen. It records the entry status and returns "-1" with the screen, or "0" with a message.
    ''' </summary>
    Private Function FnFetchDetls(ByVal strUnqID As String, ByVal XMLstr As String) As String()
        Try
            Dim StrLclRet(2) As String
            Dim StrLclRet1(2) As String
            Dim StrRetDS() As String
            StrRetDS = New String(2) {}
            Dim StrRetval() As String
            StrRetval = New String(2) {}
            Dim Strack As String
            Dim StrDtls As String
            Dim StrToDt As String


            Dim dsRet As New DataSet
            Dim Data As New DataTable(strTName)

            Dim dtCtrlTbl As New DataTable("TBLCONTROLDEF")
            Dim dtOMTask As New DataTable("TBLOMTASK")
            Dim dtControl As New DataTable("TBLCONTROL")
            Dim dscurrentbal As New DataSet
            Dim dsxml As New DataSet
            Dim dsrb As New DataSet
            Dim dsb As New DataSet
            Dim strCurrBalXML, strBillsDets, StrBill, StrAC, strBrID As String

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' Uses the first table of the screen as the main record table; BrID, BRSPrdID and
            ' BRSAcctId are read from its first row.
            strTName = dsOM.Tables(0).TableName
            StrBill = dsOM.Tables(strTName).Rows(0).Item("BrID") & "|" & dsOM.Tables(strTName).Rows(0).Item("BRSPrdID") _
                & "|" & dsOM.Tables(strTName).Rows(0).Item("BRSAcctId") & "|" & dsOM.Tables("TBLCONTROL").Rows(0).Item("FrmDt") _
                & "|" & dsOM.Tables("TBLCONTROL").Rows(0).Item("ToDt")

            strScrMVal = StrBill

            Select Case strOPRTN
                Case "M".ToString

            End Select
            '==================================== BP call=======================================================================
            If (strOPRTN = "M" And StrRetval(0) = "0") Or strOPRTN <> "M" Then
                strBrID = dsOM.Tables(strTName).Rows(0).Item("BrID")
                StrAC = dsOM.Tables(strTName).Rows(0).Item("BRSAcctID")
                StrBill = dsOM.Tables(strTName).Rows(0).Item("BRSPrdId")
                strBillsDets = dsOM.Tables("TBLCONTROL").Rows(0).Item("FrmDt")
                StrToDt = dsOM.Tables("TBLCONTROL").Rows(0).Item("ToDt")
                ' The result XML is expected to hold three tables: rows to show (table 0), linked
                ' detail rows keyed by BRDID_BRS_tInstrAcctLink (table 1) and BRDID values (table
                ' 2).
                StrRetDS = objDAL.FnBRS_sSelBillsPayView(strUnqID, strBrID, StrBill, StrAC, strBillsDets, StrToDt)

                If StrRetDS(0) = "-1" Then


                    dscurrentbal = objTTDepr.FnXMLToDS(StrRetDS(1), "")

                    Dim dt As DataTable

                    dt = dscurrentbal.Tables(0).Copy
                    dsxml.Tables.Add(dt)
                    dsxml.Tables(0).TableName = "ITEMDET"
                    dt = dscurrentbal.Tables(1).Copy
                    dsb.Tables.Add(dt)
                    dsb.Tables(0).TableName = "ITEMDET"
                    Dim dt2 As DataTable
                    dt2 = dscurrentbal.Tables(2).Copy
                    dsrb.Tables.Add(dt2)
                    dsxml.Tables(0).Columns.Add("AccDetail")
                    Dim int, int1, int2, int3 As Integer
                    Dim strdets, strtodets, strLAmt As String
                    Dim z As Array
                    ' For each shown row whose BRDID matches a table-2 BRDID, the matching detail
                    ' rows are gathered into their own ITEMDET dataset and serialised into that
                    ' row's AccDetail.
                    For int = 0 To dsxml.Tables(0).Rows.Count - 1
                        For d As Integer = 0 To dsrb.Tables(0).Rows.Count - 1
                            Dim view As New DataView(dsb.Tables(0))
                            ' The filter is set on the detail table's DefaultView, not on the new
                            ' DataView. The loops below read through view.Table.DefaultView, so
                            ' they see only the filtered rows.
                            view.Table.DefaultView.RowFilter = "BRDID_BRS_tInstrAcctLink='" & dsrb.Tables(0).Rows(d).Item("BRDID") & "'"

                            If dsxml.Tables(0).Rows(int).Item("BRDID") = dsrb.Tables(0).Rows(d).Item("BRDID") Then
                                Dim bdata As New DataSet
                                bdata.Tables.Add("ITEMDET")
                                For int1 = 0 To view.Table.DefaultView.Count - 1
                                    Dim drow As DataRow = bdata.Tables("ITEMDET").NewRow
                                    bdata.Tables("ITEMDET").Rows.Add(drow)
                                    For int2 = 0 To view.Table.Columns.Count - 1
                                        ' FnAssignToDS1 adds columns only while int1 is 0, so the
                                        ' first filtered row defines the columns. A filter with no
                                        ' matches leaves an ITEMDET with no columns.
                                        FnAssignToDS1(bdata, view.Table.Columns(int2).ColumnName, view.Table.DefaultView(int1).Item(int2), int1)
                                    Next
                                Next

                                strdets = objTTDepr.FnXMLInAttrFrmt(bdata)
                                dsxml.Tables(0).Rows(int).Item("AccDetail") = strdets
                            End If
                        Next
                    Next
                    ' These key columns are dropped before serialising; Columns.Remove throws if
                    ' any of them is missing.
                    dsxml.Tables(0).Columns.Remove("BrID")
                    dsxml.Tables(0).Columns.Remove("BRSPrdID")
                    dsxml.Tables(0).Columns.Remove("BRSAcctId")

                    strCurrBalXML = objTTDepr.FnXMLInAttrFrmt(dsxml)
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("PayDet_GrdXml") = strCurrBalXML
                    ' The integer -1 is stored as the string "-1", which the status check below
                    ' compares against.
                    StrRetval(0) = -1
                Else

                    StrRetval(0) = "0"
                End If

            End If
            objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"), Strack, StrDtls)
            StrRetval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            If StrRetval(0) = "-1" Then

                StrLclRet(0) = "-1"
                StrLclRet(1) = StrRetval(1)
            ElseIf StrRetval(0) = "6" Then
                StrLclRet(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "VALIDATION", objTTDepr.FNReadResource("P009", strLang, "MSG"))
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                ' Failure text depends on the tag: V017 for "M" and "V", P019 for the rest.
                If strOPRTN = "M" Or strOPRTN = "V".ToString Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTTDepr.FNReadResource("V017", strLang, "MSG"))
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "VALIDATION", objTTDepr.FNReadResource("P019", strLang, "MSG"))
                End If
                StrLclRet(0) = "0"
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            End If

            Return StrLclRet
        Catch ex As Exception

            Throw
        End Try
    End Function

    ''' <summary>
    ''' Restores a screen from a stored record. The first cell of DS holds screen XML, which is
    ''' parsed into dsOM while keeping the request's HDU_PK_ID and setting OprBrID. For "U" and "M"
    ''' it also records the entry status.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As Data.DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()

        Try
            Dim dtset As New DataSet
            Dim HDUKEY As String
            Dim StrRetFnKeyValdtnCheck(2) As String

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            HDUKEY = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    Dim CTRLXML As String
                    CTRLXML = DS.Tables(0).Rows(0).Item(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(CTRLXML, "")
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = HDUKEY
                            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = OprBrID
                            StrRetFnKeyValdtnCheck(0) = "-1"
                            If Oprtn = "U" Or Oprtn = "M" Then
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, OprBrID, "N", "N")
                            End If
                        Else
                            StrRetFnKeyValdtnCheck(0) = "0"
                        End If
                    Else
                        StrRetFnKeyValdtnCheck(0) = "0"
                    End If
                End If
            End If
            StrRetFnKeyValdtnCheck(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return StrRetFnKeyValdtnCheck
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes one value into row RowID of table 0, adding the column only when RowID is 0. The row
    ''' must already exist, and row 0 must be written first for every column.
    ''' </summary>
    Private Function FnAssignToDS1(ByRef DSet As Data.DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Integer)
        Try
            Dim int As Integer

            If RowID = 0 Then

                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            End If
            DSet.Tables(0).Rows(RowID).Item(ItmName) = ItmVal.ToString

        Catch ex As Exception
            Throw
        End Try
    End Function


End Class
End Namespace
