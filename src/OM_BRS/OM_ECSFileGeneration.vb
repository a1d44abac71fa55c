' Serves one screen that gathers account rows for a sponsor bank and date range into a numbered
' batch, shows them as a grid, and then creates the output file for that batch. Each public entry
' point receives the screen's request XML and hands it to FnAssgnEvToStr. That fills class fields
' (mode tag, language, unique id, connection string, screen key) which the rest of the method
' reads, so it must run before any connection is opened. The caller then branches on the mode tag,
' calls the data layer, rebuilds the TBLCONTROL table and returns a status/XML array through the
' shared message helper. The connection is closed in each Finally block, and an unfinished
' transaction is rolled back there.
Imports System.Math
 
Imports WELNONO.DAL_BRS
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN
Imports WELNONO.BL_BRS
Imports WELNONO.BRValidation
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.CBS_Config
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTSeqCreator

Namespace OM_BRS

''' <summary>
''' Instance fields carry request state between FnAssgnEvToStr and the method that called it. An
''' instance therefore handles one request at a time, and values left by one call are still there
''' for the next call on the same object.
''' </summary>
Public Class OM_ECSFileGeneration
    ''' <summary>
    ''' Accumulated message XML: every FuncAppendMessage result is assigned back here and no method
    ''' resets it. Messages from earlier calls on the same instance therefore appear in later
    ''' responses.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    Dim strscreenxml As String
    Dim strconn As String
    Dim strunqid As String
    ''' <summary>
    ''' Shared return array used by FnSetToDB and FnCallFrmUIEvent; slot 0 holds the status and slot
    ''' 1 holds the response XML.
    ''' </summary>
    Dim StrRet(2) As String 'Array for passing Return values to calling function 
    Dim strdraft As String 'Variable for import the status "draft"
    Dim strstatus As String 'Variable for Import the Satus for Msg instance
    ''' <summary>
    ''' Holds data-layer results. In the shown code "-1" means success with XML in slot 1, "0" means
    ''' no record, and "1" means failure with a message.
    ''' </summary>
    Private StrLclRet(2) As String
    Private StrLclBR() As String = New String(2) {}

    Private strmode As String
    Private strCrtdBy As String
    Private strDtTime As String
    Private strScrChangXML As String
    Private strScrMVal As String
    Private strScrID As String
    Private strUsrID As String
    Private strKyFlds As String
    Private strPKID As String
    Private strTblName As String
    Private strid As String
    Private strMsgID As String
    Private strlinkid As String
    Private stropbrid As String
    Private strdispfld As String = "" '@R1
    Private strtxnflag As String
    Private strMnuID As String
    Private strxml As String
    Private strxml2 As String
    Private strlogtime As String
    Dim colnEntVar() As Collection
    Dim dsnew As DataSet = New DataSet
    Dim dsobj As DataSet = New DataSet
    Dim dsapp As DataSet = New DataSet
    Dim dsby As DataSet = New DataSet
    Dim dsdraft As DataSet = New DataSet
    Dim ds As DataSet = New DataSet
    Dim dsHis As DataSet = New DataSet
    Dim dssel As DataSet = New DataSet
    Dim dsun As DataSet = New DataSet
    Dim dt As DataTable = New DataTable
    ''' <summary>
    ''' Set True only by FnDeleteFrmDB once its transaction has begun. The Finally blocks of
    ''' FnFileGeneration, FnSetToDB and FnDeleteFrmDB roll back whenever it is still True.
    ''' </summary>
    Dim TxnFlag As Boolean
    Dim StrMsgParam As String 'Variable for Import the Msg Param
    Dim strerrmsg1 As String
    Dim strBrID As String
    Dim strPrdID As String
    Dim strAcctID As String
    Dim strmsgparam1 As String
    Dim strmsgparam2 As String
    Dim strerrmsgBR As String   'variable for business Rule
    Dim objdal As DAL_ECSProcess = New DAL_ECSProcess
    Dim objxmlmsg As clsXMLMessage = New clsXMLMessage
    Dim objsys As clsWELNONO = New clsWELNONO
    Dim objWELNONOGEN As clsWELNONOGEN = New clsWELNONOGEN
    Dim ObjWELNONO As clsWELNONO = New clsWELNONO
    Dim objtheysdll As New StrManip 'Class for StringManipulation
    Dim objdraft As New DAL_Draft 'Class for Darft
    Dim objuna As New TTUnAuthorized
    Dim objDATxn As New DAComCon 'DATxn Class
    Dim objthedll As New StrManip
    Dim objconfig As New CBS_Config
    Dim objbl As New BL_ECSProcess
    Dim objSeqGen As New DAComCon_SeqCreator

    Dim strLang As String
    Dim objbr As New ClsBRValidation
    Dim _ParentMnuId As String

    ''' <summary>
    ''' Loads screen data according to the mode tag in the request: N builds a new batch, M reopens
    ''' an existing batch, U reads a pending authorisation, V shows bills, H shows history and G
    ''' loads a draft. It returns "-1" with the rebuilt screen XML, or "1" with a message when
    ''' nothing is found.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try

            Dim LcStrRet(2) As String
            Dim strOpBrId As String
            Dim strFromChqDt As String
            Dim strToChqDt As String
            Dim strECSID As String
            Dim strSpncrBnkNme As String
            Dim strProcessingDate As String
            ' Must come first: it sets strunqid, strconn, strmode and strLang, and replaces dsobj
            ' with the parsed request.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)

            objDATxn.FuncCreateConnection(strunqid, strconn)
            ' Clears any grid XML that came in with the request, so a stale grid is not echoed
            ' back when a branch leaves TBLCONTROL untouched.
            dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = ""

            '@R0 Start
            '********Constructing Screen Main Value
            strScrMVal = dsobj.Tables(strTblName).Rows(0)("BrID") + "|" + dsobj.Tables(strTblName).Rows(0)("FromChqDt") + "|" + dsobj.Tables(strTblName).Rows(0)("ToChqDt")

            ' The screen key here becomes BrID|FromChqDt|ToChqDt, which overrides the BrID|ECSID
            ' key set by FnAssgnEvToStr. The sponsor bank name is read from the request's
            ' TBLCONTROL, not from the serialized copy below.
            strSpncrBnkNme = dsobj.Tables("TBLCONTROL").Rows(0)("SpcrBnkNme")


            '@R0 End
            ds = objthedll.FnXMLToDS(strscreenxml, "")

            ' ds is rebuilt from the serialized request so that its TBLCONTROL can be swapped out
            ' and sent back without changing dsobj.
            objbl.ScrXmlSchema = _ScrXmlSchema
            objbl.ScrXmlCaption = _ScrXmlCaption
            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)


            ' These columns are read from the first table of the reparsed request. Its first row
            ' must carry BrID, FromChqDt, ToChqDt and EcsID, or the read throws.
            strOpBrId = ds.Tables(0).Rows(0)("BrID")
            strFromChqDt = ds.Tables(0).Rows(0)("FromChqDt")
            strToChqDt = ds.Tables(0).Rows(0)("ToChqDt")
            strECSID = ds.Tables(0).Rows(0)("EcsID")
            ' The mode tag comes from evOprtnTag. A tag that matches no case falls through and
            ' returns LcStrRet unfilled.
            Select Case strmode
                Case "N"
                    strProcessingDate = dsobj.Tables("TBLCONTROL").Rows(0)("ProcessDt")

                    ' New batch: fetches the eligible accounts for the branch, sponsor bank and
                    ' cheque date range.
                    StrLclRet = objdal.FnFtchECSAcct(strunqid, strOpBrId, strSpncrBnkNme, strFromChqDt, strToChqDt)

                    'Checking If record exists in DB or not
                    If StrLclRet(0) = "-1" Then

                        Dim dsMaster As DataSet = New DataSet
                        ' Slot 1 holds result XML; its first table is the list of account rows
                        ' shown in the grid.
                        dsMaster = objthedll.FnXMLToDS(StrLclRet(1), "")

                        Dim dtt As DataTable = New DataTable

                        dtt = New DataTable
                        dtt.Columns.Add("DataGrid1", Type.GetType("System.String"))
                        Dim drnew As DataRow = dtt.NewRow
                        dtt.Rows.Add(drnew)

                        Dim drd As DataTable = New DataTable
                        Dim dsum As DataSet = New DataSet
                        ' The rows are copied into a separate dataset named NewDataSet with a
                        ' table named ITEMDET, and then serialized in attribute form into the
                        ' single DataGrid1 cell.
                        drd = dsMaster.Tables(0).Copy
                        dsum.Tables.Add(drd)
                        dsum.Tables(0).TableName = "ITEMDET"
                        dsum.DataSetName = "NewDataSet"
                        dtt.Rows(0)("DataGrid1") = objthedll.FnXMLInAttrFrmt(dsum)

                        'Grid ends


                        dtt.Columns.Add("BrID", Type.GetType("System.String"))
                        dtt.Columns.Add("ProcessDt", Type.GetType("System.String"))
                        dtt.Columns.Add("FromChqDt", Type.GetType("System.String"))
                        dtt.Columns.Add("ToChqDt", Type.GetType("System.String"))
                        dtt.Columns.Add("SpncrBnkNme", Type.GetType("System.String"))
                        dtt.Columns.Add("ECSID", Type.GetType("System.String"))

                        ' Echoes the request's filter values back, so the screen keeps what the
                        ' user entered alongside the new grid.
                        dtt.Rows(0)("BrID") = strOpBrId
                        dtt.Rows(0)("ProcessDt") = strProcessingDate
                        dtt.Rows(0)("FromChqDt") = strFromChqDt
                        dtt.Rows(0)("ToChqDt") = strToChqDt
                        dtt.Rows(0)("SpncrBnkNme") = strSpncrBnkNme
                        ' A fresh ECSID is taken from the sequence generator for every successful
                        ' new fetch, even if the user never saves. FuncGenCode returns Nothing
                        ' when the sequence gives back no row.
                        dtt.Rows(0)("ECSID") = FuncGenCode(strunqid, "ECSID", "")
                        dtt.TableName = "TBLCONTROL"

                        ' The old TBLCONTROL is replaced instead of edited, because the new table
                        ' has a different column set, including DataGrid1.
                        ds.Tables.Remove("TBLCONTROL")
                        ds.Tables.Add(dtt)

                    End If

                    'Function calling from DAL and checking if record exists in DB or not
                    If StrLclRet(0) = "0" Then

                        ' "0" from the data layer means no matching accounts. The V017 text is
                        ' read in the user's language and returned with status "1".
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet

                    ElseIf StrLclRet(0) = "-1" Then
                        StrLclRet(0) = "-1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet

                    End If

                ' Modify: reloads an existing batch by branch and ECSID.
                Case "M"
                    'Fetching Details from Database in Modify Mode
                    StrLclRet = objdal.FnFtchECSPrcs(strunqid, strOpBrId, strECSID)

                    ' On success, result table 1 holds the grid rows and row 0 of table 0 holds
                    ' the batch header (sponsor bank, from date, to date). The stored header
                    ' values replace whatever the request carried.
                    If StrLclRet(0) = "-1" Then
                        Dim dsMaster As DataSet = New DataSet
                        dsMaster = objthedll.FnXMLToDS(StrLclRet(1), "")

                        Dim dtt As DataTable = New DataTable

                        dtt = New DataTable
                        dtt.Columns.Add("DataGrid1", Type.GetType("System.String"))
                        Dim drnew As DataRow = dtt.NewRow
                        dtt.Rows.Add(drnew)

                        Dim drd As DataTable = New DataTable
                        Dim dsum As DataSet = New DataSet
                        drd = dsMaster.Tables(1).Copy
                        dsum.Tables.Add(drd)
                        dsum.Tables(0).TableName = "ITEMDET"
                        dsum.DataSetName = "NewDataSet"
                        dtt.Rows(0)("DataGrid1") = objthedll.FnXMLInAttrFrmt(dsum)

                        'Grid ends

                        dtt.Columns.Add("BrID", Type.GetType("System.String"))
                        dtt.Columns.Add("SpcrBnkNme", Type.GetType("System.String"))
                        dtt.Columns.Add("FromChqDt", Type.GetType("System.String"))
                        dtt.Columns.Add("ToChqDt", Type.GetType("System.String"))
                        dtt.Columns.Add("ECSID", Type.GetType("System.String"))


                        dtt.Rows(0)("BrID") = strOpBrId
                        dtt.Rows(0)("SpcrBnkNme") = dsMaster.Tables(0).Rows(0)("SpncrBnkNme")
                        dtt.Rows(0)("FromChqDt") = dsMaster.Tables(0).Rows(0)("EcsFrmDt")
                        dtt.Rows(0)("ToChqDt") = dsMaster.Tables(0).Rows(0)("EcsToDt")

                        dtt.Rows(0)("ECSID") = strECSID

                        dtt.TableName = "TBLCONTROL"
                        ds.Tables.Remove("TBLCONTROL")
                        ds.Tables.Add(dtt)

                    Else
                        ' Any status other than "-1", including "0", is reported as
                        ' record-not-found (V017) with status "1".
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet


                    End If

                    'Function calling from DAL and checking if record exists in DB or not
                    If StrLclRet(0) = "0" Then

                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet

                    ElseIf StrLclRet(0) = "-1" Then
                        ' After a successful rebuild, the modify branch returns here with status
                        ' "-1" and ds holding the new TBLCONTROL.
                        StrLclRet(0) = "-1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet

                    End If

                    '***Checking into Unauthorised table
                    'This line must be added in all the forms for modify, copy, delete, authorise 
                    LcStrRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)

                    If LcStrRet(0) = "6" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", strLang, "MSG"), "")
                        LcStrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    ElseIf LcStrRet(0) <> "0" Then
                        dsun = objthedll.FnXMLToDS(LcStrRet(1), "")
                        ds = objthedll.FnXMLToDS(dsun.Tables(0).Rows(0)(0), "")
                        If ds.Tables(0).Rows.Count > 0 Then
                            objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                            LcStrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            Return LcStrRet
                        End If
                    Else
                        Dim LcStrRet23() As String = objdal.Fngetdata(strunqid, strBrID, strPrdID, strAcctID)
                        Dim ds12 As DataSet = New DataSet
                        Dim dt12 As DataTable = New DataTable

                        If LcStrRet23(0) <> "1" Then

                            ds12 = objthedll.FnXMLToDS(LcStrRet23(1), "")
                            dt12 = dsobj.Tables("TBLCONTROLDEF").Copy()
                            ds12.Tables.Add(dt12)
                            objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, "Y", "N", "N")
                            LcStrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds12, StrErrMsg)
                            LcStrRet(0) = "-1"
                            Return LcStrRet
                        Else
                            LcStrRet(0) = "1"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                            LcStrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            Return LcStrRet
                        End If
                    End If

                    '****************************************

                Case "U"
                    ' Pending authorisation: the pending row is located by the HDU_PK_ID held in
                    ' TBLCONTROLDEF.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

                    Dim StrLclRet() As String = objuna.FnGETUnAuth(strunqid, strPKID)
                    dsobj = objthedll.FnXMLToDS(StrLclRet(1), "")
                    ' The pending row stores a whole screen XML in its first cell, so it is parsed
                    ' twice: once for the row and once for the stored screen.
                    dsun = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0), "")
                    ' Passes the record-status flags for this mode to the shared helper through
                    ' the entity collection before the response is built.
                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                    LcStrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsun, StrErrMsg)
                    LcStrRet(0) = "-1"

                ' View: lists bills up to the ToChqDt for the branch, product and account taken
                ' from BRS_tBillsReceivDet. ProcessDt and FromChqDt are read but are not passed to
                ' the data layer.
                Case "V"
                    Dim dttt As DataTable = New DataTable
                    Dim drrr As DataSet = New DataSet

                    Dim dsmainn As DataSet = New DataSet
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    Dim dsHiss1 As DataSet = New DataSet
                    Dim strBrID As String
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    Dim strPrdID As String
                    Dim strAcctID As String
                    Dim strFrmChqDt As String
                    Dim strProcDt As String
                    Dim strUptoChqDt As String
                    strBrID = dsobj.Tables("TBLCONTROL").Rows(0)("BrID")
                    strProcDt = dsobj.Tables("TBLCONTROL").Rows(0)("ProcessDt")
                    strFrmChqDt = dsobj.Tables("TBLCONTROL").Rows(0)("FromChqDt")
                    strUptoChqDt = dsobj.Tables("TBLCONTROL").Rows(0)("ToChqDt")
                    strPrdID = dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("BRSPrdId")
                    strAcctID = dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("BRSAcctId")

                    'Fetching the Control values from the table 

                    Dim LcStrBr() As String = objdal.FnBRS_sSelBillsView(strunqid, strBrID, strUptoChqDt, strPrdID, strAcctID)
                    ' "0" means no bills. The P019 message is returned with the request dataset
                    ' unchanged and status "1".
                    If LcStrBr(0) = "0" Then
                        LcStrRet(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"), "")
                        LcStrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return LcStrRet
                    Else
                        ' The first result table becomes the ITEMDET grid. The grid XML is written
                        ' only when there is at least one row, so an empty result leaves DataGrid1
                        ' blank.
                        dsHis = objthedll.FnXMLToDS(LcStrBr(1), "")
                        dttt = dsHis.Tables(0).Copy
                        drrr.Tables.Add(dttt)
                        drrr.Tables(0).TableName = "ITEMDET"

                        'New code added for handling error message
                        If drrr.Tables.Count > 0 Then
                            If drrr.Tables(0).Rows.Count > 0 Then
                                dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = drrr.GetXml
                            End If
                        End If

                        ' Table1 must exist in the result with an Amount in its first row. That
                        ' amount becomes the total, and the grid row count becomes ToChequeNo; for
                        ' example, 4 bills give ToChequeNo = 4.
                        dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("TotalChequeAmount") = dsHis.Tables("Table1").Rows(0)("Amount")
                        dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("ToChequeNo") = drrr.Tables(0).Rows.Count
                        LcStrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        LcStrRet(0) = "-1"
                        Return LcStrRet
                    End If

                ' History: rows for HDU_PK_ID are returned under the table name SAM_tPDC, with a
                ' copy of TBLCONTROLDEF added so the screen keeps its key.
                Case "H"
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    Dim LcStrRet11() As String = objdal.FnGetHist(strunqid, strPKID)
                    ' Any status other than "1" counts as success here. Only "1" produces the P019
                    ' message.
                    If LcStrRet11(0) <> "1" Then
                        dsHis = objthedll.FnXMLToDS(LcStrRet11(1), "")
                        dsHis.Tables(0).TableName = "SAM_tPDC"
                        dt = dsobj.Tables("TBLCONTROLDEF").Copy()
                        dsHis.Tables.Add(dt)
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                        LcStrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsHis, StrErrMsg)
                        LcStrRet(0) = "-1"
                        Return LcStrRet
                    Else
                        LcStrRet(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"), "")
                        LcStrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return LcStrRet

                    End If

                ' Draft: the saved screen XML is unwrapped the same way as in U mode.
                Case "G"
                    Dim ds11 As DataSet = New DataSet
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    Dim LcStrRet11() As String = objdraft.FnGetDraft(strunqid, strPKID)
                    dsdraft = objthedll.FnXMLToDS(LcStrRet11(1), "")
                    ds11 = objthedll.FnXMLToDS(dsdraft.Tables(0).Rows(0)(0), "")
                    ' The primary key is written back into the restored draft so later saves refer
                    ' to the same draft row.
                    ds11.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    LcStrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds11, StrErrMsg)
                    LcStrRet(0) = "-1"

            End Select

            ' Only the U and G branches reach this point with a filled array; every other branch
            ' returns earlier.
            Return LcStrRet

        Catch ex As Exception

            ' Exceptions are rethrown unchanged, and the Finally block below still closes the
            ' connection.
            Throw

        Finally
            'Closing the database connections
            objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function
    ''' <summary>
    ''' Returns the DAL result as a dataset when the status is "-1", otherwise the parsed request
    ''' unchanged. An exception is passed on to the caller.
    ''' </summary>
    Public Function FnFileGeneration(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As DataSet
        Try
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            Dim strOpBrId As String = dsobj.Tables("TBLCONTROL").Rows(0)("BrID")
            Dim strusrid As String
            Dim strECSID As String = dsobj.Tables("TBLCONTROL").Rows(0)("ECSID")
            strusrid = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            objDATxn.FuncCreateConnection(strunqid, strconn)
            ' The screen key is rebuilt from TBLCONTROL as BrID|ECSID for this call.
            strScrMVal = dsobj.Tables("TBLCONTROL").Rows(0)("BrID") + "|" + dsobj.Tables("TBLCONTROL").Rows(0)("ECSID")

            StrLclRet = objdal.FnECSFileGeneration(strunqid, strOpBrId, strECSID)

            ' Only a "-1" result replaces dsobj. For any other status, the dataset parsed from the
            ' request is returned unchanged.
            If StrLclRet(0) = "-1" Then
                dsobj = objthedll.FnXMLToDS(StrLclRet(1), "")
            End If

            Return dsobj

        Catch ex As Exception
            Throw

        Finally
            ' Rolls back only when a transaction left open by an earlier FnDeleteFrmDB call is
            ' still flagged. This method does not begin a transaction of its own.
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function

    ''' <summary>
    ''' Saves screen data. Mode E runs file generation, and mode MC updates the
    ''' pending-authorisation row and then the batch record. The response is always rebuilt from
    ''' dsobj and the accumulated messages.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsHiss1 As DataSet = New DataSet

            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)

            Dim strOpBrId As String = dsobj.Tables("TBLCONTROL").Rows(0)("BrID")

            Dim strECSID As String = dsobj.Tables("TBLCONTROL").Rows(0)("ECSID")
            Dim strusrid As String = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            Dim BRSStatus As String
            BRSStatus = "-1"
            Dim strPrcsDtTime As String
            Dim strECSStatus As String


            ' The shared array is marked as success before any work, and it is returned only
            ' through StrRet(1) mirroring below.
            StrRet(0) = "-1"
            objDATxn.FuncCreateConnection(strunqid, strconn)
            strScrMVal = dsobj.Tables("TBLCONTROL").Rows(0)("BrID") + "|" + dsobj.Tables("TBLCONTROL").Rows(0)("ECSID")

            ' The request is reserialized and validated before the mode switch. When the mode is
            ' neither E nor MC, the validation status stays in StrLclRet(0) and is what gets
            ' returned.
            ds = objthedll.FnXMLToDS(strscreenxml, "")

            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            objbl.ScrXmlSchema = _ScrXmlSchema
            objbl.ScrXmlCaption = _ScrXmlCaption
            StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
            strxml = objtheysdll.FnDSToXML(ds)
            Dim dsExistVar As DataSet = New DataSet
            Select Case strmode


                Case "E"
                    ' Same call as FnFileGeneration: on "-1" the generated result replaces dsobj,
                    ' and so it becomes the returned XML.
                    StrLclRet = objdal.FnECSFileGeneration(strunqid, strOpBrId, strECSID)
                    If StrLclRet(0) = "-1" Then
                        dsobj = objthedll.FnXMLToDS(StrLclRet(1), "")
                    End If

                Case "MC"

                    ' The pending-authorisation row is updated first, keyed by menu, screen key
                    ' and operating branch. The batch record is updated only if that call returns
                    ' "-1".
                    StrLclRet = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strusrid, strDtTime)
                    If StrLclRet(0) = "-1" Then
                        StrLclRet = objdal.FnUpdECSProcess(strunqid, strOpBrId, strstatus, strPrcsDtTime, strECSStatus, strdraft, strECSID, strxml, strusrid)
                    End If

                    If StrLclRet(0) = "-1" Then
                        ' The P001 text is always read in en-US, whatever the user's language. It
                        ' reaches the caller through StrErrMsg, because slot 1 is overwritten
                        ' below.
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", "en-US", "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrRet(0) = "-1"
                    End If

            End Select

            ' Whatever the mode, slot 1 is replaced by XML built from dsobj together with every
            ' message appended so far.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            Return StrLclRet

        Catch ex As Exception
            Throw
        Finally
            ' Rolls back if a delete transaction is still flagged open on this instance.
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)

            End If
            objDATxn.FuncCloseConnection(strunqid)

        End Try


    End Function

    ''' <summary>
    ''' Deletes the record in mode D inside a read-committed transaction. It commits only when the
    ''' data layer reports "-1"; otherwise the Finally block rolls back because TxnFlag is still
    ''' True.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal blnAllowOverride As Boolean = False)
        Try
            Dim strAstCd As String
            Dim BlnFlg As Boolean = False
            Dim strdel As String
            Dim LcStrRet(2) As String
            FnAssgnEvToStr(strXML, colnEntVar, dsobj)
            ' The first request table must have an AssetCode column, even in modes other than D,
            ' or this line throws before any mode check.
            strAstCd = dsobj.Tables(strTblName).Rows(0)("AssetCode")
            If strmode = "D" Then
                objDATxn.FuncCreateConnection(strunqid, strconn)
                ' The flag is raised right after BeginTransaction, so any failure from here to the
                ' commit is rolled back in Finally.
                objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                TxnFlag = True
                ds = objthedll.FnXMLToDS(strscreenxml, "")
                Dim strXML1 As String = objthedll.FnDSToXML(ds)
                objdal.ScrXmlSchema = _ScrXmlSchema
                strdel = "Y"
                ' The delete is keyed by screen id and the screen key that FnAssgnEvToStr built as
                ' BrID|ECSID; the "Y" argument is passed as strdel.
                StrLclRet = objdal.FndeleteAst(strunqid, strScrID, strScrMVal, strdel, BlnFlg)

                If StrLclRet(0) = "-1" Then
                    ' On success the P004 message is added, and it ends up in the XML built from
                    ' dsobj.
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"), "")
                    StrLclRet(1) = StrErrMsg

                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                    If StrLclRet(0) = "-1" Then
                        ' Clearing the flag after the commit keeps Finally from rolling back work
                        ' that is already committed.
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
            LcStrRet(1) = StrLclRet(1)
            Return StrLclRet


        Catch ex As Exception
            Throw
        Finally
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)

        End Try
    End Function

    ''' <summary>
    ''' Adds a text column to the first table and sets it in row 0. DataTable.Columns.Add throws if
    ''' the column already exists, and a Nothing value fails at ToString.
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
    ''' Same as FnAssignToDS but safe to repeat: the column is added only if no column has exactly
    ''' that name, and then the value is set in row RowID. A RowID outside the table's rows throws.
    ''' </summary>
    Private Function FnAssignToDS1(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Integer)
        Try
            Dim blnColExists As Boolean = False
            Dim dc As DataColumn = New DataColumn
            ' Names are compared with =, so a name that differs only in letter case is treated as
            ' a new column.
            For i As Integer = 0 To DSet.Tables(0).Columns.Count - 1
                If DSet.Tables(0).Columns(i).ColumnName = ItmName Then
                    blnColExists = True
                    Exit For
                End If
            Next
            If Not blnColExists Then DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(RowID)(ItmName) = ItmVal.ToString

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Schema used to parse request XML in FnAssgnEvToStr, FnInitPage and FnCallFrmUIEvent; it is
    ''' also passed to the business and data layers.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            ScrXmlSchema = _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property
#Region "Methods"

    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property
    Private _ParentScrId As String

    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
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
    Private _ParentXML As String

#End Region

    ''' <summary>
    ''' Parses the request and fills the class fields that every main method depends on. The request
    ''' must contain a common table with the ev* values, a first screen table with BrID and ECSID,
    ''' and a TBLCONTROLDEF table with HDU_PK_ID.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            Dim DSCommon As DataSet = New DataSet

            ' The ByRef DS is replaced, so the caller's dataset (dsobj at every call site) is a
            ' new object after this returns.
            DS = New DataSet


            DSCommon.DataSetName = "NewDataSet"
            ' First parse: fills the entity collection and the screen tables, checked against the
            ' screen schema.
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
            ' Second parse, without a schema: puts the common ev* values into the first table of
            ' DSCommon.
            objxmlmsg.FuncGetXMLString(strXML, DSCommon, DS, StrErrMsg)
            strScrID = DSCommon.Tables(0).Rows(0)("evScrId")
            strUsrID = DSCommon.Tables(0).Rows(0)("evUsrId")
            strmode = DSCommon.Tables(0).Rows(0)("evOprtnTag")
            strMnuID = DSCommon.Tables(0).Rows(0)("evMnuId")
            strlogtime = DSCommon.Tables(0).Rows(0)("evLogTime")
            strDtTime = DSCommon.Tables(0).Rows(0)("evDateTime")
            strLang = DSCommon.Tables(0).Rows(0)("evUsrBrwLang")
            strTblName = DS.Tables(0).TableName
            ' The connection and transaction key is user id + screen id + evDateTime; for example,
            ' "U7" + "S12" + "T1" gives "U7S12T1". Every open, commit, rollback and close in this
            ' class uses it.
            strunqid = strUsrID + strScrID + strDtTime
            strconn = objconfig.GetCnStr
            ' Default screen key BrID|ECSID, for example "101|E9". It is used by the
            ' unauthorised-table calls and by the delete, and FnFetchFrmDB overrides it.
            strScrMVal = DS.Tables(strTblName).Rows(0)("BrID") + "|" + DS.Tables(strTblName).Rows(0)("ECSID")
            strBrID = DS.Tables(strTblName).Rows(0)("BrID")
            strscreenxml = objthedll.FnDSToXML(DS)

            ' The primary key is read on every request, so TBLCONTROLDEF must be present even when
            ' the mode does not use it.
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            stropbrid = DSCommon.Tables(0).Rows(0)("evBrId")

        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Takes the next value of the named sequence, optionally per branch. The generator returns XML
    ''' whose first row holds Value; if there is no table or no row, the function ends without
    ''' Return and gives Nothing.
    ''' </summary>
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")


        Try
            Dim dschk2 As New DataSet
            Dim dschk As New DataSet
            Dim strCurVal As String
            dschk = objthedll.FnXMLToDS(objSeqGen.GetNextValue(strunqid, strPurpose, strBrID), "")
            If dschk.Tables.Count > 0 Then
                If dschk.Tables(0).Rows.Count > 0 Then
                    strCurVal = dschk.Tables(0).Rows(0)("Value")
                    Return strCurVal


                End If
            End If

        Catch ex As Exception

            Throw


        End Try
    End Function
    ''' <summary>
    ''' Returns list items for the given purpose as XML. It uses strunqid from the last
    ''' FnAssgnEvToStr call on this instance and replaces the shared ds field.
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
    ''' Asks the sequence generator to accept strCurVal. When the returned Changed flag is not "0",
    ''' the generator's Value is used instead; for example, Changed "1" with Value "E43" returns
    ''' "E43", while Changed "0" returns strCurVal.
    ''' </summary>
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")


        Try
            Dim dschk2 As New DataSet
            Dim dschk As New DataSet
            Dim strNewCd As String
            dschk2 = objthedll.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
            If dschk2.Tables(0).Rows(0)("Changed") <> "0" Then
                strNewCd = dschk2.Tables(0).Rows(0)("Value")
            Else
                strNewCd = strCurVal
            End If
            Return strNewCd

        Catch ex As Exception

            Throw


        End Try
    End Function

    ''' <summary>
    ''' Prepares a blank screen. It works on a local dataset named DETAIL and does not call
    ''' FnAssgnEvToStr, so it opens no connection and leaves the class state as it was.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim ds As DataSet = New DataSet
            Dim strret(2) As String
            ds.DataSetName = "DETAIL"
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)

            'Assigning BrId Values
            ds.Tables("TBLCONTROL").Rows(0)("BrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            ' BrID in TBLCONTROL has already been set from evBrId in the entity collection, so the
            ' screen opens on the user's branch.
            strret(0) = "-1"
            strret(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return strret

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Handles a screen event by toggling one task according to SecAmtChk. The control and event
    ''' names are not used to choose behaviour.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As Boolean = False)
        Try
            ' Parses into the class-level ds, so the first table of the request must carry
            ' SecAmtChk, SecPercentLBound and SecPercentUBound.
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            ' Only "Y" enables the task. Any other value disables it and resets both percentage
            ' bounds to 0, so values from a previous entry are not kept.
            If ds.Tables(0).Rows(0)("SecAmtChk") = "Y" Then
                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "TSK_ENB")
            Else
                objWELNONOGEN.FnChngEntColValues(colnEntVar, "evTASKNAME", "TSK_DSB")
                ds.Tables(0).Rows(0)("SecPercentLBound") = 0
                ds.Tables(0).Rows(0)("SecPercentUBound") = 0
            End If

            StrRet(0) = "-1"
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Property ScrXmlCaption() As String
        Get
            ScrXmlCaption = _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property


End Class
End Namespace
