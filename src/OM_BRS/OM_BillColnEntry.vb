' Handles one bill collection record, held in row 0 of the BRS_tBCBookEnt table of a request XML,
' through fetch, save, approve and reject steps, together with a queue of entries awaiting
' approval. Every public entry method parses the request into the shared fields dsOM and
' ColnEntVar. Each then answers with a string array: element 0 is a status code and element 1 is
' the request rebuilt as XML with any appended messages. FnAsgnXMLToStrVar has to run before any
' database work, because it sets strUnqID, the key under which the connection and transaction are
' opened, committed and closed. Saves run inside a serializable transaction, and the strTxnFlg
' field decides at the end whether that transaction is rolled back or committed.
Imports System.xml
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW.FRW.DAComman
Imports WELNONOFRW.FRW
Imports WELNONO.WELNONOGEN
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.BRS_BL
Imports WELNONO.BRS.DAL
Imports WELNONO.OM_Reports
Imports WELNONO.BRS_DAL

Namespace OM_BRS
    Public Class OM_BillColnEntry
        ''' <summary>
        ''' The parsed request shared by every method. Each entry call replaces it, so it only holds
        ''' the current call's data.
        ''' </summary>
        Dim dsOM As DataSet
        ''' <summary>
        ''' Environment values parsed from the request, such as screen, user, menu, branch and
        ''' language. They are read through FnRtnEntColValue.
        ''' </summary>
        Dim ColnEntVar() As Collection
        Dim strLang As String
        ''' <summary>
        ''' Set to "Y" when any step of a save fails, which makes the save roll back instead of
        ''' commit. FnSetToDB clears it on entry because the field outlives a call.
        ''' </summary>
        Dim strTxnFlg As String = "N"
        Dim strKeyID As String
        ''' <summary>
        ''' The record key as "BCID|BrID", built in FnFetchFrmDB and passed to the queue and
        ''' record-status calls.
        ''' </summary>
        Dim strScrMVal As String
        Dim strConn As String
        Dim StrErrMsg As String
        Dim XMLSchema As String
        Dim ScrCaptnSchema As String
        Dim strScrID As String
        Dim strUsrID As String
        Dim OprBrID As String
        Dim strOPRTN As String
        Dim strMnuID As String
        Dim strLogDt As String
        ''' <summary>
        ''' Connection key made by joining the menu ID, user ID and request time. For example,
        ''' "M01", "U7" and "T1" give "M01U7T1". Every objTxn call for a request must use the same
        ''' value.
        ''' </summary>
        Dim strUnqID As String
        ''' <summary>
        ''' Value of HDU_PK_ID from the TBLCONTROLDEF table. FnFetchFrmDB passes it to FnGETUnAuth.
        ''' </summary>
        Dim strPKID As String
        Dim strBRSID As String
        Dim strLyears As String
        Dim strLMon As String
        Dim strLDay As String
        Dim strUYears As String
        Dim strUmon As String
        Dim strUday As String
        Dim strLAmt As String
        Dim strUAmt As String
        Dim dsUna As New DataSet
        Dim strLper As String
        Dim strUper As String
        Dim strslabdet As String

        ''' <summary>
        ''' When non-empty, saves also queue an entry under this menu, carrying _ParentXML, before
        ''' queuing this screen's own entry.
        ''' </summary>
        Dim _ParentMnuId As String
        Dim _ParentScrId As String
        Dim _ParentXML As String
        Dim strOprBrID As String
        Dim strTName As String
        Dim StrDispFld As String
        Dim strCrtdDtTime As String
        Dim objApprval As New FRW.TTUnAuthorized.TTUnAuthorized
        Dim strBusnsDt As String
        Dim objBSyGen As New WELNONOGEN.clsWELNONOGEN
        Dim objDALBSy As New DAL_WELNONO.clsWELNONO
        Dim objBL As New BRS_BL.BL_BillsPayEntry
        Dim objDAL As New BRS.DAL.DAL_BillColnEntry
        Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
        Dim objSeqGen As New TTSeqCreator.DAComCon_SeqCreator
        Dim objUnAuth As New TTUnAuthorized.TTUnAuthorized
        Dim objDrafts As New TTDraft.DAL_Draft
        Dim objDALBills As New BRS_DAL.DAL_BillsEnty
        Dim objTdll As New TTDeveloper.StrManip

        ''' <summary>
        ''' The schema passed to every FuncGetXMLString call that validates or shapes the request.
        ''' </summary>
        Property ScrXmlSchema() As String
            Get
                Return XMLSchema
            End Get
            Set(ByVal Value As String)
                XMLSchema = Value

            End Set
        End Property
        ''' <summary>
        ''' Caption XML that FnSetToDB searches for the OBCID caption when it reports a renumbered
        ''' record.
        ''' </summary>
        Property ScrXmlCaption() As String
            Get
                Return ScrCaptnSchema
            End Get
            Set(ByVal Value As String)
                ScrCaptnSchema = Value

            End Set
        End Property

        Property ParentScrId() As String
            Get
                Return _ParentScrId
            End Get
            Set(ByVal value As String)
                _ParentScrId = value
            End Set
        End Property

        Property ParentMnuId() As String
            Get
                Return _ParentMnuId
            End Get
            Set(ByVal value As String)
                _ParentMnuId = value
            End Set
        End Property

        Property ParentXML() As String
            Get
                Return _ParentXML
            End Get
            Set(ByVal value As String)
                _ParentXML = value
            End Set
        End Property
        ''' <summary>
        ''' Asks the sequence generator to reconcile strCurVal with the stored sequence. If the
        ''' returned Changed column is anything but "0", the returned Value is used; otherwise
        ''' strCurVal comes back unchanged. For example, with strCurVal "25", a reply of Changed "1"
        ''' and Value "26" gives "26", while a reply of Changed "0" gives "25".
        ''' </summary>
        Private Function FnSetNextOBCID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As Object
            Dim strNextVal As String
            Dim objDsAutoNum As New DataSet
            Try
                objDsAutoNum = objTdll.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, , strBrID))
                ' Reads only row 0 of the reply, so an empty reply throws here and the exception
                ' is rethrown.
                If objDsAutoNum.Tables(0).Rows(0)("Changed") <> "0" Then
                    strNextVal = objDsAutoNum.Tables(0).Rows(0)("Value")
                Else
                    strNextVal = strCurVal
                End If
                FnSetNextOBCID = strNextVal
            Catch
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Parses strXML into Coln and DS, then writes the rebuilt XML back through the ByRef
        ''' parameter so the caller's string becomes the normalised form. Callers pass the fields
        ''' ColnEntVar and dsOM, which is why the environment reads below can use ColnEntVar while
        ''' the business date comes from Coln.
        ''' </summary>
        Function FnAsgnXMLToStrVar(ByRef strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
            Try
                DS = New DataSet
                Dim dsOB As New DataSet
                objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, XMLSchema)
                strXML = objXMLMsg.FuncSetXMLString(Coln, DS, StrErrMsg)
                strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                strBusnsDt = objBSyGen.FnRtnEntColValue(Coln, "evBusnsDt")
                ' strUnqID has to be set before FnFetchFrmDB or FnSetToDB opens a connection,
                ' because every later objTxn call looks the connection up by this key.
                strUnqID = strMnuID & strUsrID & strLogDt
                ' A request without the BRS_tBCBookEnt table makes the table lookup return
                ' Nothing, so this line throws a NullReferenceException.
                strTName = DS.Tables("BRS_tBCBookEnt").TableName
                ' Requires TBLCONTROLDEF to hold at least one row, otherwise indexing row 0
                ' throws.
                strPKID = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            Catch
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Loads data for the screen according to the operation tag: "N" numbers a new record, "M"
        ''' checks that a record may be modified and loads any pending copy, "U" returns the pending
        ''' copy, and "V" reads the stored record. The connection opened here is always closed in
        ''' Finally, including after an early Return.
        ''' </summary>
        Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                Dim strErrorCode(2) As String
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                FnAsgnXMLToStrVar(XMLStr, ColnEntVar, dsOM)
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUnqID, strConn)
                ' Builds the key from the request values before any case changes BCID. For
                ' example, BCID "100" and BrID "01" give "100|01".
                strScrMVal = dsOM.Tables("BRS_tBCBookEnt").Rows(0)("BCID") + "|" + dsOM.Tables("BRS_tBCBookEnt").Rows(0)("BrID")
                Select Case strOPRTN
                    Case "N"
                        ' New records get their BCID from the sequence generator. The case then
                        ' falls through to the shared return with status "-1".
                        dsOM.Tables("BRS_tBCBookEnt").Rows(0)("BCID") = FnGetAutoNum(strUnqID, "OBCID", strOprBrID)
                    Case "M"
                        Dim strCoclID As String = dsOM.Tables("BRS_tBCBookEnt").Rows(0)("BCID")
                        ' Any code other than "-1" or "1" goes on to look up the pending queue. A
                        ' code of "-1" returns immediately with message V194.
                        strErrorCode(0) = objDAL.FnBRS_sChkOBCApproval(strUnqID, strOprBrID, strCoclID, strBusnsDt)
                        If strErrorCode(0) <> "-1" Then
                            If strErrorCode(0) = "1" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", objTdll.FNReadResource("V002"))
                                strErrorCode(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                Return strErrorCode
                            Else
                                ' This call replaces the whole strErrorCode array. Element 1 holds
                                ' queue data whose first cell is itself the XML of the queued
                                ' record.
                                strErrorCode = objApprval.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                                ' With code "6", the P010 message is added, but the code then
                                ' falls through to the shared return, which sets status "-1" and
                                ' rebuilds element 1.
                                If strErrorCode(0) = "6" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", objTdll.FNReadResource("P010", "en-US"))
                                    strErrorCode(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                Else
                                    Dim dsun As New DataSet
                                    dsun = objTdll.FnXMLToDS(strErrorCode(1))
                                    ' When a pending copy exists, it replaces dsOM so the screen
                                    ' shows the queued version rather than the request. The method
                                    ' returns here.
                                    If dsun.Tables.Count > 0 Then
                                        dsOM = objTdll.FnXMLToDS(dsun.Tables(0).Rows(0)(0))
                                        strErrorCode(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                        strErrorCode(0) = "-1"
                                        Return strErrorCode
                                    Else
                                        ' When no pending copy exists, the status "0" is
                                        ' overwritten with "-1" by the shared return after the
                                        ' Select.
                                        strErrorCode(0) = "0"
                                        strErrorCode(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                    End If
                                End If
                            End If
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V194", "PROCESS", objTdll.FNReadResource("V194", strLang))
                            strErrorCode(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Return strErrorCode
                        End If
                    Case "U"
                        Dim dsXML As New DataSet
                        Dim dsDATA As New DataSet
                        ' Loads the queued record by strPKID. The XML is nested: row 0, column 0
                        ' of the first table holds the record's own XML, which is parsed again
                        ' into dsDATA.
                        strErrorCode = objApprval.FnGETUnAuth(strUnqID, strPKID)
                        dsXML = objTdll.FnXMLToDS(strErrorCode(1))
                        dsDATA = objTdll.FnXMLToDS(dsXML.Tables(0).Rows(0)(0))
                        objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID)
                        strErrorCode(0) = "-1"
                        ' The response is built from dsDATA, not dsOM, so the caller receives the
                        ' queued record.
                        strErrorCode(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDATA, StrErrMsg)
                        Return strErrorCode
                    Case "V"
                        Dim dsView As New DataSet
                        ' Parses the request again without a schema, so dsOM holds the raw request
                        ' before the view data is copied in.
                        objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg)
                        dsView = objTdll.FnXMLToDS(objDAL.FnBRS_sViewOBCDetls(strUnqID, strOprBrID, strBusnsDt, dsOM.Tables("BRS_tBCBookEnt").Rows(0)("BCID")))
                        ' Only row 0 of the view result is used. Each listed column is copied into
                        ' the same-named column of the request row.
                        If dsView.Tables.Count > 0 Then
                            With dsOM.Tables("BRS_tBCBookEnt").Rows(0)
                                .Item("BrID") = dsView.Tables(0).Rows(0)("BrID")
                                .Item("PrdID") = dsView.Tables(0).Rows(0)("PrdID")
                                .Item("BCID") = dsView.Tables(0).Rows(0)("BCID")
                                .Item("AcctID") = dsView.Tables(0).Rows(0)("AcctID")
                                .Item("DraweeName") = dsView.Tables(0).Rows(0)("DraweeName")
                                .Item("DraweeBnk") = dsView.Tables(0).Rows(0)("DraweeBnk")
                                .Item("DraweeBr") = dsView.Tables(0).Rows(0)("DraweeBr")
                                .Item("BnkAddr1") = dsView.Tables(0).Rows(0)("BnkAddr1")
                                .Item("BnkAddr2") = dsView.Tables(0).Rows(0)("BnkAddr2")
                                .Item("BnkPinCode") = dsView.Tables(0).Rows(0)("BnkPinCode")
                                .Item("Tenure") = dsView.Tables(0).Rows(0)("Tenure")
                                .Item("InstrNo") = dsView.Tables(0).Rows(0)("InstrNo")
                                .Item("InstrDt") = dsView.Tables(0).Rows(0)("InstrDt")
                                .Item("InstrAmt") = dsView.Tables(0).Rows(0)("InstrAmt")
                                .Item("LRNo") = dsView.Tables(0).Rows(0)("LRNo")
                                .Item("LRDt") = dsView.Tables(0).Rows(0)("LRDt")
                                .Item("TransOprName") = dsView.Tables(0).Rows(0)("TransOprName")
                                .Item("RealizedAmt") = dsView.Tables(0).Rows(0)("RealizedAmt")
                                .Item("CommissionAmt") = dsView.Tables(0).Rows(0)("CommissionAmt")
                                .Item("DueDt") = dsView.Tables(0).Rows(0)("DueDt")
                                .Item("Condition") = dsView.Tables(0).Rows(0)("Condition")
                                .Item("Narration") = dsView.Tables(0).Rows(0)("Narration")
                            End With

                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objTdll.FNReadResource("P001", "en-US"))
                            ' The two extra flags passed here separate the view call from the "U"
                            ' call to the same record-status method.
                            objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "Y", "N")
                            strErrorCode(0) = "-1"
                            strErrorCode(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            ' When nothing is found, status "0" is returned with the P019 message
                            ' and the request unchanged.
                            strErrorCode(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objTdll.FNReadResource("P019", strLang))
                            strErrorCode(1) = StrErrMsg
                            strErrorCode(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                        Return strErrorCode
                End Select
                ' Shared exit for "N", and for "M" when it does not return earlier. Any operation
                ' tag not listed in the Select also ends here, with status "-1" and the request
                ' echoed back.
                strErrorCode(0) = "-1"
                strErrorCode(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Return strErrorCode
            Catch
                Throw
            Finally
                objTxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
        ''' <summary>
        ''' Saves the record according to the operation tag: "NC" inserts, "MC" updates, "A"
        ''' approves and "R" rejects. Each case works inside one serializable transaction and
        ''' records in the pending queue. An operation tag that matches no case reaches the end
        ''' without a Return, so the function returns Nothing.
        ''' </summary>
        Function FnSetToDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Dim strErrorCode(2) As String
            Dim strErrCode1(2) As String
            strTxnFlg = ""
            Try
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                ' Sets strUnqID and the other context fields. This has to come before
                ' FuncCreateConnection below.
                FnAsgnXMLToStrVar(strXml, ColnEntVar, dsOM)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strXml = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUnqID, strConn)
                Dim xmlds As String
                ' Queue key in the same "BCID|BrID" form as strScrMVal, taken after parsing. For
                ' "NC", it keeps the BCID from before any renumbering.
                Dim Str As String = dsOM.Tables("BRS_tBCBookEnt").Rows(0)("BCID") + "|" + dsOM.Tables("BRS_tBCBookEnt").Rows(0)("BrID")
                Dim strOBCID As String
                Select Case strOPRTN
                    Case "NC"
                        StrDispFld = strUsrID
                        xmlds = objTdll.FnDSToXML(dsOM)
                        Dim xmlstring1 As String
                        ' MAINTAG gives the request one root; its values stay entity-encoded.
                        xmlstring1 = "<MAINTAG>" & strXml & "</MAINTAG>" ' header level XML

                        objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.Serializable)
                        strErrorCode = objDAL.FnBRS_sInsOBCDetls(strUnqID, xmlstring1)
                        If strErrorCode(0) = "-1" Then
                            ' After a successful insert, the sequence is reconciled with the BCID
                            ' just used. When it returns a different value, the row and xmlds are
                            ' updated and a P010 message reports the caption with the new number.
                            strOBCID = FnSetNextOBCID(strUnqID, dsOM.Tables(0).Rows(0)("BCID"), "OBCID", strOprBrID)
                            If dsOM.Tables(0).Rows(0)("BCID") <> strOBCID Then
                                dsOM.Tables(0).Rows(0)("BCID") = strOBCID
                                xmlds = objTdll.FnDSToXML(dsOM)
                                Dim strCptn As String = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, " ", "OBCID")
                                strCptn = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strCptn & "|" & strCptn, objTdll.FNReadResource("P010", strLang))
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", strCptn & " : " & strOBCID)
                            End If
                            ' The insert is committed here, before the queue entries below are
                            ' written.
                            objTxn.FuncCommitTransaction(strUnqID)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objTdll.FNReadResource("P006", strLang))
                        Else
                            ' On a failed insert, element 1 of the DAL reply is used as the
                            ' message text for the rebuilt XML.
                            objTxn.FuncRollbackTransaction(strUnqID)
                            strErrorCode(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strErrorCode(1))
                            Return strErrorCode
                        End If

                        ' With a parent menu set, the parent entry is queued first, and only when
                        ' the parent lookup returns "0". This screen's entry is queued only after
                        ' the parent insert returns "-1"; any other parent result sets strTxnFlg
                        ' and skips it.
                        If _ParentMnuId <> "" Then
                            strErrorCode = objApprval.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, Str, strOprBrID)
                            If strErrorCode(0) = "0" Then
                                strErrorCode = objApprval.FnInsertUnAuth(strUnqID, _ParentMnuId, Str, strOprBrID, StrDispFld, strUsrID, strLogDt, _ParentXML)
                                If strErrorCode(0) = "-1" Then
                                    strErrorCode = objApprval.FnInsertUnAuth(strUnqID, strMnuID, Str, strOprBrID, StrDispFld, strUsrID, strLogDt, xmlds)
                                    If strErrorCode(0) <> "-1" Then
                                        strTxnFlg = "Y"
                                    End If
                                Else
                                    strTxnFlg = "Y"
                                End If
                            Else
                                strErrorCode = objApprval.FnInsertUnAuth(strUnqID, strMnuID, Str, strOprBrID, StrDispFld, strUsrID, strLogDt, xmlds)
                                If strErrorCode(0) <> "-1" Then
                                    strTxnFlg = "Y"
                                End If
                            End If
                        Else
                            strErrorCode = objApprval.FnInsertUnAuth(strUnqID, strMnuID, Str, strOprBrID, StrDispFld, strUsrID, strLogDt, xmlds)
                            If strErrorCode(0) <> "-1" Then
                                strTxnFlg = "Y"
                            End If
                        End If
                        ' For "NC", any queue result other than "-1" sets strTxnFlg. The rollback
                        ' then runs before the commit on the next lines.
                        If strTxnFlg = "Y" Then
                            objTxn.FuncRollbackTransaction(strUnqID)
                        End If
                        strErrorCode(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        objTxn.FuncCommitTransaction(strUnqID)
                        Return strErrorCode
                    Case "MC"
                        StrDispFld = strUsrID
                        Dim xmlstring1 As String
                        xmlstring1 = "<MAINTAG>" & strXml & "</MAINTAG>" ' header level XML
                        objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.Serializable)

                        ' A "0" from the approval check ends the modify at once. The transaction
                        ' begun above is left for Finally.
                        strErrorCode = objApprval.FnChkApprv(strUnqID, strMnuID)
                        If strErrorCode(0) = "0" Then
                            strTxnFlg = "Y"
                            Return strErrorCode
                        End If
                        xmlds = objTdll.FnDSToXML(dsOM)
                        ' Checks for an existing queue entry before the update. A "0" here leads
                        ' to new queue entries; any other code updates the existing entry with
                        ' xmlds.
                        strErrCode1 = objApprval.FnFetchFrmUnAuth(strUnqID, strMnuID, Str, strOprBrID)
                        ' The update's result is later overwritten by the queue calls. A "0" sets
                        ' strTxnFlg, but the message chosen below follows the last queue call.
                        strErrorCode = objDAL.FnBRS_sUpdBCEnt(strUnqID, xmlstring1, strOPRTN)
                        If strErrorCode(0) = "0" Then
                            strTxnFlg = "Y"
                        End If
                        If strErrCode1(0) = "0" Then
                            If _ParentMnuId <> "" Then
                                strErrorCode = objApprval.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, Str, strOprBrID)
                                If strErrorCode(0) = "0" Then
                                    strErrorCode = objApprval.FnInsertUnAuth(strUnqID, _ParentMnuId, Str, strOprBrID, StrDispFld, strUsrID, strLogDt, _ParentXML)
                                    ' Unlike "NC", the "MC" case treats only "0" as failure, so
                                    ' other codes from the queue calls do not set strTxnFlg.
                                    If strErrorCode(0) = "0" Then
                                        strTxnFlg = "Y"
                                    End If
                                    If strErrorCode(0) = "-1" Then
                                        strErrorCode = objApprval.FnInsertUnAuth(strUnqID, strMnuID, Str, strOprBrID, StrDispFld, strUsrID, strLogDt, xmlds)
                                        If strErrorCode(0) = "0" Then
                                            strTxnFlg = "Y"
                                        End If
                                    End If
                                Else
                                    strErrorCode = objApprval.FnInsertUnAuth(strUnqID, strMnuID, Str, strOprBrID, StrDispFld, strUsrID, strLogDt, xmlds)
                                    If strErrorCode(0) = "0" Then
                                        strTxnFlg = "Y"
                                    End If
                                End If
                            Else
                                strErrorCode = objApprval.FnInsertUnAuth(strUnqID, strMnuID, Str, strOprBrID, StrDispFld, strUsrID, strLogDt, xmlds)
                                If strErrorCode(0) = "0" Then
                                    strTxnFlg = "Y"
                                End If
                            End If
                        Else

                            strErrorCode = objApprval.FnUpdateUnAuth(strUnqID, strMnuID, Str, strOprBrID, StrDispFld, xmlds, strUsrID, strLogDt)
                            If strErrorCode(0) = "0" Then
                                strTxnFlg = "Y"
                            End If
                        End If
                        ' P001 is reported only when the last call returned "-1". For example, a
                        ' failed update followed by a queue insert returning "-1" reports P001,
                        ' but strTxnFlg still makes the transaction roll back.
                        If strErrorCode(0) = "-1" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "Process", objTdll.FNReadResource("P001", strLang))
                            strErrorCode(1) = StrErrMsg
                            strErrorCode(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            strErrorCode(0) = "-1"
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang))
                            strErrorCode(1) = StrErrMsg
                            strErrorCode(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                        If strTxnFlg = "Y" Then
                            objTxn.FuncRollbackTransaction(strUnqID)
                        Else
                            objTxn.FuncCommitTransaction(strUnqID)
                        End If
                        Return strErrorCode

                    Case "A"
                        Dim strDelFlg As String
                        Dim xmlstring As String
                        xmlstring = "<MAINTAG>" & strXml & "</MAINTAG>" ' header level XML
                        objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.Serializable)

                        ' FnApprove codes pick the message key: "1" gives P003 once the queued
                        ' record is written and removed, "2" gives P014 and is reported as "-1",
                        ' and "3", "4" and "5" give P007, V040 and P008. Only codes "1" to "5"
                        ' pick a message key.
                        strErrorCode = objApprval.FnApprove(strUnqID, strMnuID, Str, strOprBrID, strUsrID, strLogDt)
                        ' Any code other than "1" or "2" marks the transaction for rollback.
                        If strErrorCode(0) <> "1" And strErrorCode(0) <> "2" Then
                            strTxnFlg = "Y"
                        End If
                        If strErrorCode(0) = "1" Then
                            Dim dsxmloth As New DataSet
                            Dim dsxml As New DataSet
                            dsxmloth = objTdll.FnXMLToDS(strErrorCode(1))
                            ' Element 1 holds queue data whose first cell is the record's XML, so
                            ' it is parsed twice to reach the record.
                            dsxml = objTdll.FnXMLToDS(dsxmloth.Tables(0).Rows(0)(0))
                            ' The queued copy replaces dsOM, so the record is written and the
                            ' response carries it as it was queued.
                            dsOM = dsxml.Copy
                            xmlstring = "<MAINTAG>" & objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg) & "</MAINTAG>"
                            ' The operation tag "A" goes to the update, which lets the DAL tell
                            ' approval apart from "MC" and "R".
                            strErrorCode = objDAL.FnBRS_sUpdBCEnt(strUnqID, xmlstring, strOPRTN)
                            If strErrorCode(0) = "0" Then
                                strTxnFlg = "Y"
                            End If
                            ' The queue entry is deleted only after the record update. A "0" from
                            ' either call rolls both back at the end.
                            strErrorCode = objApprval.FnDeleteUnAuth(strUnqID, strMnuID, Str, strOprBrID)
                            If strErrorCode(0) = "0" Then
                                strTxnFlg = "Y"
                            End If
                            If strErrorCode(0) = "-1" Then
                                strDelFlg = "P003"
                            End If
                        ElseIf strErrorCode(0) = "2" Then
                            strDelFlg = "P014"
                            strErrorCode(0) = "-1"
                        ElseIf strErrorCode(0) = "3" Then
                            strDelFlg = "P007"
                        ElseIf strErrorCode(0) = "4" Then
                            strDelFlg = "V040"
                        ElseIf strErrorCode(0) = "5" Then
                            strDelFlg = "P008"
                        End If
                        ' The message text is read with "en-US", not the user's language.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strDelFlg, "Process", objTdll.FNReadResource(strDelFlg, "en-US"))
                        If strTxnFlg = "Y" Then
                            objTxn.FuncRollbackTransaction(strUnqID)
                        Else
                            objTxn.FuncCommitTransaction(strUnqID)
                        End If
                        strErrorCode(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Return strErrorCode

                    Case "R"
                        Dim xmlstring As String
                        xmlstring = "<MAINTAG>" & strXml & "</MAINTAG>" ' header level XML
                        objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.Serializable)
                        ' A "0" from the reject marks rollback. The result is then replaced by the
                        ' update's result, which alone chooses between P004 and E001.
                        strErrorCode = objApprval.FnReject(strUnqID, strMnuID, Str, strOprBrID)
                        If strErrorCode(0) = "0" Then
                            strTxnFlg = "Y"
                        End If
                        strErrorCode = objDAL.FnBRS_sUpdBCEnt(strUnqID, xmlstring, strOPRTN)
                        If strErrorCode(0) = "0" Then
                            strTxnFlg = "Y"
                        End If
                        If strErrorCode(0) = "-1" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "Process", objTdll.FNReadResource("P004", strLang))
                            strErrorCode(1) = StrErrMsg
                            strErrorCode(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang))
                            strErrorCode(1) = StrErrMsg
                            strErrorCode(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                        If strTxnFlg = "Y" Then
                            objTxn.FuncRollbackTransaction(strUnqID)
                        Else
                            objTxn.FuncCommitTransaction(strUnqID)
                        End If
                        Return strErrorCode
                End Select
            Catch
                Throw
            Finally
                ' Closing the connection also rolls back a transaction left open, as where
                ' FnChkApprv ends the modify.
                objTxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
        ''' <summary>
        ''' Parses the request and returns it rebuilt in element 1. Element 0 is left unset, so
        ''' callers get Nothing as the status.
        ''' </summary>
        Function FnDeleteFrmDB(ByVal Xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                Dim strErrCode(2) As String
                objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strErrCode(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Return strErrCode
            Catch ex As Exception
                ' Rolls back and closes using the strUnqID left from an earlier call, since this
                ' method never sets it.
                objTxn.FuncRollbackTransaction(strUnqID)
                Throw

            Finally
                objTxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

        ''' <summary>
        ''' Always returns status "-1" with the parsed request rebuilt, whatever control or event
        ''' name is passed.
        ''' </summary>
        Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                Dim dsEvent As New DataSet
                Dim strErrCode(2) As String
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strErrCode(0) = "-1"
                strErrCode(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Return strErrCode
            Catch
                Throw
            End Try
        End Function
        Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                Dim strErrCode(2) As String
                ' A fresh DataSet makes sure no table from an earlier call survives into the new
                ' page.
                dsOM = New DataSet
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                ' The table lookup ignores case when only one table matches, so BRS_tBCBOOKENT
                ' finds BRS_tBCBookEnt. The branch comes from the request's evBrID value.
                dsOM.Tables("BRS_tBCBOOKENT").Rows(0)("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
                strErrCode(0) = "-1"
                strErrCode(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Return strErrCode
            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Builds its own strUnqID from the menu, user and time values, then returns the list data
        ''' for purpose as XML. The table and column collections passed are empty.
        ''' </summary>
        Function FnRtnListItem(ByVal purpose As String, ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String
            Try

                dsOM = New DataSet
                Dim TabName As New Collection
                Dim ColName As New Collection
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strUnqID = strMnuID & strUsrID & strLogDt
                objDALBSy.FuncInitComp()
                dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, TabName, ColName)
                FnRtnListItem = objTdll.FnDSToXML(dsOM)

            Catch
                Throw
            End Try
        End Function

        Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal StrBrid As String) As Object
            Dim strNextVal As String
            Dim objDsAutoNum As New DataSet
            Try
                With objSeqGen
                    ' Returns the Value column of the first row. When the reply has no rows, no
                    ' Return runs and the function returns Nothing.
                    objDsAutoNum = objTdll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, StrBrid))
                    If objDsAutoNum.Tables(0).Rows.Count > 0 Then
                        strNextVal = objDsAutoNum.Tables(0).Rows(0)("Value")
                        Return strNextVal
                    End If
                End With

            Catch
                Throw
            Finally
            End Try

        End Function
        ''' <summary>
        ''' Adds ItmName as a string column to table 0 and fills every row with ItmVal. An empty
        ''' ItmVal leaves the new column unset in every row. Adding a name that already exists
        ''' throws a DuplicateNameException.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Try
                Dim i As Integer
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
                For i = 0 To DSet.Tables(0).Rows.Count - 1
                    If ItmVal <> "" Then
                        DSet.Tables(0).Rows(i)(ItmName) = ItmVal.ToString
                    End If
                Next
            Catch
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Unpacks a result whose row 0, column 0 holds a record's XML and makes that record dsOM.
        ''' The primary key id and operating branch are restored from the request. Status is "-1"
        ''' when the inner XML has rows and "0" otherwise; if DS itself is empty, the status stays
        ''' unset and dsOM remains the parsed request.
        ''' </summary>
        Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
            Try
                Dim strtmp As String
                ' This local strPKID hides the field of the same name, so the field is not changed
                ' here.
                Dim strPKID As String
                Dim objDSunauth As New DataSet
                Dim strErrorCode(2) As String
                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
                strPKID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

                If DS.Tables.Count > 0 Then
                    If DS.Tables(0).Rows.Count > 0 Then
                        strtmp = DS.Tables(0).Rows(0)(0)
                        'Code to load associated records in tb cl 

                        DS = New DataSet
                        DS = objTdll.FnXMLToDS(strtmp)
                        If DS.Tables.Count > 0 Then
                            If DS.Tables(0).Rows.Count > 0 Then
                                dsOM = New DataSet
                                ' The copy does not carry the request's HDU_PK_ID or OprBrID, so
                                ' both are written back on the next lines. This requires
                                ' TBLCONTROLDEF and TBLCONTROL to exist in the unpacked XML.
                                dsOM = DS.Copy
                                dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                                dsOM.Tables("TBLCONTROL").Rows(0)("OprBrID") = OprBrID
                                strErrorCode(0) = "-1"
                                ' Only the "U" and "M" operations refresh the record status. That
                                ' call uses the strOPRTN field, not Oprtn.
                                If Oprtn = "U" Or Oprtn = "M" Then
                                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, OprBrID)
                                End If
                            Else
                                strErrorCode(0) = "0"
                            End If
                        Else
                            strErrorCode(0) = "0"
                        End If
                    End If
                End If
                strErrorCode(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Return strErrorCode
            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Sets one cell at RowID and adds the column only when RowID is 0. Each item name must
        ''' therefore be set for row 0 before any other row, or the column lookup fails.
        ''' </summary>
        Private Function FnAssignToDS1(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Integer)
            Try
                If RowID = 0 Then
                    DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
                End If
                DSet.Tables(0).Rows(RowID)(ItmName) = ItmVal.ToString
            Catch ex As Exception
                Throw
            End Try
        End Function


    End Class
End Namespace
