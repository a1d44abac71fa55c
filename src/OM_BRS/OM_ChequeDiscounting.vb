Imports System.DBNull
Imports System.Math

Namespace OM_BRS
Public Class OM_ChequeDiscounting
    ''' <summary>
    ''' Starts as an empty ERRMSG element. Messages are added with FuncAppendMessage and carried
    ''' into every reply through FuncSetXMLString. It is a field, so entries stay on it across calls
    ''' made on the same instance.
    ''' </summary>
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    Private strscreenxml, strconn As String
    ''' <summary>
    ''' Built in FnAssgnEvToStr as user id + screen id + event date-time. It is the key for every
    ''' connection, transaction and unauthorized-record call on objDATxn, objuna and objdal.
    ''' </summary>
    Private strunqid As String
    ''' <summary>
    ''' Three-slot reply array (indexes 0 to 2). Slot 0 holds the status, "-1" for success and "0"
    ''' for failure, and slot 1 the reply XML. FnSetToDB and FnCallFrmUIEvent copy slot 1 into it
    ''' before returning.
    ''' </summary>
    Private StrRet(2) As String
    Private strdraft As String
    Private strstatus As String
    ''' <summary>
    ''' Shared working result of every DAL, unauthorized-record and approval call. Because it is a
    ''' field, a method that does not assign it returns whatever the previous call on this instance
    ''' left here.
    ''' </summary>
    Private StrLclRet(2) As String
    Private StrLclBR(2) As String
    ''' <summary>
    ''' strmode comes from evOprtnTag and picks the Select Case branch in FnFetchFrmDB and
    ''' FnSetToDB. strDtTime comes from evDateTime and is stamped into the audit columns.
    ''' </summary>
    Private strmode, strCrtdBy, strDtTime As String
    Private strScrChangXML As String
    ''' <summary>
    ''' Composite record key joined with "|": BrID|Lodgementdate|CLRTYPE|InstrNo. For example,
    ''' branch 001, clearing type GeneralClearing and instrument 123456 give "001|&lt;lodgement
    ''' date&gt;|GeneralClearing|123456". The same key must be passed to insert, approve, reject and
    ''' delete of the unauthorized record so they all find one row.
    ''' </summary>
    Private strScrMVal As String
    Private strScrID As String
    Private strUsrID As String
    Private strKyFlds As String
    Private strPKID As String
    ''' <summary>
    ''' Name of the first table of the parsed screen dataset. dsobj.Tables(strTblName) and
    ''' dsobj.Tables(0) therefore refer to the same table.
    ''' </summary>
    Private strTblName As String
    Private strid As String
    Private strMsgID As String
    Private strlinkid As String
    Private stropbrid As String
    Private strdispfld As String = ""
    Private strtxnflag As String
    Private strMnuID As String
    Private strxmlTmp, strxml2 As String
    Private strlogtime As String
    Private colnEntVar() As Collection
    Dim dsRtn As New DataSet
    Dim dsnew As New DataSet
    Dim dsobj As New DataSet
    Dim dsapp As New DataSet
    Dim dsby As New DataSet
    Dim dsdraft As New DataSet, ds As New DataSet, dsHis As New DataSet, dssel As New DataSet
    Dim dsun As New DataSet
    Dim dt As New DataTable
    ''' <summary>
    ''' True between FuncBeginTransaction and a commit or rollback. The Finally blocks roll back
    ''' whenever it is still True, which covers every Exit Select and every unmatched status below.
    ''' </summary>
    Private TxnFlag As Boolean
    Private StrMsgParam As String

    Private strerrmsg1 As String
    Private strBrID As String
    Private strPrdID As String
    Private strAcctID As String
    Private strmsgparam1 As String
    Private strmsgparam2 As String
    Private strerrmsgBR As String
    ''' <summary>
    ''' Business date from evBusnsDt. It is passed to FNAutoLdgrPost when an approval posts to the
    ''' ledger.
    ''' </summary>
    Private strbusnsdt As String

    Dim objdal As New DAL_BRS.DAL_ChequeDiscounting
    Dim objxmlmsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objsys As New DAL_WELNONO.clsWELNONO
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO
    Dim objtheysdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' All connection and transaction calls in this class go through this instance, keyed by
    ''' strunqid.
    ''' </summary>
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objthedll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objconfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objbl As New WELNONO.BL_BRS.BL_ChequeDiscounting
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim strLang As String
    Dim objbr As New WELNONO.BRValidation.ClsBRValidation
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim dss As New DataSet, dssnew As New DataSet

    Dim objDALComm As New clsYrEndRoutine
 

    ''' <summary>
    ''' Parses the event XML, opens a connection and builds the record key. Only the "U" mode does
    ''' work: it loads the pending unauthorized copy of the record and returns it as screen XML. For
    ''' any other mode the function reaches its end without a Return, so the caller gets Nothing.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim strSysDT As String, strSysSvgAcct As String, strAcctBrID As String, strArrRet(2) As String
            Dim strRecBrID As String
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            strRecBrID = dsobj.Tables(0).Rows(0).Item("BrID")

            ' CLRTYPE is read through strTblName, which names Tables(0). This gives the same key
            ' FnSetToDB builds, so the "U" lookup matches what "ZC" stored.
            strScrMVal = dsobj.Tables(0).Rows(0).Item("BrID") + "|" + dsobj.Tables("BRS_tOWClrEntryHdr").Rows(0).Item("Lodgementdate") + "|" + dsobj.Tables(strTblName).Rows(0).Item("CLRTYPE") + "|" + _
                           dsobj.Tables(strTblName).Rows(0).Item("InstrNo")

            Select Case strmode
                Case "N"

                Case "M"

                Case "U"
                    ' HDU_PK_ID in TBLCONTROLDEF identifies the pending record to fetch.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    StrLclRet = objuna.FnGETUnAuth(strunqid, strPKID)
                    ' The unauthorized store returns XML whose first cell holds the saved screen
                    ' XML. It is parsed twice: first the wrapper, then the cell content, which
                    ' becomes dssnew.
                    dss = objthedll.FnXMLToDS(StrLclRet(1), "")
                    dssnew = objthedll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0), "")
                    ObjWELNONO.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, strRecBrID, "N", "N")
                    StrLclRet(0) = "-1"
                    ' The reply is built from the stored copy, not from the incoming screen, so
                    ' the user sees the pending values.
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dssnew, StrErrMsg)

                    Return StrLclRet

                Case "V"

                Case "H"

            End Select

        Catch ex As Exception
            Throw
        Finally
            ' Runs even after the early Return in the "U" branch, so the connection keyed by
            ' strunqid is always closed.
            objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function
    ''' <summary>
    ''' Saves a cheque discounting entry through a maker-checker flow. "ZC" updates the instrument
    ''' and stores an unauthorized copy. "A" approves it, posts to the ledger and removes the
    ''' pending copy. "R" rejects it. Each branch runs inside one transaction, and any path that
    ''' leaves TxnFlag set is rolled back in Finally.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsobj1 As New DataSet
            Dim strRecBrID As String, strMsgXML As String
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)

            strRecBrID = dsobj.Tables(0).Rows(0).Item("BrID")
            ' This key must match the one built in FnFetchFrmDB and at creation time, or approve
            ' and reject will not find the pending row.
            strScrMVal = dsobj.Tables(0).Rows(0).Item("BrID") + "|" + dsobj.Tables("BRS_tOWClrEntryHdr").Rows(0).Item("Lodgementdate") + "|" + dsobj.Tables(0).Rows(0).Item("CLRTYPE") + "|" + _
                           dsobj.Tables(strTblName).Rows(0).Item("InstrNo")

            ' The connection is opened only after the key is built. Finally still closes it by
            ' strunqid if parsing fails earlier.
            objDATxn.FuncCreateConnection(strunqid, strconn)

            ' dsobj is serialized once here and re-parsed in each branch, so each branch edits its
            ' own copy while dsobj stays untouched for the final reply.
            strscreenxml = objthedll.FnDSToXML(dsobj)
            Select Case strmode
                Case "ZC"
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    Dim strCLRTYPE As String, strMnuID1 As String, strTxntype As String, strEventType As String, strTxnID As String, strSubTxnTyp As String
                    Dim Partstrxml As String
                    Dim arrStr() As String
                    Dim strERRCDE As String
                    ReDim arrStr(2)

                    ' TBLOMTASK is dropped from the copy sent to the DAL.
                    ' DataTableCollection.Remove throws if that table is absent, so the screen XML
                    ' must contain it.
                    dsnew = ds.Copy
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    ' Serialization escapes nested markup held in cells. Turning &gt; and &lt;
                    ' back lets the DAL receive that content as real XML.
                    strxml2 = Replace(strxml2, "&gt;", ">")
                    strxml2 = Replace(strxml2, "&lt;", "<")
                    ' The audit columns are added after strxml2 was captured. The DAL XML
                    ' therefore lacks them, while the unauthorized copy stored below carries them.
                    FnAssignToDS(ds, "CrtdDt", strDtTime)
                    FnAssignToDS(ds, "CRTDBY", strUsrID)
                    FnAssignToDS(ds, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(ds, "LSTAPPRVDDT", strDtTime)
                    strMsgXML = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                    objbl.ScrXmlSchema = ScrXmlSchema
                    objbl.ScrXmlCaption = ScrXmlCaption
                    strscreenxml = objthedll.FnDSToXML(ds)

                    ' The instrument update and the unauthorized insert commit or roll back
                    ' together.
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadUnCommitted)
                    TxnFlag = True
                    StrLclRet = objdal.FnBRS_sUpdateOWInstDetails(strunqid, strxml2, strmode)
                    If StrLclRet(0) = "-1" Then
                        ' If storing the pending copy fails, Exit Select leaves TxnFlag True. The
                        ' Finally block then rolls back the instrument update as well.
                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, strRecBrID, strdispfld, strUsrID, strDtTime, strscreenxml)
                        If StrLclRet(0) <> "-1" Then Exit Select
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strLang, "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(0) = "-1"

                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet
                    ElseIf StrLclRet(0) = "0" Then
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        strmsgparam1 = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tPDC", "ChequeDt")
                        strmsgparam2 = "six months from current date."
                        strmsgparam1 = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strmsgparam1 + "|" + strmsgparam2, objthedll.FNReadResource("V007", strLang, "MSG"))
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V007", "PROCESS", strmsgparam1, "")
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                ' Approval path. FnApprove must return "1" before the instrument is marked
                ' approved, ledger posting runs for the OUTWARD / DISCOUNTPOSTING event, and the
                ' pending copy is deleted, all in one transaction.
                Case "A"
                    ds = objthedll.FnXMLToDS(strscreenxml, "")
                    Dim strCLRTYPE As String, strMnuID1 As String, strTxntype As String, strEventType As String, strTxnID As String, strSubTxnTyp As String
                    Dim Partstrxml As String
                    Dim arrStr() As String, strERRCDE As String
                    Dim arrStatus() As String
                    dsnew = ds.Copy
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    strxml2 = Replace(strxml2, "&gt;", ">")
                    strxml2 = Replace(strxml2, "&lt;", "<")
                    FnAssignToDS(ds, "CrtdDt", strDtTime)
                    FnAssignToDS(ds, "CRTDBY", strUsrID)
                    FnAssignToDS(ds, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(ds, "LSTAPPRVDDT", strDtTime)
                    strMsgXML = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                    objbl.ScrXmlSchema = ScrXmlSchema
                    objbl.ScrXmlCaption = ScrXmlCaption
                    strscreenxml = objthedll.FnDSToXML(ds)


                    strCLRTYPE = ds.Tables(0).Rows(0).Item("CLRTYPE")
                    strRecBrID = ds.Tables(0).Rows(0).Item("BrID")

                    strTxntype = "OUTWARD"
                    strEventType = "DISCOUNTPOSTING"

                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadUnCommitted)
                    TxnFlag = True
                    ' arrStr(0) decides the whole branch. Only "1" continues, and anything else
                    ' goes to the Else at the end with message P007.
                    arrStr = objuna.FnApprove(strunqid, strMnuID, strScrMVal, strRecBrID, strUsrID, strDtTime)

                    If arrStr(0) = "1" Then

                        StrLclRet = objdal.FnBRS_sApproveOWInstDetails(strunqid, strxml2, strmode)

                        If StrLclRet(0) = "-1" Then

                            ' The result of the posting call is not inspected. The commit below
                            ' depends only on the DAL status and the unauthorized-record delete.
                            objDALComm.FNAutoLdgrPost(strunqid, strbusnsdt, strTxntype, strCLRTYPE, strEventType, strRecBrID, strUsrID)

                            arrStatus = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, strRecBrID)


                            ' Both values are already computed. The commit needs the DAL approval
                            ' and the pending-copy delete to have succeeded. Otherwise the status
                            ' is forced to "0" so the code below reports E014.
                            If StrLclRet(0) = "-1" And arrStatus(0) = "-1" Then
                                objDATxn.FuncCommitTransaction(strunqid)
                                TxnFlag = False
                            Else
                                objDATxn.FuncRollbackTransaction(strunqid)
                                TxnFlag = False
                                StrLclRet(0) = "0"
                            End If

                            If StrLclRet(0) = "-1" Then
                                strERRCDE = "P003"
                            Else
                                strERRCDE = "E014"
                            End If

                        ElseIf arrStr(0) = "2" Then
                            strERRCDE = "P003"
                        ElseIf arrStr(0) = "3" Then
                            strERRCDE = "P009"
                        ElseIf arrStr(0) = "4" Then
                            strERRCDE = "P010"
                        ElseIf arrStr(0) = "5" Then
                            strERRCDE = "P007"
                        Else
                            strERRCDE = "E014"
                        End If
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strERRCDE, "PROCESS", objthedll.FNReadResource(strERRCDE, strLang, "MSG"), "")
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                    Else
                        ' Reached when FnApprove did not return "1". The transaction opened above
                        ' stays open with TxnFlag True and is rolled back by Finally. The message
                        ' text is read in en-US, not strLang.
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P007", "ERROR", objthedll.FNReadResource("P007", "en-US", "MSG"), "")
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Return StrLclRet
                    End If

                ' Reject path. The pending copy is removed first; if that fails, Exit Select
                ' leaves the rollback to Finally. strRecBrID here is the value read from dsobj at
                ' the top of the method.
                Case "R"
                    Dim strEventType As String, flg As Integer
                    strEventType = "R"
                    flg = 1
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadUnCommitted)
                    TxnFlag = True
                    StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, strRecBrID)
                    If StrLclRet(0) <> "-1" Then Exit Select

                    ds = objthedll.FnXMLToDS(strscreenxml, "")

                    dsnew = ds.Copy
                    dsnew.Tables.Remove("TBLOMTASK")
                    strxml2 = objthedll.FnDSToXML(dsnew)
                    strxml2 = Replace(strxml2, "&gt;", ">")
                    strxml2 = Replace(strxml2, "&lt;", "<")
                    FnAssignToDS(ds, "CrtdDt", strDtTime)
                    FnAssignToDS(ds, "CRTDBY", strUsrID)
                    FnAssignToDS(ds, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(ds, "LSTAPPRVDDT", strDtTime)
                    strMsgXML = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

                    objbl.ScrXmlSchema = ScrXmlSchema
                    objbl.ScrXmlCaption = ScrXmlCaption
                    strscreenxml = objthedll.FnDSToXML(ds)

                    ' The same DAL routine as approval, but it receives strmode "R" so it can
                    ' handle the rejection.
                    StrLclRet = objdal.FnBRS_sApproveOWInstDetails(strunqid, strxml2, strmode)
                    ' Only a "-1" status leads to commit and message P004. Any other status leaves
                    ' TxnFlag True, so the reject of the pending copy is undone in Finally.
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
            End Select
            ' Common tail for every path that leaves the Select. The reply is built from the
            ' untouched dsobj plus the accumulated messages, and StrLclRet(0) keeps whatever
            ' status the last call set.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            Return StrLclRet
        Catch ex As Exception
            Throw
        Finally


            ' Rolls back any transaction left open by Exit Select, an unmatched status or an
            ' exception.
            If TxnFlag Then objDATxn.FuncRollbackTransaction(strunqid)
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal blnAllowOverride As Boolean = False)

    End Function
    ''' <summary>
    ''' Adds ItmName as a string column to the first table and sets it on row 0. Columns.Add throws
    ''' if the column already exists, which is why each branch re-parses ds before stamping the
    ''' audit fields. The table must also have at least one row.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Schema passed to FuncGetXMLString when the screen XML is parsed. FnSetToDB also copies it to
    ''' objbl.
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
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property

    Private _ParentMnuId As String
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property

    Private _ParentXML As String
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property

    ''' <summary>
    ''' Parses the event XML twice. The first pass uses the screen schema and fills colnEntVar and
    ''' dsScr. The second pass fills lobjds, whose first table row carries the ev* event fields. It
    ''' then sets the shared fields every other method relies on. dsScr is replaced with a new
    ''' DataSet, and since it is ByRef, the caller's dsobj is replaced too.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef dsScr As DataSet)
        Try
            dsScr = New DataSet
            Dim lobjds As New DataSet
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, dsScr, StrErrMsg, _ScrXmlSchema)
            objxmlmsg.FuncGetXMLString(strXML, lobjds, dsScr, StrErrMsg)


            strScrID = lobjds.Tables(0).Rows(0).Item("evScrId")
            strUsrID = lobjds.Tables(0).Rows(0).Item("evUsrId")
            strmode = lobjds.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = lobjds.Tables(0).Rows(0).Item("evMnuId")
            strBrID = lobjds.Tables(0).Rows(0).Item("evBrId")
            strlogtime = lobjds.Tables(0).Rows(0).Item("evLogTime")
            strDtTime = lobjds.Tables(0).Rows(0).Item("evDateTime")
            strLang = lobjds.Tables(0).Rows(0).Item("evUsrBrwLang")
            ' Taken after parsing, so it is the name of the first screen table, not an event
            ' table.
            strTblName = dsScr.Tables(0).TableName
            strbusnsdt = lobjds.Tables(0).Rows(0).Item("evBusnsDt")
            ' For user "U1", screen "S2" and time "T", the key is "U1S2T". Two requests from one
            ' user on one screen with the same event time would share a key.
            strunqid = strUsrID + strScrID + strDtTime
            strconn = objconfig.GetCnStr
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Does not parse any event XML, so strunqid is whatever an earlier call on this instance left.
    ''' No connection is opened here.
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
    ''' Builds the blank screen. Lodgement date defaults to the business date, clearing type to
    ''' "GeneralClearing" and BrID to the user's branch. The schema must produce BRS_tOWClrEntryHdr
    ''' and TBLCONTROL tables with a row each. StrLclRet here is a local that hides the field.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim dsinit As New DataSet, StrLclRet(2) As String
            dsinit.DataSetName = "DETAIL"
            FnAssgnEvToStr(strxml, colnEntVar, dsobj)
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, dsinit, StrErrMsg, _ScrXmlSchema)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            dsinit.Tables("BRS_tOWClrEntryHdr").Rows(0).Item("Lodgementdate") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")
            dsinit.Tables("TBLCONTROL").Rows(0).Item("CLRTYPE") = "GeneralClearing"
            dsinit.Tables("TBLCONTROL").Rows(0).Item("BrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            StrLclRet(0) = "-1"
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsinit, StrErrMsg)
            Return StrLclRet
        Catch ex As Exception
            '--- Throw Exceptions to the UI Layer 
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    ''' <summary>
    ''' Handles screen events. Only ctrlname "BTNFilter" does work: it loads outward instruments
    ''' matching branch, lodgement date, clearing type and instrument number into the grid. It
    ''' returns the StrRet field in every case. For other controls, StrRet(0) copies the StrLclRet
    ''' status left by the previous call on this instance.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        Try
            Dim strPKVal As String

            FnAssgnEvToStr(xmlstr, colnEntVar, dsobj)

            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            If ctrlname = "BTNFilter" Then
                Dim strFilterBrID, strlodgeddt, strclrtype, strinstrno As String
                strFilterBrID = ds.Tables("TBLCONTROL").Rows(0).Item("BrID")
                strlodgeddt = ds.Tables("BRS_tOWClrEntryHdr").Rows(0).Item("LodgementDate")
                strclrtype = ds.Tables("TBLCONTROL").Rows(0).Item("ClrType")
                strinstrno = ds.Tables("TBLCONTROL").Rows(0).Item("InstrNo")
                strscreenxml = objthedll.FnDSToXML(ds)

                Dim dshdr As New DataSet
                objDATxn.FuncCreateConnection(strunqid, strconn)
                ' The connection is opened only in this branch. Finally closes it by strunqid
                ' whether or not it was opened.
                StrLclRet = objdal.FnBRS_sSelOWInstDetails(strunqid, strFilterBrID, strlodgeddt, strclrtype, strinstrno)


                If StrLclRet(0) = "-1" Then

                    dshdr = objthedll.FnXMLToDS(StrLclRet(1), "")
                    dsobj.Tables(0).TableName = "ITEMDET"
                    dsobj.DataSetName = "NewDataSet"

                    ' The grid receives the result rows in attribute form inside a single cell.
                    ds.Tables("TBLCONTROLDEF").Rows(0).Item("DataGrid1") = objthedll.FnXMLInAttrFrmt(dshdr)
                    ' Requires at least one row whenever the DAL returns "-1", since the discount
                    ' amount is read from the first row's TxnAmount.
                    ds.Tables("BRS_tOWClrEntrydtl").Rows(0).Item("DiscountAmt") = dshdr.Tables(0).Rows(0).Item("TxnAmount")
                    ' The value "C|Y" is written into DynTlBrChange in TBLCONTROLDEF so it travels
                    ' back in the reply XML.
                    ds.Tables("TBLCONTROLDEF").Rows(0).Item("DynTlBrChange") = "C|Y"
                Else
                    ' No match, or a failed select, is reported as validation message V017 with
                    ' status "0".
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                    StrLclRet(1) = StrErrMsg
                    StrErrMsg = StrLclRet(1)
                    StrLclRet(0) = "0"
                End If


            End If

            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            StrRet(0) = StrLclRet(0)
            Return StrRet

        Catch ex As Exception
            '--- Throw Exceptions to the UI Layer 
            Throw
        Finally
            If TxnFlag Then objDATxn.FuncRollbackTransaction(strunqid)
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    ''' <summary>
    ''' Caption XML used by FnReadCaption to build the V007 message parameters. FnSetToDB also
    ''' copies it to objbl.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property
End Class
End Namespace
