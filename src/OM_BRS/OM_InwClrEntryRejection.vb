' Drives a screen that looks up an inward-clearing cheque and records a return reason for it
' through a maker and approver flow. Every public entry point parses the incoming screen XML with
' clsXMLMessage and returns a two-slot string array: slot 0 holds "-1" for success or "0" for
' failure, and slot 1 holds the rebuilt screen XML. FnAssgnEvToStr must run before a connection is
' opened, because it sets the shared key strunqid, the mode, the user and the language.
' FnFetchFrmDB and FnSetToDB then branch on that mode. Every database call and transaction is
' keyed by strunqid, and the Finally blocks roll back whenever TxnFlag is still set.
Imports WELNONO.BL_BRS
Imports WELNONO.DAL_BRS.DAL_InwClrEntryRejection
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN
Imports WELNONO.DAL_BRS
Imports WELNONO.BRValidation
Imports WELNONO.OM_Reports

Namespace OM_BRS
''' <summary>
''' All state lives in instance fields that every entry point reads and overwrites, so successive
''' calls on one instance share the key, the mode, the datasets and the message buffer.
''' </summary>
Public Class OM_InwClrEntryRejection
    ''' <summary>
    ''' Filled while the request XML is parsed and handed back to FuncSetXMLString to rebuild the
    ''' response; FnInitPage also reads event values such as evBusnsDt and evBrId from it.
    ''' </summary>
    Dim colnEntVar() As Collection
    Dim colparam As Collection
    Dim ds As New DataSet
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    Dim objXMLMsg As New clsXMLMessage
    Dim ObjWELNONO As New clsWELNONO
    Dim objTheDll As New StrManip
    ''' <summary>
    ''' Message buffer: FuncAppendMessage calls add entries to it, and it is passed to
    ''' FuncSetXMLString so the messages travel inside the returned screen XML.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Dim strscreenxml As String
    Dim strconn, strBusnDt, strClrOptn, strClrType, strPurpose, strunqid As String
    ''' <summary>
    ''' Declared with upper bound 2, so it has three slots, but only slots 0 and 1 are used,
    ''' following the "-1"/"0" status plus XML convention.
    ''' </summary>
    Dim StrRet(2) As String
    Dim strdraft As String
    Dim strstatus As String
    Dim StrLclRet(2), StrGrdRet(2), StrLclBR(2) As String
    Dim strmode, strCrtdBy, strDtTime, strScrChangXML, strScrMVal As String
    ''' <summary>
    ''' strunqid is the key for the connection, the transaction and every DAL and
    ''' unauthorised-record call; strScrMVal is the record key built from the screen.
    ''' </summary>
    Dim strScrID, strUsrID, strKyFlds, strPKID, strTblName, strid, StrMsgID, strlinkid, stropbrid As String
    Dim strdispfld As String = ""
    Dim strtxnflag As String
    Dim strMnuID As String
    Dim strxml, strxml2, strlogtime As String
    ''' <summary>
    ''' dsobj receives the schema-parsed screen from FnAssgnEvToStr; dsun receives the stored screen
    ''' from the unauthorised queue.
    ''' </summary>
    Dim dsnew, dsobj, dsapp, dsby, dsdraft, dsHis, dssel, dsun As New DataSet
    Dim dt As New DataTable
    ''' <summary>
    ''' True only between FuncBeginTransaction and a commit or rollback; each Finally block that
    ''' checks it rolls back an open transaction.
    ''' </summary>
    Dim TxnFlag As Boolean
    Dim StrMsgParam As String
    Dim strerrmsg1, strBrID, strPrdID, strAcctID, strBatchID As String
    Dim strmsgparam1, strmsgparam2, strerrmsgBR As String

    ''' <summary>
    ''' In mode "M" it looks up the cheque and copies the found details into the screen. In mode "U"
    ''' it reloads a pending unauthorised record. The request is parsed twice: once into dsobj with
    ''' the event fields, and again into the field ds, which is what mode "M" returns.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim dsFetch As New DataSet
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            Call objXMLMsg.FuncGetXMLString(XMLStr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            Dim strtype As String = ""
            ' Every lookup reads row 0, so a request without TBLCONTROL or BRS_tIWClrEntry rows
            ' throws, and the exception is rethrown.
            strtype = ds.Tables("TBLCONTROL").Rows(0)("Type")
            Dim strbrid As String = ""
            strbrid = ds.Tables("BRS_tIWClrEntry").Rows(0)("BRID")
            Dim strdate As String = ""
            strdate = ds.Tables("TBLCONTROL").Rows(0)("Date")
            Dim strchqno As String = ""
            strchqno = ds.Tables("TBLCONTROL").Rows(0)("CheqNo")

            ' Record key Date|BRID|Type|CheqNo; for example date D, branch "101", type
            ' "Forcepassed" and cheque "000123" give "D|101|Forcepassed|000123". FnSetToDB builds
            ' the same key, so a maker entry and its approval find the same unauthorised record.
            strScrMVal = ds.Tables("TBLCONTROL").Rows(0)("Date") + "|" + ds.Tables("BRS_tIWClrEntry").Rows(0)("BRID") + "|" + ds.Tables("TBLCONTROL").Rows(0)("Type") + "|" + ds.Tables("TBLCONTROL").Rows(0)("CheqNo")
            strscreenxml = objTheDll.FnDSToXML(ds)
            ' strunqid was set by FnAssgnEvToStr above, so this connection shares its key with the
            ' later DAL calls.
            objDATxn.FuncCreateConnection(strunqid, strconn)
            Select Case strmode
                Case "M"
                    ' The cheque is looked up by type, branch, date and cheque number taken from
                    ' the screen.
                    StrLclRet = objdal.FnBRS_sChqretdet(strunqid, strtype, strbrid, strdate, strchqno)

                    ' On "-1", slot 1 holds result XML whose table "Table" supplies the details;
                    ' only its first row is copied into TBLCONTROL.
                    If StrLclRet(0) = "-1" Then
                        dsFetch = objTheDll.FnXMLToDS(StrLclRet(1), "")
                        dsobj.Tables(0).TableName = "ITEMDET"
                        dsobj.DataSetName = "NewDataSet"
                        ds.Tables("TBLCONTROL").Rows(0)("FileBatNo") = dsFetch.Tables("Table").Rows(0)("filebatchno")
                        ds.Tables("TBLCONTROL").Rows(0)("FileSno") = dsFetch.Tables("Table").Rows(0)("filesno")
                        ds.Tables("TBLCONTROL").Rows(0)("BankName") = dsFetch.Tables("Table").Rows(0)("bnkname")
                        ds.Tables("TBLCONTROL").Rows(0)("Amt") = dsFetch.Tables("Table").Rows(0)("txnamount")
                        ds.Tables("TBLCONTROL").Rows(0)("BrName") = dsFetch.Tables("Table").Rows(0)("brname")
                        ds.Tables("TBLCONTROL").Rows(0)("PrdName") = dsFetch.Tables("Table").Rows(0)("PrdName")
                        ds.Tables("TBLCONTROL").Rows(0)("AcctDetl") = dsFetch.Tables("Table").Rows(0)("details")
                        ds.Tables("TBLCONTROL").Rows(0)("AcctName") = dsFetch.Tables("Table").Rows(0)("ApplntLName")
                        ds.Tables("TBLCONTROL").Rows(0)("ModifyCheqNo") = dsFetch.Tables("Table").Rows(0)("InstrNo")
                        ds.Tables("TBLCONTROLDEF").Rows(0)("DynTlBrChange") = "C|Y"
                    Else
                        ' When no match comes back, a V017 validation message is added and the
                        ' status is forced to "0", but the screen is still returned.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objTheDll.FNReadResource("V017", strLang, "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "0"

                    End If
                    ' Both branches return ds, so any fetched values appear in the response only
                    ' when the lookup succeeded.
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    StrRet(1) = StrLclRet(1)
                    StrRet(0) = StrLclRet(0)
                Case "U"
                    ' Mode "U": the primary key comes from TBLCONTROLDEF; the unauthorised XML is
                    ' parsed, and the first cell of its first row is itself screen XML, parsed a
                    ' second time into dsun.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    Dim strXmluna() As String = objuna.FnGETUnAuth(strunqid, strPKID)
                    dsobj = objTheDll.FnXMLToDS(strXmluna(1), "")
                    dsun = objTheDll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0), "")
                    ' Called before FuncSetXMLString with colnEntVar, so anything it places in the
                    ' entity collection goes out with the response.
                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                    StrRet(1) = objXMLMsg.FuncSetXMLString(colnEntVar, dsun, StrErrMsg)
                    StrRet(0) = "-1"
            End Select
            ' For any mode other than "M" or "U", no branch runs and StrRet still holds whatever
            ' an earlier call on this instance left in it.
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' No transaction starts here, but TxnFlag is shared, so one left open by an earlier
            ' call is rolled back before the connection closes.
            If TxnFlag Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

    ''' <summary>
    ''' Parses the request and echoes it back with status "-1"; nothing is read from or written to
    ''' the database. It uses whatever strunqid an earlier call left behind.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal blnAllowOverride As Boolean = False)
        Try
            Dim strError(2) As String
            Dim ds As New DataSet
            Call objXMLMsg.FuncGetXMLString(strXML, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            strError(0) = "-1"
            strError(1) = objXMLMsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return strError

        Catch ex As Exception

        Finally
            If Not TxnFlag Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

    ''' <summary>
    ''' Adds a string column to the first table and sets it on row 0. DataColumnCollection.Add
    ''' throws if the column already exists, so call it once per name on a freshly parsed dataset.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Same as FnAssignToDS but tolerant of repeats: the column is added only when no existing
    ''' column has that exact name, and the value goes to the row given by RowID, which must exist.
    ''' </summary>
    Private Function FnAssignToDS1(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Integer)
        Dim blnColumnExist As Boolean = False
        Dim dCol As New DataColumn
        Try
            For i As Integer = 0 To DSet.Tables(0).Columns.Count - 1
                If DSet.Tables(0).Columns(i).ColumnName = ItmName Then
                    blnColumnExist = True
                    Exit For
                End If
            Next

            If blnColumnExist = False Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If
            DSet.Tables(0).Rows(RowID)(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Passed to every FuncGetXMLString call and copied into objbl and objdal before saving.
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
    ''' <summary>
    ''' Stored for callers; not read elsewhere in this class.
    ''' </summary>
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
    ''' A non-empty value makes the maker path in FnSetToDB create the parent menu's unauthorised
    ''' record as well as this screen's.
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
    ''' Screen XML stored as the parent menu's unauthorised record when FnSetToDB creates it.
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
    ''' Parses the screen into DS using the schema, then parses the event header into DSEvent, and
    ''' copies the user, screen, mode, menu, time, language and branch values into the shared
    ''' fields.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            DS = New DataSet
            Dim DSEvent As New DataSet
            Call objXMLMsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strXML, DSEvent, DS, StrErrMsg)
            strScrID = DSEvent.Tables(0).Rows(0)("evScrId")
            strUsrID = DSEvent.Tables(0).Rows(0)("evUsrId")
            strmode = DSEvent.Tables(0).Rows(0)("evOprtnTag")
            strMnuID = DSEvent.Tables(0).Rows(0)("evMnuId")
            strlogtime = DSEvent.Tables(0).Rows(0)("evLogTime")
            strDtTime = DSEvent.Tables(0).Rows(0)("evDateTime")
            strLang = DSEvent.Tables(0).Rows(0)("evUsrBrwLang")
            strTblName = DS.Tables(0).TableName
            ' Concatenation of user, screen and event time; for example "U1", "S9" and "T" give
            ' "U1S9T". This becomes the key for all connection and transaction calls until the
            ' next parse.
            strunqid = strUsrID & strScrID & strDtTime
            ' The connection string comes from configuration, not from the request.
            strconn = objconfig.GetCnStr
            strscreenxml = objTheDll.FnDSToXML(DS)
            ' Requires a TBLCONTROLDEF row with HDU_PK_ID, or the parse throws.
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            stropbrid = DSEvent.Tables(0).Rows(0)("evBrId")

        Catch ex As Exception
            Throw
        End Try
    End Function
    Private objdal As New DAL_InwClrEntryRejection
    Private objsys As New DAL_WELNONO.clsWELNONO
    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Private objtheysdll As New StrManip
    Dim objdraft As New DAL_Draft
    Dim objuna As New TTUnAuthorized
    ''' <summary>
    ''' Connection and transaction manager; every call on it is keyed by strunqid.
    ''' </summary>
    Dim objDATxn As New DAComCon
    Dim objconfig As New CBS_Config
    Dim objbl As New BL_OWClrEntry
    Dim objSeqGen As New DAComCon_SeqCreator
    ''' <summary>
    ''' Set from evUsrBrwLang in FnAssgnEvToStr and used to pick the language of resource messages.
    ''' </summary>
    Dim strLang As String
    Dim objbr As New ClsBRValidation
    Dim objDALComm As New clsYrEndRoutine
    ''Function for generating the code based on Branch
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim strCode As String
            Dim DSIds As New DataSet
            Dim dsgetval As New DataSet
            With objSeqGen
                'Generate the form Number from the Sequence Generator Class
                dsgetval = objTheDll.FnXMLToDS(.GetNextValue(strunqid, strPurpose, strBrID))
                ' When the sequence returns no table or no row, the function falls through and
                ' returns Nothing.
                If dsgetval.Tables.Count > 0 Then
                    If dsgetval.Tables(0).Rows.Count > 0 Then
                        strCode = dsgetval.Tables(0).Rows(0)("Value")
                        Return strCode
                    End If
                End If
            End With

        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Returns list items for strPurpose as XML. The strxml argument is not read, and the key is
    ''' whatever strunqid an earlier call set.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            ds = New DataSet
            ' FuncInitComp runs before the list lookup on ObjWELNONO.
            ObjWELNONO.FuncInitComp()
            ds = ObjWELNONO.FnRtnListItem(strunqid, strPurpose)
            Return (objTheDll.FnDSToXML(ds))
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''Function is used to update the Auto Generated Code in the Database with Current Value
    ''The system will increment the value based on the sequence number generated in the system
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim strCode As String
            Dim DSIds As New DataSet
            Dim dsgetval As New DataSet
            With objSeqGen
                ' The empty argument skips one optional parameter of SetNextValue.
                dsgetval = objTheDll.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, , strBrID))
                ' When "Changed" is "0", the caller's value is kept; for example, strCurVal "105"
                ' comes back as "105". Otherwise the sequence's Value column is returned.
                If dsgetval.Tables(0).Rows(0)("Changed") <> "0" Then
                    strCode = dsgetval.Tables(0).Rows(0)("Value")
                Else
                    strCode = strCurVal
                End If
                Return strCode
            End With
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Fills defaults for a new screen: the business date and branch from the event values, Type
    ''' "Forcepassed" and a return charge of 0. With that default type, approval in FnSetToDB skips
    ''' ledger posting unless the user changes it.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strRes(2) As String
            ds = New DataSet
            Call objXMLMsg.FuncGetXMLString(XMLStr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            ds.Tables("TBLCONTROL").Rows(0)("Date") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")
            ds.Tables("BRS_tIWClrEntry").Rows(0)("BRID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            ds.Tables("TBLCONTROL").Rows(0)("Type") = "Forcepassed"
            ds.Tables("TBLCONTROL").Rows(0)("returncharge") = 0

            strRes(0) = "-1"
            strRes(1) = objXMLMsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return strRes
        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    ''' <summary>
    ''' Echoes the screen back with status "-1"; ctrlname and Eventname are not used, so no control
    ''' triggers any server-side change here.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As Boolean = False)

        Try
            Dim strError(2) As String
            Dim ds As New DataSet
            Call objXMLMsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            strError(0) = "-1"
            strError(1) = objXMLMsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return strError

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Mode "MC" validates the entry, saves the return reason and queues it as an unauthorised
    ''' record. Mode "A" approves it inside a transaction, saves the reason again, optionally posts
    ''' the ledger and removes the queued record.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal blnAllowOverride As Boolean) As String()
        Try
            Dim dsun As New DataSet
            Dim strerror, strerror1, strerror2 As String
            ' Must run before the connection is opened, because it sets strunqid, strmode and
            ' dsobj.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            strscreenxml = objTheDll.FnDSToXML(dsobj)
            strScrMVal = dsobj.Tables("TBLCONTROL").Rows(0)("Date") + "|" + dsobj.Tables("BRS_tIWClrEntry").Rows(0)("BRID") + "|" + dsobj.Tables("TBLCONTROL").Rows(0)("Type") + "|" + dsobj.Tables("TBLCONTROL").Rows(0)("CheqNo")
            Select Case strmode
                Case "MC"

                    ' ds gets the audit columns, while strxml2 is built from a copy without
                    ' TBLOMTASK before those columns are added, so validation and the DAL see the
                    ' screen without them.
                    ds = objTheDll.FnXMLToDS(strscreenxml)
                    dsnew = ds.Copy()
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objTheDll.FnDSToXML(dsnew)
                    FnAssignToDS(ds, "CrtdDt", strDtTime)
                    FnAssignToDS(ds, "CRTDBY", strUsrID)
                    FnAssignToDS(ds, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(ds, "LSTAPPRVDDT", strDtTime)
                    strerror = objXMLMsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    ' A "0" from business-rule validation returns at once with its messages and
                    ' dsobj, before any database write.
                    StrLclBR = objbr.FnBrValidation(strMnuID, strxml2, strmode, strunqid, strLang)
                    If StrLclBR(0) = "0" Then
                        StrErrMsg = StrLclBR(1)
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ''Insert record in Unauth
                    strscreenxml = objTheDll.FnDSToXML(ds)
                    StrLclRet = objdal.FnBRS_sUpdChqRetReason(strunqid, strxml2, strDtTime, strUsrID, strmode)
                    If StrLclRet(0) = "-1" Then

                        ' On "-1" a P001 process message is added; otherwise E001 is added and
                        ' Exit Select skips every unauthorised-record insert.
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objTheDll.FNReadResource("P001", strLang, "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTheDll.FNReadResource("E001", strLang, "MSG"), "")
                        Exit Select
                    End If

                    ' With a parent menu set, a "0" from the parent lookup leads to inserting the
                    ' parent record from _ParentXML first; this screen's record is inserted only
                    ' if that returns "-1". Any other lookup result inserts just this screen's
                    ' record.
                    If _ParentMnuId <> "" Then
                        StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid)
                        If StrLclRet(0) = "0" Then

                            StrLclRet = objuna.FnInsertUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, _ParentXML)
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                If StrLclRet(0) <> "-1" Then
                                    strerror = "0"

                                End If
                            Else
                                strerror = "0"

                            End If
                        Else
                            StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                            If StrLclRet(0) <> "-1" Then
                                strerror = "0"

                            End If
                        End If

                    Else
                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                        If StrLclRet(0) <> "-1" Then
                            strerror = "0"

                        End If
                    End If
                ' Approval path: every write below runs inside one transaction that is committed
                ' only when all steps report "-1".
                Case "A"
                    Dim dsunew, dsby As New DataSet
                    Dim strbrid1, strtxtamt, stracctprd1, strBrID, subty, strofferid, strrel, strdown, str6, str7, str8, strgst1, strtemp As String
                    Dim strerror3, strBrIDForTxn, strCurrentBRD As String
                    Dim intseqno, strExist As String
                    Dim intno As Integer
                    Dim StrAppRet() As String
                    Dim strtxnflag As String

                    strExist = "N"
                    intno = 1
                    ds = objTheDll.FnXMLToDS(strscreenxml)
                    FnAssignToDS(ds, "CrtdDt", strDtTime)
                    FnAssignToDS(ds, "CRTDBY", strUsrID)
                    FnAssignToDS(ds, "LSTAPPRVDBY", strUsrID)
                    FnAssignToDS(ds, "LSTAPPRVDDT", strDtTime)
                    strBrIDForTxn = ds.Tables(0).Rows(0)("BrID")
                    dsnew = ds.Copy()
                    ' Here the audit columns are added before the copy, so strxml2 carries them,
                    ' with LSTAPPRVDBY set to the approving user.
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objTheDll.FnDSToXML(dsnew)
                    ' Fixed clearing option and type, passed with the business date and purpose to
                    ' ledger posting.
                    strClrOptn = "INWARD"
                    strClrType = "GeneralClearing"
                    strBusnDt = ds.Tables("TBLCONTROL").Rows(0)("Date")
                    strPurpose = ds.Tables("TBLCONTROL").Rows(0)("Type")
                    ' From here TxnFlag is True, so an exception or an early return leaves the
                    ' rollback to the Finally block.
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)

                    TxnFlag = True
                    ' Only "1" continues the approval; any other result adds P007 and returns
                    ' status "0".
                    StrAppRet = objuna.FnApprove(strunqid, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)
                    If StrAppRet(0) = "1" Then
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        str7 = objTheDll.FnDSToXML(ds)
                        str7 = Replace(str7, "&gt;", ">")
                        str7 = Replace(str7, "&lt;", "<")
                        StrLclRet = objdal.FnBRS_sUpdChqRetReason(strunqid, strxml2, strDtTime, strUsrID, strmode)
                        If StrLclRet(0) = "-1" Then

                            ' "Forcepassed" entries skip ledger posting, and every other type
                            ' posts before the unauthorised record is deleted.
                            If strPurpose <> "Forcepassed" Then
                                objDALComm.FNAutoLdgrPost(strunqid, strBusnDt, strClrOptn, strClrType, strPurpose, stropbrid, strUsrID)
                            End If

                            Dim strerr() As String
                            ' The commit needs both the reason update and this deletion to return
                            ' "-1"; otherwise the transaction is rolled back and the status
                            ' becomes "0".
                            strerr = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                            If StrLclRet(0) = "-1" And strerr(0) = "-1" Then
                                objDATxn.FuncCommitTransaction(strunqid)
                                TxnFlag = False

                            Else
                                objDATxn.FuncRollbackTransaction(strunqid)
                                TxnFlag = False
                                StrLclRet(0) = "0"
                            End If
                            ' P003 is reported after a commit, E014 after a rollback.
                            If StrLclRet(0) = "-1" Then
                                strtxnflag = "P003"
                            Else
                                strtxnflag = "E014"
                            End If

                        ElseIf StrAppRet(0) = "2" Then
                            strtxnflag = "P003"
                        ElseIf StrAppRet(0) = "3" Then
                            strtxnflag = "P009"
                        ElseIf StrAppRet(0) = "4" Then
                            strtxnflag = "P010"
                        ElseIf StrAppRet(0) = "5" Then
                            strtxnflag = "P007"
                        Else
                            strtxnflag = "E014"
                        End If
                        ' The message is tagged PROCESS whichever code was chosen; slot 1 is later
                        ' overwritten by the common response below.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strtxnflag, "PROCESS", objTheDll.FNReadResource(strtxnflag, strLang, "MSG"), "")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P007", "ERROR", objTheDll.FNReadResource("P007", "en-US", "MSG"), "")
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet

                    End If
            End Select
            ' Common exit for "MC" and an accepted approval: the response is built from dsobj, the
            ' parsed request, so the audit columns added to ds are not returned.
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            Return StrLclRet
        Catch ex As Exception
            Throw
        Finally
            ' Rolls back when a transaction is still open, for example after a failed update in
            ' the approval path or an exception.
            If TxnFlag Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    ''The function is used to set the accessibility of controls based on group selected.
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, _
                Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, _
                Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        ' Writes control flags into the last TBLOMTASK row, or appends a row first when
        ' IsNewDataRow is set. For example, with 2 rows the index becomes 2, a row is added and
        ' row 2 is written. Without IsNewDataRow an empty table gives index -1 and throws.
        Try
            Dim intRowCount As Integer

            intRowCount = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            'Create New Data Row if New Row added at XML Side
            If IsNewDataRow Then
                intRowCount = intRowCount + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= intRowCount Then
                    Dim drNewRow As DataRow = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(drNewRow)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(intRowCount)("CTLID") = CtlID
            ' A Char left as Nothing equals Chr(0), so an omitted flag, or an explicit Chr(0),
            ' writes an empty string.
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCount)("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCount)("ENABLE") = ""
            End If
            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCount)("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCount)("VISIBLE") = ""
            End If
            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCount)("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCount)("READONLY") = ""
            End If
            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCount)("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCount)("ROWHIDE") = ""
            End If
            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCount)("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCount)("CLEARCTL") = ""
            End If
            ' In Visual Basic, Nothing compares equal to "", so an empty FocusToCtlID also writes
            ' an empty string.
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCount)("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCount)("FOCUSTOCTRL") = ""
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Copied into objbl in the maker path of FnSetToDB.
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
