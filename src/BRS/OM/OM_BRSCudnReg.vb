' Holds the server-side screen operations for a register record carried in the
' DEP_tInstruInvStatus table of the screen DataSet. Each public method parses the incoming screen
' XML with clsXMLMessage into the entity-variable collection ColnEntVar and the DataSet ds. Each
' returns a string array whose first item is "-1" for success or "0" for failure and whose second
' item is the screen XML rebuilt with any messages. The operation tag evOprtnTag picks the branch:
' FnFetchFrmDB loads for M, N, G, U, H and V, FnSetToDB saves for NC, GC, MC, NF, GF, R and A, and
' FnDeleteFrmDB handles D. FnChkApprv decides whether a record is written straight to the register
' through DAL_BRSCudnReg or also queued for approval through TTUnAuthorized, while unfinished
' screens are kept as drafts through DAL_Draft. FnSetToDB, FnFetchFrmDB and FnDeleteFrmDB open a
' connection in DAComCon under a key built from menu, user and time, and close it in Finally.
Imports System
Imports System.Collections.Generic
Imports System.Web
Imports System.Data
Imports System.Xml
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Configuration
Imports System.Diagnostics

Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONO.DAL_WELNONO.clsWELNONO
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.WELNONOGEN.Generic
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTMessage


Namespace BRS.OM
    ''' <summary>
    ''' Nearly every working value is an instance field that each public method overwrites as it
    ''' parses, so the results of one call depend on no other call running on the same instance at
    ''' the same time.
    ''' </summary>
    Public Class OM_BRSCudnReg

#Region "Object variable Declaration"

        ''' <summary>
        ''' Supplies the connection string through GetCnStr before each database operation opens its
        ''' connection.
        ''' </summary>
        Dim objBbkConfig As New CBS_Config()
        ''' <summary>
        ''' Business-rule object used for key-field validation and delete checks; its schema and
        ''' caption are copied from this class just before each use.
        ''' </summary>
        Dim objBL As New WELNONO.BRS.BL.BL_BRSCudnReg
        ''' <summary>
        ''' Approval-queue helper: checks whether approval is needed, inserts, updates, fetches,
        ''' approves, rejects and deletes pending entries keyed by menu id and the pipe-joined
        ''' record key.
        ''' </summary>
        Dim objuna As New TTUnAuthorized
        Dim objdrft As New DAL_Draft
        ''' <summary>
        ''' Data-access object that inserts, updates, deletes and selects register rows and reads
        ''' the record status row.
        ''' </summary>
        Dim objDAL As New WELNONO.BRS.DAL.DAL_BRSCudnReg
        Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
        ''' <summary>
        ''' objTDll, objthedll, objSys, objtll and objttdev are all StrManip instances; the shown
        ''' code uses objTDll and objthedll interchangeably for XML-to-DataSet conversion and for
        ''' reading message text from resources.
        ''' </summary>
        Dim objTDll As New StrManip
        Dim objthedll As New StrManip
        Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
        Dim objXMLMsg As New clsXMLMessage
        Dim objSys As New StrManip

        Dim objdraft As New DAL_Draft
        Dim objtll As New StrManip
        Dim objttdev As New StrManip
        ''' <summary>
        ''' Holds connections and transactions by name; every call passes struniqueid, so begin,
        ''' commit, rollback and close must all use the same key built at the start of the method.
        ''' </summary>
        Dim objtxn As New DAComCon
        ''' <summary>
        ''' Sequence source read only by FnGetAutoNum.
        ''' </summary>
        Dim objSeqGen As New DAComCon_SeqCreator
        Dim objxml As New clsXMLMessage
        ''' <summary>
        ''' Message code chosen by the approval branch of FnSetToDB from the result of FnApprove.
        ''' </summary>
        Dim strMsgID As String
        'Added for code optimization
        Dim passval As String
        ''' <summary>
        ''' Operation tag read from evOprtnTag; FnSetToDB and FnDeleteFrmDB branch on this field,
        ''' while FnFetchFrmDB uses its own local of the same name.
        ''' </summary>
        Dim mode As String
        'Declaration of return variable
        Dim Returnval As String
        'Variables used in this function
        Dim strFetch As String, str As String, strerrmsg As String
        Private _ScrXmlSchema As String
        Dim XMLSchema As String
        Private _ScrXmlCaption As String
        Dim strconn As String   'Connection String
        ''' <summary>
        ''' Shared return array used by FnDeleteFrmDB and FnCallFrmUIEvent; FnInitPage declares its
        ''' own local copy instead.
        ''' </summary>
        Dim StrRet(2) As String, strScreen As String
        Dim StrLclRet(2), StrLRet(2), Ret(2) As String
        Dim strCrtdBy As String, strMnuid As String
        Dim strscreenxml As String  'Screen Pickup xml
        Dim StringXml As String
        Dim strCrtdDt As String
        ''' <summary>
        ''' struniqueid names the connection and transaction in objtxn; strScrMnVal is the record
        ''' key passed to the approval queue and the draft store.
        ''' </summary>
        Dim struniqueid As String, strScrMnVal As String
        Dim strCrtdDtTm As String, strmode As String
        Dim tranmode1 As Boolean, tranmode2 As Boolean
        Dim strScrChangXML As String
        Dim strgrdxml As String
        Dim strPKID As String
        ''' <summary>
        ''' StrOprBrID is the operating branch from the entity variables, while strbrid, strprdid
        ''' and stracctid come from the record itself and feed the status lookups, the delete calls
        ''' and FnGetAutoNum.
        ''' </summary>
        Dim StrOprBrID, strbrid, strprdid, stracctid As String
        ''' <summary>
        ''' Parent menu id; when not empty, NC, GC and MC saves first try to queue the entry under
        ''' this menu using ParentXML.
        ''' </summary>
        Private _ParentMnuId As String
        Private _ParentScrId As String
        Private _ParentXML As String
        Dim strXML As String
        Dim i As Integer
        Dim strlang, strDispFields, strapprove, strTblName As String
        ''' <summary>
        ''' Set to True whenever a step in FnSetToDB reports "0"; the NC, GC, MC, NF, R and A
        ''' branches roll back instead of committing when it is True.
        ''' </summary>
        Dim EFlag As Boolean  'Flag set, if any error condition
        ''' <summary>
        ''' True while FnDeleteFrmDB holds an open transaction that has been neither committed nor
        ''' rolled back, so its Finally block can roll it back.
        ''' </summary>
        Dim TxnFlag As Boolean = False
        Dim DsSel As New DataSet
        Dim dssnew As New DataSet
        Dim dss1 As New DataSet
        Dim dsby As New DataSet
        Dim dshdr As New DataSet
        Dim dsDesc As New DataSet
        Dim ds, dsreturn, dsret, dsdraft, dss, dsnew As DataSet
        Dim Dsparam, dssupd, ds1, dsgrid As New DataSet
        ''' <summary>
        ''' Entity variables (evScrId, evUsrId, evMnuId, evOprtnTag and others) parsed from the
        ''' request and written back into every reply.
        ''' </summary>
        Dim ColnEntVar() As Collection
        Dim dsstat As New DataSet
#End Region
        '*******************************************************Function for GetDB Process for 1st time enter the screen*************************************************************'

        'Finction Start
        Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            ' Prepares a new screen: no database call is made, only the branch field is defaulted
            ' and the XML is returned.
            Try
                Dim dsinitpg As New DataSet
                Dim StrRet(2) As String

                'Added for code Optimization
                dsinitpg.DataSetName = "DETAIL"
                ' The first parse fills ColnEntVar and the detail DataSet using the screen schema;
                ' the second fills the header DataSet dshdr from the same XML.
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsinitpg, strerrmsg, _ScrXmlSchema)
                objXMLMsg.FuncGetXMLString(strXml, dshdr, dsinitpg, strerrmsg)
                ' Defaults the record's BrID to the operating branch from evBrId; this assumes the
                ' parsed XML has at least one DEP_tInstruInvStatus row.
                dsinitpg.Tables("DEP_tInstruInvStatus").Rows(0).Item("BrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")

                ' "-1" is the success code that the caller expects in the first slot, as in every
                ' other method of this class.
                StrRet(0) = "-1"
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsinitpg, strerrmsg)
                Return StrRet
            Catch
                Throw
            End Try

        End Function
        'Function End

        '**********************************************Function for Final Submission of Data**************************************************************'

        ''Function Start
        Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
            ' Parsing refills ColnEntVar and ds, so every later read in this method sees this
            ' request's values rather than those of an earlier call.
            Try
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
                strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
                strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                ' HDU_PK_ID in TBLCONTROLDEF identifies an existing draft; GC uses it to delete
                ' the draft and GF to update it.
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")

                strDispFields = ds.Tables("DEP_tInstruInvStatus").Rows(0).Item("BrID")
                strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                ' The connection key joins menu id, user id and time with spaces removed; for
                ' example menu "AB", user "X" and time "12 34" give "ABX1234".
                struniqueid = strMnuid & strCrtdBy & strCrtdDtTm
                struniqueid = Replace(struniqueid, " ", "")
                ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = StrOprBrID

                'For UnAuthorised
                Dim strBrId, strPrdID, strAcctId, strcdnregid As String

                strBrId = ds.Tables("DEP_tInstruInvStatus").Rows(0).Item("BrID")
                strPrdID = ds.Tables("DEP_tInstruInvStatus").Rows(0).Item("PrdID")
                strAcctId = ds.Tables("DEP_tInstruInvStatus").Rows(0).Item("AcctID")
                strcdnregid = ds.Tables("DEP_tInstruInvStatus").Rows(0).Item("InvID")

                ' The queue key joins branch, product, account and InvID with pipes, so values 1,
                ' 2, 3 and 4 give "1|2|3|4"; the same key is used to find the entry again on
                ' approve or reject.
                strScrMnVal = strBrId & "|" & strPrdID & "|" & strAcctId & "|" & strcdnregid

                passval = objTDll.FnDSToXML(ds)

                strbrid = ds.Tables("DEP_tInstruInvStatus").Rows(0).Item("BrID")
                strprdid = ds.Tables("DEP_tInstruInvStatus").Rows(0).Item("PrdID")
                stracctid = ds.Tables("DEP_tInstruInvStatus").Rows(0).Item("AcctID")

                strconn = objBbkConfig.GetCnStr
                ' Opens the connection under struniqueid; each branch below then begins its own
                ' transaction on it.
                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)

                ' NC and GC share the save path; GC also deletes the draft it was opened from.
                If mode = "NC" Or mode = "GC" Then

                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    objDAL.ScrXmlSchema = _ScrXmlSchema
                    ' A first slot of "0" from FnChkApprv selects the direct path, which inserts
                    ' the record without adding any queue entry; any other value inserts the
                    ' record and queues it for approval.
                    StrLclRet = objuna.FnChkApprv(struniqueid, strMnuid)
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.utl_ReadUnCommitted)

                    'Code optimization process
                    strgrdxml = ds.Tables("TBLCONTROL").Rows(0).Item("Gridxml_GrdXml")
                    ' The grid XML is passed through a DataSet and back so the stored grid has the
                    ' layout FnDSToXML produces, and strXml is rebuilt after this so the insert
                    ' receives the rewritten grid.
                    dsgrid = objthedll.FnXMLToDS(strgrdxml)
                    strgrdxml = objthedll.FnDSToXML(dsgrid)
                    ds.Tables("TBLCONTROL").Rows(0).Item("Gridxml_GrdXml") = strgrdxml

                    strXml = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                    If StrLclRet(0) = "0" Then

                        dsby = ds.Copy()

                        FnAssignToDS(dsby, "LstApprvdDt", strCrtdDt)
                        FnAssignToDS(dsby, "LstApprvdBy", "AUTO")

                        ' Inserts the register row; a "0" result marks the whole save as failed so
                        ' it is rolled back below.
                        StrLclRet = objDAL.FuncBRS_sINSCudnReg(struniqueid, strXml, allowoverride)
                        If StrLclRet(0) = "0" Then
                            EFlag = True
                        End If

                        ' Keeps the data layer's message text so it is included in the reply XML.
                        strerrmsg = StrLclRet(1)

                    Else
                        ' On the approval path the record is inserted first, and a queue entry
                        ' carrying the screen snapshot is added afterwards in the same
                        ' transaction.
                        StrLclRet = objDAL.FuncBRS_sINSCudnReg(struniqueid, strXml, allowoverride)
                        If StrLclRet(0) = "0" Then
                            EFlag = True
                        End If
                        strerrmsg = StrLclRet(1)

                        ' Snapshot of the screen stored with the queue entry; it is the XML that
                        ' mode U later shows back to the approver.
                        strScrChangXML = objTDll.FnDSToXML(ds)

                        ' With a parent menu set, an existing queue entry under the parent (fetch
                        ' result "0") leads to a parent entry holding ParentXML; otherwise the
                        ' entry goes only under this screen's menu.
                        If _ParentMnuId <> "" Then
                            StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, _ParentMnuId, strScrMnVal, StrOprBrID)
                            If StrLclRet(0) = "0" Then

                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, _ParentMnuId, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, _ParentXML)

                                If StrLclRet(0) = "0" Then
                                    EFlag = True
                                End If

                                ' Only when the parent insert succeeds with "-1" is a second entry
                                ' added under this screen's own menu; a "0" from the parent insert
                                ' has already marked the save as failed.
                                If StrLclRet(0) = "-1" Then
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strScrChangXML)
                                    If StrLclRet(0) = "0" Then
                                        EFlag = True
                                    End If
                                End If

                            Else
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strScrChangXML)
                                If StrLclRet(0) = "0" Then
                                    EFlag = True
                                End If
                            End If
                        Else
                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strScrChangXML)
                            If StrLclRet(0) = "0" Then
                                EFlag = True
                            End If
                        End If

                    End If

                    ' Removes the draft identified by HDU_PK_ID once the record is saved, inside
                    ' the same transaction so a failed save keeps the draft.
                    If mode = "GC" Then
                        StrRet = objdraft.FnDeleteDraft(struniqueid, strPKID)
                        If StrRet(0) = "0" Then
                            EFlag = True
                        End If
                    End If

                    ' One rollback or commit covers the insert, the queue entries and the draft
                    ' deletion together.
                    If EFlag = True Then
                        objtxn.FuncRollbackTransaction(struniqueid)
                    Else
                        objtxn.FuncCommitTransaction(struniqueid)
                    End If
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    ' The result is computed from EFlag rather than from the last call, so any
                    ' failing step earlier in the branch makes the reply "0".
                    StrLclRet(0) = If(EFlag, "0", "-1")

                    Return StrLclRet


                ElseIf mode = "MC" Then

                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption

                    ' As for NC, a "0" from FnChkApprv means the update is applied directly
                    ' without queueing.
                    StrLclRet = objuna.FnChkApprv(struniqueid, strMnuid)

                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.utl_ReadUnCommitted)

                    If StrLclRet(0) = "0" Then

                        dsby = ds.Copy()
                        FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                        FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                        StrLclRet = objDAL.FuncSAM_sUPDCudnReg(struniqueid, strXml, allowoverride)

                        ' Both outcomes jump to LM; the only difference is that a "0" result marks
                        ' the transaction for rollback.
                        If Not StrLclRet(0) = "0" Then
                            GoTo LM
                        Else
                            EFlag = True
                            GoTo LM
                        End If

                    End If

                    ' Screen snapshot stored with the queue entry on this path.
                    strscreenxml = objTDll.FnDSToXML(ds)

                    ' Looks up an existing queue entry under the menu. "0" updates the record and
                    ' adds queue entries as in NC. Any other result replaces the pending entry
                    ' through FnUpdateUnAuth.
                    StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID)
                    If StrRet(0) = "0" Then

                        dsby = ds.Copy()
                        FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                        FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                        StrLclRet = objDAL.FuncSAM_sUPDCudnReg(struniqueid, strXml, allowoverride)
                        If StrLclRet(0) = "0" Then
                            EFlag = True
                        End If

                        If _ParentMnuId <> "" Then
                            StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, _ParentMnuId, strScrMnVal, StrOprBrID)
                            If StrLclRet(0) = "0" Then
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, _ParentMnuId, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, _ParentXML)
                                If StrLclRet(0) = "0" Then
                                    EFlag = True
                                End If

                                If StrLclRet(0) = "-1" Then
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                                    If StrLclRet(0) = "0" Then
                                        EFlag = True
                                    End If
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                                If StrLclRet(0) = "0" Then
                                    EFlag = True
                                End If
                            End If
                        Else
                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                            If StrLclRet(0) = "0" Then
                                EFlag = True
                            End If
                        End If
                    Else
                        ' A pending entry already exists for this key, so its stored snapshot and
                        ' display fields are replaced rather than a second entry being added.
                        StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strscreenxml, strCrtdBy, strCrtdDt)
                        If StrLclRet(0) = "0" Then
                            EFlag = True
                        End If
                    End If

' Shared exit for MC: the message depends on the last call's result, for example "-1" appends P001
' and anything else appends E001, both read in the user's language.
LM:
                    If StrLclRet(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "-1"
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If

                    ' Commit or rollback is still decided by EFlag, which may differ from the
                    ' message chosen above when an earlier step failed.
                    If EFlag = True Then
                        objtxn.FuncRollbackTransaction(struniqueid)
                    Else
                        objtxn.FuncCommitTransaction(struniqueid)
                    End If

                    Return StrLclRet

                ElseIf mode = "NF" Then
                    strscreenxml = objTDll.FnDSToXML(ds)
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.utl_ReadUnCommitted)
                    ' Saves the whole screen as a new draft under the menu and record key without
                    ' touching the register.
                    StrLclRet = objdraft.FnInsertDraft(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strscreenxml, strCrtdBy, strCrtdDt)
                    ' P005 is appended on success, E001 on failure.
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

                    Return StrLclRet

                ElseIf mode = "GF" Then
                    strscreenxml = objTDll.FnDSToXML(ds)
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.utl_ReadUnCommitted)
                    ' Overwrites the draft identified by HDU_PK_ID with the current screen.
                    StrLclRet = objdraft.FnUpdateDraft(struniqueid, strPKID, strDispFields, strscreenxml, strCrtdBy, strCrtdDt)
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
                    ' Here commit depends on the draft update's own result instead of EFlag.
                    If StrLclRet(0) = "-1" Then
                        objtxn.FuncCommitTransaction(struniqueid)
                    Else
                        objtxn.FuncRollbackTransaction(struniqueid)
                    End If

                    Return StrLclRet

                ElseIf mode = "R" Then


                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.utl_ReadUnCommitted)

                    ' Rejects the pending queue entry, then updates the register row; the update's
                    ' result replaces the reject result in StrLclRet, but a failed reject is still
                    ' remembered through EFlag.
                    StrLclRet = objuna.FnReject(struniqueid, strMnuid, strScrMnVal, StrOprBrID)
                    If StrLclRet(0) = "0" Then
                        EFlag = True
                    End If
                    StrLclRet = objDAL.FuncSAM_sUPDCudnReg(struniqueid, strXml, allowoverride)
                    If StrLclRet(0) = "0" Then
                        EFlag = True
                    End If

                    If StrLclRet(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                    End If

                    ' On commit the first slot is forced to "-1"; on rollback it keeps the
                    ' update's result.
                    If EFlag = True Then
                        objtxn.FuncRollbackTransaction(struniqueid)
                    Else
                        objtxn.FuncCommitTransaction(struniqueid)
                        StrLclRet(0) = "-1"
                    End If


                    Return StrLclRet
                ElseIf mode = "A" Then

                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.utl_ReadUnCommitted)

                    ' FnApprove returns a status code: "1" means approved with data to apply, "2"
                    ' is also treated as success, and every other code marks the transaction for
                    ' rollback.
                    StrLclRet = objuna.FnApprove(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strCrtdBy, strCrtdDt)
                    If StrLclRet(0) <> "1" And StrLclRet(0) <> "2" Then
                        EFlag = True
                    End If

                    If StrLclRet(0) = "1" Then
                        ' The approval result is XML whose first row holds, in column 0, the
                        ' screen XML saved with the queue entry; that XML becomes the DataSet that
                        ' is written.
                        dssupd = objTDll.FnXMLToDS(StrLclRet(1))
                        ds1 = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0)(0))
                        ds = ds1.Copy()
                        ' Columns after the first are extra values returned by FnApprove; each is
                        ' added as a new string column on the first table, so a row with three
                        ' columns adds columns 1 and 2 and leaves out the XML in column 0.
                        For i As Integer = 1 To dssupd.Tables(0).Columns.Count - 1
                            FnAssignToDS(ds, dssupd.Tables(0).Columns(i).ToString, dssupd.Tables(0).Rows(0).Item(i))
                        Next

                        objDAL.ScrXmlSchema = _ScrXmlSchema
                        ' Writes the approved data using the stored screen rebuilt as XML, not the
                        ' request XML.
                        StrLclRet = objDAL.FuncSAM_sUPDCudnReg(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), allowoverride)
                        If StrLclRet(0) = "0" Then
                            EFlag = True
                        End If
                        ' Clears the queue entry once applied; its "-1" result selects message
                        ' P003.
                        StrLclRet = objuna.FnDeleteUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID)
                        If StrLclRet(0) = "0" Then
                            EFlag = True
                        End If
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

                    ' The message text is always read in "en-US" here, whereas the other branches
                    ' use the user's language.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "Process", objTDll.FNReadResource(strMsgID, "en-US", "MSG"), "")

                    If EFlag = True Then
                        objtxn.FuncRollbackTransaction(struniqueid)
                    Else
                        objtxn.FuncCommitTransaction(struniqueid)
                    End If
                    ' The reply is built from ds, which after code "1" is the approved stored
                    ' screen rather than the request.
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet

                End If
' Reached when the tag matches none of the branches above; the function then ends without a return
' value and yields Nothing.
LL:

            Catch
                ' Any exception rolls back the open transaction before being rethrown; Finally
                ' then closes the connection under the same key.
                objtxn.FuncRollbackTransaction(struniqueid)
                Throw
            Finally
                objtxn.FuncCloseConnection(struniqueid)
            End Try

        End Function
        ''Function End

        '***********************************************************Function for GetFromDB****************************************************************'

        'Function Start
        Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            ' Loads data for the screen according to the tag; unlike FnSetToDB no transaction is
            ' begun, only a connection.
            Try
                Dim colBRSTxnList As New Collection
                Dim dsSavTmpTbl As DataSet
                Dim strPrdID, strAcctId, strcdnregid As String
                Dim mode As String
                Dim dtDraft As New DataTable
                dsSavTmpTbl = New DataSet

                ' Refills ColnEntVar and ds from the request, with the local mode taken from
                ' evOprtnTag.
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)

                mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

                strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")

                strDispFields = ds.Tables("DEP_tInstruInvStatus").Rows(0).Item("BrID")
                strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                ' Same connection key scheme as FnSetToDB, so a fetch and a later save by the same
                ' user differ only by the time value.
                struniqueid = strMnuid & strCrtdBy & strCrtdDtTm
                struniqueid = Replace(struniqueid, " ", "")
                ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = StrOprBrID

                'For UnAuthorized
                strBrId = ds.Tables("DEP_tInstruInvStatus").Rows(0).Item("BrID")
                strPrdID = ds.Tables("DEP_tInstruInvStatus").Rows(0).Item("PrdID")
                strAcctId = ds.Tables("DEP_tInstruInvStatus").Rows(0).Item("AcctID")
                strcdnregid = ds.Tables("DEP_tInstruInvStatus").Rows(0).Item("InvID")
                strScrMnVal = strBrId & "|" & strPrdID & "|" & strAcctId & "|" & strcdnregid

                passval = objTDll.FnDSToXML(ds)
                strbrid = ds.Tables("DEP_tInstruInvStatus").Rows(0).Item("BrID")
                strprdid = ds.Tables("DEP_tInstruInvStatus").Rows(0).Item("PrdID")
                stracctid = ds.Tables("DEP_tInstruInvStatus").Rows(0).Item("AcctID")

                strconn = objBbkConfig.GetCnStr
                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                ' Initialises the approval-queue helper before any of its lookups below.
                objuna.FuncInitComp()

                ' M loads an existing record for change, preferring a pending queue entry over the
                ' stored row.
                If mode = "M" Then

                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objBL.FnKeyFieldValdtion(struniqueid, strXml)

                    ' A validation result of "0" is returned at once, with the validator's message
                    ' placed in the reply.
                    If StrLclRet(0) = "0" Then
                        strerrmsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    ElseIf StrLclRet(0) = "-1" Then
                        StrLRet = objuna.FnFetchFrmUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID)

                        ' Result "6" from the queue lookup is answered with message P010 and the
                        ' record is not loaded.
                        If StrLRet(0) = "6" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", objTDll.FNReadResource("P010", strlang, "MSG"), "")
                            StrLclRet(1) = strerrmsg
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            Return StrLclRet
                        ElseIf Not StrLRet(0) = "0" Then
                            dsreturn = objTDll.FnXMLToDS(StrLRet(1))
                            dss1 = objTDll.FnXMLToDS(dsreturn.Tables(0).Rows(0)(0))
                            ds.Tables(1).Rows(0).Item("Gridxml_GrdXml") = dss1.Tables(1).Rows(0).Item("Gridxml_GrdXml")
                            ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode, StrOprBrID, "N", "N")

                            '***BAL CHECK***'
                            StrLclRet = objDAL.FnFetchRecStatus(struniqueid, strbrid, strprdid, stracctid)
                            If StrLclRet(0) = "-1" Then
                                dsSavTmpTbl = objTDll.FnXMLToDS(StrLclRet(1))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsSavTmpTbl.Tables(0).Rows(0).Item("SendToEdit"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsSavTmpTbl.Tables(0).Rows(0).Item("LstModBy"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsSavTmpTbl.Tables(0).Rows(0).Item("LstModDt"))
                            End If

                            StrLclRet(0) = "-1"
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            Return StrLclRet
                        Else
                            ' With no pending entry the key is validated again and, on success,
                            ' the record is read from the register view.
                            objBL.ScrXmlSchema = _ScrXmlSchema
                            objBL.ScrXmlCaption = _ScrXmlCaption
                            StrLclRet = objBL.FnKeyFieldValdtion(struniqueid, strXml)
                            objXMLMsg.FuncGetXMLString(StrLclRet(1), ColnEntVar, ds, strerrmsg, "")
                            If StrLclRet(0) = "0" Then
                                objXMLMsg.FuncGetXMLString(StrLclRet(1), ColnEntVar, ds, strerrmsg, "")
                                Return StrLclRet
                            ElseIf StrLclRet(0) = "-1" Then

                                ' The view result is renamed ITEMDET and stored in
                                ' attribute-format XML as the grid of the second table in ds.
                                DsSel = objTDll.FnXMLToDS(objDAL.FuncSAM_sSelCudnReg_VW(struniqueid, strbrid, strprdid, stracctid, strcdnregid))
                                If DsSel.Tables.Count > 0 Then
                                    dss1 = DsSel.Copy()
                                    dss1.Tables(0).TableName = ("ITEMDET")
                                    ds.Tables(1).Rows(0).Item("Gridxml_GrdXml") = objTDll.FnXMLInAttrFrmt(dss1)
                                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTDll.FNReadResource("P001", "en-US", "MSG"), "")

                                    '***BAL CHECK***'
                                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode, StrOprBrID, "Y", "N")
                                    StrLclRet = objDAL.FnFetchRecStatus(struniqueid, strbrid, strprdid, stracctid)
                                    If StrLclRet(0) = "-1" Then
                                        dsSavTmpTbl = objTDll.FnXMLToDS(StrLclRet(1))
                                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsSavTmpTbl.Tables(0).Rows(0).Item("SendToEdit"))
                                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsSavTmpTbl.Tables(0).Rows(0).Item("LstModBy"))
                                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsSavTmpTbl.Tables(0).Rows(0).Item("LstModDt"))
                                    End If

                                    StrLclRet(0) = "-1"
                                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                                    Return StrLclRet
                                Else
                                    ' No tables returned means no record was found: the reply
                                    ' carries P019 and "0".
                                    StrLclRet(0) = "0"
                                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")
                                    StrLclRet(1) = strerrmsg
                                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                                End If

                                Return StrLclRet
                            End If

                            Return StrLclRet
                        End If


                    End If
                ElseIf mode = "N" Then

                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption

                    ' N prepares a new record: after key validation the request is parsed again
                    ' and an InvID is assigned when it is blank.
                    StrLclRet = objBL.FnKeyFieldValdtion(struniqueid, strXml)

                    If StrLclRet(0) = "0" Then
                        strerrmsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    ElseIf StrLclRet(0) = "-1" Then

                        objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)

                        strgrdxml = ds.Tables("DEP_tInstruInvStatus").Rows(0).Item("InvID")

                        ' Blank means "", a single space or the literal text "Nothing"; for
                        ' example an InvID of "Nothing" is replaced by the next "CdnregId" number
                        ' while "5" is kept.
                        If (strgrdxml = "" Or strgrdxml = " " Or strgrdxml = "Nothing") Then
                            ds.Tables("DEP_tInstruInvStatus").Rows(0).Item("InvID") = FnGetAutoNum(struniqueid, "CdnregId")
                        End If

                        StrLclRet(0) = "-1"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                        Return StrLclRet
                    Else
                        ' An unexpected validation result ends the method through LL with no
                        ' return value.
                        GoTo LL
                    End If

                ElseIf mode = "G" Then

                    ' G reopens a draft by HDU_PK_ID; the draft's first row, first column holds
                    ' the saved screen XML.
                    StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)

                    dsdraft = objTDll.FnXMLToDS(StrLclRet(1))

                    If dsdraft.Tables(0).Rows.Count > 0 Then
                        dsdraft = objTDll.FnXMLToDS(dsdraft.Tables(0).Rows(0)(0))
                        ' The key is written back into the draft screen so that a later GF save
                        ' updates this same draft.
                        dsdraft.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsdraft, strerrmsg)
                        Return StrLclRet
                    Else
                        GoTo LL
                    End If

                ElseIf mode = "U" Then
                    ' U shows a queued entry by HDU_PK_ID; the reply is built from the stored
                    ' screen dssnew, not from the request.
                    StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)
                    dss = objTDll.FnXMLToDS(StrLclRet(1))
                    dssnew = objTDll.FnXMLToDS(dss.Tables(0).Rows(0)(0))
                    ' This queue key has only branch, product and account, without InvID, unlike
                    ' the four-part key used when saving.
                    strScrMnVal = ds.Tables("DEP_tInstruInvStatus").Rows(0).Item("BrID") & "|" & ds.Tables("DEP_tInstruInvStatus").Rows(0).Item("PrdID") & "|" & ds.Tables("DEP_tInstruInvStatus").Rows(0).Item("AcctID")
                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode, StrOprBrID, "N", "N")

                    StrLclRet = objDAL.FnFetchRecStatus(struniqueid, strbrid, strprdid, stracctid)

                    If StrLclRet(0) = "-1" Then
                        dsSavTmpTbl = objTDll.FnXMLToDS(StrLclRet(1))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsSavTmpTbl.Tables(0).Rows(0).Item("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsSavTmpTbl.Tables(0).Rows(0).Item("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsSavTmpTbl.Tables(0).Rows(0).Item("LstModDt"))
                    End If

                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dssnew, strerrmsg)
                    Return StrLclRet

                ElseIf mode = "H" Then
                    ' H reads history rows by HDU_PK_ID and places them as the grid; an empty
                    ' result gives P019 and "0".
                    DsSel = objTDll.FnXMLToDS(objDAL.FuncSAM_sSelCudnReg_H(struniqueid, strPKID))

                    If DsSel.Tables.Count > 0 Then
                        dss = DsSel.Copy()
                        ds.Tables(1).Rows(0).Item("Gridxml_GrdXml") = objTDll.FnXMLInAttrFrmt(dss)

                        '***BAL CHECK***'
                        ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode, StrOprBrID, "Y", "N")
                        StrLclRet = objDAL.FnFetchRecStatus(struniqueid, strbrid, strprdid, stracctid)
                        If StrLclRet(0) = "-1" Then
                            dsSavTmpTbl = objTDll.FnXMLToDS(StrLclRet(1))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsSavTmpTbl.Tables(0).Rows(0).Item("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsSavTmpTbl.Tables(0).Rows(0).Item("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsSavTmpTbl.Tables(0).Rows(0).Item("LstModDt"))
                        End If

                        StrLclRet(0) = "-1"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Else
                        StrLclRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If

                    Return StrLclRet

                ElseIf mode = "V" Then

                    ' V loads the record read-only from the register view, with the same
                    ' validation, grid and status steps as the M path without a pending entry.
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objBL.FnKeyFieldValdtion(struniqueid, strXml)
                    objXMLMsg.FuncGetXMLString(StrLclRet(1), ColnEntVar, ds, strerrmsg, "")

                    If StrLclRet(0) = "0" Then
                        objXMLMsg.FuncGetXMLString(StrLclRet(1), ColnEntVar, ds, strerrmsg, "")
                        Return StrLclRet
                    ElseIf StrLclRet(0) = "-1" Then

                        DsSel = objTDll.FnXMLToDS(objDAL.FuncSAM_sSelCudnReg_VW(struniqueid, strbrid, strprdid, stracctid, strcdnregid))

                        If DsSel.Tables.Count > 0 Then

                            dss1 = DsSel.Copy()
                            dss1.Tables(0).TableName = "ITEMDET"
                            ds.Tables(1).Rows(0).Item("Gridxml_GrdXml") = objTDll.FnXMLInAttrFrmt(dss1)
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTDll.FNReadResource("P001", "en-US", "MSG"), "")
                            ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode, StrOprBrID, "Y", "N")

                            '***BAL CHECK***'
                            StrLclRet = objDAL.FnFetchRecStatus(struniqueid, strbrid, strprdid, stracctid)
                            If StrLclRet(0) = "-1" Then
                                dsSavTmpTbl = objTDll.FnXMLToDS(StrLclRet(1))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsSavTmpTbl.Tables(0).Rows(0).Item("SendToEdit"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsSavTmpTbl.Tables(0).Rows(0).Item("LstModBy"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsSavTmpTbl.Tables(0).Rows(0).Item("LstModDt"))
                            End If
                            StrLclRet(0) = "-1"
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Else
                            StrLclRet(0) = "0"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")
                            StrLclRet(1) = strerrmsg
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If

                        Return StrLclRet

                    End If
                End If
' Exit for unmatched tags and for the N and G branches that jump here; the method then returns
' Nothing.
LL:
            Catch
                Throw
            Finally
                ' The connection is closed on every exit; no transaction was begun in this method.
                objtxn.FuncCloseConnection(struniqueid)
            End Try

        End Function

        '***Function End

        '**********************************************************Function for Delete****************************************'

        'Function Start
        Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

            ' Deletes a record and its queue entries inside one transaction; only the tag "D"
            ' performs work.
            Try
                'Modified for UnAuthorized process
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)

                strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
                strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                StringXml = objTDll.FnDSToXML(ds)
                strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strDispFields = ds.Tables("DEP_tInstruInvStatus").Rows(0).Item("BrID")
                struniqueid = strMnuid & strCrtdBy & strCrtdDtTm
                struniqueid = Replace(struniqueid, " ", "")
                ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = StrOprBrID

                'For UnAuthorized and BalanceCheck
                strbrid = ds.Tables("DEP_tInstruInvStatus").Rows(0).Item("BrID")
                strprdid = ds.Tables("DEP_tInstruInvStatus").Rows(0).Item("PrdID")
                stracctid = ds.Tables("DEP_tInstruInvStatus").Rows(0).Item("AcctID")
                ' Three-part queue key of branch, product and account, matching the key used by
                ' mode U.
                strScrMnVal = ds.Tables("DEP_tInstruInvStatus").Rows(0).Item("BrID") & "|" & ds.Tables("DEP_tInstruInvStatus").Rows(0).Item("PrdID") & "|" & ds.Tables("DEP_tInstruInvStatus").Rows(0).Item("AcctID")

                passval = objTDll.FnDSToXML(ds)
                strconn = objBbkConfig.GetCnStr
                StrRet(0) = "-1"
                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                ' The transaction is begun before the mode check, so for a tag other than "D" it
                ' stays open with TxnFlag True and Finally rolls it back while the reply still
                ' reports "-1".
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.utl_ReadUnCommitted)
                TxnFlag = True

                Dim Dsdel As DataSet
                Dsdel = New DataSet
                Dsdel = objTDll.FnXMLToDS(passval)
                strXML = objTDll.FnDSToXML(Dsdel)

                Select Case mode
                    Case "D"
                        objBL.ScrXmlSchema = _ScrXmlSchema
                        objBL.ScrXmlCaption = _ScrXmlCaption
                        ' When the business check returns "-1", queue entries are removed and then
                        ' the row is deleted; otherwise FnBRSCudnRegChk gets a second chance to
                        ' allow the same sequence.
                        StrLclRet = objBL.FnChkDelBRSCudnReg(struniqueid, XMLStr)
                        If StrLclRet(0) = "-1" Then
                            ' Pending queue entries are removed before the register row so both
                            ' disappear in the same transaction.
                            StrLclRet = objuna.FnDelUnAuthRecs(struniqueid, strMnuid, strScrMnVal, strlang)
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objDAL.FuncBRS_sDelCudnReg(struniqueid, XMLStr, strbrid, strprdid, stracctid)
                                If StrLclRet(0) = "-1" Then
                                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strlang, "MSG"), "")
                                    StrLclRet(1) = strerrmsg
                                Else
                                    strerrmsg = StrLclRet(1)
                                    ' A failed delete returns "0" with the data layer's message.
                                    StrLclRet(0) = "0"
                                End If
                            End If
                        Else
                            ' Only the first slot is replaced here; if this check does not return
                            ' "-1", the business check's result stands and the transaction is
                            ' rolled back.
                            StrLclRet(0) = objDAL.FnBRSCudnRegChk(struniqueid, strbrid, strprdid, stracctid)
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objuna.FnDelUnAuthRecs(struniqueid, strMnuid, strScrMnVal, strlang)
                                If StrLclRet(0) = "-1" Then
                                    StrLclRet = objDAL.FuncBRS_sDelCudnReg(struniqueid, XMLStr, strbrid, strprdid, stracctid)
                                    If StrLclRet(0) = "-1" Then
                                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                                        StrLclRet(1) = strerrmsg
                                    Else
                                        strerrmsg = StrLclRet(1)
                                        StrLclRet(0) = "0"
                                    End If
                                End If
                            End If

                        End If

                        ' TxnFlag is cleared after either outcome so Finally does not roll back a
                        ' second time.
                        If StrLclRet(0) = "-1" Then
                            objtxn.FuncCommitTransaction(struniqueid)
                            TxnFlag = False
                        Else
                            objtxn.FuncRollbackTransaction(struniqueid)
                            TxnFlag = False
                        End If
                        StrRet(0) = StrLclRet(0)

                End Select
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                StrRet(1) = StrLclRet(1)
                Return StrRet
            Catch ex As Exception
                Throw
            Finally
                ' Rolls back only a transaction that is still open, which is the case after an
                ' exception or an unhandled tag.
                If TxnFlag Then
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                objtxn.FuncCloseConnection(struniqueid)
            End Try
        End Function
        'Function End

        '************************************************************Function for Call List***********************************'

        'Function Start
        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String
            ' The request is parsed before Try, so a parse failure propagates directly; the list
            ' itself is built from the purpose string and the connection key only.
            Dim dsLst As New DataSet
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, dsLst, strerrmsg, _ScrXmlSchema)
            Try
                strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
                strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                'Code added for code optimization
                StringXml = objTDll.FnDSToXML(dsLst)
                strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                struniqueid = strMnuid & strCrtdBy & strCrtdDtTm
                struniqueid = Replace(struniqueid, " ", "")
                ' The parsed DataSet is replaced by the list returned for strPurpose, and that
                ' list is what is serialised back.
                dsLst = ObjWELNONO.FnRtnListItem(struniqueid, strPurpose, Nothing, Nothing)

                Return objTDll.FnDSToXML(dsLst)
            Catch ex As Exception
                Throw
            Finally
            End Try
        End Function

#Region " Call from UI Event "
        ''' <summary>
        ''' Sets evTASKNAME from the IsParent flag in the first table's first row and returns the
        ''' usual two-slot array; no database call is made.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            If ds.Tables(0).Rows(0).Item("IsParent") = True Then
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevel D")
            Else
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevelEn")
            End If
            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
            Return StrRet
        End Function
#End Region

#Region "Get AutoNumber from SeqCreator"
        ''' <summary>
        ''' Returns the next value from the sequence named by strPurpose for the branch held in
        ''' strbrid, so callers must set strbrid first, as FnFetchFrmDB does before mode N.
        ''' </summary>
        Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)
            Try
                Dim dsLocrtn, dsNum As New DataSet
                Dim strNumID As String

                With objSeqGen
                    dsLocrtn = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strbrid))

                    ' The first row's Value column is the number; when no row comes back, the
                    ' function ends without a return value and yields Nothing.
                    If dsLocrtn.Tables(0).Rows.Count > 0 Then
                        strNumID = dsLocrtn.Tables(0).Rows(0).Item("Value")
                        Return strNumID
                    Else

                    End If
                End With
            Catch
                Throw
            Finally
            End Try
        End Function
#End Region

        Public Property ParentScrId() As String
            Get
                Return _ParentScrId
            End Get
            Set(ByVal Value As String)
                _ParentScrId = Value
            End Set
        End Property

        ''' <summary>
        ''' Read by the NC, GC and MC saves to decide whether a queue entry goes under the parent
        ''' menu first.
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
        ''' Screen XML stored with the parent-menu queue entry during NC, GC and MC saves.
        ''' </summary>
        Public Property ParentXML() As String
            Get
                Return _ParentXML
            End Get
            Set(ByVal Value As String)
                _ParentXML = Value
            End Set
        End Property

        '----------------------------- Function to Assign the Value 
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            ' Adds a string column to the first table and sets it on row 0; the table must have at
            ' least one row, and adding a name that already exists raises the DataSet's
            ' duplicate-column exception.
            Try
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
                DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
            Catch ex As Exception
                Throw
            End Try
        End Function

        '------------------------- Setting the Xml Schemea
        Property ScrXmlSchema() As String
            Get
                ' Schema passed to FuncGetXMLString when parsing and copied to the business and
                ' data objects before they validate or write.
                ScrXmlSchema = _ScrXmlSchema
            End Get
            Set(ByVal value As String)
                _ScrXmlSchema = value
            End Set
        End Property

        '---------------------Setting the Xml Caption
        Property ScrXmlCaption() As String
            Get
                ' Caption text copied to the business object alongside the schema before
                ' validation.
                ScrXmlCaption = _ScrXmlCaption
            End Get
            Set(ByVal value As String)
                _ScrXmlCaption = value
            End Set
        End Property


    End Class

End Namespace
