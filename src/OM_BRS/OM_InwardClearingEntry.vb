Imports System.Data
Imports System.Math
Imports WELNONOFRW
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.DAL_BRS
Imports WELNONO.BRValidation

Namespace OM_BRS
Public Class OM_InwardClearingEntry
    ''' <summary>
    ''' StrErrMsg starts as an empty ERRMSG element, and each FuncAppendMessage call returns a
    ''' larger block that is stored back here. Because it is an instance field, messages from
    ''' earlier calls on the same object stay in it. No method of this class assigns the empty
    ''' element back.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    Dim strscreenxml As String
    ''' <summary>
    ''' strunqid is set in FnAssgnEvToStr to user id, screen id and event date-time joined together.
    ''' It keys the connection and transaction that objDATxn opens, commits, rolls back and closes,
    ''' so every call on one request must use the same value. strconn is the connection string read
    ''' from configuration.
    ''' </summary>
    Dim strconn, strunqid As String
    ''' <summary>
    ''' Each array is declared with upper bound 2, so it has slots 0 to 2. Slot 0 carries a status
    ''' code and slot 1 the XML reply. In the write paths "-1" is the success value that leads to a
    ''' commit.
    ''' </summary>
    Dim StrRet(2), strdraft, strstatus, StrLclRet(2), StrLclBR(2) As String
    ''' <summary>
    ''' strmode holds the evOprtnTag event value and picks the branch in FnFetchFrmDB and FnSetToDB.
    ''' strScrMVal is the record key "BrId|BusnsDt|BatchID": for example, branch "BR01" with batch
    ''' "1" gives "BR01|" plus the business date plus "|1". It is used to find queued unauthorised,
    ''' draft and delete entries.
    ''' </summary>
    Dim strmode, strCrtdBy, strDtTime, strScrChangXML, strScrMVal, strScrID, strUsrID, strKyFlds, strPKID, strTblName, strid, strMsgID, strlinkid, stropbrid As String
    Dim strdispfld As String = ""
    Dim strtxnflag As String
    Dim strMnuID, strxml, strxml2, strlogtime As String
    Dim colnEntVar() As Collection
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
    Dim objdal As New DAL_InwardClearingEntry
    Dim objxmlmsg As New FRW.TTXMLMessage.clsXMLMessage
    Dim objsys As New DAL_WELNONO.clsWELNONO
    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' TxnFlag is set True right after each FuncBeginTransaction and False after the matching
    ''' commit or rollback. The Finally blocks roll back while it is still True, so an exception, or
    ''' a branch that leaves without committing, undoes the open transaction.
    ''' </summary>
    Dim TxnFlag As Boolean
    Dim objtheysdll As New FRW.TTDeveloper.StrManip
    Dim objdraft As New FRW.TTDraft.DAL_Draft
    Dim objuna As New FRW.TTUnAuthorized.TTUnAuthorized
    Dim objDATxn As New DAComCon
    Dim StrMsgParam As String
    Dim objthedll As New FRW.TTDeveloper.StrManip
    Dim objconfig As New FRW.CBS_Config.CBS_Config
    Dim strerrmsg1, strBrID, strPrdID, strAcctID As String
    Dim strmsgparam1 As String
    Dim strmsgparam2 As String
    Dim strerrmsgBR As String
    ''' <summary>
    ''' objbl runs FnRecValdtn. It needs ScrXmlSchema and ScrXmlCaption copied onto it before each
    ''' call, which is why every validating branch sets both properties first.
    ''' </summary>
    Dim objbl As New BL_BRS.BL_InwardClearingEntry
    ''' <summary>
    ''' objDMan is a second DAL_InwardClearingEntry instance. Only FnExecuteDataset uses it; every
    ''' other database call goes through objdal.
    ''' </summary>
    Dim objDMan As New DAL_BRS.DAL_InwardClearingEntry
    Dim objSeqGen As New frw.TTSeqCreator.DAComCon_SeqCreator
    Dim strLang As String
    Dim objbr As New ClsBRValidation
    ''' <summary>
    ''' When ParentMnuId is not empty, the approval-required save paths (NC/GC needing approval, and
    ''' C/MC) also try to queue the parent screen's record, using ParentXML, under the same
    ''' strScrMVal key.
    ''' </summary>
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String

    ''' <summary>
    ''' Reads data for the screen according to the operation tag. N validates a new record; M checks
    ''' business rules, then the batch, then any pending unauthorised copy; U loads a queued
    ''' unauthorised snapshot; V lists bills; H loads history; G loads a draft. Slot 0 of the result
    ''' is a status code and slot 1 the reply XML. The connection is opened here and closed in
    ''' Finally on every path.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Dim StrOpt(2) As String
        Dim strvalue, strBusnsDt, strBatchID As String
        Dim strBranchId As String
        Dim dtbl As DataTable
        Dim tbl As DataTable
        Dim colnTempVars() As Collection
        Dim dsresult As DataSet


        Dim dtnew As DataTable
        Dim dsBRS_tIWClrEntry As DataSet
        Dim tblBRS_tIWClrEntry As DataTable
        Dim dsTblControl, dsTBLCONTROLDEF, dst As DataSet
        Dim drnew As DataRow
        Dim dtHis As DataTable
        Try
            ' This must run first, because it fills strmode, strunqid, strconn, strscreenxml,
            ' strPKID, stropbrid and the other fields used below. It throws before any database
            ' work if the expected tables are absent.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            ' strscreenxml was already serialised by FnAssgnEvToStr and still holds the incoming
            ' grid. Branches that rebuild ds from it therefore see the original grid, while
            ' replies built from dsobj carry an empty DataGrid1.
            dsobj.Tables("SAM_tBrMst").Rows(0)("DataGrid1") = ""
            strScrMVal = dsobj.Tables("SAM_tBrMst").Rows(0)("BrId") + "|" + dsobj.Tables("BRS_tIWClrEntry").Rows(0)("BusnsDt") + "|" + dsobj.Tables("BRS_tIWClrEntry").Rows(0)("BatchID")

            Select Case strmode
                Case "N"
                    ' Schema and caption are copied onto objbl before FnRecValdtn, which receives
                    ' the raw request XML rather than strscreenxml.
                    objbl.ScrXmlSchema = ScrXmlSchema
                    objbl.ScrXmlCaption = ScrXmlCaption
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                    ' Arrays are reference types, so after this StrOpt and the StrLclRet field are
                    ' the same array, and writing StrOpt(1) also changes StrLclRet(1). If the
                    ' status is neither "-1" nor "1", the validator's own slot 0 is returned with
                    ' this screen XML.
                    StrOpt = StrLclRet
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    StrOpt(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrLclRet(1))
                    ' "-1" from validation returns the parsed request with the messages so far.
                    ' "1" adds V023, with "Record" as its parameter, and returns status "1".
                    If StrLclRet(0) = "-1" Then
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrOpt(0) = "-1"
                        StrOpt(1) = XMLStr
                    ElseIf StrLclRet(0) = "1" Then
                        strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                        strvalue = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("Record", strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strvalue)
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrOpt(0) = "1"
                        StrOpt(1) = XMLStr
                    End If
                Case "M"
                    ' Business rules run on the full screen XML before any data is read. A "0"
                    ' result returns at once, and the rule's slot 1 becomes the whole error block.
                    StrLclBR = objbr.FnBrValidation(strMnuID, strscreenxml, strmode, strunqid, strLang)
                    If StrLclBR(0) = "0" Then 'if Br validation fails
                        StrErrMsg = StrLclBR(1)
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    objbl.ScrXmlSchema = ScrXmlSchema
                    objbl.ScrXmlCaption = ScrXmlCaption
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    ' The tables are taken by position: table 0 must be SAM_tBrMst and table 1
                    ' BRS_tIWClrEntry, in the order the screen XML supplies them.
                    strBranchId = ds.Tables(0).Rows(0)("BrId")
                    strBusnsDt = ds.Tables(1).Rows(0)("BusnsDt")
                    strBatchID = ds.Tables(1).Rows(0)("BatchID")
                    ' FnGetBatch returns "-1" when it finds the batch. Its rows are then shown in
                    ' the grid and the reply returns at the following "-1" check. "0" adds V017
                    ' and returns status "1". Only other codes go on to the unauthorised lookup.
                    StrLclRet = objdal.FnGetBatch(strunqid, strBranchId, strBusnsDt, strBatchID)
                    If StrLclRet(0) = "-1" Then
                        dsresult = New DataSet
                        dsresult = objthedll.FnXMLToDS(StrLclRet(1))
                        tbl = New DataTable
                        tbl = New DataTable
                        tbl.Columns.Add("DataGrid1", Type.GetType("System.String"))
                        drnew = tbl.NewRow()
                        tbl.Rows.Add(drnew)
                        dtnew = New DataTable
                        dst = New DataSet
                        dtbl = New DataTable
                        dsTblControl = New DataSet
                        ' The first result table is copied into a new DataSet named NewDataSet
                        ' with the table ITEMDET. FnXMLInAttrFrmt turns it into the grid XML
                        ' stored in DataGrid1, and DynTlBrChange is set to "F|Y" in the control
                        ' definitions.
                        dtnew = dsresult.Tables(0).Copy
                        dst.Tables.Add(dtnew)
                        dst.Tables(0).TableName = "ITEMDET"
                        dst.DataSetName = "NewDataSet"
                        ds.Tables("SAM_tBrMst").Rows(0)("DataGrid1") = objthedll.FnXMLInAttrFrmt(dst)
                        ds.Tables("TBLCONTROLDEF").Rows(0)("DynTlBrChange") = "F|Y"
                    End If
                    If StrLclRet(0) = "0" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"))
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet
                    End If

                    If StrLclRet(0) = "-1" Then
                        StrLclRet(0) = "-1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet
                    End If
                    ' FnFetchFrmUnAuth looks for a queued unauthorised copy under this key. "6"
                    ' adds P009. Any other non-"0" code means a snapshot exists. "0" means none,
                    ' and the list data is read instead.
                    StrOpt = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                    If StrOpt(0) = "6" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", strLang, "MSG"))
                        StrOpt(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    ElseIf StrOpt(0) <> "0" Then
                        dsun = objthedll.FnXMLToDS(StrOpt(1))
                        ' The snapshot is nested: the first cell of the outer result holds the
                        ' saved screen XML, which is parsed a second time. If that inner first
                        ' table has no rows, control reaches the final Return with StrOpt as the
                        ' lookup left it.
                        ds = objthedll.FnXMLToDS(dsun.Tables(0).Rows(0)(0))
                        If ds.Tables(0).Rows.Count > 0 Then
                            objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                            StrOpt(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            Return StrOpt
                        End If
                    Else
                        Dim strListRet() As String
                        ' strBrID comes from the BrID column of the first request table, read in
                        ' FnAssgnEvToStr.
                        strListRet = objdal.Fngetdata(strunqid, strBrID, strPrdID, strAcctID)
                        Dim dsList As New DataSet
                        Dim dt1 As New DataTable
                        ' Any result but "1" is treated as data. The request's TBLCONTROLDEF is
                        ' appended so the reply keeps its control definitions, and the status is
                        ' "-1". A "1" adds V017.
                        If Not strListRet(0) = "1" Then
                            dsList = objthedll.FnXMLToDS(strListRet(1))
                            dt1 = dsobj.Tables("TBLCONTROLDEF").Copy
                            dsList.Tables.Add(dt1)
                            objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, "Y", "N", "N")
                            StrOpt(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsList, StrErrMsg)
                            StrOpt(0) = "-1"
                            Return StrOpt
                        Else
                            StrOpt(0) = "1"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"))
                            StrOpt(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            Return StrOpt
                        End If
                    End If
                Case "U"
                    Dim strUnAuthRet() As String
                    ' HDU_PK_ID identifies the queued entry. dsobj is replaced by the lookup
                    ' wrapper, whose first cell holds the saved screen XML that is parsed into
                    ' dsun and returned.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    strUnAuthRet = objuna.FnGETUnAuth(strunqid, strPKID)
                    dsobj = objthedll.FnXMLToDS(strUnAuthRet(1))
                    dsun = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0))
                    objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                    StrOpt(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsun, StrErrMsg)
                    StrOpt(0) = "-1"
                Case "V"
                    Dim dtbl1 As New DataTable
                    Dim dshis1, dsobj1 As New DataSet
                    Dim drow As DataRow
                    objbl.ScrXmlSchema = ScrXmlSchema
                    objbl.ScrXmlCaption = ScrXmlCaption
                    Dim dstHis As New DataSet
                    objbl.ScrXmlSchema = ScrXmlSchema
                    Dim intTotNoDr As Integer
                    Dim strChqAccFlg, stropbrid1, strChqFrm, strBrCode, strChqTo, strProcessDt As String
                    ' The bill filter comes from TBLCONTROL (branch and cheque date range) and
                    ' BRS_tBillsReceivDet (product and account). Of the two dates, only the
                    ' to-date is passed to the query.
                    strBrCode = dsobj.Tables("TBLCONTROL").Rows(0)("BrID")
                    strProcessDt = dsobj.Tables("TBLCONTROL").Rows(0)("ProcessDt")
                    strChqFrm = dsobj.Tables("TBLCONTROL").Rows(0)("FromChqDt")
                    strChqTo = dsobj.Tables("TBLCONTROL").Rows(0)("ToChqDt")
                    stropbrid1 = dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("BRSPrdId")
                    strChqAccFlg = dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("BRSAcctId")
                    Dim strArrData() As String
                    strArrData = objdal.FnBRS_sSelBillsView(strunqid, strBrCode, strChqTo, stropbrid1, strChqAccFlg)

                    ' "0" means no bills. P019 is added and status "1" is returned with the
                    ' request data unchanged.
                    If strArrData(0) = "0" Then
                        StrOpt(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"))
                        StrOpt(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrOpt
                    Else
                        ' The first result table becomes the ITEMDET grid. DataGrid1 is written
                        ' only when that table has rows.
                        dsHis = objthedll.FnXMLToDS(strArrData(1))
                        dtbl1 = dsHis.Tables(0).Copy
                        dshis1.Tables.Add(dtbl1)
                        dshis1.Tables(0).TableName = "ITEMDET"
                        If dshis1.Tables.Count > 0 Then
                            If dshis1.Tables(0).Rows.Count > 0 Then
                                dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = dshis1.GetXml()
                            End If
                        End If
                        '''For getting Tot chlamt And chq count
                        dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("TotalChequeAmount") = dsHis.Tables("Table1").Rows(0)("Amount")
                        ' The total comes from the result table named Table1, and the cheque count
                        ' is the ITEMDET row count: 12 bill rows set ToChequeNo to 12. Assigning
                        ' the integer -1 to slot 0 stores the string "-1".
                        dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("ToChequeNo") = dshis1.Tables(0).Rows.Count
                        StrOpt(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrOpt(0) = -1
                        Return StrOpt
                    End If
                Case "H"
                    Dim drow As DataRow
                    Dim strHisRet() As String
                    objbl.ScrXmlSchema = ScrXmlSchema
                    ' History is read by the primary key held in TBLCONTROLDEF.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

                    strHisRet = objdal.FnGetHist(strunqid, strPKID)
                    ' Any result but "1" is history data. Its first table is renamed SAM_tPDC and
                    ' the request's control definitions are appended. "1" adds P019 and returns
                    ' status "1".
                    If strHisRet(0) <> "1" Then
                        dsHis = objthedll.FnXMLToDS(strHisRet(1))
                        dsHis.Tables(0).TableName = "SAM_tPDC"
                        dt = dsobj.Tables("TBLCONTROLDEF").Copy
                        dsHis.Tables.Add(dt)
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")
                        StrOpt(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsHis, StrErrMsg)
                        StrOpt(0) = -1
                        Return StrOpt
                    Else
                        StrOpt(0) = "1"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"))
                        StrOpt(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrOpt
                    End If
                Case "G"
                    Dim dsdraft1 As New DataSet
                    Dim strDraftRet() As String
                    ' A draft stored by the NFF save path is loaded by primary key. The draft XML
                    ' is nested in the first cell of the result.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    strDraftRet = objdraft.FnGetDraft(strunqid, strPKID)
                    dsdraft = objthedll.FnXMLToDS(strDraftRet(1))
                    dsdraft1 = objthedll.FnXMLToDS(dsdraft.Tables(0).Rows(0)(0))
                    ' The key is written back into the draft's TBLCONTROLDEF. When the screen is
                    ' later confirmed with GC, FnAssgnEvToStr reads it into strPKID so the draft
                    ' can be deleted.
                    dsdraft1.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    StrOpt(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsdraft1, StrErrMsg)
                    StrOpt(0) = -1
            End Select
            ' An unmatched mode returns StrOpt with empty slots.
            Return StrOpt
        Catch ex As Exception
            Throw
        Finally
            ' The connection is closed here even when a branch returns early from inside the
            ' Select.
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    ''' <summary>
    ''' Writes the record according to the operation tag. NC/GC insert; C/MC modify and queue for
    ''' approval; A approves; NFF saves a draft; MF/F modify directly; R rejects. Each writing
    ''' branch runs in one repeatable-read transaction that is committed only when every step
    ''' returns "-1".
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try
            Dim dstaudittrail As New DataSet
            Dim strpurpose, strPKValue As String
            Dim strStatCode As String
            Dim strLclTxnFlag As String = "-1"
            ' StrRet(0) starts at "-1" on each call. The shared tail replaces it only for MC, A
            ' and R. C, MF and F return early on failure, so reaching the tail means they report
            ' "-1".
            StrRet(0) = "-1"
            Dim strXMLOut As String
            Dim strActFlag, strentryflag, strAuth, strxmlError, strFrwdBrchId As String
            Dim strARef, strAuthMsg, strAuthXML, StrMsg, strBranchId, strCaption, strDescn, stroldxml, struptable, strcondition, strbackdt As String
            Dim dtrow As DataRow
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            Dim dsRrt As DataSet
            objDATxn.FuncCreateConnection(strunqid, strconn)
            strScrMVal = dsobj.Tables("SAM_tBrMst").Rows(0)("BrId") + "|" + dsobj.Tables("BRS_tIWClrEntry").Rows(0)("BusnsDt") + "|" + dsobj.Tables("BRS_tIWClrEntry").Rows(0)("BatchID")
            Select Case strmode
                Case "NC", "GC"
                    Dim strFlagConfirm, strCnfMode As String
                    strFlagConfirm = "N"
                    strCnfMode = "Y"
                    ' ds is rebuilt from strscreenxml, giving a fresh dataset without the stamp
                    ' columns FnAssignToDS adds later.
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    objbl.ScrXmlSchema = ScrXmlSchema
                    objbl.ScrXmlCaption = ScrXmlCaption
                    ' The validation result is kept in StrLclRet and checked only after the
                    ' business-rule check, so a rule failure is reported even when record
                    ' validation also failed.
                    StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)

                    dsnew = ds.Copy()
                    ' Tables.Remove throws ArgumentException when the named table is missing, so
                    ' the screen XML must contain TBLCONTROLDEF and TBLOMTASK. Removing them
                    ' leaves only record tables for rule validation.
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    StrLclBR = objbr.FnBrValidation(strMnuID, strxml2, strmode, strunqid, strLang)
                    ' A rule failure returns status "0" with V007, built from the ChequeDt caption
                    ' and the text about six months from the current date. No transaction has been
                    ' started yet.
                    If StrLclBR(0) = "0" Then
                        strmsgparam1 = FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tPDC", "ChequeDt")
                        strmsgparam2 = "six months from current date."
                        strmsgparam1 = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strmsgparam1 + "|" + strmsgparam2, objthedll.FNReadResource("V007", strLang, "MSG"))
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V007", "PROCESS", strmsgparam1)

                        StrLclRet(0) = StrLclBR(0)
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.RepeatableRead)
                        TxnFlag = True
                        ' FnChkApprv returning "0" means no approval step is needed. The record is
                        ' then inserted already marked approved by "Auto". Any other code inserts
                        ' it unconfirmed and queues it as unauthorised.
                        StrRet = objuna.FnChkApprv(strunqid, strMnuID)
                        If StrRet(0) = "0" Then 'not appr reqd 
                            dsnew = ds.Copy()
                            dsnew.Tables.Remove("TBLCONTROLDEF")
                            dsnew.Tables.Remove("TBLOMTASK")
                            strxml = objthedll.FnDSToXML(dsnew)
                            ' The no-approval insert receives ds with its control tables and the
                            ' stamp columns. The approval path below passes dsnew without them.
                            FnAssignToDS(ds, "LSTAPPRVDBY", "Auto")
                            FnAssignToDS(ds, "LSTAPPRVDDT", strDtTime)
                            strXMLOut = objthedll.FnDSToXML(ds)
                            StrLclRet = objdal.FnInsertPDC(strunqid, strMnuID, strXMLOut, strDtTime, strUsrID, "Y", "N", 1, strmode, strLang, AllowOverride)

                            ' P020 is added on success. Any other result sets the flag that forces
                            ' a rollback.
                            If StrLclRet(0) = "-1" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objthedll.FNReadResource("P020", strLang, "MSG"))
                            End If

                            If StrLclRet(0) <> "-1" Then
                                strLclTxnFlag = "0"
                            End If
                        Else 'appr reqd
                            dsnew = ds.Copy()
                            dsnew.Tables.Remove("TBLCONTROLDEF")
                            dsnew.Tables.Remove("TBLOMTASK")
                            strxml = objthedll.FnDSToXML(dsnew)

                            strXMLOut = objthedll.FnDSToXML(dsnew)
                            ' This insert passes strFlagConfirm "N", strCnfMode "Y" and 0, where
                            ' the direct insert passes "Y", "N" and 1.
                            StrLclRet = objdal.FnInsertPDC(strunqid, strMnuID, strXMLOut, strDtTime, strUsrID, strFlagConfirm, strCnfMode, 0, strmode, strLang, AllowOverride)
                            If StrLclRet(0) = "-1" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strLang, "MSG"))
                            End If
                            If StrLclRet(0) <> "-1" Then
                                strLclTxnFlag = "0"
                            End If
                            ' With a parent menu set, the parent key is looked up first. If it
                            ' returns "0", the parent is queued with ParentXML, and only if that
                            ' succeeds is this screen queued too. If the lookup returns anything
                            ' else, only this screen is queued.
                            If _ParentMnuId <> "" Then
                                StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid)
                                If StrLclRet(0) = "0" Then
                                    StrLclRet = objuna.FnInsertUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, _ParentXML)
                                    If StrLclRet(0) = "-1" Then
                                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                        If StrLclRet(0) <> "-1" Then
                                            strLclTxnFlag = "0"
                                        End If
                                    Else
                                        strLclTxnFlag = "0"
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                    If StrLclRet(0) <> "-1" Then
                                        strLclTxnFlag = "0"
                                    End If
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                If StrLclRet(0) <> "-1" Then
                                    strLclTxnFlag = "0"
                                End If
                            End If
                            If StrLclRet(0) <> "-1" Then
                                strLclTxnFlag = "0"
                            End If
                        End If
                        ' GC confirms a draft. The draft row is deleted inside the same
                        ' transaction, so the insert and the draft removal commit or roll back
                        ' together.
                        If strmode = "GC" Then
                            StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                            If StrLclRet(0) <> "-1" Then
                                strLclTxnFlag = "0"
                            End If
                        End If
                        ' strLclTxnFlag only ever moves from "-1" to "0". One failed step anywhere
                        ' above therefore forces the rollback, even if later steps succeed.
                        If strLclTxnFlag = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "-1"
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "0"
                        End If
                    ElseIf StrLclRet(0) = "1" Then
                        StrMsgParam = "Record"
                        strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                        StrMsg = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", StrMsg)
                        StrLclRet(0) = "1"
                    Else
                        StrErrMsg = StrLclRet(1)
                    End If
                    ' Every NC/GC outcome returns here, so these modes never reach the shared
                    ' tail.
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet
                Case "C", "MC"

                    Dim intCount As Integer
                    Dim strUnAuth() As String
                    Dim strCnfMode As String
                    intCount = 0
                    strCnfMode = "Y"
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    dsnew = ds.Copy()
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)

                    ' The doubly escaped non-breaking-space entity is turned into a plain space
                    ' before the XML goes to rule validation and the update: "A&amp;amp;nbsp;B"
                    ' becomes "A B".
                    strxml2 = strxml2.Replace("&amp;amp;nbsp;", " ")
                    strxml2 = strxml2.Replace("&amp;amp;nbsp;", " ")

                    ' The stamps go onto ds, not dsnew, so strxml2 sent to ICE_ModifyConfirm lacks
                    ' them. strscreenxml is overwritten with the stamped version, and that is what
                    ' gets queued as unauthorised.
                    FnAssignToDS(ds, "CrtdDt", strDtTime)
                    FnAssignToDS(ds, "CRTDBY", strUsrID)
                    FnAssignToDS(ds, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(ds, "LSTAPPRVDDT", strDtTime)
                    strAuthXML = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    objbl.ScrXmlSchema = ScrXmlSchema
                    objbl.ScrXmlCaption = ScrXmlCaption
                    strBranchId = ds.Tables(0).Rows(0)("BrID")
                    strscreenxml = objthedll.FnDSToXML(ds)
                    StrLclBR = objbr.FnBrValidation(strMnuID, strxml2, strmode, strunqid, strLang)
                    ' A rule failure adds V562 twice, first with the resource text and then with
                    ' the hint to save as a draft, and returns status "0" before any transaction.
                    If StrLclBR(0) = "0" Then
                        strmsgparam1 = "To Save, Click on Draft"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V562", "Validation", objthedll.FNReadResource("V562", strLang, "MSG"))
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V562", "Validation", strmsgparam1)


                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrLclRet(0) = "0"
                        Return StrLclRet
                    End If
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.RepeatableRead)
                    TxnFlag = True
                    ' The modification is applied first. A result other than "-1" sets the
                    ' rollback flag, but the queue steps below still run.
                    StrLclRet = objdal.ICE_ModifyConfirm(strunqid, strxml2, strmode)
                    If StrLclRet(0) <> "-1" Then strLclTxnFlag = "0"
                    If _ParentMnuId <> "" Then
                        StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid)
                        If StrLclRet(0) = "0" Then
                            StrLclRet = objuna.FnInsertUnAuth(strunqid, _ParentMnuId, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, _ParentXML)
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                                If StrLclRet(0) <> "-1" Then
                                    strLclTxnFlag = "0"
                                End If
                            Else
                                strLclTxnFlag = "0"
                            End If
                        Else
                            StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                            If StrLclRet(0) <> "-1" Then
                                strLclTxnFlag = "0"
                            End If
                        End If
                    Else
                        ' With no parent menu, a lookup result of "-1" updates the existing queued
                        ' entry. Any other result inserts a new one.
                        strUnAuth = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        If strUnAuth(0) <> "-1" Then
                            StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                        Else
                            StrLclRet = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)
                        End If
                    End If

                    If StrLclRet(0) <> "-1" Then
                        strLclTxnFlag = "0"
                    End If

                    ' Whichever step failed, the reply is the same V007 message with status "0".
                    If strLclTxnFlag = "0" Then
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        StrLclRet(0) = "0"
                        strmsgparam1 = FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tPDC", "ChequeDt")
                        strmsgparam2 = "six months from current date."
                        strmsgparam1 = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strmsgparam1 + "|" + strmsgparam2, objthedll.FNReadResource("V007", strLang, "MSG"))
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V007", "PROCESS", strmsgparam1)
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                        Return StrLclRet
                    Else
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strLang, "MSG"))
                        ' The shared tail later replaces this slot with the full dsobj XML
                        ' carrying the P001 message.
                        StrLclRet(1) = StrErrMsg

                    End If
                Case "A"
                    Dim strippAuth, strerrcode, strprocess As String
                    Dim dsDel, dsIns As DataSet
                    Dim dsPDC As New DataSet
                    Dim dsRet As New DataSet
                    Dim StrappStatFlg As String
                    Dim intAppStat As Integer
                    Dim strApprRet() As String
                    Dim strAuthRet() As String
                    StrappStatFlg = "N"
                    intAppStat = 1
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    FnAssignToDS(ds, "CrtdDt", strDtTime)
                    FnAssignToDS(ds, "CRTDBY", strUsrID)
                    ' Approval stamps LSTAPPRVDBY with the approving user, where C and F use
                    ' "Auto".
                    FnAssignToDS(ds, "LSTAPPRVDBY", strUsrID)
                    FnAssignToDS(ds, "LSTAPPRVDDT", strDtTime)
                    strBranchId = ds.Tables(0).Rows(0)("BrID")
                    dsnew = ds.Copy()
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    strxml2 = strxml2.Replace("&amp;amp;nbsp;", " ")
                    strxml2 = strxml2.Replace("&amp;amp;nbsp;", " ")
                    ' Business rules are checked on the cleaned XML before the transaction starts.
                    ' A failure returns V007 with status "0".
                    StrLclBR = objbr.FnBrValidation(strMnuID, strxml2, strmode, strunqid, strLang)
                    If StrLclBR(0) = "0" Then
                        strmsgparam1 = FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tPDC", "ChequeDt")
                        strmsgparam2 = "six months from current date."
                        strmsgparam1 = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strmsgparam1 + "|" + strmsgparam2, objthedll.FNReadResource("V007", strLang, "MSG"))
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V007", "PROCESS", strmsgparam1)
                        StrLclRet(0) = StrLclBR(0)
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.RepeatableRead)
                    TxnFlag = True
                    ' FnApprove returns "1" when this approval is to be applied. Any other code
                    ' adds P007, returns status "0" and leaves TxnFlag True, so Finally rolls back
                    ' whatever the approval call did.
                    strApprRet = objuna.FnApprove(strunqid, strMnuID, strScrMVal, stropbrid, strUsrID, strDtTime)
                    If strApprRet(0) = "1" Then
                        objdal.ScrXmlSchema = ScrXmlSchema
                        strXMLOut = objthedll.FnDSToXML(ds)
                        strXMLOut = Replace(strXMLOut, "&gt;", ">")
                        strXMLOut = Replace(strXMLOut, "&lt;", "<")
                        StrLclRet = objdal.ICE_ModifyConfirm(strunqid, strxml2, strmode)
                        ' When the update returns "-1", the queued entry is deleted, and the
                        ' transaction commits only if both steps returned "-1", reporting P003.
                        ' Otherwise E014 is reported and the status becomes "0".
                        If StrLclRet(0) = "-1" Then
                            strAuthRet = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                            If StrLclRet(0) = "-1" And strAuthRet(0) = "-1" Then
                                objDATxn.FuncCommitTransaction(strunqid)
                                TxnFlag = False
                            Else
                                objDATxn.FuncRollbackTransaction(strunqid)
                                TxnFlag = False

                            End If
                            If StrLclRet(0) = "-1" And strAuthRet(0) = "-1" Then
                                strerrcode = "P003"
                            Else
                                strerrcode = "E014"
                                StrLclRet(0) = "0"
                            End If

                        ElseIf strApprRet(0) = "2" Then
                            strerrcode = "P003"
                        ElseIf strApprRet(0) = "3" Then
                            strerrcode = "P009"

                        ElseIf strApprRet(0) = "4" Then
                            strerrcode = "P010"
                        ElseIf strApprRet(0) = "5" Then
                            strerrcode = "P007"
                        Else
                            strerrcode = "E014"
                        End If
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strerrcode, "PROCESS", objthedll.FNReadResource(strerrcode, strLang, "MSG"))
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    Else
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P007", "ERROR", objthedll.FNReadResource("P007", strLang, "MSG"))
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet
                    End If

                Case "NFF"

                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.RepeatableRead)
                    TxnFlag = True
                    ' The whole screen XML is stored as a draft under the key, to be read back by
                    ' the G fetch. A result of "-1" commits and adds P005; anything else adds
                    ' Err001 and rolls back.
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
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False

                    End If
                Case "MF", "F"


                    Dim intCount As Integer
                    Dim strFlgConfirm As String

                    intCount = 0

                    strFlgConfirm = "Y"


                    ' MF and F apply the same cleaned modification as C, but skip rule validation
                    ' and the unauthorised queue: one update decides commit or rollback.
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    dsnew = ds.Copy()
                    dsnew.Tables.Remove("TBLCONTROLDEF")
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)

                    strxml2 = strxml2.Replace("&amp;amp;nbsp;", " ")
                    strxml2 = strxml2.Replace("&amp;amp;nbsp;", " ")
                    FnAssignToDS(ds, "CrtdDt", strDtTime)
                    FnAssignToDS(ds, "CRTDBY", strUsrID)
                    FnAssignToDS(ds, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(ds, "LSTAPPRVDDT", strDtTime)
                    stroldxml = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                    objbl.ScrXmlSchema = ScrXmlSchema
                    objbl.ScrXmlCaption = ScrXmlCaption

                    strBranchId = ds.Tables(0).Rows(0)("BrID")
                    strscreenxml = objthedll.FnDSToXML(ds)

                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.RepeatableRead)
                    TxnFlag = True
                    StrLclRet = objdal.ICE_ModifyConfirm(strunqid, strxml2, strmode)

                    If StrLclRet(0) <> "-1" Then
                        strLclTxnFlag = "0"
                    End If

                    If strLclTxnFlag = "0" Then
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        strmsgparam1 = FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tPDC", "ChequeDt")
                        strmsgparam2 = "six months from current date."
                        strmsgparam1 = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strmsgparam1 + "|" + strmsgparam2, objthedll.FNReadResource("V007", strLang, "MSG"))
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V007", "PROCESS", strmsgparam1)
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                        Return StrLclRet
                    Else
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strLang, "MSG"))
                        StrLclRet(1) = StrErrMsg

                    End If


                Case "R"

                    Dim strCnfrmFlg As String
                    Dim intAppStats As Integer
                    strCnfrmFlg = "R"
                    intAppStats = 1

                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.RepeatableRead)

                    TxnFlag = True

                    ' The queued entry is rejected first. FnUpdPDC runs only if that returns "-1",
                    ' with confirm flag "R" and status 1.
                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    strXMLOut = objthedll.FnDSToXML(ds)
                    strXMLOut = Replace(strXMLOut, "&gt;", ">")
                    strXMLOut = Replace(strXMLOut, "&lt;", "<")
                    objdal.ScrXmlSchema = ScrXmlSchema
                    If StrLclRet(0) = "-1" Then StrLclRet = objdal.FnUpdPDC(strMnuID, strunqid, strXMLOut, strDtTime, strUsrID, AllowOverride, strCnfrmFlg, intAppStats, strmode, strLang)

                    ' Only a "-1" from both steps commits and adds P004. On failure no commit or
                    ' rollback runs here; TxnFlag stays True and Finally rolls back.
                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"))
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


            End Select
            ' Every mode that reaches the tail gets slot 1 rebuilt from dsobj with all accumulated
            ' messages. Status comes from StrLclRet only for MC, A and R, while the other modes
            ' keep StrRet(0).
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            If strmode = "MC" OrElse strmode = "A" OrElse strmode = "R" Then
                StrRet(0) = StrLclRet(0)
            End If
            StrRet(1) = StrLclRet(1)

            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' This catches transactions left open by an exception or by a failure branch that
            ' neither commits nor rolls back.
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    ''' <summary>
    ''' Passes the call straight to objDMan, and its exceptions to the caller.
    ''' </summary>
    Public Function FnExecuteDataset() As DataSet
        Dim dsResult, dsArrayParams, dsInputParams As New DataSet
        Try
            dsResult = objDMan.ExecuteDataset()
        Catch
            Throw
        End Try
        Return dsResult
    End Function
    ''' <summary>
    ''' Deletes the record under mode "D". The AssetCode column must exist in the first table or
    ''' this throws before any database work. For other modes no connection is opened, and the reply
    ''' carries whatever StrLclRet(0) already holds on this instance.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal blnAllowOverride As Boolean = False)

        Try

            Dim strPrimKey As String
            Dim strAction, strPKValue As String
            Dim strdelPKCode As String
            Dim strActFlag As String
            Dim StrOpt(2), strDelRecId, strApprFlag As String
            Dim blnAlloverride = False
            Dim intResult As Integer
            FnAssgnEvToStr(strXML, colnEntVar, dsobj)
            strPrimKey = dsobj.Tables(strTblName).Rows(0)("AssetCode")
            If strmode = "D" Then
                objDATxn.FuncCreateConnection(strunqid, strconn)
                objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.RepeatableRead)
                TxnFlag = True
                ds = objthedll.FnXMLToDS(strscreenxml)
                Dim strvaluexml As String
                strvaluexml = objthedll.FnDSToXML(ds)
                objdal.ScrXmlSchema = ScrXmlSchema
                strActFlag = "Y"
                ' The delete is keyed by screen id and strScrMVal with action flag "Y". The local
                ' blnAlloverride, always False, is passed rather than the parameter.
                StrLclRet = objdal.FndeleteAst(strunqid, strScrID, strScrMVal, strActFlag, blnAlloverride)
                ' "-1" commits and adds P004. Any other result leaves the transaction to the
                ' Finally rollback.
                If StrLclRet(0) = "-1" Then
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"))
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
            StrOpt = StrLclRet
            Return StrOpt
        Catch ex As Exception
            Throw
        Finally
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)


        End Try

    End Function
    'Function to append record details in the DataSet.
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw 'Re-throw the exception and Let the Caller handle it.
        End Try
    End Function
    ''' <summary>
    ''' Unlike FnAssignToDS, this first scans the first table's columns by exact name and adds the
    ''' column only when it is not found. It then writes row RowID, which must be a valid row index.
    ''' </summary>
    Private Function FnAssignToDS1(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Integer)
        Dim colexistflag As Boolean = False
        Dim colExist As New DataColumn
        Dim intCount As Integer
        Try
            For intCount = 0 To DSet.Tables(0).Columns.Count - 1
                If DSet.Tables(0).Columns(intCount).ColumnName = ItmName Then
                    colexistflag = True
                    Exit For
                End If
            Next
            If colexistflag = False Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If
            DSet.Tables(0).Rows(RowID).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw 'Re-throw the exception and Let the Caller handle it.
        End Try
    End Function
    ''' <summary>
    ''' Passed to the parser in FnAssgnEvToStr and to the business and data objects, so it must be
    ''' set before any public method that parses a request.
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

    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property
    'Function to append record details in the String and Collection variables.
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DSData As DataSet)
        Try
            DSData = New DataSet
            Dim NODEDATA As String
            Dim strEvDS As New DataSet
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DSData, StrErrMsg, ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strXML, strEvDS, DSData, StrErrMsg)
            strScrID = strEvDS.Tables(0).Rows(0)("evScrId")
            strUsrID = strEvDS.Tables(0).Rows(0)("evUsrId")
            strmode = strEvDS.Tables(0).Rows(0)("evOprtnTag")
            strMnuID = strEvDS.Tables(0).Rows(0)("evMnuId")
            strlogtime = strEvDS.Tables(0).Rows(0)("evLogTime")
            strDtTime = strEvDS.Tables(0).Rows(0)("evDateTime")
            strLang = strEvDS.Tables(0).Rows(0)("evUsrBrwLang")
            strTblName = DSData.Tables(0).TableName
            ' With user "U1", screen "S9" and event time T, the key is "U1S9T". The same user on
            ' the same screen at the same event time therefore shares one key.
            strunqid = strUsrID & strScrID & strDtTime
            strconn = objconfig.GetCnStr
            strScrMVal = DSData.Tables("SAM_tBrMst").Rows(0)("BrId") + "|" + DSData.Tables("BRS_tIWClrEntry").Rows(0)("BusnsDt") + "|" + DSData.Tables("BRS_tIWClrEntry").Rows(0)("BatchID")
            strBrID = DSData.Tables(strTblName).Rows(0)("BrID")
            Dim strBsnsDt As String = DSData.Tables(1).Rows(0)("BusnsDt")
            Dim strBtchID As String = DSData.Tables(1).Rows(0)("BatchID")


            NODEDATA = DSData.Tables("SAM_tBrMst").Rows(0)("DataGrid1")
            ' strscreenxml is serialised here, before FnFetchFrmDB clears DataGrid1, so it keeps
            ' the incoming grid.
            strscreenxml = objthedll.FnDSToXML(DSData)
            strPKID = DSData.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            stropbrid = strEvDS.Tables(0).Rows(0)("evBrId")
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Asks objSeqGen for the next value for the purpose and branch and returns the Value column of
    ''' the first row. With no table or no row it reaches the end without a Return and yields
    ''' Nothing.
    ''' </summary>
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim dsresult, dsxml As New DataSet
            Dim strvalue As String
            With objSeqGen
                dsresult = objthedll.FnXMLToDS(.GetNextValue(strunqid, strPurpose, strBrID))
                If dsresult.Tables.Count > 0 Then
                    If dsresult.Tables(0).Rows.Count > 0 Then
                        strvalue = dsresult.Tables(0).Rows(0)("Value")
                        Return strvalue
                    End If
                End If
            End With
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Uses the strunqid left by the last FnAssgnEvToStr call and replaces the shared ds field with
    ''' the list result.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            ds = New DataSet
            ObjWELNONO.FuncInitComp()
            ds = ObjWELNONO.FnRtnListItem(strunqid, strPurpose, Nothing, Nothing)
            FnRtnListItem = objthedll.FnDSToXML(ds)
            Exit Function
        Catch ex As Exception
            Throw
        End Try
    End Function
    'start of chkgencode
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim dsresult, dsxml As New DataSet
            Dim strvalue As String

            With objSeqGen
                dsxml = objthedll.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID))
                If dsxml.Tables(0).Rows(0)("Changed") <> "0" Then
                    strvalue = dsxml.Tables(0).Rows(0)("Value")
                Else
                    strvalue = strCurVal
                End If
                Return strvalue
            End With
        Catch
            Throw
        End Try
    End Function
    'end of chkgencode
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim dsxml As New DataSet
            Dim StrLclRet(2) As String
            dsxml.DataSetName = "DETAIL"
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, dsxml, StrErrMsg, ScrXmlSchema)
            dsxml.Tables("SAM_tBrMst").Rows(0)("BrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            dsxml.Tables("BRS_tIWClrEntry").Rows(0)("BusnsDt") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")
            dsxml.Tables("BRS_tIWClrEntry").Rows(0)("BatchID") = "1"
            StrLclRet(0) = "-1"
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsxml, StrErrMsg)
            Return StrLclRet
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' SecAmtChk "Y" sets evTASKNAME to TSK_ENB. Anything else sets TSK_DSB and zeroes both percent
    ''' bounds, so no stale range is returned. The reply reuses the ds and StrRet fields with status
    ''' "-1".
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As Boolean = False)
        Try
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, ScrXmlSchema)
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
    ''' <summary>
    ''' Copied onto objbl before validation and read by FnReadCaption when building the V007
    ''' message, so it must be set before the write methods run.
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
