Imports TTDataAccess.FRW
Imports TTDataAccess.FRW.TTDataAccess

Namespace OM_BRS
Public Class OM_BRSReoncilation
    ''' <summary>
    ''' StrErrMsg starts as an empty message envelope; each FuncAppendMessage call returns it with
    ''' one more message added, and every reply XML is built with it. No method in this class sets
    ''' it back to the empty envelope.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>", _ScrXmlSchema As String, _ScrXmlCaption As String
    Dim strscreenxml, strconn, strunqid As String
    ''' <summary>
    ''' strmode holds the operation tag read from the request's event row, and each public method
    ''' branches on it. StrRet and StrLclRet are shared result arrays in which element 0 is a status
    ''' code and element 1 is reply XML.
    ''' </summary>
    Dim StrRet(2), strdraft, strstatus, StrLclRet(2), StrLclBR(2) As String, strmode, strCrtdBy, strDtTime As String, strScrChangXML, strScrMVal, strScrID, strUsrID As String, strKyFlds, strPKID, strTblName As String, strid, strMsgID, strlinkid, stropbrid As String, strdispfld As String = ""
    ''' <summary>
    ''' colnEntVar is filled when the request is parsed and is handed to every FuncSetXMLString
    ''' call. TxnFlag is True while a transaction is open; the Finally blocks roll back whenever it
    ''' is still True, so each commit or rollback path must clear it.
    ''' </summary>
    Dim colnEntVar() As Collection, dsnew As New DataSet, dsobj As New DataSet, dsapp As New DataSet, dsby As New DataSet, dsdraft As New DataSet, ds As New DataSet, dsHis As New DataSet, dssel As New DataSet, dsun As New DataSet, dt As New DataTable, strtxnflag As String, TxnFlag As Boolean
    Dim StrMsgParam As String, strerrmsg1, strMnuID, strxml, strxml2 As String, strBrID, strPrdID, strAcctID, strScrMnVal As String
    Dim strmsgparam1, strmsgparam2, strerrmsgBR As String, strlogtime As String
    Dim objdal As New WELNONO.DAL_BRS.DAL_BRSReoncilation
    Dim objxmlmsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objsys As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objtheysdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' objDATxn owns the connection and transaction, both keyed by strunqid, which the other
    ''' collaborators also receive as their first argument.
    ''' </summary>
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objthedll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objconfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objbl As New WELNONO.BL_BRS.BL_RefinanceMst
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim strLang As String
    Dim objbr As New WELNONO.BRValidation.ClsBRValidation

    ''' <summary>
    ''' Parses the request, opens a connection and branches on strmode to load data for the screen,
    ''' returning a status in element 0 and reply XML in element 1. The local StrRet hides the class
    ''' field of the same name, so this method leaves the field that FnSetToDB returns untouched.
    ''' The connection is closed in Finally on every exit, including exceptions.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim Dssel1 As DataSet, strtest As String()
            Dim StrMsgParam As String, strRefiID As String, strEligiId As String
            Dim StrRet(2) As String
            ' Must run first: it sets strmode, strunqid, strconn, strscreenxml, strPKID and dsobj,
            ' all of which the branches below depend on.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)

            Me.objDATxn.FuncCreateConnection(strunqid, strconn)

            Select Case strmode
                Case "N"
                    'Make the InitXMLStr
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' A validation result of "-1" lets the fetch go ahead; any other code takes
                    ' the Else path, which returns status "1" with the V023 message.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    StrRet = StrLclRet

                    ds = objthedll.FnXMLToDS(strscreenxml)
                    If StrLclRet(0) = "-1" Then
                        Dim strbrid, strfromdate, strtodate, strtxntype As String
                        ' Branch, date range and transaction type come from the first SAM_tClaim
                        ' row of the screen, so that table must exist and have a row, or an
                        ' exception reaches the caller.
                        strbrid = ds.Tables("SAM_tClaim").Rows(0).Item("Brid").ToString
                        strfromdate = ds.Tables("SAM_tClaim").Rows(0).Item("Fromdate").ToString
                        strtodate = ds.Tables("SAM_tClaim").Rows(0).Item("Todate").ToString
                        strtxntype = ds.Tables("SAM_tClaim").Rows(0).Item("Txntype").ToString
                        StrRet = objdal.FnFetchBRS(strunqid, strbrid, strfromdate, strtodate, strtxntype)
                        ' Merge adds the fetched tables to the screen data set, so the reply
                        ' carries both the screen fields and the fetched rows.
                        ds.Merge(objthedll.FnXMLToDS(StrRet(1)))
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrLclRet(1))
                        StrRet(0) = "-1" '400
                        ' This second assignment, built with the accumulated messages, is the
                        ' value the caller receives.
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    Else
                        StrMsgParam = "Record"
                        strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")

                        ' The literal "Record" is formatted into the V023 resource text before the
                        ' message is appended.
                        StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", StrMsgParam, "")
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "1" '406
                        StrRet(1) = XMLStr
                    End If
                Case "M"
                    'Validate using the Row Version No
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    ' In modify mode the screen data is validated again after being re-serialized
                    ' with the current messages.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)

                    If StrLclRet(0) = "-1" Then
                        strRefiID = ds.Tables("SAM_tClaim").Rows(0).Item("RefiID")
                        strEligiId = ds.Tables("SAM_tClaim").Rows(0).Item("EligiId")
                        ' Looks up the claim master by RefiID and EligiId. On "-1", RefiAc,
                        ' ClaimNo and ClaimAmt from the first returned row overwrite the screen
                        ' row.
                        strtest = objdal.FnLngetClaimMst(strunqid, strRefiID, strEligiId)

                        Dim Dssel As New DataSet, DtSel As New DataTable
                        If strtest(0) = "-1" Then
                            Dssel1 = objthedll.FnXMLToDS(strtest(1))
                            ds.Tables("SAM_tClaim").Rows(0)("RefiAc") = Dssel1.Tables(0).Rows(0)("RefiAc")
                            ds.Tables("SAM_tClaim").Rows(0)("ClaimNo") = Dssel1.Tables(0).Rows(0)("ClaimNo")
                            ds.Tables("SAM_tClaim").Rows(0)("ClaimAmt") = Dssel1.Tables(0).Rows(0)("ClaimAmt")

                            StrRet(0) = "-1"
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Else
                            StrRet(0) = "1"
                            ' A failed lookup is reported as V017 with status "1", and the screen
                            ' is returned unchanged.
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"))
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            Return StrRet


                        End If
                        Return StrRet
                    ElseIf StrLclRet(0) = "0" Then
                        ' A validation code of "0" means element 1 already holds the validator's
                        ' message XML, which becomes the message block of the reply.
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet
                    End If
                    ' Reached only when validation returned neither "-1" nor "0". It asks whether
                    ' a pending unauthorized copy exists for this menu, screen key and operating
                    ' branch.
                    StrRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                    If StrRet(0) = "6" Then
                        '6 = UnAuth screen doesnot exists give fetch from DB
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", strLang, "MSG"))
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    ElseIf Not StrRet(0) = "0" Then
                        ''' 1 = UnAuth screen exists show UnAuth data
                        dsun = objthedll.FnXMLToDS(StrRet(1))
                        ' The pending copy is stored nested: the first cell of the first table
                        ' holds the XML of the saved screen, so it is parsed twice. The copy is
                        ' returned only if that inner first table has rows; otherwise the method
                        ' ends with StrRet as the lookup left it.
                        ds = objthedll.FnXMLToDS(dsun.Tables(0).Rows(0)(0))
                        If ds.Tables(0).Rows.Count > 0 Then
                            objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            Return StrRet
                        End If
                    End If

                Case "U"
                    Dim strUnAuthXML As String, StrUnAuthRet As String()

                    ' The pending record is located by the HDU_PK_ID key of TBLCONTROLDEF, and its
                    ' nested screen XML is unpacked as in modify mode. Note that dsobj is replaced
                    ' by the outer result here.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    StrUnAuthRet = objuna.FnGETUnAuth(strunqid, strPKID)
                    dsobj = objthedll.FnXMLToDS(StrUnAuthRet(1))
                    dsun = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0))
                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                    strUnAuthXML = objxmlmsg.FuncSetXMLString(colnEntVar, dsun, StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = strUnAuthXML

                Case "V"
                    Dim dtbr As New DataTable
                    '-- Mandatory validations done in schemavalidation function
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption

                    ' In view mode, validation runs on the parsed request itself (dsobj) rather
                    ' than on the re-read screen XML.
                    StrLclRet = objbl.FnRecValdtn(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))

                    If StrLclRet(0) = "0" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If

                    '-- Check whether the record alredy exists

                    Dim strvalflds As String()
                    strBrID = dsobj.Tables("SAM_tClaim").Rows(0)("Brid")
                    strPrdID = dsobj.Tables("SAM_tClaim").Rows(0)("RefiID")
                    strAcctID = dsobj.Tables("SAM_tClaim").Rows(0)("RefiAc")
                    ' Looks up the record by branch, RefiID and RefiAc. Any status other than "1"
                    ' counts as found.
                    strvalflds = objdal.Fngetdata(strunqid, strBrID, strPrdID, strAcctID)
                    If strvalflds(0) <> "1" Then
                        dssel = objthedll.FnXMLToDS(strvalflds(1))
                        ' The control table is copied because a DataTable can belong to only one
                        ' DataSet; adding the original to dssel would throw.
                        dtbr = dsobj.Tables("TBLCONTROLDEF").Copy()
                        dssel.Tables.Add(dtbr)
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, "Y", "N", "N")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dssel, StrErrMsg)
                        ' The integer -1 is stored as the string "-1" through implicit conversion,
                        ' which matches the success code tested elsewhere.
                        StrRet(0) = -1
                        Return StrRet
                    Else
                        StrRet(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"))
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrRet
                    End If
                Case "H"
                    Dim StrHisRet As String()

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    ' Reads the history rows for the record key; status "1" means none were found
                    ' and produces the P019 message.
                    StrHisRet = objdal.FnGetHist(strunqid, strPKID)

                    If StrHisRet(0) <> "1" Then
                        dsHis = objthedll.FnXMLToDS(StrHisRet(1))
                        ' The first history table is renamed to SAM_tClaim, the main-table name
                        ' the other branches use, before the control table copy is attached.
                        dsHis.Tables(0).TableName = "SAM_tClaim"
                        dt = dsobj.Tables("TBLCONTROLDEF").Copy()
                        dsHis.Tables.Add(dt)
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsHis, StrErrMsg)
                        StrRet(0) = -1
                        Return StrRet
                    Else
                        StrRet(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"))
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrRet
                    End If

                Case "G"
                    Dim DSDraft1 As New DataSet
                    Dim StrDraftRet As String()
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    ' The draft is fetched by key, and its nested screen XML is unpacked. The key
                    ' is then written back into the draft's TBLCONTROLDEF, so the reply carries
                    ' the key the draft was loaded by.
                    StrDraftRet = objdraft.FnGetDraft(strunqid, strPKID)
                    dsdraft = objthedll.FnXMLToDS(StrDraftRet(1))
                    DSDraft1 = objthedll.FnXMLToDS(dsdraft.Tables(0).Rows(0)(0))
                    DSDraft1.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, DSDraft1, StrErrMsg)
                    StrRet(0) = -1


            End Select

            ' A mode matching no Case returns the array with its elements unset.
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

    ''' <summary>
    ''' Returns the next sequence value for the purpose and branch without advancing it, or Nothing
    ''' when the first table has no row. It reads Tables(0) without first checking the table count.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim strcode As String
        Dim dsid As New DataSet
        Dim dsAutoGen As New DataSet
        Try
            With objSeqGen
                dsid = objthedll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                If dsid.Tables(0).Rows.Count > 0 Then
                    strcode = dsid.Tables(0).Rows(0).Item("Value")
                    Return strcode
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Reads the next value and then records it through SetNextValue. If SetNextValue reports
    ''' Changed other than "0", its own Value wins: a read of "0005" answered with Changed "1" and
    ''' Value "0006" returns "0006", while Changed "0" returns "0005". With no table or no row, the
    ''' result is Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim strcode As String
        Dim dsid As New DataSet
        Dim dsAutoGen As New DataSet

        Try
            With objSeqGen
                dsid = objthedll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))

                If dsid.Tables.Count > 0 Then
                    If dsid.Tables(0).Rows.Count > 0 Then
                        strcode = dsid.Tables(0).Rows(0).Item("Value")
                        dsAutoGen = objthedll.FnXMLToDS(.SetNextValue(strUnqID, strcode, strPurpose, "", strBrID))
                        If dsAutoGen.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            strcode = dsAutoGen.Tables(0).Rows(0).Item("Value")
                        End If
                        Return strcode
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Writes the screen according to strmode: save, submit for authorization, approve, store or
    ''' update a draft, or reject. Unlike FnFetchFrmDB, it uses the class fields StrRet and
    ''' StrLclRet. Every transaction uses RepeatableRead, and the Finally block rolls back any
    ''' transaction still flagged open, including one left open by a failure path below.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try

            Dim dsLcl As New DataSet, strBRSXml As String, strHdrOprTag As String = "-1", strFormID As String
            Dim StrDelRet As String(), TblName As String, strDSXml As String
            Dim strtest As String()
            ' Success is the default status; the branches overwrite it only on failure.
            StrRet(0) = "-1"

            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            Me.objDATxn.FuncCreateConnection(strunqid, strconn)

            Select Case strmode
                Case "NC", "GC"
                    Dim strrecexists As String = "N", strcopytype, strCreatebybr As String
                    strcopytype = "Y"
                    ds = objthedll.FnXMLToDS(strscreenxml)

                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    'Perform validations on the Screen
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)

                    dsnew = ds.Copy
                    ' Remove throws if either control table is missing, so both must be present in
                    ' the screen data.
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    strBRSXml = objthedll.FnDSToXML(ds)
                    Dim Ldt_Setauto As New DataSet

                    If StrLclRet(0) = "-1" Then



                        Me.objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                        TxnFlag = True

                        ' The approval-check result is stored in StrRet, but this branch returns
                        ' StrLclRet, so that value does not reach the caller from here.
                        StrRet = objuna.FnChkApprv(strunqid, strMnuID)

                        ' A non-"-1" save result sets strHdrOprTag to "0", which later forces a
                        ' rollback. The success message is always read in en-US, not in the user's
                        ' language.
                        StrLclRet = objdal.FnSaveBRS(strunqid, strBRSXml, strUsrID, strDtTime)
                        If StrLclRet(0) <> "-1" Then
                            strHdrOprTag = "0"
                        Else
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objthedll.FNReadResource("P020", "en-US", "MSG"))
                        End If
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        ' Element 0 is reset to "-1" so that, in GC mode, the draft deletion
                        ' result alone can overwrite it. The commit decision rests on
                        ' strHdrOprTag.
                        StrLclRet(0) = "-1"

                        If strmode = "GC" Then
                            ' In GC mode the draft is deleted inside the same transaction, so a
                            ' failed deletion also rolls back the save.
                            StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                            If StrLclRet(0) <> "-1" Then
                                strHdrOprTag = "0"
                            End If
                        End If

                        If strHdrOprTag = "-1" Then
                            Me.objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "-1"
                        Else
                            Me.objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "0"
                            ' Outcome of this branch: "-1" after commit, "0" after rollback, "1"
                            ' when validation returned "1" (V023), otherwise the validator's own
                            ' code with its messages.
                            StrLclRet(0) = "0"
                        End If
                    ElseIf StrLclRet(0) = "1" Then

                        StrMsgParam = "Record"
                        strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                        StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", StrMsgParam)
                        StrLclRet(0) = "1"
                    Else
                        StrErrMsg = StrLclRet(1)
                    End If

                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet

                Case "MC"
                    Dim strMods As Integer = 0, strrecexists As String = "Y", strcopytype, intauth As Integer
                    Dim strValXml As String

                    strBRSXml = objthedll.FnDSToXML(ds)
                    strBRSXml = strBRSXml.Replace("&lt;", "<")
                    strBRSXml = strBRSXml.Replace("&gt;", ">")
                    strBRSXml = strBRSXml.Replace("&amp;gt;", ">")
                    strBRSXml = strBRSXml.Replace("&amp;lt;", "<")
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    strValXml = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    'Perform validations on the Screen
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' The screen is validated twice: once on the re-serialized screen XML and once
                    ' on the raw request. Only the second result, in StrLclRet, decides what
                    ' happens next.
                    strtest = objbl.FnRecValdtn(strunqid, strValXml)
                    strscreenxml = objthedll.FnDSToXML(ds)
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    If StrLclRet(0) = "-1" Then
                        Me.objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                        TxnFlag = True
                        StrRet = objuna.FnChkApprv(strunqid, strMnuID)
                        ' Stores the re-serialized screen as a pending unauthorized copy for this
                        ' menu, screen key and operating branch. A non-"-1" result sets
                        ' strHdrOprTag to "0", which triggers a rollback.
                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                        If StrLclRet(0) = "-1" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strLang, "MSG"))
                        Else
                            strHdrOprTag = "0"
                        End If
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrLclRet(0) = "-1"
                    Else
                        ' A failed validation starts no transaction, so the "1" outcome below
                        ' neither commits nor rolls back.
                        strHdrOprTag = "1"
                    End If

                    If strmode = "GC" Then
                        StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                        If StrLclRet(0) <> "-1" Then
                            strHdrOprTag = "0"
                        End If
                    End If

                    ' Outcomes: "-1" commits, "1" returns the validation failure, and any other
                    ' value rolls back with status "0".
                    If strHdrOprTag = "-1" Then
                        Me.objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "-1"
                    ElseIf strHdrOprTag = "1" Then
                        StrRet(0) = "1"
                    Else
                        Me.objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        StrRet(0) = "0"
                    End If

                Case "A"
                    Dim Ldt_Dsapp As New DataSet, DsRef As New DataSet _
                       , strcopytype As String, strtranname As String, strfmtID As String
                    Dim StrApprRet As String()
                    Dim strerrmsgBR As String

                    Dim strVld As String()
                    strcopytype = "N"
                    Dim intAccess As Integer = 1
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    dsnew = ds.Copy
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    ' The transaction opens before approval, so the approval, the claim insert and
                    ' the deletion of the pending copy commit or roll back together.
                    Me.objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                    TxnFlag = True

                    'Approve the Record to RefinanceMst Table
                    StrApprRet = objuna.FnApprove(strunqid, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)
                    If StrApprRet(0) = "1" Then
                        Ldt_Dsapp = objthedll.FnXMLToDS(StrApprRet(1))
                        ' The approved screen is nested in the first cell of the approval row. It
                        ' is unpacked, and then the remaining columns, from index 1 upward, are
                        ' appended to its first table. For example, an approval row with columns
                        ' payload, X and Y adds string columns X and Y, holding row 0's values.
                        DsRef = objthedll.FnXMLToDS(Ldt_Dsapp.Tables(0).Rows(0)(0))
                        ds = DsRef.Copy
                        Dim StrX As Integer
                        For StrX = 1 To Ldt_Dsapp.Tables(0).Columns.Count - 1
                            FnAssignToDS(ds, Ldt_Dsapp.Tables(0).Columns(StrX).ToString, CStr(Ldt_Dsapp.Tables(0).Rows(0).Item(StrX)))
                        Next
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        strDSXml = objthedll.FnDSToXML(ds)
                        StrLclRet = objdal.FnInsClaim(strMnuID, strunqid, strDSXml, strDtTime, strUsrID, AllowOverride, strcopytype, intAccess, strmode, strLang)
                        StrDelRet = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)

                        ' The commit requires both the claim insert and the deletion of the
                        ' pending copy to return "-1"; otherwise both are rolled back.
                        If (StrLclRet(0) = "-1") And (StrDelRet(0) = "-1") Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                        Else
                            Me.objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "0"
                        End If
                        If StrLclRet(0) = "-1" And StrDelRet(0) = "-1" Then
                            strerrmsgBR = "P003"
                        Else
                            strerrmsgBR = "E014"
                        End If
                    ElseIf StrApprRet(0) = "2" Then
                        strerrmsgBR = "P003"
                    ElseIf StrApprRet(0) = "3" Then
                        strerrmsgBR = "P009"
                    ElseIf StrApprRet(0) = "4" Then
                        strerrmsgBR = "P010"
                    ElseIf StrApprRet(0) = "5" Then
                        strerrmsgBR = "P007"
                    End If
                    If StrApprRet(0) <> "1" Then StrRet(0) = "0"
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strerrmsgBR, "PROCESS", objthedll.FNReadResource(strerrmsgBR, strLang, "MSG"))
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                Case "NF"
                    Me.objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                    TxnFlag = True
                    ' Stores the current screen as a new draft; "-1" commits with the P005
                    ' message, and anything else rolls back with Err001.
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
                        Me.objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        Me.objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If
                Case "GF"

                    ' The shared data set is reset to an empty one, so the reply built in this
                    ' branch carries only the messages.
                    ds = New DataSet
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    Me.objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                    TxnFlag = True
                    ' Overwrites the draft identified by HDU_PK_ID with the current screen XML,
                    ' under the same commit and rollback rule as a new draft.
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
                        Me.objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        Me.objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If

                Case "R"
                    Dim strLogTag As String = "R", intAccess As Integer = 1
                    Me.objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                    TxnFlag = True
                    ' Rejects the pending copy. On "-1" only element 1 is reassigned, so the inner
                    ' test still sees "-1" and commits. On failure the status becomes "0", and the
                    ' open transaction is rolled back in Finally.
                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    strDSXml = objthedll.FnDSToXML(ds)

                    objdal.ScrXmlSchema = _ScrXmlSchema
                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"))
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        If StrLclRet(0) = "-1" Then
                            Me.objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                            StrLclRet(0) = "-1"
                        Else
                            Me.objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                        End If

                    Else
                        StrRet(0) = "0"
                    End If
            End Select
            ' Every branch that reaches this point replaces element 1 with the parsed request
            ' (dsobj) plus all appended messages. NC and GC have already returned above.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

            StrRet(1) = StrLclRet(1)
            Return StrRet

        Catch ex As Exception
            Throw
        Finally

            If TxnFlag = True Then Me.objDATxn.FuncRollbackTransaction(strunqid)
            Me.objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function

    ''' <summary>
    ''' Deletes the record only when strmode is "D"; any other mode just echoes the request with
    ''' element 0 taken from StrLclRet. The AssetCode column is read from the data table before the
    ''' mode is checked, so it must exist in every call.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal blnAllowOverride As Boolean = False)
        Try
            Dim remarks, narr As String, dsDel As DataSet, deleteflag As Boolean
            Dim INtAct As Integer
            Dim StrRet(2) As String, strtest As String
            deleteflag = False

            FnAssgnEvToStr(strXML, colnEntVar, dsobj)

            Dim strcode As String = dsobj.Tables(strTblName).Rows(0).Item("AssetCode")

            If strmode = "D" Then
                Me.objDATxn.FuncCreateConnection(strunqid, strconn)
                Me.objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                TxnFlag = True

                ds = objthedll.FnXMLToDS(strscreenxml)
                Dim strDSXml As String = objthedll.FnDSToXML(ds)
                objdal.ScrXmlSchema = _ScrXmlSchema
                strtest = "Y"
                ' The delete runs inside the transaction. Only "-1" appends P004 and commits; any
                ' other result leaves the transaction to the rollback in Finally.
                StrLclRet = objdal.FndeleteAst(strunqid, strScrID, strScrMVal, strtest, deleteflag)
                If StrLclRet(0) = "-1" Then
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"))
                    StrLclRet(1) = StrErrMsg
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                    If StrLclRet(0) = "-1" Then
                        Me.objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        StrLclRet(0) = "-1"
                    Else
                        Me.objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                    End If

                End If

            End If
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(0) = StrLclRet(0)
            StrRet(1) = StrLclRet(1)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' The connection is closed here even when it was never opened, because the mode was
            ' not "D".
            If TxnFlag = True Then Me.objDATxn.FuncRollbackTransaction(strunqid)
            Me.objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function
    ''' <summary>
    ''' Adds a string column to the first table and sets it in row 0. A column name that already
    ''' exists makes Columns.Add throw, and the table must already have a row.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Must be set before any public method is called: it is passed to the parser and copied into
    ''' objbl and objdal before validation and data access.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property

    Private _ParentScrId As String
    Public Property ParentScrId() As String
        Get
            Return Me._ParentScrId
        End Get
        Set(ByVal value As String)
            Me._ParentScrId = value
        End Set
    End Property
    Private _ParentMnuId As String
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property
    Private _ParentXML As String
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property
    ''' <summary>
    ''' Parses the request twice: first with the schema, into colnEntVar and DS, and then again for
    ''' the event row. It copies the event fields into the class fields that every public method
    ''' relies on. Because DS is passed ByRef, the caller's dsobj is replaced with the parsed
    ''' screen.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            DS = New DataSet : Dim Eventds As New DataSet
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strXML, Eventds, DS, StrErrMsg)
            strScrID = Eventds.Tables(0).Rows(0).Item("evScrId")
            strUsrID = Eventds.Tables(0).Rows(0).Item("evUsrId")
            strmode = Eventds.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = Eventds.Tables(0).Rows(0).Item("evMnuId")
            strlogtime = Eventds.Tables(0).Rows(0).Item("evLogTime")
            strDtTime = Eventds.Tables(0).Rows(0).Item("evDateTime")
            strLang = Eventds.Tables(0).Rows(0).Item("evUsrBrwLang")
            ' The second table is taken as the data table and the first as the header table, so
            ' the order of tables in the request matters.
            strTblName = DS.Tables(1).TableName
            Dim h As String
            h = DS.Tables(0).TableName
            ' Joins user id, screen id and date-time without separators; for example, "U1", "S9"
            ' and "T1" give the connection key "U1S9T1".
            strunqid = strUsrID & strScrID & strDtTime
            strconn = objconfig.GetCnStr
            ' The screen key joins the data table's OprBrID and the header table's Brid with a
            ' pipe, as in "01|02". It is used to locate pending copies and drafts.
            strScrMVal = (DS.Tables(strTblName).Rows(0).Item("OprBrID") & "|" & DS.Tables(h).Rows(0).Item("Brid"))
            strscreenxml = objthedll.FnDSToXML(DS)
            ' A request without a TBLCONTROLDEF row raises an exception here, so every mode needs
            ' that table.
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            stropbrid = Eventds.Tables(0).Rows(0).Item("evBrId")

        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Like FnGetAutoNum, but it checks the table count first and takes an optional branch that
    ''' defaults to the empty string. It returns Nothing when there is no value.
    ''' </summary>
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Dim strcode As String
        Dim dsid As New DataSet
        Dim dsAutoGen As New DataSet
        Try
            With objSeqGen
                dsid = objthedll.FnXMLToDS(.GetNextValue(strunqid, strPurpose, strBrID))
                If dsid.Tables.Count > 0 Then
                    If dsid.Tables(0).Rows.Count > 0 Then
                        strcode = dsid.Tables(0).Rows(0).Item("Value")
                        Return strcode
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            ds = New DataSet
            ObjWELNONO.FuncInitComp()
            ' Uses the strunqid left by the last parsed request on this instance. The incoming
            ' strxml value is ignored and overwritten with the list XML.
            ds = ObjWELNONO.FnRtnListItem(strunqid, strPurpose)
            strxml = objthedll.FnDSToXML(ds)
            Return strxml
        Catch ex As Exception
            Throw
        End Try

    End Function
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Dim strcode As String
        Dim dsid As New DataSet
        Dim dsAutoGen As New DataSet
        Try
            With objSeqGen
                ' Offers strCurVal to the sequence, leaving the omitted fourth argument at its
                ' default. If Changed is not "0" the sequence's value is returned, otherwise
                ' strCurVal: offering "0005" with Changed "1" and Value "0007" returns "0007".
                dsAutoGen = objthedll.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, , strBrID))
                If dsAutoGen.Tables(0).Rows(0).Item("Changed") <> "0" Then
                    strcode = dsAutoGen.Tables(0).Rows(0).Item("Value")
                Else
                    strcode = strCurVal
                End If
                Return strcode
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim DS As New DataSet, strRetVal(2) As String
            ' Opens no connection. It parses the request into a data set named DETAIL and always
            ' reports "-1".
            DS.DataSetName = "DETAIL"
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
            ' The operating branch on TBLCONTROL is preset from the evBrId entry of the event
            ' collection, so TBLCONTROL must have a row.
            DS.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            strRetVal(0) = "-1"
            strRetVal(1) = objxmlmsg.FuncSetXMLString(colnEntVar, DS, StrErrMsg)
            Return strRetVal
        Catch ex As Exception
            Throw
        End Try
    End Function
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As Boolean = False)

        Try
            ' The request is parsed into the shared data set before FnAssgnEvToStr runs. Its
            ' serialized form has escaped angle brackets restored, including double-escaped ones,
            ' before being passed to the claim-detail calls.
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            Dim strxml As String
            Dim Dspipe As New DataSet, Dsax1 As New DataSet, Dss As New DataSet
            objdal.ScrXmlSchema = _ScrXmlSchema
            strxml = objthedll.FnDSToXML(ds)
            strxml = strxml.Replace("&lt;", "<")
            strxml = strxml.Replace("&gt;", ">")
            strxml = strxml.Replace("&amp;gt;", ">")
            strxml = strxml.Replace("&amp;lt;", "<")
            FnAssgnEvToStr(xmlstr, colnEntVar, dsobj)
            strconn = objconfig.GetCnStr
            ' The connection needs the strunqid and strconn set by FnAssgnEvToStr above, so that
            ' call must come first.
            objDATxn.FuncCreateConnection(strunqid, strconn)

            If ctrlname = "BTNClaimProcess" And Eventname = "ServerClick" Then

                ' Each claim-process button maps any result other than "-1" to status "0".
                StrRet = objdal.FnFetchClaimDetl(strunqid, strxml)
                If StrRet(0) = "-1" Then
                    StrRet(0) = "-1" '407
                Else
                    StrRet(0) = "0" '404
                End If

            End If


            If ctrlname = "BTNClaimProcess_new" And Eventname = "ServerClick" Then
                StrRet = objdal.FnFetchClaimDetl_new(strunqid, strxml)
                If StrRet(0) = "-1" Then
                    StrRet(0) = "-1" '407
                Else
                    StrRet(0) = "0" '404
                End If

            End If

            ' Element 1 is always rebuilt from the parsed request and accumulated messages,
            ' replacing what the claim-detail call returned there.
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function
    ''' <summary>
    ''' Copied into objbl alongside ScrXmlSchema before each record validation.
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
