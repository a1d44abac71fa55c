' Runs one data-entry screen's records through drafts, a pending-approval store and the main
' table. Incoming screen XML is parsed into a DataSet and a collection of entity variables. The
' operation tag then picks a branch, which calls business checks, data-access routines, draft
' storage and the unauthorized store before the DataSet and variables are serialized back to XML.
' The entry points share the parsed DataSet, the entity variables and the request identifiers
' through instance fields, so each call overwrites what the previous call left. Database methods
' open a connection under a key built from menu id, user id and request time, do their writes in a
' read-committed transaction, and close the connection in Finally. Each result is a string array:
' element 0 is "-1" for success or "0" for failure, and element 1 is the response XML.
Namespace BRS.OM
Public Class OM_BRSInstrType
    Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objBL As New WELNONO.BRS.BL.BL_BRSInstrType
    Dim objdal As New WELNONO.BRS.DAL.DAL_BRSInstrType
    Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objSys As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' objtxn keeps connections and transactions under a string key. Create, begin, commit,
    ''' rollback and close must all pass the same struniqueid that the entry point built before
    ''' opening the connection.
    ''' </summary>
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim strretval As String
    ''' <summary>
    ''' mode holds the operation tag read from evOprtnTag in FnSetToDB and FnDeleteFrmDB.
    ''' FnFetchFrmDB reads the same tag into its own local variable instead.
    ''' </summary>
    Dim mode, Returnval, strFetch, strerrmsg As String
    ''' <summary>
    ''' Every parse of incoming XML receives this schema, and it is copied into the business and
    ''' data-access objects before their checks. Callers set it through ScrXmlSchema before invoking
    ''' an entry point.
    ''' </summary>
    Dim _ScrXmlSchema As String
    Dim _ScrXmlCaption As String
    Dim strconn As String
    Dim strtxnflag As String
    Dim StringXml, strScrChangXML As String
    ''' <summary>
    ''' StrRet, StrLclRet and StrLRet are declared with upper bound 2, so each has three elements.
    ''' Only element 0 (status) and element 1 (message or response XML) are used.
    ''' </summary>
    Dim StrRet(2) As String
    Dim passval As String
    Dim strScreen As String
    Dim StrLclRet(2) As String
    Dim StrLRet(2) As String
    Dim strCrtdBy As String
    Dim strCrtdDt As String
    Dim struniqueid As String
    Dim strMnuid, strXML As String
    Dim strScrMnVal, strScrMnVal1 As String
    Dim strmode As String
    Dim strscreenxml, strMsgID As String
    Dim strPKID, strDispFields As String
    Dim strlang As String
    Dim strapprove, StrOprBrID As String
    Dim strCrtdDtTm As String
    Dim IT As Integer
    ''' <summary>
    ''' EFlag is set True by any step whose status is "0". A True value makes the branch roll back,
    ''' and in the confirm branches it also makes the returned status "0".
    ''' </summary>
    Dim EFlag As Boolean
    ''' <summary>
    ''' TxnFlag is True between FnDeleteFrmDB's BeginTransaction and its explicit commit or
    ''' rollback. While it is True, the Finally block rolls back.
    ''' </summary>
    Dim TxnFlag As Boolean = False
    Dim tranmode1 As Boolean
    Dim tranmode2 As Boolean
    Dim dsby, ds1, dssupd As New DataSet
    Dim dsdraft As New DataSet
    Dim dss, dssnew, ds As New DataSet
    Dim dsreturn As DataSet
    Dim Dsparam, DsSel, dshdr As New DataSet
    Dim dss1 As New DataSet
    Dim colparam As Collection
    ''' <summary>
    ''' Each parse refills ColnEntVar with the request's ev variables, such as evMnuId and evUsrId.
    ''' Every response serializes it again, so values changed through FnChngEntColValues reach the
    ''' caller.
    ''' </summary>
    Dim ColnEntVar() As Collection

    ''' <summary>
    ''' Builds the initial screen without touching the database. The request is parsed twice: once
    ''' with the schema into ColnEntVar and a local DataSet named DETAIL, and once to fill dshdr.
    ''' The branch id found in dshdr's first row (evBrId) is then placed into TBLCONTROL's OprBrID,
    ''' and the result is returned with status "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim lds As New DataSet

            lds.DataSetName = "DETAIL"
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, lds, strerrmsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strXml, dshdr, lds, strerrmsg)
            ' TBLCONTROL needs at least one row, and dshdr's first table needs an evBrId column.
            ' Otherwise the indexing throws, and the Catch rethrows the exception unchanged.
            lds.Tables("TBLCONTROL").Rows(0)("OprBrID") = dshdr.Tables(0).Rows(0)("evBrId")
            Dim lstrRetVal(2) As String


            lstrRetVal(0) = "-1"
            lstrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, lds, strerrmsg)
            Return lstrRetVal
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Writes a record according to the operation tag: confirm, modify, draft save, reject or
    ''' approve. Identifiers come from the entity variables and from row 0 of SAM_tInstrType and
    ''' TBLCONTROLDEF, so both tables must hold a row before the connection is even opened. Each
    ''' branch decides commit or rollback itself and returns its own array.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
        Try
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)

            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' Descr becomes the display text stored with drafts and pending entries. Code
            ' (strScrMnVal) is the key under which the record is looked up in those stores and in
            ' the main table.
            strDispFields = ds.Tables("SAM_tInstrType").Rows(0)("Descr")
            ' The connection key joins menu id, user id and request time, then drops spaces. For
            ' example, menu "M1", user "U 7" and time "12 34" give "M1U 712 34", which becomes
            ' "M1U71234".
            struniqueid = strMnuid + strCrtdBy + strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")
            ' The caller's branch is written into TBLCONTROL, so every XML built from ds
            ' afterwards carries it.
            ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = StrOprBrID
            strScrMnVal = ds.Tables("SAM_tInstrType").Rows(0)("Code")
            passval = objTDll.FnDSToXML(ds)

            strconn = objBbkConfig.GetCnStr

            ' The business and data-access calls below receive only struniqueid, not a connection
            ' object. The connection therefore has to be created under that key before any of them
            ' runs.
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)

            If mode = "NC" Or mode = "GC" Then 'New Confirm or Draft Confirm Start
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption

                ' The business check runs before a transaction exists. A "0" result carries the
                ' validation message in element 1; that message is merged into the response and
                ' returned without any write.
                StrLclRet = objBL.FnChkInsInstrType(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), struniqueid)

                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)

                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                ElseIf StrLclRet(0) = "-1" Then
                    strtxnflag = "Y"
                    ' FnChkApprv runs before BeginTransaction and chooses the write path. "0"
                    ' writes the record straight to the main table. Any other result writes it and
                    ' also files the screen XML through FnInsertUnAuth.
                    StrLclRet = objuna.FnChkApprv(struniqueid, strMnuid)
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)

                    If StrLclRet(0) = "0" Then
                        strapprove = "0"

                        ' Working on a copy lets LSTMODDT and LSTMODBY be added as columns without
                        ' altering ds, which is the DataSet serialized into the response.
                        dsby = ds.Copy
                        FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                        FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)

                        ' The insert receives the original request XML and the override flag, not
                        ' XML rebuilt from ds or dsby.
                        StrLclRet = objdal.FuncBRS_sInsInstrType(struniqueid, strXml, allowoverride)

                        If StrLclRet(0) = "0" Then
                            EFlag = True
                        End If
                        strerrmsg = StrLclRet(1)
                    Else
                        StrLclRet = objdal.FuncBRS_sInsInstrType(struniqueid, strXml, allowoverride)

                        If StrLclRet(0) = "0" Then
                            EFlag = True
                        End If
                        strerrmsg = StrLclRet(1)
                        strscreenxml = objTDll.FnDSToXML(ds)
                        ' With ParentMnuId set, the parent's pending entry for this code and
                        ' branch is fetched first. A "0" result inserts the parent's entry from
                        ' ParentXML, and only if that returns "-1" is this screen's own entry
                        ' inserted from strscreenxml. Without a parent, or on any other fetch
                        ' result, only this screen's entry is inserted.
                        If _ParentMnuId <> "" Then
                            StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, _ParentMnuId, strScrMnVal, StrOprBrID)

                            If StrLclRet(0) = "0" Then
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, _ParentMnuId, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, _ParentXML)
                                If StrLclRet(0) = "0" Then
                                    EFlag = True
                                End If
                                If StrLclRet(0) = "-1" Then
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                                    If StrLclRet(0) <> "-1" Then
                                        strretval = "0"
                                    End If
                                Else
                                    strretval = "0"
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                                If StrLclRet(0) = "0" Then
                                    EFlag = True
                                End If
                                If StrLclRet(0) <> "-1" Then
                                    strretval = "0"
                                End If
                            End If
                        Else
                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                            If StrLclRet(0) = "0" Then
                                EFlag = True
                            End If
                            If StrLclRet(0) <> "-1" Then
                                strretval = "0"
                            End If
                        End If

                    End If
                    ' A draft confirm also deletes the draft addressed by HDU_PK_ID in the same
                    ' transaction. The insert and the draft removal therefore commit or roll back
                    ' together.
                    If mode = "GC" Then
                        StrRet = objdraft.FnDeleteDraft(struniqueid, strPKID)
                        If StrRet(0) = "0" Then
                            EFlag = True
                        End If
                    End If

                    ' Commit versus rollback and the returned status both come from EFlag. One
                    ' failed step anywhere in the branch undoes all of its writes and reports "0".
                    If EFlag Then
                        objtxn.FuncRollbackTransaction(struniqueid)
                    Else
                        objtxn.FuncCommitTransaction(struniqueid)
                    End If

                    ' The response is serialized from ds, so the audit columns added to dsby never
                    ' appear in it.
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    If EFlag Then
                        StrLclRet(0) = "0"
                    Else
                        StrLclRet(0) = "-1"
                    End If

                    Return StrLclRet
                End If 'New Confirm or Draft Confirm End
            ElseIf mode = "MC" Then 'Modify Confirm Start
                ' Only the data-access object receives the schema here; this branch runs no
                ' business check before writing.
                objdal.ScrXmlSchema = _ScrXmlSchema

                strtxnflag = "Y"
                StrLclRet = objuna.FnChkApprv(struniqueid, strMnuid)
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)

                ' When FnChkApprv returns "0", the main row is updated directly. Otherwise the
                ' unauthorized store is searched for an existing pending entry with this code and
                ' branch.
                If StrLclRet(0) = "0" Then
                    dsby = ds.Copy
                    FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                    FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)


                    StrLclRet = objdal.FuncBRS_sUpdInstrType(struniqueid, strXml, allowoverride)

                    If StrLclRet(0) = "0" Then
                        EFlag = True
                    End If
                Else
                    strscreenxml = objTDll.FnDSToXML(ds)
                    StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID)

                    ' A fetch status of "0" leads to updating the main row and inserting new
                    ' pending entries, the parent's first when ParentMnuId is set. Any other
                    ' status means an entry is already pending, so it is replaced in place through
                    ' FnUpdateUnAuth with the new screen XML.
                    If StrRet(0) = "0" Then
                        dsby = ds.Copy
                        FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                        FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)


                        StrLclRet = objdal.FuncBRS_sUpdInstrType(struniqueid, strXml, allowoverride)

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
                        StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strscreenxml, strCrtdBy, strCrtdDt)

                        If StrLclRet(0) = "0" Then
                            EFlag = True
                        End If
                    End If

                End If
                ' The returned status and message follow the last call made in the branch. Commit
                ' or rollback follows EFlag, so a "0" from an earlier step still rolls everything
                ' back even if the final call reported "-1".
                If StrLclRet(0) = "-1" Then
                    ' Message text is read for the fixed culture "en-US" here, whereas the draft
                    ' branches read it for strlang.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTDll.FNReadResource("P001", "en-US", "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", "en-US", "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If

                If EFlag Then
                    objtxn.FuncRollbackTransaction(struniqueid)
                Else
                    objtxn.FuncCommitTransaction(struniqueid)
                End If

                Return StrLclRet
            ElseIf mode = "NF" Then 'New  Save Start
                ' The whole DataSet is stored as XML with the code, branch, display text, user and
                ' log date. A later fetch with tag "G" can then rebuild the screen from that XML.
                strscreenxml = objTDll.FnDSToXML(ds)

                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                ' Only FnInsertDraft's status decides between the P005 and E001 messages. The
                ' transaction commits unless EFlag was already True.
                StrLclRet = objdraft.FnInsertDraft(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strscreenxml, strCrtdBy, strCrtdDt)
                If StrLclRet(0) = "-1" Then

                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                    If StrLclRet(0) = "0" Then
                        EFlag = True
                    End If
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                    If StrLclRet(0) = "0" Then
                        EFlag = True
                    End If
                End If
                If EFlag Then
                    objtxn.FuncRollbackTransaction(struniqueid)
                Else
                    objtxn.FuncCommitTransaction(struniqueid)
                End If
                Return StrLclRet
            ElseIf mode = "GF" Then 'Draft Modify Save Start
                ' The draft update addresses the row by HDU_PK_ID, so the request must carry the
                ' key that the draft fetch placed into TBLCONTROLDEF.
                strscreenxml = objTDll.FnDSToXML(ds)
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                StrLclRet = objdraft.FnUpdateDraft(struniqueid, strPKID, strDispFields, strscreenxml, strCrtdBy, strCrtdDt)

                ' A "0" from the draft update sets EFlag before the message is chosen, so a failed
                ' update is rolled back.
                If StrLclRet(0) = "0" Then
                    EFlag = True
                End If
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                    If StrLclRet(0) = "0" Then
                        EFlag = True
                    End If
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    If StrLclRet(0) = "0" Then
                        EFlag = True
                    End If
                End If
                If EFlag Then
                    objtxn.FuncRollbackTransaction(struniqueid)
                Else
                    objtxn.FuncCommitTransaction(struniqueid)
                End If
                Return StrLclRet
            ElseIf mode = "R" Then ' Reject Start
                strtxnflag = "Y"
                ' The reject and the following main-table update share one transaction. A "0" from
                ' either sets EFlag and rolls both back.
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)

                StrLclRet = objuna.FnReject(struniqueid, strMnuid, strScrMnVal, StrOprBrID)

                If StrLclRet(0) = "0" Then
                    EFlag = True
                End If

                ' The update overwrites StrLclRet, so the message chosen below depends only on the
                ' update's status and not on the reject's.
                StrLclRet = objdal.FuncBRS_sUpdInstrType(struniqueid, strXml, allowoverride)

                If StrLclRet(0) = "0" Then
                    EFlag = True
                End If

                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "PROCESS", objTDll.FNReadResource("P004", "en-US", "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", "en-US", "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If

                ' On commit the status is forced to "-1", whichever message branch ran above.
                If EFlag Then
                    objtxn.FuncRollbackTransaction(struniqueid)
                Else
                    objtxn.FuncCommitTransaction(struniqueid)
                    StrLclRet(0) = "-1"
                End If

                Return StrLclRet
                'Reject End
            ElseIf mode = "A" Then ' Approve Start
                strtxnflag = "Y"

                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)

                ' FnApprove's status drives this branch. "1" returns XML to apply, "2" only
                ' changes the message and status, and "3", "4" and "5" only pick a message. Every
                ' status other than "1" or "2" sets EFlag, so those outcomes roll back.
                StrLclRet = objuna.FnApprove(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strCrtdBy, strCrtdDt)

                If Not StrLclRet(0) = "1" And Not StrLclRet(0) = "2" Then
                    EFlag = True
                End If

                If StrLclRet(0) = "1" Then 'If One ID is approving -XMLString is return
                    ' The returned XML has a single row. Column 0 holds the saved screen XML,
                    ' which is parsed again into ds1, and each further column is a value to merge
                    ' into it.
                    dssupd = objTDll.FnXMLToDS(StrLclRet(1), "")
                    ds1 = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0)(0), "")

                    ' ds is replaced by a copy of the stored screen data, so the update and the
                    ' response below use the approved values rather than the request's.
                    ds = ds1.Copy

                    ' Starting at index 1 skips the column that held the screen XML. With four
                    ' columns, indexes 1, 2 and 3 are each added to ds as new string columns on
                    ' row 0. Columns.Add throws if a name already exists in the first table, and
                    ' the Catch then rolls back.
                    For IT As Integer = 1 To dssupd.Tables(0).Columns.Count - 1
                        FnAssignToDS(ds, dssupd.Tables(0).Columns(IT).ToString(), dssupd.Tables(0).Rows(0)(IT))
                    Next

                    objdal.ScrXmlSchema = _ScrXmlSchema

                    ' Unlike the other branches, this update receives XML rebuilt from the merged
                    ' ds instead of the request XML.
                    StrLclRet = objdal.FuncBRS_sUpdInstrType(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), allowoverride)

                    If StrLclRet(0) = "0" Then
                        EFlag = True
                    End If

                    ' The pending entry is removed in the same transaction, so the main row and
                    ' the unauthorized store change together or not at all.
                    StrLclRet = objuna.FnDeleteUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID)

                    If StrLclRet(0) = "0" Then
                        EFlag = True
                    End If

                    ' Only a successful delete selects P003. Otherwise strMsgID keeps whatever
                    ' value it already held.
                    If StrLclRet(0) = "-1" Then
                        strMsgID = "P003"
                    End If
                ElseIf StrLclRet(0) = "2" Then 'Treat as Modify ---UnChanged
                    strMsgID = "P014"
                    StrLclRet(0) = "-1"
                ElseIf StrLclRet(0) = "3" Then
                    strMsgID = "P007"
                ElseIf StrLclRet(0) = "4" Then
                    strMsgID = "V040"
                ElseIf StrLclRet(0) = "5" Then
                    strMsgID = "P008"
                End If

                ' One PROCESS message is appended for every approve outcome, using the code picked
                ' above and "en-US" text.
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "PROCESS", objTDll.FNReadResource(strMsgID, "en-US", "MSG"), "")

                If EFlag Then
                    objtxn.FuncRollbackTransaction(struniqueid)
                Else
                    objtxn.FuncCommitTransaction(struniqueid)
                End If
                ' ds is serialized after the commit or rollback. For status "1" the response
                ' therefore shows the stored data merged with the approval values.
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Return StrLclRet
                'Approve End
            End If
        Catch ex As Exception
            ' Any exception rolls back the transaction under this key before rethrowing, and the
            ' Finally block then closes the connection.
            objtxn.FuncRollbackTransaction(struniqueid)
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function

    ''' <summary>
    ''' Loads or validates screen data according to the operation tag. It opens a connection but no
    ''' transaction, since no branch writes. Read branches call FnReturnRecStatusEnt. When
    ''' FnFetchRecStatus returns "-1", they also copy SendToEdit, LstModBy and LstModDt into
    ''' evRecModifiedStatus, evModifiedBy and evModifiedDate before serializing.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            colparam = New Collection
            Dim dtAcctBrnch As New DataTable
            ' This local hides the strmode field, so the tag read here is not visible to other
            ' methods.
            Dim strmode As String

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strmode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strmode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strDispFields = ds.Tables("SAM_tInstrType").Rows(0)("Descr")
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            struniqueid = strMnuid + strCrtdBy + strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")
            ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = StrOprBrID
            strScrMnVal = ds.Tables("SAM_tInstrType").Rows(0)("Code")

            strconn = objBbkConfig.GetCnStr

            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            ' FuncInitComp on objuna runs once per fetch, after the connection opens and before
            ' any unauthorized-store lookup.
            objuna.FuncInitComp()
            If strmode = "M" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption

                ' A "0" from the modify check returns the request data with the validation
                ' message. Only "-1" continues to the lookups.
                StrLclRet = objBL.FnChkModInstrType(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), struniqueid)

                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)

                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                ElseIf StrLclRet(0) = "-1" Then
                    ' A pending entry for this code and branch takes precedence over the stored
                    ' row, so it is looked up before the main table.
                    StrLRet = objuna.FnFetchFrmUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID)

                    ' Status "6" only appends message P010 and returns the request data without
                    ' loading anything.
                    If StrLRet(0) = "6" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", objTDll.FNReadResource("P010", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    ElseIf StrLRet(0) <> "0" Then
                        ' Any status other than "0" and "6" counts as a found entry. Row 0, column
                        ' 0 of element 1 holds the pending screen XML, whose Code, Descr, Detail
                        ' and SeqOrder overwrite the request's values so the pending version is
                        ' shown.
                        dsreturn = objTDll.FnXMLToDS(StrLRet(1), "")
                        dss1 = objTDll.FnXMLToDS(dsreturn.Tables(0).Rows(0)(0), "")

                        ds.Tables(0).Rows(0)("Code") = dss1.Tables(0).Rows(0)("Code")
                        ds.Tables(0).Rows(0)("Descr") = dss1.Tables(0).Rows(0)("Descr")
                        ds.Tables(0).Rows(0)("Detail") = dss1.Tables(0).Rows(0)("Detail")
                        ds.Tables(0).Rows(0)("SeqOrder") = dss1.Tables(0).Rows(0)("SeqOrder")

                        ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strmode, StrOprBrID, "N", "N")

                        Dim dsGrid As New DataSet

                        StrLclRet = objdal.FnFetchRecStatus(struniqueid, ds.Tables("SAM_tInstrType").Rows(0)("Code"))

                        If StrLclRet(0) = "-1" Then
                            dsGrid = objTDll.FnXMLToDS(StrLclRet(1), "")
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsGrid.Tables(0).Rows(0)("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsGrid.Tables(0).Rows(0)("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsGrid.Tables(0).Rows(0)("LstModDt"))
                        End If

                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Else
                        ' Status "0" means nothing is pending, so the stored row is read by code
                        ' from the main table.
                        DsSel = objTDll.FnXMLToDS(objdal.FuncBRS_sSelInstrType(struniqueid, strScrMnVal), "")

                        If DsSel.Tables.Count > 0 Then
                            dss = DsSel.Copy
                            FnAssignToDS(dss, "Code", strScrMnVal)
                            'For a table have also includes in to dataset
                            dtAcctBrnch = ds.Tables("TBLCONTROLDEF").Copy()
                            dss.Tables.Add(dtAcctBrnch)
                            ' Renaming the first table and the DataSet to the names the request
                            ' used lets the serialized XML match the screen's layout.
                            dss.Tables(0).TableName = "SAM_tInstrType"
                            dss.DataSetName = "DETAIL"
                            ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strmode, StrOprBrID, "N", "N")
                            Dim dsGrid As New DataSet

                            StrLclRet = objdal.FnFetchRecStatus(struniqueid, ds.Tables("SAM_tInstrType").Rows(0)("Code"))

                            If StrLclRet(0) = "-1" Then
                                dsGrid = objTDll.FnXMLToDS(StrLclRet(1), "")
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsGrid.Tables(0).Rows(0)("SendToEdit"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsGrid.Tables(0).Rows(0)("LstModBy"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsGrid.Tables(0).Rows(0)("LstModDt"))
                            End If

                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                            ' A stored row is returned with status "-1". An empty select also
                            ' returns "-1", but with the request data unchanged.
                            StrLclRet(0) = "-1"
                        Else
                            StrLclRet(0) = "-1"
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If
                    End If
                End If
                Return StrLclRet
            ElseIf strmode = "N" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption

                ' Tag "N" only runs the insert validation. Both outcomes return the request data
                ' with the validation message and differ only in status.
                StrLclRet = objBL.FnChkInsInstrType(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), struniqueid)

                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)

                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                ElseIf StrLclRet(0) = "-1" Then
                    strerrmsg = StrLclRet(1)

                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If
                Return StrLclRet

            ElseIf strmode = "G" Then
                ' Tag "G" fetches the draft by HDU_PK_ID. The first cell of its first row holds
                ' the saved screen XML.
                StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)

                dsdraft = objTDll.FnXMLToDS(StrLclRet(1), "")

                If dsdraft.Tables(0).Rows.Count > 0 Then
                    dsdraft = objTDll.FnXMLToDS(dsdraft.Tables(0).Rows(0)(0), "")

                    ' The rebuilt draft receives the current primary key, so a later "GF" save or
                    ' "GC" confirm addresses the same draft.
                    dsdraft.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsdraft, strerrmsg)

                    Return StrLclRet
                End If
            ElseIf strmode = "U" Then
                ' Tag "U" fetches the pending entry by primary key. Its code replaces strScrMnVal,
                ' so the record-status lookups use the pending record's code.
                StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)
                dss = objTDll.FnXMLToDS(StrLclRet(1), "")

                dssnew = objTDll.FnXMLToDS(dss.Tables(0).Rows(0)(0), "")
                strScrMnVal = dssnew.Tables("SAM_tInstrType").Rows(0)("Code")
                ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strmode, StrOprBrID, "N", "N")
                Dim dsGrid As New DataSet

                StrLclRet = objdal.FnFetchRecStatus(struniqueid, dssnew.Tables("SAM_tInstrType").Rows(0)("Code"))
                If StrLclRet(0) = "-1" Then
                    dsGrid = objTDll.FnXMLToDS(StrLclRet(1), "")
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsGrid.Tables(0).Rows(0)("SendToEdit"))
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsGrid.Tables(0).Rows(0)("LstModBy"))
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsGrid.Tables(0).Rows(0)("LstModDt"))
                End If
                ' The response carries the pending data, not the request data, and always has
                ' status "-1".
                StrLclRet(0) = "-1"
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dssnew, strerrmsg)
                Return StrLclRet

            ElseIf strmode = "H" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                ' Tag "H" reads by primary key rather than by code. Code is then added from the
                ' request before the status lookups.
                DsSel = objTDll.FnXMLToDS(objdal.FuncBRS_sSelInstrType_H(struniqueid, strPKID), "")

                If DsSel.Tables.Count > 0 Then
                    dss = DsSel.Copy
                    FnAssignToDS(dss, "Code", strScrMnVal)
                    dss.Tables(0).TableName = "SAM_tInstrType"
                    dss.DataSetName = "DETAIL"
                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strmode, StrOprBrID, "N", "N")
                    Dim dsGrid As New DataSet
                    StrLclRet = objdal.FnFetchRecStatus(struniqueid, dss.Tables("SAM_tInstrType").Rows(0)("Code"))

                    If StrLclRet(0) = "-1" Then
                        dsGrid = objTDll.FnXMLToDS(StrLclRet(1), "")
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsGrid.Tables(0).Rows(0)("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsGrid.Tables(0).Rows(0)("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsGrid.Tables(0).Rows(0)("LstModDt"))
                    End If
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                End If
                Return StrLclRet
            ElseIf strmode = "V" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption

                ' Tag "V" applies the same modify validation as tag "M", then reads through the
                ' view routine by code.
                StrLclRet = objBL.FnChkModInstrType(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), struniqueid)

                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)

                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                ElseIf StrLclRet(0) = "-1" Then
                    DsSel = objTDll.FnXMLToDS(objdal.FuncBRS_sSelInstrType_VW(struniqueid, strScrMnVal), "")
                    If DsSel.Tables.Count > 0 Then
                        dss = DsSel.Copy
                        FnAssignToDS(dss, "Code", strScrMnVal)
                        dss.Tables(0).TableName = "SAM_tInstrType"
                        dss.DataSetName = "DETAIL"
                        ' P001 is appended before the status lookups, so a successful view
                        ' response always carries that message.
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTDll.FNReadResource("P001", "en-US", "MSG"), "")
                        ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strmode, StrOprBrID, "N", "N")
                        Dim dsGrid As New DataSet

                        StrLclRet = objdal.FnFetchRecStatus(struniqueid, dss.Tables("SAM_tInstrType").Rows(0)("Code"))

                        If StrLclRet(0) = "-1" Then
                            dsGrid = objTDll.FnXMLToDS(StrLclRet(1), "")
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsGrid.Tables(0).Rows(0)("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsGrid.Tables(0).Rows(0)("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsGrid.Tables(0).Rows(0)("LstModDt"))
                        End If
                        StrLclRet(0) = "-1"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                    Else
                        ' An empty view result is reported as status "0" with message P019, and
                        ' the request data is returned unchanged.
                        StrLclRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                    Return StrLclRet
                End If
            End If
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function

    ''' <summary>
    ''' Deletes a record inside one transaction that is begun before the tag is examined. Only tag
    ''' "D" does any work. StrRet(0) starts at "-1" and becomes "0" when the delete is rolled back.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StringXml = objTDll.FnDSToXML(ds)
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strDispFields = ds.Tables("SAM_tInstrType").Rows(0)("Descr")
            struniqueid = strMnuid + strCrtdBy + strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")
            strScrMnVal = ds.Tables("SAM_tInstrType").Rows(0)("Code")
            passval = objTDll.FnDSToXML(ds)

            strconn = objBbkConfig.GetCnStr

            StrRet(0) = "-1"

            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            TxnFlag = True
            Dim dsr As New DataSet
            dsr = objTDll.FnXMLToDS(passval, "")
            strXML = objTDll.FnDSToXML(dsr)
            Select Case mode
                Case "D"
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption

                    ' A "-1" from FnChkDelInstrType leads straight to deletion. Any other result
                    ' is rechecked with FnInstrTypeChk, and deletion proceeds only if that also
                    ' returns "-1".
                    StrLclRet = objBL.FnChkDelInstrType(struniqueid, XMLStr)

                    If StrLclRet(0) = "-1" Then
                        ' Pending entries for the code are removed before the main row, and both
                        ' deletions share the transaction.
                        StrLclRet = objuna.FnDelUnAuthRecs(struniqueid, strMnuid, strScrMnVal, strlang)

                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objdal.FuncBRS_sDelInstrType(struniqueid, XMLStr, strScrMnVal)

                            If StrLclRet(0) = "-1" Then
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                                StrLclRet(1) = strerrmsg
                            Else
                                ' On a failed delete, the data layer's element 1 becomes the
                                ' message and the status is forced to "0", so the transaction
                                ' rolls back below.
                                strerrmsg = StrLclRet(1)
                                StrLclRet(0) = "0"
                            End If
                        End If
                    Else
                        StrLclRet(0) = objdal.FnInstrTypeChk(struniqueid, strScrMnVal)

                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objuna.FnDelUnAuthRecs(struniqueid, strMnuid, strScrMnVal, strlang)

                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objdal.FuncBRS_sDelInstrType(struniqueid, XMLStr, strScrMnVal)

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
                    ' Clearing TxnFlag after the commit or rollback keeps the Finally block from
                    ' rolling back a second time.
                    If StrLclRet(0) = "-1" Then
                        objtxn.FuncCommitTransaction(struniqueid)
                        TxnFlag = False
                    Else
                        objtxn.FuncRollbackTransaction(struniqueid)
                        TxnFlag = False
                        StrRet(0) = "0"
                    End If
            End Select
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
            ' The response XML is copied into StrRet, whose status was decided by the commit or
            ' rollback above.
            StrRet(1) = StrLclRet(1)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' TxnFlag is still True if an exception happened after BeginTransaction or if the tag
            ' was not "D", so any transaction left open is rolled back before the connection
            ' closes.
            If TxnFlag Then
                objtxn.FuncRollbackTransaction(struniqueid)
            End If
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function
    Public Function FnRtnListItem(ByVal strPurpose As String, Optional ByVal AllowOverride As Boolean = False) As String
    End Function

    ''' <summary>
    ''' Handles a screen event without touching the database. It sets evTASKNAME from the IsParent
    ''' value in the first row of the first table and returns the request data with status "-1".
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)

        If (ds.Tables(0).Rows(0)("IsParent") = True) Then
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevel D")
        Else
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevelEn")
        End If
        StrRet(0) = "-1"
        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
        Return StrRet
    End Function

    ''' <summary>
    ''' The caption XML is copied to the business object before each business check in FnSetToDB and
    ''' FnFetchFrmDB.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal scrXML As String)
            _ScrXmlCaption = scrXML
        End Set
    End Property

    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal strScrXMLSchema As String)
            _ScrXmlSchema = strScrXMLSchema
        End Set
    End Property
    Private _ParentScrId As String
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property
    Private _ParentMnuId As String
    ''' <summary>
    ''' When non-empty, FnSetToDB also files a pending entry under this menu id, built from
    ''' ParentXML, before this screen's own entry.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property
    Private _ParentXML As String
    ''' <summary>
    ''' ParentXML is the screen XML stored as the parent's pending entry. It is read only when
    ''' ParentMnuId is non-empty.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property

    ''' <summary>
    ''' Adds one string column to the first table and sets its value on row 0 only, changing the
    ''' DataSet in place. Columns.Add throws if the name already exists, and the row indexing throws
    ''' if the table is empty. Either exception is rethrown to the caller.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString()
        Catch ex As Exception
            Throw
        End Try
    End Function
End Class
End Namespace
