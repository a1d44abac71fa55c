' Handles one screen's requests for blocking or unblocking strikes on instrument details. Each
' public entry point takes an XML event string and unpacks it with FnAssgnEvToStr, which fills
' dsobj, colnEntVar and the shared event fields (user, screen, mode, language, timestamp,
' connection key). It then opens a connection keyed by strunqid and calls the DAL object, or only
' reshapes the screen data. It returns a string array whose element 0 is a status flag ("-1" on
' the success paths, "0" on failure) and element 1 is the screen XML with messages appended.
' FnAssgnEvToStr must run before any connection or mode check, because it sets strunqid, strconn,
' strmode and strTblName.
Option Explicit On
Imports System.Data
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.DAL_BRS
Imports WELNONOFRW.FRW
Imports WELNONO.BRValidation
Imports DAL_LOANS
Imports OM_Reports
Imports WELNONO.BL_BRS


Namespace OM_BRS
Public Class OM_StrikeBlockingOrUnblocking

#Region "Declarations"

    ''' <summary>
    ''' Each FuncAppendMessage call returns this string with one more message inside the ERRMSG
    ''' element. No shown code resets it, so messages from earlier calls on the same instance are
    ''' carried into later replies.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"    '/*** For Storing Error Message. This variable gets updated everytime the message is appended. ***/
    Private _ScrXmlSchema As String        '/*** specific to screen ***/
    Private _ScrXmlCaption As String        '/*** specific to screen ***/
    ''' <summary>
    ''' strunqid is the key every objDATxn call uses to find its connection and transaction; strconn
    ''' comes from objconfig.GetCnStr; strscreenxml keeps the last screen dataset as XML between
    ''' calls.
    ''' </summary>
    Dim strscreenxml, strconn, strunqid As String
    Dim StrRet(2) As String
    Dim strdraft, strstatus As String
    Dim StrLclRet(2), StrLclBR(2) As String
    Dim strmode, strCrtdBy As String
    Dim strDtTime As String
    Dim strScrChangXML, strScrMVal, strScrID, strUsrID As String
    Dim strKyFlds, strPKID, strTblName, strid, strMsgID As String
    Dim strlinkid, stropbrid As String
    Dim strdispfld As String = ""
    Dim strtxnflag As String
    Dim strMnuID, strxml, strxml2 As String
    Dim strlogtime As String
    Dim colnEntVar() As Collection
    Dim dsRtn As New DataSet
    Dim dsnew As New DataSet
    Dim dsobj As New DataSet
    Dim dsapp As New DataSet
    Dim dsby As New DataSet
    Dim dsdraft As New DataSet
    Dim ds As New DataSet
    Dim dsHis As New DataSet
    Dim dssel As New DataSet
    Dim dsun As New DataSet
    Dim dt As New DataTable
    ''' <summary>
    ''' True only between FuncBeginTransaction and the matching commit or rollback; the Finally
    ''' blocks roll back whenever it is still True, e.g. when an exception or an unhandled status
    ''' leaves the transaction open.
    ''' </summary>
    Dim TxnFlag As Boolean
    Dim StrMsgParam As String
    Dim strerrmsg1 As String
    Dim strBrID, strPrdID, strAcctID As String
    Dim strmsgparam1, strmsgparam2, strerrmsgBR As String
    Dim objdal As New DAL_BRS.DAL_StrikeBlockingOrUnblocking
    Dim objxmlmsg As New TTXMLMessage.clsXMLMessage
    Dim objsys As New DAL_WELNONO.clsWELNONO
    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO
    Dim objtheysdll As New TTDeveloper.StrManip
    Dim objdraft As New TTDraft.DAL_Draft
    Dim objuna As New TTUnAuthorized.TTUnAuthorized
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objthedll As New TTDeveloper.StrManip
    Dim objconfig As New CBS_Config.CBS_Config
    Dim objbl As New BL_BRS.BL_StrikeBlockingOrUnblocking
    Dim objSeqGen As New TTSeqCreator.DAComCon_SeqCreator
    Dim strLang As String
    Dim objbr As New ClsBRValidation
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim dss, dssnew As New DataSet

#End Region

#Region "PropertyDefinitions"

    Public Property ScrXmlSchema() As String        '/*** specific to screen ***/
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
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

#End Region

#Region "Function Definitions"
    ''' <summary>
    ''' Unpacks the event, opens a connection, clears the grid cell DataGrid1 and builds strScrMVal,
    ''' which FnDeleteFrmDB later passes to the DAL. The date and ECS fields are read from
    ''' strscreenxml, which holds whatever FnSetToDB or FnCallFrmUIEvent last stored on this
    ''' instance. The connection is closed in Finally.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim StrLclRet(2) As String
            Dim strbrnchid, strbizdate, strtinstmntfrmdate, strtinstmntenddate, strtecsid, strspclmsg As String
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = ""
            ' Joins branch and cheque date range with pipes; e.g. BrID "B1", FromChqDt "F",
            ' ToChqDt "T" gives "B1|F|T". The table named by strTblName must have a row 0 with
            ' these three columns.
            strScrMVal = (dsobj.Tables(strTblName).Rows(0)("BrID")) + "|" + (dsobj.Tables(strTblName).Rows(0)("FromChqDt")) + "|" + (dsobj.Tables(strTblName).Rows(0)("ToChqDt"))
            strspclmsg = dsobj.Tables("TBLCONTROL").Rows(0)("SpcrBnkNme")
            ds = objthedll.FnXMLToDS(strscreenxml, "")
            objbl.ScrXmlSchema = _ScrXmlSchema
            objbl.ScrXmlCaption = _ScrXmlCaption
            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            strbrnchid = ds.Tables(0).Rows(0).Item("BrID")
            strbizdate = ds.Tables(0).Rows(0).Item("BusinessDt")
            strtinstmntfrmdate = ds.Tables(0).Rows(0).Item("FromChqDt")
            strtinstmntenddate = ds.Tables(0).Rows(0).Item("ToChqDt")
            strtecsid = ds.Tables(0).Rows(0).Item("EcsID")
            Select Case strmode

                Case "N", "M", "U", "V", "H"


            End Select

        Catch ex As Exception

        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

    ''' <summary>
    ''' Only mode "ZC" writes anything; every other mode falls through to rebuilding the reply XML
    ''' from dsobj.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try
            Dim dsIns As New DataSet
            Dim RetStr As String
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            strscreenxml = objthedll.FnDSToXML(dsobj)
            Select Case strmode
                Case "ZC"
                    objDATxn.FuncBeginTransaction(strunqid, IsolationLevel.ReadCommitted)
                    TxnFlag = True
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    ' The copy is taken before the audit columns are added, and TBLOMTASK is
                    ' removed from it, so strxml2 sent to FnBRS_sUpdateInstDetails carries only
                    ' the remaining tables without CrtdDt, CRTDBY or the approval fields.
                    dsnew = ds.Copy
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    ' FnAssignToDS adds the column unconditionally, so each of these four names
                    ' must be absent from the first table or DataColumnCollection.Add throws a
                    ' duplicate-name exception.
                    FnAssignToDS(ds, "CrtdDt", strDtTime)
                    FnAssignToDS(ds, "CRTDBY", strUsrID)
                    FnAssignToDS(ds, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(ds, "LSTAPPRVDDT", strDtTime)

                    RetStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    strscreenxml = objthedll.FnDSToXML(ds)
                    StrLclRet = objdal.FnBRS_sUpdateInstDetails(strunqid, strxml2)
                    ' A status of "0" from the DAL means the update was refused; the transaction
                    ' is rolled back and TxnFlag cleared so Finally does not roll back a second
                    ' time.
                    If StrLclRet(0) = "0" Then
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        strmsgparam1 = TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tPDC", "ChequeDt")
                        strmsgparam2 = "six months from current date."
                        ' The caption for ChequeDt and the fixed text are joined with "|" and
                        ' substituted into the V007 resource text in the user's language.
                        strmsgparam1 = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strmsgparam1 + "|" + strmsgparam2, objthedll.FNReadResource("V007", strLang, "MSG"))
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V007", "PROCESS", strmsgparam1, "")
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return (StrLclRet)


                    Else
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strLang, "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                    End If
            End Select
            ' StrLclRet is the class field here, so element 0 still holds the DAL status for "ZC";
            ' element 1 is rebuilt from dsobj with all messages gathered so far.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            Return (StrLclRet)
        Catch ex As Exception
            Throw
        Finally
            If TxnFlag Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

    ''' <summary>
    ''' Handles only mode "D"; strScrID and strScrMVal must already be set, the latter by an earlier
    ''' FnFetchFrmDB call on this instance.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal blnAllowOverride As Boolean = False)

        Try

            Dim intValue As Boolean = False
            Dim StrRet(2) As String
            FnAssgnEvToStr(strXML, colnEntVar, dsobj)
            Dim AstCode As String
            ' The first row of the table named by strTblName must contain AssetCode, or the lookup
            ' throws before any connection is opened.
            AstCode = dsobj.Tables(strTblName).Rows(0).Item("AssetCode")
            If strmode = "D" Then

                objDATxn.FuncCreateConnection(strunqid, strconn)
                objDATxn.FuncBeginTransaction(strunqid, IsolationLevel.ReadCommitted)
                TxnFlag = True
                ds = objthedll.FnXMLToDS(strscreenxml, "")
                Dim dynattcurr As String = objthedll.FnDSToXML(ds)
                objdal.ScrXmlSchema = _ScrXmlSchema
                Dim Loanaccno As String = "Y"
                ' FndeleteAst receives the screen id, the pipe-joined key from strScrMVal, the
                ' fixed flag "Y" and intValue False.
                StrLclRet = objdal.FndeleteAst(strunqid, strScrID, strScrMVal, Loanaccno, intValue)

                ' On "-1" the P004 message is added and the transaction committed. On any other
                ' status TxnFlag stays True, so the Finally block rolls the delete back.
                If StrLclRet(0) = "-1" Then
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"), "")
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
            StrRet(1) = StrLclRet(1)
            Return (StrLclRet)
        Catch ex As Exception
            Throw
        Finally
            If TxnFlag Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try


    End Function


    ''' <summary>
    ''' Adds a string column to the first table and sets it in row 0. The table needs at least one
    ''' row, and the column must not exist yet.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString()
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Safe to repeat for the same name: it scans the first table's column names and adds the
    ''' column only when none matches, then writes the value into row RowID, which must exist.
    ''' </summary>
    Private Function FnAssignToDS1(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Integer)
        Dim IsColExists As Boolean = False
        Dim dc As New DataColumn
        Try
            For intcnt As Integer = 0 To DSet.Tables(0).Columns.Count - 1
                If DSet.Tables(0).Columns(intcnt).ColumnName = ItmName Then
                    IsColExists = True
                    Exit For
                End If
            Next
            If IsColExists = False Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If
            DSet.Tables(0).Rows(RowID).Item(ItmName) = ItmVal.ToString()
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Parses the same XML twice: first into DS against the screen schema, filling colnEntVar; then
    ''' into dsev, whose first row supplies the ev fields. DS is replaced with a new DataSet, so the
    ''' caller's dsobj is swapped for the fresh one.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            DS = New DataSet
            Dim dsev As New DataSet
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strXML, dsev, DS, StrErrMsg)
            strScrID = dsev.Tables(0).Rows(0).Item("evScrId")
            strUsrID = dsev.Tables(0).Rows(0).Item("evUsrId")
            strmode = dsev.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = dsev.Tables(0).Rows(0).Item("evMnuId")
            strlogtime = dsev.Tables(0).Rows(0).Item("evLogTime")
            strDtTime = dsev.Tables(0).Rows(0).Item("evDateTime")
            strLang = dsev.Tables(0).Rows(0).Item("evUsrBrwLang")
            ' strTblName is the name of the first table parsed, which FnFetchFrmDB and
            ' FnDeleteFrmDB use to find the key row.
            strTblName = DS.Tables(0).TableName
            ' Concatenates user, screen and event time; e.g. "U1", "S9" and "T" give "U1S9T", so
            ' two events with the same three values share one connection key.
            strunqid = strUsrID & strScrID & strDtTime
            strconn = objconfig.GetCnStr
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Does not unpack an event itself, so strunqid is whatever the last entry point on this
    ''' instance set.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            ds = New DataSet
            ObjWELNONO.FuncInitComp()
            ds = ObjWELNONO.FnRtnListItem(strunqid, strPurpose, Nothing, Nothing)
            Return objthedll.FnDSToXML(ds)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Uses a local ds, not the field, named "DETAIL". It stamps the lodgement date with the
    ''' business date taken from colnEntVar and defaults the clearing type to "GeneralClearing". It
    ''' always returns status "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim ds As New DataSet
            Dim RetString(2) As String
            ds.DataSetName = "DETAIL"
            FnAssgnEvToStr(strxml, colnEntVar, dsobj)
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            ds.Tables("BRS_tOWClrEntryHdr").Rows(0).Item("Lodgementdate") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")

            ds.Tables("TBLCONTROL").Rows(0).Item("ClrType") = "GeneralClearing"

            RetString(0) = "-1"
            RetString(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return RetString


        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try


    End Function

    ''' <summary>
    ''' Only the control "BTNFilter" does work; for any other control element 0 of the reply is left
    ''' unset and only the screen XML is rebuilt.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        Try
            ' This local dt is a DataSet that hides the class DataTable field; the second parse
            ' fills it with the event row that supplies evBrId.
            Dim dt = New DataSet
            Dim ergstr(2) As String
            FnAssgnEvToStr(xmlstr, colnEntVar, dsobj)
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            Select Case ctrlname

                Case "BTNFilter"
                    objxmlmsg.FuncGetXMLString(xmlstr, dt, ds, StrErrMsg)
                    Dim strBranchId, strBlockType As String
                    Dim strLodgementDate As String
                    Dim strStrikeType As String
                    Dim strBnkID As String
                    strBranchId = dt.Tables(0).Rows(0).Item("evBrId")
                    strLodgementDate = ds.Tables("BRS_tOWClrEntryHdr").Rows(0).Item("LodgementDate")
                    strStrikeType = ds.Tables("TBLCONTROL").Rows(0).Item("ClrType")
                    strBlockType = ds.Tables("TBLCONTROL").Rows(0).Item("BlckType")
                    strBnkID = ds.Tables("BRS_tOBanks").Rows(0).Item("BnkID")
                    strscreenxml = objthedll.FnDSToXML(ds)
                    Dim dssnew As New DataSet
                    objDATxn.FuncCreateConnection(strunqid, strconn)
                    ' The filter values come from four tables of the posted screen data: branch,
                    ' lodgement date, clearing type, block type and bank id. BRS_tOBanks and
                    ' TBLCONTROL must each have a row 0.
                    ergstr = objdal.FnBRS_sSelInstDetails(strunqid, strBranchId, strLodgementDate, strStrikeType, strBlockType, strBnkID)
                    If ergstr(0) = "-1" Then
                        dssnew = objthedll.FnXMLToDS(ergstr(1), "")
                        dsobj.Tables(0).TableName = "ITEMDET"
                        dsobj.DataSetName = "NewDataSet"
                        ' The rows the DAL returns are converted to attribute-format XML and
                        ' placed in the grid cell; "C|Y" is written to DynTlBrChange alongside
                        ' them.
                        ds.Tables("TBLCONTROLDEF").Rows(0).Item("DataGrid1") = objthedll.FnXMLInAttrFrmt(dssnew)
                        ds.Tables("TBLCONTROLDEF").Rows(0).Item("DynTlBrChange") = "C|Y"


                    Else
                        ' When the DAL status is not "-1", the V017 validation message is appended
                        ' and the status becomes "0".
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                        ergstr(1) = StrErrMsg
                        StrErrMsg = ergstr(1)
                        ergstr(0) = "0"
                    End If

            End Select
            ' The reply is built from ds, which carries the filled grid, not from dsobj, and is
            ' returned through the class field StrRet.
            ergstr(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

            StrRet(1) = ergstr(1)
            StrRet(0) = ergstr(0)
            Return (StrRet)
        Catch ex As Exception
            Throw
        Finally
            If TxnFlag Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try


    End Function
#End Region

#Region "<Function Not Used>"

    ''' <summary>
    ''' ScrXmlCaption is copied to objbl in FnFetchFrmDB and FnSetToDB, and FnSetToDB reads the
    ''' ChequeDt caption from it for the V007 message.
    ''' </summary>
    Public Property ScrXmlCaption() As String        '/*** specific to screen ***/
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property

#End Region
End Class
End Namespace
