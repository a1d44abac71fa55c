' Loads a branch's records for a chosen purpose and value date into a grid, along with their total
' amount and record count. On a confirmed submit it updates that branch's status inside one
' database transaction. FnFetchFrmDB and FnSetToDB first parse the request XML through
' FnAssgnEvToStr, which fills the class fields (mode, user, language, connection key) that every
' later step reads. Each returns a string array whose index 0 is a status, "-1" for done and "0"
' for stopped, and whose index 1 is the rebuilt screen XML carrying any appended messages. The
' connection opened under strunqid is closed in each method's Finally block.
Imports WELNONOFRW
Imports WELNONO.BRS_DAL
Imports WELNONO.DAL_BRS
Imports WELNONO.BRValidation
Imports TTDataAccess
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTXMLMessage

Namespace BRS_OM

Public Class OM_ECSPrcs

    ''' <summary>
    ''' Holds the resource text for message P037 before it is appended to StrErrMsg on a failed
    ''' status update.
    ''' </summary>
    Dim StrErrMsg1 As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' Message envelope that methods append coded messages to before FuncSetXMLString merges it
    ''' into the returned screen XML. It is a field, so it keeps its contents between calls on the
    ''' same instance.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Dim _ScrXmlSchema, _ScrXmlCaption As String
    Dim strscreenxml, strconn, strunqid As String
    ''' <summary>
    ''' Return array for FnFetchFrmDB and the override prompt: index 0 holds the status ("-1"
    ''' success, "0" stopped) and index 1 the screen XML.
    ''' </summary>
    Dim StrRet(2) As String
    Dim strdraft, strstatus As String
    Dim blnTxnFlag As Boolean
    ''' <summary>
    ''' Return array for the value-date check and the status update in FnSetToDB, with the same
    ''' index meaning as StrRet.
    ''' </summary>
    Dim StrLclRet(2) As String
    Dim strchanges As String
    Dim colParamName As Collection
    Dim dsxml As New DataSet
    Dim dsfas  As New DataSet
    Dim dsfas2 As New DataSet
    Dim dsOppxml As New DataSet
    Dim dsComm, dsOBChrg As DataSet
    Dim strmode As String
    Dim objPost As Object
    Dim strCrtdDt, strScrChangXML, strScrMVal, StrDispFldName As String
    Dim strScrID, strUsrID, strPKID As String
    Dim strTblName, StrOprBrId, strlang, strMsgID As String
    Dim strlinkid, strBusnDt, strInputDate, strTxnPrdID, strTxnAcctID, strPrdType As String
    Dim InstrNo As String
    Dim strTxnBrID, strTxnID, strInsGrpID As String
    Dim StrRtnILP(4) As String
    Dim strtxnflag, strMnuID, strxml As String
    Dim IntHdrCnt As Long
    Dim InsGrpSlNo As Long
    Dim StrXMLPost, StrFASPost As String
    Dim StrHdrXML, StrOppXML As String
    Dim colnEntVar() As Collection
    Dim colparam As Collection
    Dim dblCommChrg, dblOBChrg As Double
    Dim dblPreClose, dblAcctRealzAmt, dblAcctRealzAmt1 As Double
    Dim SetlmntID As String
    Dim SetlmntOptnName As String
    Dim colln As Collection
    Dim i, k, j As Integer
    Dim StrInstrNo As String = ""
    Dim objds As New DataSet, dsnew As New DataSet, dsobj As New DataSet, dsapp As New DataSet
    Dim dsby As New DataSet, dsdraft As New DataSet, ds As New DataSet, ds2 As New DataSet
    Dim dsHis As New DataSet, dssel As New DataSet, ds1 As New DataSet, dssupd As New DataSet
    ''' <summary>
    ''' True only between FuncBeginTransaction and commit or rollback, so the Finally block in
    ''' FnSetToDB can roll back a transaction left open by an exception.
    ''' </summary>
    Dim TxnFlag As Boolean


    Dim objdal As New DAL_ECSPrcs
    Dim objdal1 As New DAL_BRSPosting
    Dim ObjChrgCal As New clsDmdChrgCalc
    Dim objxmlmsg As New clsXMLMessage
    Dim objsys As New DAL_WELNONO.clsWELNONO
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objBnkSys As New DAL_WELNONO.clsWELNONO
    Dim objILP As New clsInstLdgrPosting
    Dim objtheysdll As New FRW.TTDeveloper.StrManip
    Dim objdraft As New FRW.TTDraft.DAL_Draft
    Dim objuna As New FRW.TTUnAuthorized.TTUnAuthorized
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objthedll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objconfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objbl As New BRS_BL.BL_ECSPrcs
    Dim BRSpost As New OM_BRS.OM_BRSPosting
    Dim objBRVld As New ClsBRValidation
    Dim objSeqGen As New TTSeqCreator.DAComCon_SeqCreator


    ''' <summary>
    ''' In mode "M", fills the grid and totals for the branch, purpose and value date held in the
    ''' parsed screen. If no records are found, it returns "0" with validation message V017 instead.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, ByVal allowoverride As Boolean) As String()
        Try
            Dim dsTemp As New DataSet
            Dim dspost As New DataSet
            Dim dsfetch As New DataSet
            Dim dsHdr As New DataSet
            Dim strRet_FnInstFetchRcds(2) As String
            Dim strRtn(2) As String
            Dim dsBrchTemp As New DataSet
            Dim dsAcctBal As DataSet
            Dim dscount As DataSet
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            ' strunqid and strconn are only known after FnAssgnEvToStr has run, so the connection
            ' must be opened after parsing.
            objDATxn.FuncCreateConnection(strunqid, strconn)
            ' Cleared first so that a fetch returning no rows does not send back the grid from an
            ' earlier request.
            dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = ""


            ' Any mode other than "M" returns StrRet untouched, without querying.
            Select Case strmode
                Case "M"
                    Dim dsval As New DataSet
                    dsAcctBal = New DataSet
                    dscount = New DataSet
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ' The branch, purpose and value date are read from row 0 of the screen table
                    ' and of TBLCONTROL, so both tables need at least one row.
                    dsBrchTemp = objdal.FnECS_FetchBrchRcds(strunqid, dsobj.Tables(strTblName).Rows(0)("BrID"), dsobj.Tables(strTblName).Rows(0)("CBOPurpose"), dsobj.Tables("TBLCONTROL").Rows(0)("ValueDate"))
                    If dsBrchTemp.Tables.Count > 0 Then
                        If dsBrchTemp.Tables(0).Rows.Count > 0 Then
                            ' The whole fetched DataSet travels to the screen as one XML string
                            ' inside the DataGrid1 control field.
                            dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = dsBrchTemp.GetXml
                            ' A second query, with the same three keys, supplies the "Sum" and
                            ' "Count" columns that become TotAmt and TotRecords.
                            dscount = objdal.FnECS_FetchRcdsCount(strunqid, dsobj.Tables(strTblName).Rows(0)("BrID"), dsobj.Tables(strTblName).Rows(0)("CBOPurpose"), dsobj.Tables("TBLCONTROL").Rows(0)("ValueDate"))
                            If dscount.Tables.Count > 0 Then
                                If dscount.Tables(0).Rows.Count > 0 Then
                                    dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("TotAmt") = dscount.Tables(0).Rows(0)("Sum")
                                    dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("TotRecords") = dscount.Tables(0).Rows(0)("Count")
                                End If
                            End If
                            StrRet(0) = "-1"
                        Else
                            StrRet(0) = "0"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strlang, "MSG"))
                        End If
                    End If

                    ' Rebuilt after the field updates and message append, so the returned XML
                    ' shows both the grid and any V017 message.
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrRet(1) = XMLStr
                    Return StrRet

                Case Else
                    Return StrRet
            End Select


        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

    ''' <summary>
    ''' Writes one control-behaviour instruction (enable, visible, read-only, row hide, clear,
    ''' focus) into TBLOMTASK. Each omitted option is stored as an empty string. Nothing is
    ''' returned.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            ' By default the last existing row is overwritten, so without IsNewDataRow the table
            ' must already hold a row; an empty table gives index -1 and throws.
            Dim intRow As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow Then
                intRow = intRow + 1
                ' After the increment intRow equals Rows.Count, so a new row is appended and
                ' becomes the one written.
                If dsTask.Tables("TBLOMTASK").Rows.Count <= intRow Then
                    Dim drNew As DataRow = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(drNew)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(intRow)("CTLID") = CtlID
            ' An omitted Char parameter is Chr(0), so passing Chr(0) explicitly is treated the
            ' same as omitting it and writes "".
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow)("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow)("ENABLE") = ""
            End If
            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow)("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow)("VISIBLE") = ""
            End If
            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow)("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow)("READONLY") = ""
            End If
            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow)("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow)("ROWHIDE") = ""
            End If
            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow)("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow)("CLEARCTL") = ""
            End If
            ' For strings VB treats Nothing and "" as equal, so an empty FocusToCtlID also writes
            ' "".
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow)("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow)("FOCUSTOCTRL") = ""
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function FnDeleteFrmDB(ByVal XMLStr As String, ByVal allowoverride As Boolean) As String()

    End Function

    ''' <summary>
    ''' Mode "MC" runs the status update in three stages: a value-date check, a yes/no confirmation
    ''' round trip, then the transactional update. Any other mode just returns the screen XML.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim dsfas As New DataSet, dsnarr As New DataSet, dsptrn As DataSet
            Dim strRtnFlag As String = "-1", strPost(2), strLclRtn(2) As String
            Dim dsamt As DataSet
            Dim dsHis As DataSet, dssup As DataSet
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)

            ' Both branches pick the same table, so strTblName is BRS_tBillsReceivDet whatever the
            ' menu.
            If strMnuID = "BM2" Then
                strTblName = "BRS_tBillsReceivDet"
            Else
                strTblName = "BRS_tBillsReceivDet"
            End If
            objDATxn.FuncCreateConnection(strunqid, strconn)
            Select Case strmode

                Case "MC"
                    Dim dsAprTrn As New DataSet
                    Dim dsPosting As New DataSet
                    Dim StrRet_FnInsertTrans(2) As String
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    Dim ValueDate As String = dsobj.Tables("TBLCONTROL").Rows(0)("ValueDate")
                    Dim xmlgridstr As String = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                    ' Turns escaped angle brackets back into raw ones, including double-escaped
                    ' forms; for example "&amp;lt;Row&amp;gt;" becomes "<Row>".
                    xmlgridstr = xmlgridstr.Replace("&lt;", "<")
                    xmlgridstr = xmlgridstr.Replace("&gt;", ">")
                    xmlgridstr = xmlgridstr.Replace("&amp;gt;", ">")
                    xmlgridstr = xmlgridstr.Replace("&amp;lt;", "<")
                    ' A "0" in index 0 means the value date failed the DAL check. Processing stops
                    ' there with message V002, with "Value Date" as its parameter.
                    StrLclRet = objdal.FnBRS_schkValueDate(strunqid, ValueDate)

                    If StrLclRet(0) = "0" Then
                        Dim strparam As String
                        strparam = objxmlmsg.FnAssgnMsgParam("Value Date", objthedll.FNReadResource("V002", strlang, "MSG"))
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", strparam)
                        StrLclRet(0) = "0"
                        StrLclRet(1) = StrErrMsg
                        ' Overwrites the bare message set just above, so the caller receives the
                        ' full screen XML with the message inside it.
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    ' The update only runs on a call made with AllowOverride True. The first
                    ' submit just returns the confirmation prompt with status "0".
                    If AllowOverride = False Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P002", "BRExceptions", "Do you want to Confirm")
                        StrErrMsg = Replace(StrErrMsg, "</ERRMSG>", "")
                        ' The closing tag is stripped and re-added so the MSGBOXSET block sits
                        ' inside ERRMSG, asking for a yes/no box that defaults to "no".
                        StrErrMsg = StrErrMsg & "<MSGBOXSET><BTNTYPE>yesno</BTNTYPE><DEFFOCUS>no</DEFFOCUS><DEFEVENT>no</DEFEVENT></MSGBOXSET></ERRMSG>"
                        StrRet(0) = "0"
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrRet
                    End If

                    ' TxnFlag is raised straight after the begin, so an exception from
                    ' FnUpdtBrStatus is rolled back in Finally.
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True

                    StrLclRet = objdal.FnUpdtBrStatus(strunqid, dsobj.Tables(strTblName).Rows(0)("BrID"), dsobj.Tables(strTblName).Rows(0)("CBOPurpose"), dsobj.Tables("TBLCONTROL").Rows(0)("ValueDate"), strUsrID)
                    ' Any result other than "-1" is a failure: the transaction is rolled back,
                    ' P037 is appended and status "0" is returned.
                    If StrLclRet(0) <> "-1" Then
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        StrLclRet(0) = "0"
                        StrErrMsg1 = objthedll.FNReadResource("P037", strlang, "MSG")
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P037", "PROCESS", StrErrMsg1)
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    ' TxnFlag is lowered right after commit so the Finally block does not try to
                    ' roll back a committed transaction.
                    objDATxn.FuncCommitTransaction(strunqid)
                    TxnFlag = False
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objthedll.FNReadResource("P020", strlang, "MSG"))
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ' Index 0 still holds the "-1" returned by FnUpdtBrStatus, which signals
                    ' success together with message P020.
                    Return StrLclRet

                Case Else
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet
            End Select
        Catch ex As Exception
            Throw
        Finally
            ' Reached on normal return as well as on exception. Rollback happens only if a
            ' transaction is still marked open.
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
                TxnFlag = False
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

    ''' <summary>
    ''' Builds the initial screen by parsing strxml into a local DataSet named "DETAIL". It defaults
    ''' the branch from entity variable evBrID and the value date from EVBUSNSDT. It does not call
    ''' FnAssgnEvToStr, so the class fields are left as they were.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, ByVal allowoverride As Boolean) As String()
        Try
            Dim dsxml As New DataSet
            Dim strarr(2) As String
            dsxml.DataSetName = "DETAIL"
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, dsxml, StrErrMsg, _ScrXmlSchema)
            dsxml.Tables("BRS_tBillsReceivDet").Rows(0)("BrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID")
            dsxml.Tables("TBLCONTROL").Rows(0)("ValueDate") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "EVBUSNSDT")
            strarr(0) = "-1"
            strarr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsxml, StrErrMsg)
            Return strarr
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal Allowoverride As Boolean)
        Try
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns list items for strPurpose as XML. The lookup uses strunqid, which is set only by
    ''' FnAssgnEvToStr, so it carries whatever key the last parsed request produced. strxml is not
    ''' read.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim dsTrnType As New DataSet
            objsys.FuncInitComp()
            dsTrnType = objsys.FnRtnListItem(strunqid, strPurpose, Nothing, Nothing)
            Return objthedll.FnDSToXML(dsTrnType)
        Catch ex As Exception
            Throw
        End Try
    End Function

    Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property

    ''' <summary>
    ''' Adds a string column ItmName to the first table and writes ItmVal into every row. An empty
    ''' ItmVal leaves the new column DBNull throughout.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            ' Added unconditionally, so calling this twice with the same name throws a
            ' duplicate-column exception from DataColumnCollection.
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            For intRowIndex As Integer = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(intRowIndex).Item(ItmName) = ItmVal.ToString
                End If
            Next
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Sets one cell, at row RowID and column ItmName, in the first table, adding the column only
    ''' when no column already has that exact name.
    ''' </summary>
    Private Function FnAssignToDS1(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Integer)
        Dim blnColAdded As Boolean = False
        Dim ColDef As New DataColumn
        Try
            For Col As Integer = 0 To DSet.Tables(0).Columns.Count - 1
                If DSet.Tables(0).Columns(Col).ColumnName = ItmName Then
                    blnColAdded = True
                    Exit For
                End If
            Next
            If blnColAdded = False Then DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            ' RowID must be an existing row index and ItmVal must not be Nothing, since ToString
            ' is called on it.
            DSet.Tables(0).Rows(RowID).Item(ItmName) = ItmVal.ToString

        Catch ex As Exception
            Throw
        End Try
    End Function


    Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property

    ''' <summary>
    ''' Parses the request XML and loads the class fields every other step relies on. DS is replaced
    ''' with a new DataSet, so callers get a fresh screen DataSet each time.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        DS = New DataSet
        Dim DSCont As New DataSet
        ' Two passes over the same XML: the first fills the entity-variable collection and the
        ' screen DataSet against _ScrXmlSchema, and the second fills DSCont, whose row 0 supplies
        ' the event fields read below.
        objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
        objxmlmsg.FuncGetXMLString(strXML, DSCont, DS, StrErrMsg)
        strScrID = DSCont.Tables(0).Rows(0).Item("evScrId")
        strUsrID = DSCont.Tables(0).Rows(0).Item("evUsrId")
        ' evOprtnTag becomes strmode, which selects the branch in FnFetchFrmDB ("M") and FnSetToDB
        ' ("MC").
        strmode = DSCont.Tables(0).Rows(0).Item("evOprtnTag")
        strMnuID = DSCont.Tables(0).Rows(0).Item("evMnuId")
        strCrtdDt = DSCont.Tables(0).Rows(0).Item("evDateTime")
        ' Only the business date is read through the Coln parameter; language and branch come from
        ' colnEntVar, and the callers shown pass colnEntVar as Coln.
        strBusnDt = objWELNONOGEN.FnRtnEntColValue(Coln, "EVBUSNSDT")
        strlang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
        StrOprBrId = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
        ' The first table's name becomes strTblName, though FnSetToDB overrides it afterwards.
        strTblName = DS.Tables(0).TableName
        ' Connection key built by plain concatenation; for example user "U1", menu "BM2" and stamp
        ' "T9" give "U1BM2T9". The same key must be used for the connection, the transaction and
        ' the close calls.
        strunqid = strUsrID & strMnuID & strCrtdDt
        strconn = objconfig.GetCnStr
        strscreenxml = objthedll.FnDSToXML(DS)
        ' TBLCONTROLDEF must exist with at least one row, otherwise parsing throws here.
        strPKID = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")


    End Function
    ''' <summary>
    ''' Removes every table and then clears any remaining data, leaving the DataSet empty.
    ''' </summary>
    Private Sub ProcClearDS(ByRef DS As DataSet)
        DS.Tables.Clear()
        DS.Clear()
    End Sub

End Class


End Namespace
