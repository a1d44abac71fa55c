' Maintains the record keyed by OBnkID in BRS_tOBBranches together with its detail grid (ITEMDET,
' carried as XML in TBLCONTROL.GrdBRSOthBr_GrdXml), exchanging each request and reply as screen
' XML that objXMLMsg splits into the ds field and the ColnEntVar entity collection. FnSetToDB
' picks its work from the evOprtnTag value: a save through objdal, possibly routed through objuna
' records; a draft insert or update; a reject; or an approve. Each of these runs in one
' RepeatableRead transaction keyed by struniqueid and is committed only when element 0 of the
' result is "-1". FnFetchFrmDB loads data for the screen the same way, keyed by mode. Every method
' writes instance fields, so an instance must serve one request at a time, and ScrXmlSchema must
' be set before any call.
Imports WELNONOFRW.FRW
Imports TTDataAccess.FRW
Namespace OM_BRS
Public Class OM_InstBrEnt
    Dim objBL As New WELNONO.BL_BRS.BL_InstBrEnt   'Declare Business Layer Objects
    Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO 'Declare Static DB Layer Object
    ''' <summary>
    ''' Does all DataSet/XML conversion here (FnDSToXML, FnXMLToDS, FnXMLInAttrFrmt) and reads
    ''' message text by code through FNReadResource.
    ''' </summary>
    Dim objTDll As New TTDeveloper.StrManip 'Declare TTKDeveloperFramework.dll object 

    Dim objSys As New TTDeveloper.StrManip 'Declare TTKDeveloperFramework.dll object 

    ''' <summary>
    ''' Holds the connection and transaction; each call passes struniqueid as the key, so the same
    ''' key must be used from FuncCreateConnection through commit or rollback and close.
    ''' </summary>
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objdraft As New TTDraft.DAL_Draft
    Dim objuna As New TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' GetCnStr supplies the connection string handed to FuncCreateConnection.
    ''' </summary>
    Dim objBbkConfig As New CBS_Config.CBS_Config

    'Declare ReffDataBase Object For Data Access
    Dim objdal As New WELNONO.DAL_BRS.DAL_InstBrEnt
    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Dim objXMLMsg As New TTXMLMessage.clsXMLMessage 'Declare XML Message Class

    ''' <summary>
    ''' Shared across calls on one instance and passed into each FuncAppendMessage, so its content
    ''' can carry into later replies; only the MC success path in FnSetToDB resets it.
    ''' </summary>
    Private strerrmsg As String = "<ErrMsg></ErrMsg>" 'Holds Error Message
    Dim objBr As New BRValidation.ClsBRValidation ' object class for Business Rule Validations

    'InstitutionBranchEntity Local Variables
    Private mode, Returnval, strFetch As String
    Private _ScrXmlSchema As String
    Dim strconn, passval As String
    ''' <summary>
    ''' StrRet, StrLclRet, StrLRet and StrBrRet are three-slot arrays; only slot 0 (status, "-1"
    ''' meaning success) and slot 1 (reply or message XML) are read or written here.
    ''' </summary>
    Dim StrRet(2) As String
    Dim strScreen As String
    Dim StrLclRet(2) As String
    Dim StrLRet(2) As String
    ''' <summary>
    ''' struniqueid is the transaction key built from menu id, user id and evDateTime with all
    ''' spaces removed, e.g. "MN1" &amp; "U 7" &amp; "T 1" gives "MN1U7T1".
    ''' </summary>
    Dim strCrtdBy, strCrtdDt, struniqueid As String
    Dim strScrMnVal, strScrMnVal1 As String
    Dim strmode As String
    Dim strPrdID As String
    Dim strtxnflag, strBnkID As String
    Dim strScrChangXML As String
    ''' <summary>
    ''' Approval flag handed to FuncBRS_sInstBrEntInsUpd; FnSetToDB sets it to "0" or "N" before
    ''' each use.
    ''' </summary>
    Dim strapprove As String = "N"
    Dim strPKID As String
    Private _ScrXmlCaption As String
    Private strscreenxml, SD, D As String
    Dim strCrtdDtTm, strlang, strMsgID, strmnuid As String

    Dim tranmode1, tranmode2 As Boolean
    Dim StrBrRet(2) As String
    Dim strmsgparam1, strmsgparam2, strerrmsg1 As String
    Dim stropbrid, strDtTime As String
    Private dsby As New DataSet
    Private ds1, dss1, dssupd As New DataSet, dsdraft As New DataSet, dss As New DataSet
    Dim dssnew As New DataSet
    Dim DsSel As New DataSet
    Dim Dsparam As New DataSet
    ''' <summary>
    ''' Request DataSet filled by each public method's FuncGetXMLString call; FnSetToDB expects
    ''' tables TBLCONTROL, TBLCONTROLDEF and BRS_tOBBranches, each with a row 0.
    ''' </summary>
    Private ds As DataSet
    Private dsreturn As DataSet
    ''' <summary>
    ''' Entity values (evUsrId, evMnuId, evBrId and so on) read out of each request and written back
    ''' into each reply.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim colparam As Collection
    ''' <summary>
    ''' Parses the request, stamps the caller's branch into TBLCONTROL.OprBrID and returns {"-1",
    ''' reply XML}; nothing is read from or written to the database.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, ByVal blnAllowOverride As Boolean) As String()

        Try
            Dim dsInit As New DataSet
            ' This local array hides the StrRet field, so the field is left unchanged.
            Dim StrRet(2) As String
            dsInit.DataSetName = "DETAIL"
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsInit, strerrmsg, ScrXmlSchema)

            ' evBrId comes from the entity values, so the reply always carries the branch the
            ' request came from, whatever the screen held.
            dsInit.Tables("TBLCONTROL").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")

            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsInit, strerrmsg)
            Return StrRet
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Saves the screen by operation tag. NC, GC and MC write the record through objdal. NF and GF
    ''' store the whole screen as a draft. R rejects. A approves. For any other tag no branch
    ''' returns a value, so the function returns Nothing while Finally still closes the connection.
    ''' Every branch that opens work finishes with commit on "-1" or rollback otherwise.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
        Try
            Dim count1 As Integer
            Dim Returnval As String
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, ScrXmlSchema)

            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")

            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")

            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strmnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")

            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            stropbrid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")

            strDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")

            ' Draft key used by GF (update) and GC (delete after saving).
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")


            struniqueid = strmnuid & strCrtdBy & strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")
            ' strScrMnVal, the key under which objuna records and drafts for this record are
            ' stored, is the record's OBnkID.
            strBnkID = ds.Tables("BRS_tOBBranches").Rows(0)("OBnkID")
            strScrMnVal = strBnkID
            ' Snapshot of the request as it arrived, before any grid renumbering; NF and GF store
            ' exactly this XML as the draft.
            passval = objTDll.FnDSToXML(ds)


            Dim count As Integer = 0
            Dim dsXML As New DataSet
            Dim strTemp As String
            strTemp = ds.Tables("TBLCONTROL").Rows(0)("GrdBRSOthBr_GrdXml")
            dsXML = objTDll.FnXMLToDS(strTemp, "")
            ' MICRNo and SeqNo are added when the grid XML lacks them so the renumbering loops
            ' below can index SeqNo without failing.
            If Not dsXML.Tables("ITEMDET").Columns.Contains("MICRNo") Then
                dsXML.Tables("ITEMDET").Columns.Add("MICRNo")
            End If
            If Not dsXML.Tables("ITEMDET").Columns.Contains("SeqNo") Then
                dsXML.Tables("ITEMDET").Columns.Add("SeqNo")
            End If

            strconn = objBbkConfig.GetCnStr
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            ' The transaction is opened before the tag is examined; each branch below must end it
            ' through commit or rollback, and Catch rolls back on any exception.
            tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
            If mode = "NC" Or mode = "GC" Or mode = "MC" Then
                objBL.ScrXmlSchema = ScrXmlSchema
                objBL.ScrXmlCaption = ScrXmlCaption
                objdal.ScrXmlSchema = ScrXmlSchema
                objdal.ScrXmlCaption = ScrXmlCaption
                strtxnflag = "Y"
                ' Passed to the DAL as a fixed "Y" in every NC/GC/MC path.
                Dim ChkCBS_IsSucceeded = "Y"
                ' A "0" result sends the save straight to FuncBRS_sInstBrEntInsUpd with strapprove
                ' "0"; any other result goes through objuna records with strapprove "N".
                StrLclRet = objuna.FnChkApprv(struniqueid, strmnuid)
                If StrLclRet(0) = "0" Then
                    strapprove = "0"
                    dsby = ds.Copy
                    FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                    FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)

                    Dim iRCount As Integer

                    ' SeqNo renumbering: blank or non-numeric values become "-1", the highest
                    ' SeqNo found is taken, and each "-1" row gets the next number in row order.
                    ' Example: SeqNo null, "3", "abc", "1" becomes 4, 3, 5, 1. Numeric values are
                    ' kept as given, including negatives other than "-1".
                    iRCount = dsXML.Tables("ITEMDET").Rows.Count
                    For count = 0 To iRCount - 1
                        If IsDBNull(dsXML.Tables("ITEMDET").Rows(count).Item("SeqNo")) Then
                            dsXML.Tables("ITEMDET").Rows(count).Item("SeqNo") = "-1"
                        Else
                            If Not IsNumeric(Trim(dsXML.Tables("ITEMDET").Rows(count).Item("SeqNo"))) Then
                                dsXML.Tables("ITEMDET").Rows(count).Item("SeqNo") = "-1"
                            End If
                        End If
                    Next
                    count1 = 0
                    For count = 0 To iRCount - 1
                        ' The string SeqNo is compared with an Integer through late binding, so
                        ' "-1" never raises count1 above its starting 0.
                        If dsXML.Tables("ITEMDET").Rows(count).Item("SeqNo") > count1 Then

                            count1 = CInt(dsXML.Tables("ITEMDET").Rows(count).Item("SeqNo"))

                        End If

                    Next

                    For count = 0 To iRCount - 1
                        If dsXML.Tables("ITEMDET").Rows(count).Item("SeqNo") = "-1" Then

                            count1 = count1 + 1
                            dsXML.Tables("ITEMDET").Rows(count).Item("SeqNo") = count1


                        End If

                    Next

                    ' The renumbered grid is written back in attribute form, so the XML built
                    ' below (Returnval) carries the new SeqNo values.
                    ds.Tables("TBLCONTROL").Rows(0)("GrdBRSOthBr_GrdXml") = objTDll.FnXMLInAttrFrmt(dsXML)
                    Returnval = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    ' The DAL message in slot 1 replaces strerrmsg, so it becomes the base for the
                    ' messages appended later.
                    StrLclRet = objdal.FuncBRS_sInstBrEntInsUpd(struniqueid, Returnval, strapprove, ChkCBS_IsSucceeded, allowoverride)
                    strerrmsg = StrLclRet(1)

                Else


                    strapprove = "N"
                    ' Captured before renumbering; the ParentMnuId path below stores this copy,
                    ' while the path with no parent menu id rebuilds it afterwards.
                    strscreenxml = objTDll.FnDSToXML(ds)
                    ' Result "0" means the record is written now and then queued through objuna.
                    ' Any other result writes it and then updates the existing objuna record
                    ' through FnUpdateUnAuth.
                    StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strmnuid, strScrMnVal, stropbrid)
                    If StrRet(0) = "0" Then
                        dsby = ds.Copy
                        FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                        FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)

                        Dim iRCount As Integer

                        iRCount = dsXML.Tables("ITEMDET").Rows.Count
                        For count = 0 To iRCount - 1
                            If IsDBNull(dsXML.Tables("ITEMDET").Rows(count).Item("SeqNo")) Then
                                dsXML.Tables("ITEMDET").Rows(count).Item("SeqNo") = "-1"
                            Else
                                If Not IsNumeric(Trim(dsXML.Tables("ITEMDET").Rows(count).Item("SeqNo"))) Then
                                    dsXML.Tables("ITEMDET").Rows(count).Item("SeqNo") = "-1"
                                End If
                            End If
                        Next
                        Dim count2 As Integer
                        For count = 0 To iRCount - 1
                            If dsXML.Tables("ITEMDET").Rows(count).Item("SeqNo") > count2 Then

                                count2 = CInt(dsXML.Tables("ITEMDET").Rows(count).Item("SeqNo"))


                            End If

                        Next

                        For count = 0 To iRCount - 1
                            If dsXML.Tables("ITEMDET").Rows(count).Item("SeqNo") = "-1" Then
                                count2 = count2 + 1
                                dsXML.Tables("ITEMDET").Rows(count).Item("SeqNo") = count2


                            End If

                        Next
                        ds.Tables("TBLCONTROL").Rows(0)("GrdBRSOthBr_GrdXml") = objTDll.FnXMLInAttrFrmt(dsXML)

                        Returnval = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        StrLclRet = objdal.FuncBRS_sInstBrEntInsUpd(struniqueid, Returnval, strapprove, ChkCBS_IsSucceeded, allowoverride)
                        strerrmsg = StrLclRet(1)

                        If StrLclRet(0) = "-1" Then
                            ' With a parent menu id, the parent's record is queued first with
                            ' ParentXML when FnFetchFrmUnAuth for the parent returns "0", and this
                            ' screen's own record is queued only if that insert returns "-1".
                            ' Otherwise only this screen's record is queued.
                            If ParentMnuId <> "" Then
                                StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, ParentMnuId, strScrMnVal, stropbrid)
                                If StrLclRet(0) = "0" Then
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, ParentMnuId, strScrMnVal, stropbrid, "", strCrtdBy, strDtTime, ParentXML)
                                    If StrLclRet(0) = "-1" Then
                                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, strmnuid, strScrMnVal, stropbrid, "", strCrtdBy, strDtTime, strscreenxml)
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strmnuid, strScrMnVal, stropbrid, "", strCrtdBy, strDtTime, strscreenxml)
                                End If
                            Else

                                strTemp = ds.Tables("TBLCONTROL").Rows(0)("GrdBRSOthBr_GrdXml")
                                dsXML = objTDll.FnXMLToDS(strTemp, "")
                                ' Rows marked "NI" are changed to "U" in the copy kept through
                                ' objuna; the database write above has already used the unchanged
                                ' statuses.
                                For count = 0 To dsXML.Tables("ITEMDET").Rows.Count - 1
                                    If dsXML.Tables("ITEMDET").Rows(count).Item("GrdRecStatus") = "NI" Then
                                        dsXML.Tables("ITEMDET").Rows(count).Item("GrdRecStatus") = "U"
                                    End If
                                Next

                                ds.Tables("TBLCONTROL").Rows(0)("GrdBRSOthBr_GrdXml") = objTDll.FnXMLInAttrFrmt(dsXML)

                                strscreenxml = objTDll.FnDSToXML(ds)
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strmnuid, strScrMnVal, stropbrid, "", strCrtdBy, strDtTime, strscreenxml)

                            End If
                        End If

                    Else


                        dsby = ds.Copy
                        FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                        FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)

                        Dim iRCount As Integer

                        iRCount = dsXML.Tables("ITEMDET").Rows.Count
                        For count = 0 To iRCount - 1
                            If IsDBNull(dsXML.Tables("ITEMDET").Rows(count).Item("SeqNo")) Then
                                dsXML.Tables("ITEMDET").Rows(count).Item("SeqNo") = "-1"
                            Else
                                If Not IsNumeric(Trim(dsXML.Tables("ITEMDET").Rows(count).Item("SeqNo"))) Then
                                    dsXML.Tables("ITEMDET").Rows(count).Item("SeqNo") = "-1"
                                End If
                            End If
                        Next
                        Dim count2 As Integer
                        For count = 0 To iRCount - 1
                            If dsXML.Tables("ITEMDET").Rows(count).Item("SeqNo") > count2 Then

                                count2 = CInt(dsXML.Tables("ITEMDET").Rows(count).Item("SeqNo"))


                            End If

                        Next

                        For count = 0 To iRCount - 1
                            If dsXML.Tables("ITEMDET").Rows(count).Item("SeqNo") = "-1" Then
                                count2 = count2 + 1
                                dsXML.Tables("ITEMDET").Rows(count).Item("SeqNo") = count2


                            End If

                        Next

                        ds.Tables("TBLCONTROL").Rows(0)("GrdBRSOthBr_GrdXml") = objTDll.FnXMLInAttrFrmt(dsXML)


                        Returnval = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        StrLclRet = objdal.FuncBRS_sInstBrEntInsUpd(struniqueid, Returnval, strapprove, ChkCBS_IsSucceeded, allowoverride)
                        strerrmsg = StrLclRet(1)

                        ' Same NI to U conversion as the insert path; it runs whatever the DAL
                        ' result, but FnUpdateUnAuth is called only after a "-1".
                        strTemp = ds.Tables("TBLCONTROL").Rows(0)("GrdBRSOthBr_GrdXml")
                        dsXML = objTDll.FnXMLToDS(strTemp, "")
                        For count = 0 To dsXML.Tables("ITEMDET").Rows.Count - 1
                            If dsXML.Tables("ITEMDET").Rows(count).Item("GrdRecStatus") = "NI" Then
                                dsXML.Tables("ITEMDET").Rows(count).Item("GrdRecStatus") = "U"
                            End If
                        Next

                        ds.Tables("TBLCONTROL").Rows(0)("GrdBRSOthBr_GrdXml") = objTDll.FnXMLInAttrFrmt(dsXML)

                        strscreenxml = objTDll.FnDSToXML(ds)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strmnuid, strScrMnVal, stropbrid, "", strscreenxml, strCrtdBy, strCrtdDt)
                        End If


                    End If
                End If


                ' Message choice: on "-1", MC replaces any DAL text with P001 alone, while NC and
                ' GC keep strerrmsg as it is. Any other result appends E001. Slot 1 then becomes
                ' the full reply XML carrying that message.
                If StrLclRet(0) = "-1" Then
                    If mode = "MC" Then
                        strerrmsg = "<ERRMSG></ERRMSG>"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTDll.FNReadResource("P001", "en-US", "MSG"), "")

                    End If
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


                ' For GC the draft at strPKID is deleted under the same key before the commit
                ' decision, whatever the save result, and its return value goes into StrRet, not
                ' StrLclRet.
                If mode = "GC" Then
                    StrRet = objdraft.FnDeleteDraft(struniqueid, strPKID)
                End If

                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                    objtxn.FuncCloseConnection(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                    objtxn.FuncCloseConnection(struniqueid)
                    ' After a rollback the reply XML is rebuilt from ds with the current
                    ' strerrmsg, so the client gets back the screen it sent together with the
                    ' error.
                    ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = stropbrid
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
                Return StrLclRet
            ElseIf mode = "NF" Then

                strtxnflag = "Y"
                strscreenxml = passval
                ' The draft holds the untouched request XML (passval) under strScrMnVal and the
                ' caller's branch; a "-1" adds P005 and commits.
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
            ElseIf mode = "GF" Then
                strtxnflag = "Y"
                strscreenxml = passval
                ' Updates the draft found by strPKID in place with the untouched request XML;
                ' result handling matches NF.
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
            ElseIf mode = "R" Then
                strtxnflag = "Y"
                Dim delFlag, dbAction As String

                delFlag = "R"
                dbAction = "R"


                ' The reject and, only after its "-1", the "R" update run in the same transaction. The
                ' commit decision follows the last result; the update receives the request XML unchanged.
                StrLclRet = objuna.FnReject(struniqueid, strmnuid, strScrMnVal, stropbrid)
                If StrLclRet(0) = "-1" Then
                    ' FuncBRS_sUpdInstBrEnt gets the raw strXml, not XML rebuilt from ds.
                    StrLclRet = objdal.FuncBRS_sUpdInstBrEnt(struniqueid, delFlag, dbAction, strXml, allowoverride)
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
            ElseIf mode = "A" Then
                strtxnflag = "Y"
                ' FnApprove status codes: "1" applies the stored record, "2" is reported as P003
                ' and treated as success, "3", "4" and "5" map to P007, V040 and P008 and roll
                ' back. For any other code strMsgID, being a field, keeps whatever value it last
                ' held.
                StrLclRet = objuna.FnApprove(struniqueid, strmnuid, strScrMnVal, stropbrid, strCrtdBy, strCrtdDt)
                If StrLclRet(0) = "1" Then
                    Dim ApprTag, delFlag As String
                    delFlag = "N"
                    ApprTag = "Y"

                    ' Slot 1 holds a one-row table: its first cell is the stored screen XML, which
                    ' replaces ds. Every later column is added to ds's first table as a string
                    ' column on row 0, so ds must not already contain a column with any of those
                    ' names.
                    dssupd = objTDll.FnXMLToDS(StrLclRet(1), "")
                    ds1 = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0).Item(0), "")
                    ds = ds1.Copy
                    For intCol As Integer = 1 To dssupd.Tables(0).Columns.Count - 1
                        FnAssignToDS(ds, dssupd.Tables(0).Columns(intCol).ToString, dssupd.Tables(0).Rows(0).Item(intCol))
                    Next
                    objdal.ScrXmlSchema = ScrXmlSchema
                    strXml = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet = objdal.FuncBRS_sUpdInstBrEnt(struniqueid, delFlag, ApprTag, strXml, allowoverride)

                    ' Runs whatever FuncBRS_sUpdInstBrEnt returned, and its own result is not
                    ' checked; a rollback on a failed update still undoes it, because it shares
                    ' the same key.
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
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "PROCESS", objTDll.FNReadResource(strMsgID, "en-US", "MSG"), "")

                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                    objtxn.FuncCloseConnection(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                    objtxn.FuncCloseConnection(struniqueid)
                End If

                ' The reply is built after the commit or rollback and, after a "1", comes from the
                ' stored record now held in ds, not from the request.
                ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = stropbrid
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Return StrLclRet
            End If

        Catch ex As Exception
            objtxn.FuncRollbackTransaction(struniqueid)
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try


    End Function
    ''' <summary>
    ''' Loads the screen by mode. N and M run business-rule validation, then return a queued objuna
    ''' record if one exists, otherwise the detail grid from the database. G returns a draft, U a
    ''' queued record by key, H history by key, and V a view of the OBnkID record. A transaction is
    ''' opened, but this method never commits or rolls it back; Finally only closes the connection.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, ByVal blnAllowOverride As Boolean) As String()


        Try
            Dim scrMode As String
            Dim dtCAG As New DataTable
            Dim dTC01 As New DataTable

            colparam = New Collection
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, ScrXmlSchema)

            scrMode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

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

            strBnkID = ds.Tables("BRS_tOBBranches").Rows(0)("OBnkID")
            strScrMnVal = strBnkID
            strconn = objBbkConfig.GetCnStr
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
            objuna.FuncInitComp()
            If scrMode = "N" Or scrMode = "M" Then
                objBL.ScrXmlSchema = ScrXmlSchema
                objBL.ScrXmlCaption = ScrXmlCaption
                objdal.ScrXmlSchema = ScrXmlSchema
                objdal.ScrXmlCaption = ScrXmlCaption
                Dim strxmlBr As String
                strxmlBr = objTDll.FnDSToXML(ds)
                ' A "-1" from FnBrValidation lets the load go ahead; otherwise StrBrRet is
                ' returned with its slot 1 replaced by the request XML plus strerrmsg.
                StrBrRet = objBr.FnBrValidation(strmnuid, strxmlBr, scrMode, struniqueid, strlang, False, "", "", "", "", "")
                If StrBrRet(0) = "-1" Then
                    StrLRet = objuna.FnChkApprv(struniqueid, strmnuid)
                    ' A FnChkApprv result of "0" skips the objuna lookup and loads straight from
                    ' the table.
                    If Trim(StrLRet(0)) <> "0" Then
                        StrLRet = objuna.FnFetchFrmUnAuth(struniqueid, strmnuid, strScrMnVal, stropbrid)
                    Else
                        StrLRet(0) = "0"
                    End If
                        ' Status "6" returns the request with P010 in the user's language; slot 0
                        ' is not set on this path, so it keeps whatever the shared StrLclRet field
                        ' already held.
                        If StrLRet(0) = "6" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", objTDll.FNReadResource("P010", strlang, "MSG"), "")
                            StrLclRet(1) = strerrmsg
                            ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = stropbrid
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                        ElseIf StrLRet(0) <> "0" Then

                            ' Any other non-"0" status means objuna returned a stored record: the
                            ' first cell of its first table is screen XML, which replaces ds and
                            ' is returned with "-1".
                            dsreturn = objTDll.FnXMLToDS(StrLRet(1), "")
                            dss1 = objTDll.FnXMLToDS(dsreturn.Tables(0).Rows(0).Item(0), "")
                            ds = dss1
                            ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = stropbrid

                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            StrLclRet(0) = "-1"
                        Else


                            Dim strOBnkId, strDetXml As String
                            Dim dsdet As DataSet, dstot As String

                            strOBnkId = ds.Tables("BRS_tOBBranches").Rows(0)("OBnkID")

                            ' The grid rows for this OBnkID come back as a table named "Table",
                            ' renamed to ITEMDET so FnXMLInAttrFrmt produces the grid XML the
                            ' screen expects; an empty result leaves the request's grid XML as it
                            ' was.
                            strDetXml = objdal.FuncBRS_sSelInstBrEnt(struniqueid, strOBnkId, Nothing) 'TO get Details Grid 
                            dsdet = objTDll.FnXMLToDS(strDetXml, "")
                            If dsdet.Tables.Count > 0 Then

                                dsdet.Tables("Table").TableName = "ITEMDET"

                                dstot = objTDll.FnXMLInAttrFrmt(dsdet)

                                ds.Tables("TBLCONTROL").Rows(0)("GrdBRSOthBr_GrdXml") = dstot
                            End If
                            ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = stropbrid
                            StrLclRet(0) = "-1"
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If


                    Return StrLclRet
                Else
                    ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = stropbrid
                    StrBrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrBrRet
                End If
            ElseIf scrMode = "G" Then
                ' Slot 0 of the FnGetDraft result is returned unchanged whether or not a draft row
                ' exists.
                StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)
                dsdraft = objTDll.FnXMLToDS(StrLclRet(1), "")
                ' The stored draft's key and branch are replaced with those of the current
                ' request. When no draft row is found, "0" is returned with the request data.
                If dsdraft.Tables(0).Rows.Count > 0 Then
                    dsdraft = objTDll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0), "")
                    dsdraft.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    dsdraft.Tables("TBLCONTROL").Rows(0)("OprBrID") = stropbrid

                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsdraft, strerrmsg)
                    Return StrLclRet
                Else
                    ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = stropbrid
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If
            ElseIf scrMode = "U" Then

                ' Reads the objuna record at strPKID; the first cell of its first table is the
                ' screen XML returned to the client, with the caller's branch set.
                StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)
                dss = objTDll.FnXMLToDS(StrLclRet(1), "")
                dssnew = objTDll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0), "")
                ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, scrMode, stropbrid, "Y", "N")
                dssnew.Tables("TBLCONTROL").Rows(0)("OprBrID") = stropbrid
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dssnew, strerrmsg)
                Return StrLclRet

            ElseIf scrMode = "H" Then
                objBL.ScrXmlSchema = ScrXmlSchema
                ' History rows are looked up by strPKID; the first returned table is renamed
                ' TBLCONTROL, and the request's TBLCONTROLDEF and TBLOMTASK copies are added so
                ' the reply keeps its control data. An empty result returns "0" with the request.
                DsSel = objTDll.FnXMLToDS(objdal.FuncBRS_sSelInstBrEnt_H(struniqueid, strPKID), "")
                If DsSel.Tables.Count > 0 Then
                    dss = DsSel.Copy
                    dtCAG = ds.Tables("TBLCONTROLDEF").Copy
                    dss.Tables.Add(dtCAG)
                    dTC01 = ds.Tables("TBLOMTASK").Copy
                    dss.Tables.Add(dTC01)
                    dss.DataSetName = "DETAIL"
                    dss.Tables(0).TableName = "TBLCONTROL"
                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, scrMode, stropbrid, "Y", "N")
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                Else
                    StrLclRet(0) = "0"
                    ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = stropbrid
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
                Return StrLclRet
            ElseIf scrMode = "V" Then
                objBL.ScrXmlSchema = ScrXmlSchema
                objBL.ScrXmlCaption = ScrXmlCaption

                ' The view query is expected to return two tables: the header as "Table" and the
                ' grid rows as "Table1".
                DsSel = objTDll.FnXMLToDS(objdal.FuncBRS_sViewInstBnkEnt(struniqueid, strBnkID, strPrdID), "")

                If DsSel.Tables.Count > 0 Then
                    dss = DsSel.Copy
                    dss.Tables(0).TableName = "TBLCONTROL"
                    dss.DataSetName = "DETAIL"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTDll.FNReadResource("P001", "en-US", "MSG"), "")
                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, scrMode, stropbrid, "Y", "N")

                    ' Reshapes the view result into screen form. The header table becomes
                    ' BRS_tOBBranches, the grid rows become ITEMDET and are serialized into a new
                    ' one-row TBLCONTROL table whose other grid fields are blank, and ITEMDET is
                    ' then removed.
                    Dim dsTEMP1 As New DataSet
                    Dim dtTEMP1 As New DataTable
                    Dim dtTEMP2 As New DataTable
                    Dim drTEMP1 As DataRow
                    Dim structitem As String
                    dtTEMP2.Columns.Add("GrdBRSOthBr_GrdXml", Type.GetType("System.String"))
                    dtTEMP2.Columns.Add("GrdBRSOthBr_TotXml", Type.GetType("System.String"))
                    dtTEMP2.Columns.Add("GrdBRSOthBr_DelRows", Type.GetType("System.String"))
                    dtTEMP2.Columns.Add("GrdBRSOthBr_GridRecCnt", Type.GetType("System.String"))
                    dtTEMP2.Columns.Add("OBBrID", Type.GetType("System.String"))
                    dtTEMP2.Columns.Add("OBBrName", Type.GetType("System.String"))
                    dtTEMP2.Columns.Add("MICRNo", Type.GetType("System.String"))
                    dtTEMP2.Columns.Add("SeqNo", Type.GetType("System.String"))
                    dtTEMP2.Columns.Add("OprBrID", Type.GetType("System.String"))
                    drTEMP1 = dtTEMP2.NewRow
                    dtTEMP2.Rows.Add(drTEMP1)
                    dss.Tables("TBLCONTROL").TableName = "BRS_tOBBranches"
                    dss.Tables("Table1").TableName = "ITEMDET"
                    dtTEMP1 = dss.Tables("ITEMDET").Copy
                    dsTEMP1.DataSetName = "NewDataSet"
                    dsTEMP1.Tables.Add(dtTEMP1)
                    structitem = objTDll.FnXMLInAttrFrmt(dsTEMP1)
                    dtTEMP2.Rows(0)("GrdBRSOthBr_GrdXml") = structitem
                    dtTEMP2.Rows(0)("GrdBRSOthBr_TotXml") = ""
                    dtTEMP2.Rows(0)("GrdBRSOthBr_DelRows") = ""
                    dtTEMP2.Rows(0)("GrdBRSOthBr_GridRecCnt") = ""
                    dtTEMP2.Rows(0)("OBBrID") = ""
                    dtTEMP2.Rows(0)("OBBrName") = ""
                    dtTEMP2.Rows(0)("MICRNo") = ""
                    dtTEMP2.Rows(0)("SeqNo") = ""
                    dtTEMP2.Rows(0)("OprBrID") = ""
                    ' dtTEMP2 has no name, so the DataSet gives it the first free default name.
                    ' Because "Table1" was renamed to ITEMDET just above, that name is "Table1",
                    ' and that is why the next lines rename "Table1" to TBLCONTROL.
                    dss.Tables.Add(dtTEMP2)
                    dss.Tables.Remove("ITEMDET")
                    dss.Tables("Table1").TableName = "TBLCONTROL"

                    dtCAG = ds.Tables("TBLCONTROLDEF").Copy
                    dss.Tables.Add(dtCAG)
                    dTC01 = ds.Tables("TBLOMTASK").Copy
                    dss.Tables.Add(dTC01)
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                Else
                    StrLclRet(0) = "0"
                    ' With no view rows, slot 0 is "0" and the request comes back with P019 in the
                    ' user's language.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")


                    StrLclRet(1) = strerrmsg
                    ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = stropbrid
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                End If
                Return StrLclRet

            End If

        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function
    ''' <summary>
    ''' Has no body, so callers always receive Nothing.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, ByVal blnAllowOverride As Boolean) As String()
    End Function
    ''' <summary>
    ''' Returns list data for strPurpose as XML from ObjWELNONO.FnRtnListItem, passing two new empty
    ''' collections; it parses the request only to build struniqueid and opens no transaction here.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim dsList As New DataSet
        Dim strOut As String
        Dim ItemList2, ItemList1 As New Collection 'General
        Try

            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, strerrmsg, ScrXmlSchema)
            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")

            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")

            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strmnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            ' This local hides the stropbrid field, so the field keeps its value from earlier
            ' calls.
            Dim stropbrid As String
            stropbrid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")


            struniqueid = strmnuid & strCrtdBy & strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")
            ObjWELNONO.FuncInitComp()
            dsList = ObjWELNONO.FnRtnListItem(struniqueid, strPurpose, ItemList1, ItemList2)

            strOut = objTDll.FnDSToXML(dsList)
            Return strOut
        Catch ex As Exception

            Throw
        Finally
            dsList = Nothing
        End Try


    End Function
    ''' <summary>
    ''' Sets evTASKNAME from the IsParent flag in row 0 of the request's first table and echoes the
    ''' request back as {"-1", XML} in the shared StrRet field; ctrlname and Eventname do not change
    ''' the result.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal blnAllowOverride As Boolean) As Object

        objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, strerrmsg, ScrXmlSchema)
        If ds.Tables(0).Rows(0).Item("IsParent") = True Then
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevel D")
        Else
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevelEn")
        End If

        StrRet(0) = "-1"
        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
        Return StrRet
    End Function
    Public Property ScrXmlCaption() As String
        Get
            ScrXmlCaption = _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property

    ''' <summary>
    ''' Schema passed to each FuncGetXMLString call and copied onto objBL and objdal before they are
    ''' used, so it has to be set before any public method runs.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            ScrXmlSchema = _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property
 Private _ParentScrId As String
    Public Property ParentScrId() As String
        Get
            ParentScrId = _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property
 Private _ParentMnuId As String
    ''' <summary>
    ''' When non-empty, FnSetToDB queues a record under this menu id with ParentXML before queuing
    ''' this screen's own record.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            ParentMnuId = _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property

    Private _ParentXML As String
    Public Property ParentXML() As String
        Get
            ParentXML = _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property
    ''' <summary>
    ''' Adds ItmName as a new string column on the first table and sets it on row 0. The table must
    ''' already have a row 0, and a column with that name must not exist yet, since Columns.Add
    ''' throws on a duplicate name. Every exception is rethrown.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function
End Class
End Namespace
