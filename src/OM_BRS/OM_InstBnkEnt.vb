Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports WELNONOFRW.FRW
Imports TTDataAccess.FRW
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTSecurity
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.CBS_Config
Namespace OM_BRS
''' <summary>
''' Handles one screen's requests as XML. Each public method parses the incoming XML into the
''' dataset ds and the entity-variable collection ColnEntVar. It reads request values such as the
''' user, menu, branch and operation tag, then performs the work. Results come back as a three-slot
''' string array: element 0 is a status code and element 1 is the rebuilt response XML. The status
''' code in element 0 also decides whether the transaction is committed.
''' </summary>
Public Class OM_InstBnkEnt
    Private objBL As New BL_BRS.BL_InstBnkEnt
    Private ObjWELNONO As New DAL_WELNONO.clsWELNONO
    Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objSys As New WELNONOFRW.FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' Connection and transaction broker keyed by struniqueid. Every data call in FnSetToDB and
    ''' FnFetchFrmDB passes that same key, so they all run inside the connection and transaction
    ''' opened for the current request.
    ''' </summary>
    Private objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Private objdal As New DAL_BRS.DAL_InstBnkEnt
    Private objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Private objBr As New BRValidation.ClsBRValidation
    Private mode As String
    Private Returnval As String
    Private strFetch As String
    ''' <summary>
    ''' Starting message block. FuncAppendMessage builds on the value held here, and each response
    ''' XML is produced from it by FuncSetXMLString.
    ''' </summary>
    Private strerrmsg As String = "<ErrMsg></ErrMsg>"
    Private _ScrXmlSchema As String
    Private strconn As String
    Private passval As String
    ''' <summary>
    ''' The arrays declared with (2) have slots 0 to 2. Callers read slot 0 as the status and slot 1
    ''' as the XML payload.
    ''' </summary>
    Private StrRet(2) As String
    Private strScreen As String
    Private StrLclRet(2) As String
    Private StrLRet(2) As String
    Private strCrtdBy As String
    Private strCrtdDt As String
    ''' <summary>
    ''' Connection key built from menu id, user id and request date-time with spaces removed. It is
    ''' rebuilt on every request, so one instance can serve successive requests.
    ''' </summary>
    Private struniqueid As String
    ''' <summary>
    ''' Key of the screen's record in the UNAUTH store. It is set from the bank id of the request's
    ''' TBLCONTROL row.
    ''' </summary>
    Private strScrMnVal As String
    Private strScrMnVal1 As String
    Private strmode As String
    Private strPrdID As String
    Private strtxnflag As String
    Private strBnkID As String
    Private strScrChangXML As String
    ''' <summary>
    ''' Approval flag sent to FuncBRS_sInstBnkEnt. FnSetToDB overwrites it with "0" or "N" depending
    ''' on the FnChkApprv result.
    ''' </summary>
    Private strapprove As String = "N"
    Private strPKID As String
    Private _ScrXmlCaption As String
    Private strscreenxml As String
    Private SD As String
    Private D As String
    Private strCrtdDtTm As String
    Private strlang As String
    Private strMsgID As String
    Private strmnuid As String
    Private tranmode1 As Boolean
    Private tranmode2 As Boolean
    Private StrBrRet(2) As String
    Private strmsgparam1 As String
    Private strmsgparam2 As String
    Private strerrmsg1 As String
    Private stropbrid As String
    Private strDtTime As String
    Private dsby As New DataSet
    Private ds1 As New DataSet
    Private dss1 As New DataSet
    Private dssupd As New DataSet
    Private dsdraft As New DataSet
    Private dss As New DataSet
    Private dssnew As New DataSet
    Private DsSel As New DataSet
    Private Dsparam As New DataSet
    Private ds As DataSet
    Private dsreturn As DataSet
    ''' <summary>
    ''' Filled by FuncGetXMLString from the request's entity variables. Values are read back with
    ''' FnRtnEntColValue and passed again to FuncSetXMLString so the response carries the same
    ''' variables.
    ''' </summary>
    Private ColnEntVar() As Collection
    Private colparam As Collection
    ''' <summary>
    ''' When non-empty, FnSetToDB stores ParentXML under this menu id in UNAUTH ahead of this
    ''' screen's own XML, as long as no parent entry is found first.
    ''' </summary>
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String

    ''' <summary>
    ''' Builds the initial screen response without touching the database. It parses the request,
    ''' stamps the operating branch from evBrId into TBLCONTROL, and returns "-1" with the rebuilt
    ''' XML.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, ByVal blnAllowOverride As Boolean) As String()

        Try
            Dim out_ds As New DataSet
            Dim strReturn(2) As String
            out_ds.DataSetName = "DETAIL"
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, out_ds, strerrmsg, _ScrXmlSchema)
            ' Requires TBLCONTROL with at least one row. Otherwise the indexer throws and the
            ' Catch rethrows the exception.
            out_ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strReturn(0) = "-1"
            strReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, out_ds, strerrmsg)
            Return strReturn
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Saves the screen according to evOprtnTag: NC/GC create, MC modify, NF/GF save or update a
    ''' draft, R reject, A approve. A connection and a read-uncommitted transaction are opened
    ''' before branching. Each branch commits when StrLclRet(0) ends as "-1" and otherwise rolls
    ''' back, closes the connection, and returns StrLclRet with the response XML in slot 1.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
        Try
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strmnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            stropbrid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' Draft key, used by the GC draft delete and the GF draft update.
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' Example: menu "MNU", user "USR" and date-time "12 34" give "MNUUSR12 34", which
            ' becomes "MNUUSR1234" after the Replace.
            struniqueid = strmnuid & strCrtdBy & strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")
            strBnkID = ds.Tables("TBLCONTROL").Rows(0)("BnkID")
            strScrMnVal = strBnkID
            ' Serialised copy of the whole request dataset. NF and GF store this as the draft
            ' body.
            passval = objTDll.FnDSToXML(ds)
            strconn = objBbkConfig.GetCnStr
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            ' Every later call in this method passes struniqueid, so all writes join this
            ' transaction and are committed or rolled back together.
            tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.TTReadUncommitted)
            ' GC follows the same create path as NC, and also removes the draft it was started
            ' from.
            If mode = "NC" Or mode = "GC" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                strtxnflag = "Y"
                Dim strAllwOvrd As String = "Y"
                StrLclRet = objuna.FnChkApprv(struniqueid, strmnuid)                   'chk maker/checker is on
                ' Here the UD row is written with approval flag "0", and no UNAUTH entry is
                ' created.
                If StrLclRet(0) = "0" Then 'if maker/checker is on
                    strapprove = "0"
                    dsby = ds.Copy()
                    FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                    FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                    ' The raw request XML strXml goes to the data layer, not the dataset. The data
                    ' layer's message becomes the response message block.
                    StrLclRet = objdal.FuncBRS_sInstBnkEnt(struniqueid, strXml, strapprove, strAllwOvrd, allowoverride)           'insert/update UD table
                    strerrmsg = StrLclRet(1)
                Else                                                    'maker/checker is off
                    strapprove = "N"
                    StrLclRet = objdal.FuncBRS_sInstBnkEnt(struniqueid, strXml, strapprove, strAllwOvrd, allowoverride)           'insert/update UD table
                    strerrmsg = StrLclRet(1)
                    ' Snapshot of the request dataset, queued in UNAUTH below.
                    strscreenxml = objTDll.FnDSToXML(ds)
                    ' UNAUTH entries are queued only after the UD write returns "-1". Any other
                    ' code leaves StrLclRet as the data layer returned it, which leads to
                    ' rollback.
                    If StrLclRet(0) = "-1" Then
                        ' With a parent screen, FnFetchFrmUnAuth is checked under the parent menu
                        ' id. On "0" the parent XML is inserted first and this screen's XML
                        ' follows only if that insert returns "-1". On any other code only this
                        ' screen's XML is inserted.
                        If _ParentMnuId <> "" Then
                            StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, _ParentMnuId, strScrMnVal, stropbrid) 'fetch from UNAUTH check if record already exists
                            If StrLclRet(0) = "0" Then
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, _ParentMnuId, strScrMnVal, stropbrid, "", strCrtdBy, strDtTime, _ParentXML) 'insert parent xml 
                                If StrLclRet(0) = "-1" Then
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strmnuid, strScrMnVal, stropbrid, "", strCrtdBy, strDtTime, strscreenxml)     'insert own xml
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strmnuid, strScrMnVal, stropbrid, "", strCrtdBy, strDtTime, strscreenxml)         'if not already exists then only insert own xml
                            End If
                        Else
                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, strmnuid, strScrMnVal, stropbrid, "", strCrtdBy, strDtTime, strscreenxml)
                        End If
                    End If
                End If
                If mode = "GC" Then
                    ' The draft delete result goes to StrRet, so it does not affect the commit
                    ' decision, which reads StrLclRet only.
                    StrRet = objdraft.FnDeleteDraft(struniqueid, strPKID)
                End If
                ' Commit or rollback depends only on the last call that wrote StrLclRet, which is
                ' either the UD write or the final UNAUTH insert.
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                    StrLclRet(0) = "-1"
                    objtxn.FuncCloseConnection(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                    objtxn.FuncCloseConnection(struniqueid)
                End If
                ' The response echoes the request dataset with the operating branch restored,
                ' together with whatever message block strerrmsg now holds.
                ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = stropbrid
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Return StrLclRet
            ElseIf mode = "MC" Then
                objdal.ScrXmlSchema = _ScrXmlSchema
                strtxnflag = "Y"
                Dim SD As String = "Y"
                StrLclRet = objuna.FnChkApprv(struniqueid, strmnuid)      'chk maker/checker is on
                ' In this branch the UD row is updated directly, with no UNAUTH entry.
                If StrLclRet(0) = "0" Then  'maker/checker is on 
                    dsby = ds.Copy()
                    FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                    FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                    StrLclRet = objdal.FuncBRS_sUpdInstBnkEnt(struniqueid, SD, strXml, allowoverride) 'Update ud
                Else                      'maker/checker is off
                    strscreenxml = objTDll.FnDSToXML(ds)
                    ' StrRet receives the lookup of an existing UNAUTH entry for this bank id. On
                    ' "0" the UD row is updated and the screen is queued. On any other code the
                    ' existing UNAUTH entry is overwritten with the new screen XML and UD is left
                    ' untouched.
                    StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strmnuid, strScrMnVal, stropbrid) 'fetch from UNAUTH table
                    If StrRet(0) = "0" Then
                        dsby = ds.Copy()
                        FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                        FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                        StrLclRet = objdal.FuncBRS_sUpdInstBnkEnt(struniqueid, SD, strXml, allowoverride) 'Update ud
                        If StrLclRet(0) = "-1" Then
                            If _ParentMnuId <> "" Then
                                StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, _ParentMnuId, strScrMnVal, stropbrid) 'fetch from UNAUTH check if record already exists
                                If StrLclRet(0) = "0" Then
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, _ParentMnuId, strScrMnVal, stropbrid, "", strCrtdBy, strDtTime, _ParentXML) 'insert parent xml 
                                    If StrLclRet(0) = "-1" Then
                                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, strmnuid, strScrMnVal, stropbrid, "", strCrtdBy, strDtTime, strscreenxml)     'insert own xml
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strmnuid, strScrMnVal, stropbrid, "", strCrtdBy, strDtTime, strscreenxml)         'if not already exists then only insert own xml
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strmnuid, strScrMnVal, stropbrid, "", strCrtdBy, strDtTime, strscreenxml)
                            End If
                        End If

                    Else
                        StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strmnuid, strScrMnVal, stropbrid, "", strscreenxml, strCrtdBy, strCrtdDt)
                    End If  'check whether fetch from UNUTH is sucessfull
                End If    'end of maker/checker check
                If StrLclRet(0) = "-1" Then
                    ' The process and error text is read with a fixed "en-US" culture rather than
                    ' the user's language in strlang.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTDll.FNReadResource("P001", "en-US", "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = stropbrid
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", "en-US", "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = stropbrid
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
                ' The status in slot 0 is only set to "-1" above, never changed to it, so the
                ' commit follows the data call's own result.
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                    objtxn.FuncCloseConnection(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                    objtxn.FuncCloseConnection(struniqueid)
                End If
                Return StrLclRet
            ElseIf mode = "NF" Then           'insert new record in DMT/FS table
                strtxnflag = "Y"
                strscreenxml = passval
                StrLclRet = objdraft.FnInsertDraft(struniqueid, strmnuid, strScrMnVal, stropbrid, "", strscreenxml, strCrtdBy, strCrtdDt)
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", "en-US", "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = stropbrid
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", "en-US", "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = stropbrid
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                    objtxn.FuncCloseConnection(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                    objtxn.FuncCloseConnection(struniqueid)
                End If
                Return StrLclRet
            ElseIf mode = "GF" Then        'update record in DMT/FS table
                strtxnflag = "Y"
                strscreenxml = passval
                ' Draft update. The existing draft identified by HDU_PK_ID is overwritten with the
                ' serialised request.
                StrLclRet = objdraft.FnUpdateDraft(struniqueid, strPKID, "", strscreenxml, strCrtdBy, strCrtdDt)
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", "en-US", "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = stropbrid
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", "en-US", "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = stropbrid
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                    objtxn.FuncCloseConnection(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                    objtxn.FuncCloseConnection(struniqueid)
                End If
                Return StrLclRet
            ElseIf mode = "R" Then      'reject record 
                strtxnflag = "Y"
                Dim SD As String = "R"
                StrLclRet = objuna.FnReject(struniqueid, strmnuid, strScrMnVal, stropbrid)  'delete from unauth
                If StrLclRet(0) = "-1" Then
                    StrLclRet = objdal.FuncBRS_sUpdInstBnkEnt(struniqueid, SD, strXml, allowoverride) 'update ud record with DEL_FLG = N, AUTH_STAT = R
                End If
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "PROCESS", objTDll.FNReadResource("P004", "en-US", "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = stropbrid
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", "en-US", "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = stropbrid
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                    StrLclRet(0) = "-1"
                    objtxn.FuncCloseConnection(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                    objtxn.FuncCloseConnection(struniqueid)
                End If
                Return StrLclRet
            ElseIf mode = "A" Then      'approve record
                strtxnflag = "Y"
                ' FnApprove returns a code in slot 0. "1" means its slot 1 carries the pending
                ' record as XML, which is then applied to UD. The codes "2" to "5" only choose a
                ' message.
                StrLclRet = objuna.FnApprove(struniqueid, strmnuid, strScrMnVal, stropbrid, strCrtdBy, strCrtdDt)  'Fetch from UNAUTH and delete
                If StrLclRet(0) = "1" Then
                    Dim D As String = "N"
                    Dim irowcount As Integer
                    ' The pending record arrives nested. The first cell of the outer table's first
                    ' row holds the screen XML, and the remaining columns of that row hold extra
                    ' values.
                    dssupd = objTDll.FnXMLToDS(StrLclRet(1), "")
                    ds1 = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0)(0), "")
                    ds = ds1.Copy
                    ' Copies each extra column onto ds as a new string column. Example: outer
                    ' columns [xml, A, B] make the loop run for indexes 1 and 2, adding A and B. A
                    ' name already present in ds makes Columns.Add throw, which rolls back through
                    ' the Catch.
                    For irowcount = 1 To dssupd.Tables(0).Columns.Count - 1
                        FnAssignToDS(ds, dssupd.Tables(0).Columns(irowcount).ToString, dssupd.Tables(0).Rows(0)(irowcount))
                    Next irowcount
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    ' The rebuilt dataset, not the incoming request, is serialised and sent with
                    ' flag "N".
                    StrLclRet = objdal.FuncBRS_sUpdInstBnkEnt(struniqueid, D, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), allowoverride) 'Update ud record
                    ' The result of FnDeleteUnAuth is not kept, so the commit decision rests only
                    ' on the UD update result.
                    objuna.FnDeleteUnAuth(struniqueid, strmnuid, strScrMnVal, stropbrid)
                    If StrLclRet(0) = "-1" Then
                        strMsgID = "P003"
                    Else
                        strMsgID = "E001"
                    End If
                ElseIf StrLclRet(0) = "2" Then
                    strMsgID = "P003"
                    StrLclRet(0) = "-1"
                ElseIf StrLclRet(0) = "3" Then
                    strMsgID = "P007"
                ElseIf StrLclRet(0) = "4" Then
                    strMsgID = "V040"
                ElseIf StrLclRet(0) = "5" Then
                    strMsgID = "P008"
                End If
                ' Whatever message was chosen is appended with type "PROCESS", even for E001.
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "PROCESS", objTDll.FNReadResource(strMsgID, "en-US", "MSG"), "")
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                    objtxn.FuncCloseConnection(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                    objtxn.FuncCloseConnection(struniqueid)
                End If
                ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = stropbrid
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Return StrLclRet
            End If
        Catch Exp As Exception
            ' Any exception in the branches rolls back the request's transaction before it is
            ' rethrown.
            objtxn.FuncRollbackTransaction(struniqueid)
            Throw
        Finally
            ' Runs after every branch, including those that already closed the connection
            ' themselves.
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function

    ''' <summary>
    ''' Loads the screen data for evOprtnTag. M is modify, N is new, G is draft, U is pending, H is
    ''' history and V is view. A connection and transaction are opened exactly as in FnSetToDB and
    ''' are closed only in Finally. No commit or rollback is issued here.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, ByVal blnAllowOverride As Boolean) As String()
        Try
            colparam = New Collection
            Dim strFetchMode As String
            Dim dt1 As New DataTable
            Dim dt2 As New DataTable
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strFetchMode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strmnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            stropbrid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            struniqueid = strmnuid & strCrtdBy & strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")
            strBnkID = ds.Tables("TBLCONTROL").Rows(0)("BnkID")
            strScrMnVal = strBnkID
            strconn = objBbkConfig.GetCnStr
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.TTReadUncommitted)
            objuna.FuncInitComp()
            ' Modify fetch. Business-rule validation runs first, and data is read only when
            ' FnBrValidation returns "-1".
            If strFetchMode = "M" Then
                objdal.ScrXmlSchema = _ScrXmlSchema
                objdal.ScrXmlCaption = _ScrXmlCaption
                Dim strDsXml As String
                strDsXml = objTDll.FnDSToXML(ds)
                StrBrRet = objBr.FnBrValidation(strmnuid, strDsXml, strFetchMode, struniqueid, strlang, False, "", "", "", "", "")
                If StrBrRet(0) = "-1" Then
                    ' When FnChkApprv returns "0", StrLRet keeps "0" and the UNAUTH lookup is
                    ' skipped, so the record is read from UD below.
                    StrLRet = objuna.FnChkApprv(struniqueid, strmnuid)   'Check whether the Maker/Checker is turned ON
                    If Trim(StrLRet(0)) <> "0" Then
                        StrLRet = objuna.FnFetchFrmUnAuth(struniqueid, strmnuid, strScrMnVal, stropbrid) 'fetch from UNAUTH
                    End If
                        ' Code "6" only appends message P010 in the user's language. Slot 0 of
                        ' StrLclRet is not assigned in this case.
                        If StrLRet(0) = "6" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", objTDll.FNReadResource("P010", strlang, "MSG"), "")
                            StrLclRet(1) = strerrmsg
                            ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = stropbrid
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        ElseIf StrLRet(0) <> "0" Then                 'UNAUTH record exists
                            ' A pending UNAUTH record wins over UD. Only BnkID, BnkName and
                            ' BnkType are copied from its nested screen XML into the request
                            ' dataset.
                            dsreturn = objTDll.FnXMLToDS(StrLRet(1), "")
                            dss1 = objTDll.FnXMLToDS(dsreturn.Tables(0).Rows(0)(0), "")
                            ds.Tables(0).Rows(0)("BnkID") = dss1.Tables(0).Rows(0)("BnkID")
                            ds.Tables(0).Rows(0)("BnkName") = dss1.Tables(0).Rows(0)("BnkName")
                            ds.Tables(0).Rows(0)("BnkType") = dss1.Tables(0).Rows(0)("BnkType")
                            ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = stropbrid
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            StrLclRet(0) = "-1"
                        Else
                            DsSel = objTDll.FnXMLToDS(objdal.FuncBRS_sSelInstBnkEnt(struniqueid, strBnkID, strPrdID), "")       'fetch from UD
                            ' The response is reassembled from the UD result as TBLCONTROL plus
                            ' copies of the request's TBLCONTROLDEF and TBLOMTASK. The copies are
                            ' needed because a DataTable cannot belong to two DataSets at once.
                            If DsSel.Tables.Count > 0 Then
                                dss = DsSel.Copy()
                                dt1 = ds.Tables("TBLCONTROLDEF").Copy()
                                dss.Tables.Add(dt1)
                                dt2 = ds.Tables("TBLOMTASK").Copy()
                                dss.Tables.Add(dt2)
                                dss.DataSetName = "DETAIL"
                                dss.Tables(0).TableName = "TBLCONTROL"
                                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                                StrLclRet(0) = "-1"
                            Else
                                ' An empty UD result still returns "-1" and echoes the request
                                ' unchanged.
                                StrLclRet(0) = "-1"
                                ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = stropbrid
                                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            End If
                        End If
                    Return StrLclRet
                Else
                    ' A failed validation returns the validator's own array, with only its XML
                    ' slot replaced by the echoed request.
                    ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = stropbrid
                    StrBrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrBrRet
                End If
            ElseIf strFetchMode = "N" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                Dim strDsXml As String
                strDsXml = objTDll.FnDSToXML(ds)
                StrBrRet = objBr.FnBrValidation(strmnuid, strDsXml, strFetchMode, struniqueid, strlang, False, "", "", "", "", "")
                If StrBrRet(0) = "-1" Then
                    StrLclRet(0) = "-1"
                    ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = stropbrid
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                Else
                    ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = stropbrid
                    StrBrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrBrRet
                End If
            ElseIf strFetchMode = "G" Then          'fetch from DMT table
                ' The draft is returned with HDU_PK_ID restored to the requested key and the
                ' current operating branch. If no row is found, the request is echoed. Slot 0 is
                ' left as FnGetDraft set it in both cases.
                StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)
                dsdraft = objTDll.FnXMLToDS(StrLclRet(1), "")
                If dsdraft.Tables(0).Rows.Count > 0 Then
                    dsdraft = objTDll.FnXMLToDS(dsdraft.Tables(0).Rows(0)(0), "")
                    dsdraft.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    dsdraft.Tables("TBLCONTROL").Rows(0)("OprBrID") = stropbrid
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsdraft, strerrmsg)
                    Return StrLclRet
                Else
                    ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = stropbrid
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If
            ElseIf strFetchMode = "U" Then           'fetch from UNAUTH table
                ' Reads the first row unconditionally. An empty UNAUTH result makes Rows(0) throw,
                ' and the Catch rethrows it.
                StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)
                dss = objTDll.FnXMLToDS(StrLclRet(1), "")
                dssnew = objTDll.FnXMLToDS(dss.Tables(0).Rows(0)(0), "")
                ' Its return value is not used. It receives ColnEntVar before the response XML is
                ' built from it.
                ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strFetchMode, stropbrid, "Y", "N")
                dssnew.Tables("TBLCONTROL").Rows(0)("OprBrID") = stropbrid
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dssnew, strerrmsg)
                Return StrLclRet
            ElseIf strFetchMode = "H" Then          'get history values
                objBL.ScrXmlSchema = _ScrXmlSchema
                ' History is looked up by the HDU_PK_ID key rather than the bank id. Slot 0
                ' becomes "-1" when tables come back and "0" when none do.
                DsSel = objTDll.FnXMLToDS(objdal.FuncBRS_sSelInstBnkEnt_H(struniqueid, strPKID), "")       'fetch history
                If DsSel.Tables.Count > 0 Then
                    dss = DsSel.Copy()
                    dt1 = ds.Tables("TBLCONTROLDEF").Copy()
                    dss.Tables.Add(dt1)
                    dt2 = ds.Tables("TBLOMTASK").Copy()
                    dss.Tables.Add(dt2)
                    dss.DataSetName = "DETAIL"
                    dss.Tables(0).TableName = "TBLCONTROL"
                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strFetchMode, stropbrid, "Y", "N")
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)

                Else
                    StrLclRet(0) = "0"
                    ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = stropbrid
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
                Return StrLclRet
            ElseIf strFetchMode = "V" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                DsSel = objTDll.FnXMLToDS(objdal.FuncBRS_sViewInstBnkEnt(struniqueid, strBnkID, strPrdID), "")       'fetch from UD
                If DsSel.Tables.Count > 0 Then
                    dss = DsSel.Copy()
                    dt1 = ds.Tables("TBLCONTROLDEF").Copy()
                    dss.Tables.Add(dt1)
                    dt2 = ds.Tables("TBLOMTASK").Copy()
                    dss.Tables.Add(dt2)
                    dss.Tables(0).TableName = "TBLCONTROL"
                    dss.DataSetName = "DETAIL"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTDll.FNReadResource("P001", "en-US", "MSG"), "")
                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strFetchMode, stropbrid, "Y", "N")
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                Else
                    StrLclRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = stropbrid
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
                Return StrLclRet
            End If

        Catch Exp As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function
    Public Function FnDeleteFrmDB(ByVal strXml As String, ByVal blnAllowOverride As Boolean) As String()

    End Function

    ''' <summary>
    ''' Parses the request only to build the connection key. It then asks the list provider for
    ''' items for strPurpose, passing new empty collections for parameters and output, and returns
    ''' the resulting dataset as XML.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim param As New Collection
        Dim colOutput As New Collection
        Dim ret As String
        Dim dsList As New DataSet
        Try
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strmnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            Dim strbrid As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            struniqueid = strmnuid & strCrtdBy & strCrtdDtTm             'created a unique id by concating menuid, createdby & datetime for connection identification
            struniqueid = Replace(struniqueid, " ", "")
            ObjWELNONO.FuncInitComp()
            dsList = ObjWELNONO.FnRtnListItem(struniqueid, strPurpose, colOutput, param)
            ret = objTDll.FnDSToXML(dsList)
            Return ret

        Catch Exp As Exception
            'or reraise the error
            Throw
        Finally
            ' Runs on success and on failure. It only drops this method's local reference.
            dsList = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Picks the task name from the IsParent column of the first row of the first table. It sets
    ''' evTASKNAME to one of two fixed values and returns "-1" with the response XML.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal blnAllowOverride As Boolean) As Object
        objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
        If ds.Tables(0).Rows(0)("IsParent") = True Then
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevel D")
        Else
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevelEn")

        End If
        StrRet(0) = "-1"
        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
        ' Returns the StrRet field itself, so the same array instance is handed out on every call.
        Return StrRet
    End Function

    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property
    ''' <summary>
    ''' The value held at call time is what every FuncGetXMLString call in this class receives.
    ''' Several paths also copy it to objBL or objdal.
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
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property
    ''' <summary>
    ''' XML stored in UNAUTH under ParentMnuId by FnSetToDB when that parent entry does not already
    ''' exist.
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
    ''' Adds ItmName as a new string column to the first table and sets it in row 0. The table must
    ''' have a row 0, and a column with the same name must not exist, since Columns.Add throws
    ''' DuplicateNameException.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String) As Object
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function
End Class
End Namespace
