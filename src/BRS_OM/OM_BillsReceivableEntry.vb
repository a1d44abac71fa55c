' Serves a bills-receivable entry screen by turning XML requests into database work and XML
' responses. Each public entry point parses the request with FuncGetXMLString into ColnEntVar
' (event values such as user, menu, operation tag and dates) and dsOM (the record and control
' tables), and then routes on the operation tag to a private helper. Helpers return a string array
' whose item 0 is a status ("-1" for success, "0" for failure) and whose item 1 is the response
' XML rebuilt from ColnEntVar, dsOM and the accumulated message text. The private helpers read
' fields such as strOPRTN, strMnuID, strUsrID, strLogDt, strTName and strScrMVal, so the entry
' point that sets those fields must run first. Database work goes through a connection named by
' strUnqID; each write runs in a RepeatableRead transaction that is committed only when the final
' status is "-1" and is otherwise rolled back.
Imports TTDataAccess.FRW
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW
Imports WELNONO.BRS_DAL
Imports WELNONO.BRS_BL

Namespace BRS_OM
    Public Class OM_BillsReceivableEntry
        ''' <summary>
        ''' Working dataset for the current request. FuncGetXMLString refills it, fetch helpers
        ''' replace it with stored data, and FuncSetXMLString serializes it back into every
        ''' response.
        ''' </summary>
        Private dsOM As DataSet

        'Generic Variable declaration----------------------
        Private ColnEntVar() As Collection
        Private strLang As String
        ''' <summary>
        ''' Set to "Y" while a transaction begun here is open and reset to "N" after commit or
        ''' rollback; catch blocks roll back only when it is "Y".
        ''' </summary>
        Private strTxnFlg As String = "N"
        ''' <summary>
        ''' HDU_PK_ID from TBLCONTROLDEF; FnSetDetl passes it to FnDeleteDraft after a draft
        ''' confirm, and FnFetchHDU uses it to look up the stored record.
        ''' </summary>
        Private strKeyID As String
        ''' <summary>
        ''' Record key in the form "BrID|BRDID", used as the key for unauthorized-store, approval
        ''' and draft calls.
        ''' </summary>
        Private strScrMVal As String
        ''' <summary>
        ''' Display text "InstrNo|InstrAmt|InstrDt|DrawnBnk|DrawnBr", stored next to unauthorized
        ''' and draft entries.
        ''' </summary>
        Private strScrDispVal As String
        Private strConn, StrErrMsg As String
        Private XMLSchema As String
        Private ScrCaptnSchema As String
        Private strScrID As String
        Private strUsrID As String
        Private OprBrID As String
        Private strOPRTN As String
        Private strMnuID As String
        Private strLogDt As String
        ''' <summary>
        ''' Name of the connection and transaction for the current request; objTxn keys every
        ''' create, begin, commit, rollback and close call by it.
        ''' </summary>
        Private strUnqID As String
        ''' <summary>
        ''' strBRSID holds the BRDID that FnGenID generates or that FnSetID confirms for the record.
        ''' </summary>
        Private strBRSID, strLyears, strLMon, strLDay, strUYears, strUmon, strUday As String, strLAmt, strUAmt As String
        ''' <summary>
        ''' Copy of the stamped record dataset that FnSetDetl writes to the unauthorized store when
        ''' FnChkApprv asks for one.
        ''' </summary>
        Private dsUna As New DataSet
        Private strLper As String
        Private strUper As String
        Private strslabdet As String
        ''' <summary>
        ''' When non-empty, FnSetUnAuthorize also keeps an unauthorized entry under this menu id for
        ''' the same record key.
        ''' </summary>
        Private _ParentMnuId As String
        Private _ParentScrId As String
        ''' <summary>
        ''' XML stored as the parent-menu unauthorized entry when FnSetUnAuthorize has to insert
        ''' one.
        ''' </summary>
        Private _ParentXML As String
        ''' <summary>
        ''' Branch from evBrId, passed to FnInsertDraft when a new draft is stored.
        ''' </summary>
        Private strOprBrID As String
        ''' <summary>
        ''' Set to "BRS_tBillsReceivDet" by the entry points; every helper indexes the record table
        ''' in dsOM by it, and FnFetchDetls and FnFetchHDU also name new DataTables with it.
        ''' </summary>
        Private strTName As String

        Private objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
        Private objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO
        Private objBL As New WELNONO.BRS_BL.BL_BillsReceivableEntry
        Private objDAL As New WELNONO.BRS_DAL.DAL_BillsReceivableEntry
        ''' <summary>
        ''' Holds the named connections and transactions; the same strUnqID must be used from create
        ''' through close.
        ''' </summary>
        Private objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config

        ''' <summary>
        ''' Sequence source used by FnGenID to draw a new BRDID and by FnSetID to confirm one at
        ''' save time.
        ''' </summary>
        Private objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
        ''' <summary>
        ''' Unauthorized-store and approval service: pending copies, approval checks, approve,
        ''' reject and delete.
        ''' </summary>
        Private objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Private objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
        ''' <summary>
        ''' Draft store used by FnSetDraft to insert or update, by FnFetchHDU to read and by
        ''' FnSetDetl to delete after a draft is confirmed.
        ''' </summary>
        Private objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft
        Private ObjBRVal As New WELNONO.BRValidation.ClsBRValidation

        ''' <summary>
        ''' Schema passed to every FuncGetXMLString call and copied into objBL and objDAL before
        ''' they validate or write.
        ''' </summary>
        Property ScrXmlSchema() As String
            Get
                ScrXmlSchema = XMLSchema
            End Get
            Set(ByVal value As String)
                XMLSchema = value
            End Set
        End Property
        ''' <summary>
        ''' Caption schema; FnSetDetl reads the BRDID field caption from it for the P010 message.
        ''' </summary>
        Property ScrXmlCaption() As String
            Get
                ScrXmlCaption = ScrCaptnSchema
            End Get
            Set(ByVal value As String)
                ScrCaptnSchema = value
            End Set
        End Property

        Property ParentScrId() As String
            Get
                ParentScrId = _ParentScrId
            End Get
            Set(ByVal value As String)
                _ParentScrId = value
            End Set
        End Property

        ''' <summary>
        ''' Read by FnSetUnAuthorize through its backing field to decide whether a parent-menu
        ''' unauthorized entry is needed.
        ''' </summary>
        Property ParentMnuId() As String
            Get
                ParentMnuId = _ParentMnuId
            End Get
            Set(ByVal value As String)
                _ParentMnuId = value
            End Set
        End Property

        ''' <summary>
        ''' The XML that FnSetUnAuthorize stores as the parent-menu entry.
        ''' </summary>
        Property ParentXML() As String
            Get
                ParentXML = _ParentXML
            End Get
            Set(ByVal value As String)
                _ParentXML = value
            End Set
        End Property

        ''' <summary>
        ''' Handles read-side operations: "N" prepares a new record with a generated BRDID, and "V",
        ''' "U", "M", "H" and "G" load existing data through FnView. Any other tag returns an array
        ''' whose items are all Nothing.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Dim valDet(2) As String
            Dim strID As String

            Try
                ' Fills ColnEntVar and dsOM from the request; everything below reads from them.
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                strTName = "BRS_tBillsReceivDet"
                ' Row 0 of the record table is assumed to exist; a request without it fails here,
                ' before any connection is opened.
                strID = dsOM.Tables(strTName).Rows(0).Item("BrID") & "|" & dsOM.Tables(strTName).Rows(0).Item("BRDID")
                strScrMVal = strID
                strScrDispVal = dsOM.Tables(strTName).Rows(0).Item("InstrNo") & "|" & dsOM.Tables(strTName).Rows(0).Item("InstrAmt") & "|" & dsOM.Tables(strTName).Rows(0).Item("InstrDt") & "|" & dsOM.Tables(strTName).Rows(0).Item("DrawnBnk") & "|" & dsOM.Tables(strTName).Rows(0).Item("DrawnBr")
                ' Connection name is menu id, user id and date-time joined with no separator; for
                ' menu "M1", user "U1" and date-time "T" it is "M1U1T".
                strUnqID = strMnuID & strUsrID & strLogDt
                strConn = objBConfg.GetCnStr
                ' Opened here and closed in Finally, so FnView and its helpers only borrow it.
                objTxn.FuncCreateConnection(strUnqID, strConn)
                Select Case strOPRTN
                    Case "N"
                        objBL.ScrXmlSchema = XMLSchema
                        objBL.ScrXmlCaption = ScrCaptnSchema
                        ' Key validation must pass ("-1") before an id is drawn; otherwise its own
                        ' status and message are returned unchanged.
                        valDet = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                        If valDet(0) = "-1" Then
                            ' Draws the next BRDID for the record's branch; FnSetDetl later
                            ' reconfirms it with FnSetID because another session may have used it
                            ' meanwhile.
                            strBRSID = FnGenID(strUnqID, "BRDID", dsOM.Tables(strTName).Rows(0).Item("BrID"))
                            ' Tables(0) must be the record table for the new id to land on the
                            ' record row.
                            dsOM.Tables(0).Rows(0).Item("BRDID") = strBRSID
                            ' A new record's deposit date defaults to the business date.
                            dsOM.Tables("BRS_tBillsReceivDet").Rows(0).Item("InstrDepDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                            ' Adds a TBLOMTASK row that shows the deposit-date control read-only
                            ' and disabled, so the defaulted date cannot be edited on screen.
                            FnTaskGroup(dsOM, "TTDInstrDepDt_TEXT", "n", "y", "y", "n", "n", "", True)
                            valDet(1) = ""
                            valDet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If

                    ' Every fetch variant goes through FnView, which further splits on the same
                    ' tag.
                    Case "V", "U", "M", "H", "G"
                        valDet = FnView(strUnqID, XMLStr)
                End Select

                Return valDet
            Catch ex As Exception
                Throw
            Finally
                ' Runs on success, failure and exception, so the connection never outlives the
                ' request.
                objTxn.FuncCloseConnection(strUnqID)


            End Try

        End Function


        ''' <summary>
        ''' Handles write-side operations. No connection is opened here because FnConfirm and
        ''' FnSetDraft each open and close their own; a tag outside the listed ones returns an array
        ''' whose items are all Nothing.
        ''' </summary>
        Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
            Dim valDet(2) As String
            Try
                ' The event fields set here (user, menu, date-time, language, branch, table name)
                ' are what FnConfirm and its helpers read later.
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                strTName = "BRS_tBillsReceivDet"

                Select Case strOPRTN
                    ' "NC", "MC" and "GC" save new, modified and draft-confirmed records, "A"
                    ' approves and "R" rejects; all of them go through FnConfirm.
                    Case "NC", "MC", "A", "GC", "R"
                        valDet = FnConfirm(XMLStr, AllowOverride)

                    ' Saving a draft of a new record ("NF") or of an opened draft ("GF").
                    Case "NF", "GF"
                        valDet = FnSetDraft(XMLStr)

                End Select
                Return valDet

            Catch ex As Exception
                Throw
            End Try

        End Function

        ''' <summary>
        ''' Deletes the record in two calls: without AllowOverride it only returns a yes/no prompt,
        ''' and the delete itself runs only when AllowOverride is True.
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal Xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Dim valDet(2) As String, strID As String
            Try

                objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
                strTName = "BRS_tBillsReceivDet"
                ' This name is built user id first, then menu id; every objTxn call in this method
                ' uses this same name.
                strUnqID = strUsrID & strMnuID & strLogDt
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUnqID, strConn)
                ' The transaction begins before the prompt check, so both paths run under the same
                ' connection and name.
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
                strID = dsOM.Tables(strTName).Rows(0).Item("BrID") & "|" & dsOM.Tables(strTName).Rows(0).Item("BRDID")
                strScrMVal = strID
                strScrDispVal = dsOM.Tables(strTName).Rows(0).Item("InstrNo") & "|" & dsOM.Tables(strTName).Rows(0).Item("InstrAmt") & "|" & dsOM.Tables(strTName).Rows(0).Item("InstrDt") & "|" & dsOM.Tables(strTName).Rows(0).Item("DrawnBnk") & "|" & dsOM.Tables(strTName).Rows(0).Item("DrawnBr")
                strTxnFlg = "Y"
                If AllowOverride = False Then
                    ' strErrMsg and StrErrMsg name the same field, because Visual Basic
                    ' identifiers ignore case.
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P002", "Process", "Do You Want to delete", "")
                    ' The closing ERRMSG tag is removed so that the message-box settings (yes/no
                    ' buttons, default "no") can be placed inside it before the tag is put back.
                    strErrMsg = Replace(strErrMsg, "</ERRMSG>", "")
                    strErrMsg = strErrMsg & "<MSGBOXSET><BTNTYPE>yesno</BTNTYPE><DEFFOCUS>no</DEFFOCUS><DEFEVENT>no</DEFEVENT></MSGBOXSET></ERRMSG>"
                    ' Status "0" tells the caller that nothing was deleted yet.
                    valDet(0) = "0"
                    valDet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Return valDet
                End If
                Select Case strOPRTN
                    Case "D"
                        'Delete data in Production table
                        valDet(0) = objDAL.FnAcctEntApprvdChk(strUnqID, dsOM.Tables(strTName).Rows(0).Item("BrID"), dsOM.Tables(strTName).Rows(0).Item("BRDID"))
                        If valDet(0) = "-1" Then
                            ' Pending unauthorized entries for this menu and key are removed
                            ' first; the production update runs only if that succeeds.
                            valDet = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)

                            If valDet(0) = "-1" Then
                                valDet = objDAL.FnBRS_sBillsEntry_UPD(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg), AllowOverride)
                                If valDet(0) = "-1" Then
                                    ' The P002 resource text is appended as the result message;
                                    ' item 1 is rebuilt from the message text at the end.
                                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                    valDet(1) = strErrMsg
                                Else
                                    strErrMsg = valDet(1)
                                    ' The update's own message is kept and the status forced to
                                    ' "0", so the rollback below runs.
                                    valDet(0) = "0"
                                End If
                            End If
                        Else
                            ' Otherwise the same delete sequence runs only when
                            ' FnAcctEntSendToEditChk returns "-1"; if both checks fail, V099 is
                            ' reported and the status is not "-1", so the work is rolled back.
                            valDet(0) = objDAL.FnAcctEntSendToEditChk(strUnqID, dsOM.Tables(strTName).Rows(0).Item("BrID"), dsOM.Tables(strTName).Rows(0).Item("BRDID"))
                            If valDet(0) = "-1" Then
                                valDet = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)

                                If valDet(0) = "-1" Then
                                    valDet = objDAL.FnBRS_sBillsEntry_UPD(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg), AllowOverride)
                                    If valDet(0) = "-1" Then
                                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                    Else
                                        strErrMsg = valDet(1)
                                        valDet(0) = "0"
                                    End If
                                End If
                            Else
                                strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"), "")
                            End If
                        End If
                        ' Commit only on "-1"; any other status, including one left by a failed
                        ' check, rolls back everything done in this transaction.
                        If valDet(0) = "-1" Then
                            objTxn.FuncCommitTransaction(strUnqID)
                        Else
                            objTxn.FuncRollbackTransaction(strUnqID)
                        End If
                End Select
                ' Item 1 is always rebuilt from the final message text and dsOM, replacing
                ' anything set earlier.
                valDet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Return valDet

            Catch ex As Exception
                ' Any exception after the transaction began rolls it back before it is rethrown.
                objTxn.FuncRollbackTransaction(strUnqID)
                Throw
            Finally
                objTxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

        ''' <summary>
        ''' Reacts to screen events. Only the TXTAcctID control triggers lookups, which fill the
        ''' display-name columns; a TextChanged on it also checks the deposit date's age.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Dim valDet(2), strUnIDExp(2) As String
            Dim strSUSPType As String
            Dim strSUSPPrdId, strSUSPAcctID, strOprtnID As String
            Dim strClID As String
            Dim dsReturn As DataSet
            Dim dsReturn2 As DataSet
            Dim strDrawnBnk As String


            Try
                'The Ctrl variable holds the Name of UI Control on which the action has taken place
                'The Ctrl varaible value may repeat
                'The EventName variable holds the name of the JAVA Script event that has been triggered.


                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

                ' Lookups run for every event on TXTAcctID, not only TextChanged.
                If Ctrl = "TXTAcctID" Then
                    ' The connection is named from this request, as in the other calls.
                    strUnqID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId") & objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId") & objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                    strConn = objBConfg.GetCnStr
                    objTxn.FuncCreateConnection(strUnqID, strConn)
                    Try
                        ' Row 0 of the link table gives branch, operation and account;
                        ' FnBRS_sGetOprCusName must return at least one row, or the indexing below
                        ' throws.
                        With dsOM.Tables("BRS_tInstrAcctLink").Rows(0)
                            strSUSPAcctID = CStr(.Item("BRID_BRS_tInstrAcctLink"))
                            strOprtnID = CStr(.Item("OprtnID"))
                            strClID = CStr(.Item("AcctID"))
                            dsReturn2 = objDAL.FnBRS_sGetOprCusName(strUnqID, strSUSPAcctID, strOprtnID, strClID)
                            ' The display columns prefixed with "D" get the branch name, operation
                            ' name and customer name.
                            .Item("DBRID_BRS_tInstrAcctLink") = dsReturn2.Tables(0).Rows(0).Item("BrName")
                            .Item("DOprtnID") = dsReturn2.Tables(0).Rows(0).Item("OprtnName")
                            .Item("DAcctID") = dsReturn2.Tables(0).Rows(0).Item("CusName")

                        End With
                        ' Same pattern for the record row: branch, product, account and drawn bank
                        ' are looked up in one call and their names placed in the "D" columns.
                        With dsOM.Tables("BRS_tBillsReceivDet").Rows(0)
                            strSUSPAcctID = CStr(.Item("BrID"))
                            strSUSPPrdId = CStr(.Item("BRSPrdId"))
                            strSUSPType = CStr(.Item("BRSAcctID"))
                            strDrawnBnk = CStr(.Item("DrawnBnk"))
                            dsReturn = objDAL.FnBRS_sRecEntryDetls(strUnqID, strSUSPAcctID, strSUSPPrdId, strSUSPType, strDrawnBnk)
                            .Item("DBrID") = dsReturn.Tables(0).Rows(0).Item("BrName")
                            .Item("DBRSPrdId") = dsReturn.Tables(0).Rows(0).Item("BRSPrdDesc")
                            .Item("DBRSAcctID") = dsReturn.Tables(0).Rows(0).Item("BRSAcctName")
                            .Item("DDrawnBnk") = dsReturn.Tables(0).Rows(0).Item("BankName")
                        End With

                    Catch ex As Exception
                        Throw
                    Finally
                        ' The connection is closed as soon as the lookups finish; the later checks
                        ' need no database.
                        objTxn.FuncCloseConnection(strUnqID)
                        dsReturn2 = Nothing
                        dsReturn = Nothing
                    End Try
                End If

                ' A deposit date older than six months compared with the business date is reported
                ' as V661.
                If (Ctrl = "TXTAcctID") And (EventName = "TextChanged") Then
                    Dim dtBusDt As Date = CDate(objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt"))
                    Dim InsDepDt As Date = CDate(dsOM.Tables("BRS_tBillsReceivDet").Rows(0).Item("InstrDepDt"))
                    ' DateDiff by month counts calendar-month boundaries crossed and ignores the
                    ' day, so deposit month 1 and business month 8 give 7 and raise V661, while
                    ' months 1 and 7 give 6 and do not.
                    If DateDiff(Microsoft.VisualBasic.DateInterval.Month, InsDepDt, dtBusDt) > 6 Then
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V661", "Process", objTTDepr.FNReadResource("V661", strLang, "MSG"), "")
                        ' Status "0" with the looked-up names still filled in, so the screen shows
                        ' both the data and the V661 warning.
                        valDet(0) = "0"
                        valDet(1) = strErrMsg
                        valDet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        objTxn.FuncCloseConnection(strUnqID)
                        Return valDet
                    End If
                End If
                ' Every other event passes with status "-1" and the dataset as parsed or filled
                ' above.
                valDet(0) = "-1"
                valDet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Return valDet

            Catch ex As Exception
                Throw
            Finally
                objTxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

        ''' <summary>
        ''' Sets up a blank entry screen with no database access: it defaults the operating branch
        ''' and business date into the control, record and link tables and locks the deposit date.
        ''' </summary>
        Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Dim valDet(2) As String
            Try
                ' A new dataset is created so that no tables from an earlier request on this
                ' instance carry over.
                dsOM = New DataSet
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)


                ' Rows 0 of TBLCONTROL, the record table and the link table must already exist in
                ' the request.
                dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
                dsOM.Tables("TBLCONTROL").Rows(0).Item("BusDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                dsOM.Tables("BRS_tBillsReceivDet").Rows(0).Item("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
                dsOM.Tables("BRS_tInstrAcctLink").Rows(0).Item("BRID_BRS_tInstrAcctLink") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

                dsOM.Tables("BRS_tBillsReceivDet").Rows(0).Item("InstrDepDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                ' Same read-only deposit-date task as a new record gets in FnFetchFrmDB.
                FnTaskGroup(dsOM, "TTDInstrDepDt_TEXT", "n", "y", "y", "n", "n", "", True)

                valDet(0) = "-1"
                valDet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Return valDet
            Catch ex As Exception
                Throw

            End Try

        End Function

        ''' <summary>
        ''' Returns list items for a dropdown as plain XML, not the usual status array. The named
        ''' purpose selects the list, and the ids and list collections are passed empty.
        ''' </summary>
        Public Function FnRtnListItem(ByVal purpose As String, ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String
            Dim strLstItmDtls As String

            Try
                dsOM = New DataSet
                Dim collist As New Collection
                Dim collIDs As New Collection
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

                strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                ' Only the name is built; this method opens no connection with it.
                strUnqID = strMnuID & strUsrID & strLogDt

                objDALBSy.FuncInitComp()


                ' The returned dataset replaces dsOM, so the response holds the list only and none
                ' of the request tables.
                dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, collIDs, collist)

                strLstItmDtls = objTTDepr.FnDSToXML(dsOM)

                Return strLstItmDtls
            Catch ex As Exception
                Throw
            End Try
        End Function


        ''' <summary>
        ''' Writes one TBLOMTASK row telling the screen how to render a control. Each flag is stored
        ''' as given, or as "" when omitted; the function has no return type, so it returns Nothing.
        ''' </summary>
        Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
            Try
                ' By default the last existing row is overwritten; with 2 rows the index is 1.
                Dim intMaxRowIndex As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
                ' With IsNewDataRow the index is one past the last row, so a row is always
                ' appended; with 2 rows the index becomes 2 and a third row is added. With an
                ' empty table and IsNewDataRow False the index is -1 and the write below throws.
                If IsNewDataRow = True Then
                    intMaxRowIndex = intMaxRowIndex + 1
                    If dsTask.Tables("TBLOMTASK").Rows.Count <= intMaxRowIndex Then
                        Dim dr As DataRow = dsTask.Tables("TBLOMTASK").NewRow()
                        dsTask.Tables("TBLOMTASK").Rows.Add(dr)
                    End If
                End If
                dsTask.Tables("TBLOMTASK").Rows(intMaxRowIndex).Item("CTLID") = CtlID
                ' An omitted Char parameter holds Chr(0), which equals Nothing here, so only a
                ' passed character is written.
                If Not yRnEnable = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intMaxRowIndex).Item("ENABLE") = yRnEnable
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intMaxRowIndex).Item("ENABLE") = ""
                End If
                If Not yRnVisible = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intMaxRowIndex).Item("VISIBLE") = yRnVisible
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intMaxRowIndex).Item("VISIBLE") = ""
                End If
                If Not yRnReadOnly = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intMaxRowIndex).Item("READONLY") = yRnReadOnly
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intMaxRowIndex).Item("READONLY") = ""
                End If
                If Not yRnRowHide = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intMaxRowIndex).Item("ROWHIDE") = yRnRowHide
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intMaxRowIndex).Item("ROWHIDE") = ""
                End If
                If Not yRnClearCtl = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intMaxRowIndex).Item("CLEARCTL") = yRnClearCtl
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intMaxRowIndex).Item("CLEARCTL") = ""
                End If
                ' Nothing and "" compare equal for strings, so an omitted or empty focus target
                ' both store "".
                If Not FocusToCtlID = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intMaxRowIndex).Item("FOCUSTOCTRL") = FocusToCtlID
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intMaxRowIndex).Item("FOCUSTOCTRL") = ""
                End If

            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Opens the connection for all confirm-type work and closes it in Finally; FnSetDetl,
        ''' FnApprove and FnReject begin and end their own transactions on it.
        ''' </summary>
        Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
            Dim valDet(2) As String
            Try
                strConn = objBConfg.GetCnStr
                strUnqID = strMnuID & strUsrID & strLogDt
                objTxn.FuncCreateConnection(strUnqID, strConn)
                ' For saves, business-rule validation runs first; any status other than "0" lets
                ' FnSetDetl write, while "0" returns the validation result as is.
                If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                    objBL.ScrXmlSchema = XMLSchema
                    ' Reads the same caption schema that the ScrXmlCaption property exposes.
                    objBL.ScrXmlCaption = ScrXmlCaption
                    valDet = objBL.FnRecordValdtion(strUnqID, XMLStr)
                    If valDet(0) <> "0" Then
                        valDet = FnSetDetl(strUnqID, XMLStr, AllowOverride)
                    End If
                ElseIf strOPRTN = "A" Then
                    valDet = FnApprove(strUnqID, XMLStr, AllowOverride)
                ElseIf strOPRTN = "R" Then
                    valDet = FnReject(strUnqID, XMLStr, AllowOverride)
                End If

                Return valDet
            Catch ex As Exception
                Throw
            Finally
                objTxn.FuncCloseConnection(strUnqID)

            End Try

        End Function

        ''' <summary>
        ''' Writes a new ("NC"), draft-confirmed ("GC") or modified ("MC") record in one
        ''' transaction, and then keeps an unauthorized copy when the approval setup asks for one.
        ''' The strUnqID parameter hides the field of the same name but carries the same value.
        ''' </summary>
        Private Function FnSetDetl(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
            Dim strArray(2) As String
            Dim dsDB, dsTemp As New DataSet
            Dim valDet(2), valDet1(2) As String
            Dim strFldName As String
            Try
                ' Reparsed so that dsOM is the untouched request; the status stamps go onto the
                ' copy below.
                objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                ' Status and audit columns are added to dsDB only, so the response built from dsOM
                ' never carries them.
                dsDB = dsOM.Copy 'Copy the data to DS
                objDAL.ScrXmlSchema = XMLSchema
                objDAL.ScrXmlCaption = ScrXmlCaption
                objBL.ScrXmlSchema = XMLSchema
                objBL.ScrXmlCaption = ScrXmlCaption

                If strOPRTN = "NC" Or strOPRTN = "GC" Then
                    valDet1 = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                    If valDet1(0) = "0" Then
                        ' FnChkApprv "0" stores the row already approved by "Auto"; otherwise it
                        ' is stored unapproved with SENDTOEDIT Y. The later "-1" check at
                        ' FnChkApprv then writes the unauthorized copy.
                        FnAssignToDS(dsDB, "LSTAPPRVDBY", "Auto") 'Added in the deptt file 
                        FnAssignToDS(dsDB, "LSTAPPRVDDT", strLogDt)  'Added in the deptt file 
                        FnAssignToDS(dsDB, "APPROVE", "Y")
                        FnAssignToDS(dsDB, "REJECT", "N")
                        FnAssignToDS(dsDB, "SENDTOEDIT", "N")
                        dsUna = dsDB.Copy ' Make a copy of authorize data
                    Else
                        FnAssignToDS(dsDB, "LSTAPPRVDBY", "") 'Added in the deptt file 
                        FnAssignToDS(dsDB, "LSTAPPRVDDT", "") 'Added in the deptt file 
                        FnAssignToDS(dsDB, "APPROVE", "N")
                        FnAssignToDS(dsDB, "REJECT", "")
                        FnAssignToDS(dsDB, "SENDTOEDIT", "Y")
                        dsUna = dsDB.Copy ' Make a copy of authorize data
                    End If
                    ' The creator and creation date are stamped on both approval paths.
                    FnAssignToDS(dsDB, "CRTDBY", strUsrID) 'Added in the deptt file 
                    FnAssignToDS(dsDB, "CRTDDT", strLogDt)  'Added in the deptt file 
                    ' The transaction begins only after the in-memory stamping, just before the
                    ' first database call.
                    objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
                    strTxnFlg = "Y"
                    strBRSID = dsOM.Tables(strTName).Rows(0).Item("BRDID")
                    ' FnSetID returns the same id unless the sequence says it changed; for
                    ' instance a BRDID of "105" already used elsewhere could come back as "107".
                    strBRSID = FnSetID(strUnqID, strBRSID, "BRDID", dsOM.Tables(strTName).Rows(0).Item("BrID"))
                    ' When the id changed, the response dataset takes the new id and a P010
                    ' message reports it with the field caption, so the user sees the number
                    ' actually saved.
                    If dsOM.Tables(strTName).Rows(0).Item("BRDID") <> strBRSID Then
                        dsOM.Tables(strTName).Rows(0).Item("BRDID") = strBRSID
                        strFldName = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrCaptnSchema, strTName, "BRDID")
                        strFldName = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strFldName & "|" & strFldName, objTTDepr.FNReadResource("P010", strLang, "MSG"))
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P010", "PROCESS", strFldName & " : " & strBRSID, "")
                    End If

                    ' The stored copy always gets the final id, changed or not.
                    dsDB.Tables(strTName).Rows(0).Item("BRDID") = strBRSID

                    'Global Variable to check Flag to store MasValue on which a workflow has to be configured
                    strScrMVal = dsOM.Tables(strTName).Rows(0).Item("BrID") & "|" & dsOM.Tables(strTName).Rows(0).Item("BRDID")
                    strScrDispVal = dsOM.Tables(strTName).Rows(0).Item("InstrNo") & "|" & dsOM.Tables(strTName).Rows(0).Item("InstrAmt") & "|" & dsOM.Tables(strTName).Rows(0).Item("InstrDt") & "|" & dsOM.Tables(strTName).Rows(0).Item("DrawnBnk") & "|" & dsOM.Tables(strTName).Rows(0).Item("DrawnBr")
                    valDet = objDAL.FnBRS_sBillsEntry_Ins(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsDB, StrErrMsg), AllowOverride)
                    strErrMsg = valDet(1)
                    ' Recopied after the insert so that the unauthorized copy holds the final
                    ' BRDID; the copies made before still had the id from the request.
                    dsUna = dsDB.Copy
                    ' A confirmed draft is removed only after the record is inserted; if that
                    ' removal fails, P027 is added and the status "0" causes the whole save to
                    ' roll back.
                    If strOPRTN = "GC" And valDet(0) = "-1" Then
                        valDet = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                        If valDet(0) = "0" Then
                            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                        Else
                            valDet(1) = strErrMsg
                        End If
                    End If


                ElseIf strOPRTN = "MC" Then
                    ' For a modify the key comes from the request, since BRDID is not regenerated.
                    strScrMVal = dsOM.Tables(strTName).Rows(0).Item("BrID") & "|" & dsOM.Tables(strTName).Rows(0).Item("BRDID")
                    strScrDispVal = dsOM.Tables(strTName).Rows(0).Item("InstrNo") & "|" & dsOM.Tables(strTName).Rows(0).Item("InstrAmt") & "|" & dsOM.Tables(strTName).Rows(0).Item("InstrDt") & "|" & dsOM.Tables(strTName).Rows(0).Item("DrawnBnk") & "|" & dsOM.Tables(strTName).Rows(0).Item("DrawnBr")
                    ' Taken before the status stamps, so the unauthorized copy of a modify holds
                    ' the record as submitted, without APPROVE or SENDTOEDIT changes.
                    dsUna = dsDB.Copy ' Make a copy of authorize data
                    valDet1 = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                    ' With "0" the change is marked approved at once; otherwise it is sent to edit
                    ' and waits for approval. Both paths record who modified it and when.
                    If valDet1(0) = "0" Then
                        FnAssignToDS(dsDB, "APPROVE", "Y")
                        FnAssignToDS(dsDB, "SENDTOEDIT", "N")
                        FnAssignToDS(dsDB, "REJECT", "N")
                        FnAssignToDS(dsDB, "LSTMODDT", strLogDt)
                        FnAssignToDS(dsDB, "LSTMODBY", strUsrID)
                    Else
                        FnAssignToDS(dsDB, "SENDTOEDIT", "Y")
                        FnAssignToDS(dsDB, "REJECT", "N")
                        FnAssignToDS(dsDB, "LSTMODDT", strLogDt)
                        FnAssignToDS(dsDB, "LSTMODBY", strUsrID)
                    End If
                    objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
                    strTxnFlg = "Y"
                    ' Both outcomes take the update's message; only the status decides what
                    ' follows.
                    valDet = objDAL.FnBRS_sBillsEntry_UPD(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsDB, StrErrMsg), AllowOverride)
                    If valDet(0) = "-1" Then

                        strErrMsg = valDet(1)

                    Else

                        strErrMsg = valDet(1)
                    End If
                End If

                ' After a successful write FnChkApprv is asked again: "-1" stores dsUna in the
                ' unauthorized store, and any other result needs no copy and is forced to success.
                If valDet(0) = "-1" Then
                    valDet = objUnAuth.FnChkApprv(strUnqID, strMnuID)

                    If valDet(0) = "-1" Then

                        valDet = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsUna), strUnqID, strOPRTN, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID"), strLogDt, strUsrID)

                        ' A failed unauthorized write reports E002 and leaves status "0", so the
                        ' record write above is rolled back with it.
                        If valDet(0) = "0" Then
                            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                        End If
                    Else

                        valDet(0) = "-1"

                    End If
                End If
                ' Commit only on "-1"; the response always comes from dsOM, with any new BRDID and
                ' messages but without the stamps.
                If valDet(0) = "-1" Then
                    objTxn.FuncCommitTransaction(strUnqID)
                    strTxnFlg = "N"
                    strArray(0) = "-1"
                    strArray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    objTxn.FuncRollbackTransaction(strUnqID)
                    strTxnFlg = "N"
                    strArray(0) = "0"
                    strArray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If

                Return strArray

            Catch ex As Exception
                ' Rolls back only when this method's transaction is open.
                If strTxnFlg = "Y" Then
                    objTxn.FuncRollbackTransaction(strUnqID)
                End If
                Throw
            Finally

            End Try
        End Function

        ''' <summary>
        ''' Approves a pending record: objUnAuth.FnApprove returns the pending entry, the record
        ''' inside it is stamped approved and written to production, and the pending entry is then
        ''' deleted, all in one transaction.
        ''' </summary>
        Private Function FnApprove(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
            Dim dsADV_tTD_RecMod As New DataSet
            Dim dsAdv_tTDRecModYN As New DataSet
            Dim dsTemp As New DataSet
            Dim strArr(2) As String
            Dim strMsgCode As String
            Dim strApr(2) As String
            Dim lp As Integer
            Dim strID As String
            Try
                objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                ' Rebuilt from the fields, giving the same name that FnConfirm opened the
                ' connection with.
                strUnqID = strMnuID & strUsrID & strLogDt
                strID = dsOM.Tables(strTName).Rows(0).Item("BrID") & "|" & dsOM.Tables(strTName).Rows(0).Item("BRDID")

                strScrMVal = strID
                strScrDispVal = dsOM.Tables(strTName).Rows(0).Item("InstrNo") & "|" & dsOM.Tables(strTName).Rows(0).Item("InstrAmt") & "|" & dsOM.Tables(strTName).Rows(0).Item("InstrDt") & "|" & dsOM.Tables(strTName).Rows(0).Item("DrawnBnk") & "|" & dsOM.Tables(strTName).Rows(0).Item("DrawnBr")
                With objUnAuth
                    objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
                    strTxnFlg = "Y"
                    ' Result codes: "1" approved and data returned, "2" already approved by
                    ' another user, "3" modified or rejected by another user, "4" transaction
                    ' failure and "5" record deleted by another user.
                    strApr = .FnApprove(strUnqID, strMnuID, strScrMVal, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"), strUsrID, strLogDt)

                    If strApr(0) = "1" Then ' Approval Sucess

                        ' The pending entry's table: column 0 holds the nested XML of the saved
                        ' record dataset, and the other columns are the entry's own fields.
                        dsADV_tTD_RecMod = objTTDepr.FnXMLToDS(strApr(1), "")
                        dsTemp = objTTDepr.FnXMLToDS(dsADV_tTD_RecMod.Tables(0).Rows(0).Item(0), "")
                        ' The response shows the record as it was pending, without the approval
                        ' stamps.
                        dsOM = dsTemp.Copy 'Original Data
                        dsAdv_tTDRecModYN = dsTemp.Copy 'Data after approve
                        ' Starts at 1 to skip the nested XML column. A name already present in the
                        ' record table (the copy of a new bill carries the status columns) is set
                        ' in place.
                        For lp = 1 To dsADV_tTD_RecMod.Tables(0).Columns.Count - 1
                            FnAssignToDS(dsAdv_tTDRecModYN, dsADV_tTD_RecMod.Tables(0).Columns(lp).ToString, dsADV_tTD_RecMod.Tables(0).Rows(0).Item(lp))
                        Next
                        ' An existing Approve column is set in place.
                        If Not dsAdv_tTDRecModYN.Tables(0).Columns.Contains("Approve") Then
                            FnAssignToDS(dsAdv_tTDRecModYN, "APPROVE", "Y")
                            FnAssignToDS(dsAdv_tTDRecModYN, "SENDTOEDIT", "N")
                        Else
                            dsAdv_tTDRecModYN.Tables(0).Rows(0).Item("Approve") = "Y"
                            dsAdv_tTDRecModYN.Tables(0).Rows(0).Item("SENDTOEDIT") = "N"
                        End If
                        FnAssignToDS(dsAdv_tTDRecModYN, "REJECT", "N")
                        ' The stamped copy goes to production; the pending entry is deleted only
                        ' if that update succeeds, and the result is P003 when both steps succeed
                        ' and Err014 otherwise.
                        strApr = objDAL.FnBRS_sBillsEntry_UPD(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsAdv_tTDRecModYN, StrErrMsg), AllowOverride)

                        If strApr(0) = "-1" Then
                            strApr = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"))

                            If strApr(0) = "-1" Then
                                strMsgCode = "P003"
                            Else
                                strMsgCode = "Err014"
                            End If
                        Else
                            strMsgCode = "Err014"
                        End If
                    ElseIf strApr(0) = "2" Then ' Already approved by other

                        strMsgCode = "P014"
                        ' Approval by another user counts as success, so the transaction commits
                        ' and P014 is shown instead of an error.
                        strApr(0) = "-1"

                    ElseIf strApr(0) = "3" Then ' Modified or Rejected by other

                        strMsgCode = "P007"

                    ElseIf strApr(0) = "4" Then ' Transaction failure

                        strMsgCode = "V040"

                    ElseIf strApr(0) = "5" Then

                        strMsgCode = "P008" 'Record deleted by other

                    End If
                End With
                ' One message is appended for whichever outcome was reached.
                strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, strMsgCode, "PROCESS", objTTDepr.FNReadResource(strMsgCode, strLang, "MSG"), "")
                If strApr(0) = "-1" Then
                    strArr(0) = "-1"
                    objTxn.FuncCommitTransaction(strUnqID)
                    strTxnFlg = "N"
                Else
                    strArr(0) = "0"
                    objTxn.FuncRollbackTransaction(strUnqID)
                    strTxnFlg = "N"
                End If
                ' On success dsOM is the approved record; on failure it is still the request
                ' dataset.
                strArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                Return strArr

            Catch ex As Exception
                If strTxnFlg = "Y" Then
                    objTxn.FuncRollbackTransaction(strUnqID)
                End If
                Throw
            End Try

        End Function

        ''' <summary>
        ''' Rejects a pending record: objUnAuth.FnReject clears the pending entry, and the
        ''' production row is then stamped REJECT "Y" with the modifier and time, all in one
        ''' transaction.
        ''' </summary>
        Private Function FnReject(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
            Dim strReje(2) As String
            Dim dsTemp As New DataSet
            Try
                Dim strID As String
                objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                ' Same connection name that FnConfirm opened.
                strUnqID = strMnuID & strUsrID & strLogDt

                strID = dsOM.Tables(strTName).Rows(0).Item("BrID") & "|" & dsOM.Tables(strTName).Rows(0).Item("BRDID")
                strScrMVal = strID
                strScrDispVal = dsOM.Tables(strTName).Rows(0).Item("InstrNo") & "|" & dsOM.Tables(strTName).Rows(0).Item("InstrAmt") & "|" & dsOM.Tables(strTName).Rows(0).Item("InstrDt") & "|" & dsOM.Tables(strTName).Rows(0).Item("DrawnBnk") & "|" & dsOM.Tables(strTName).Rows(0).Item("DrawnBr")
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
                strTxnFlg = "Y"

                strReje = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"))
                ' When FnReject returns "0", the production update is skipped, the status stays
                ' "0", and Err006 follows with a rollback.
                If strReje(0) <> "0" Then ' Do not reject when nothing to reject

                    ' Stamps go on a copy, so the response dataset stays as requested.
                    dsTemp = dsOM.Copy
                    FnAssignToDS(dsTemp, "REJECT", "Y")
                    FnAssignToDS(dsTemp, "LSTMODDT", strLogDt)
                    FnAssignToDS(dsTemp, "LSTMODBY", strUsrID)
                    strReje = objDAL.FnBRS_sBillsEntry_UPD(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsTemp, StrErrMsg), AllowOverride)
                End If

                ' P004 and a commit only when every step returned "-1".
                If strReje(0) = "-1" Then
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P004", "PROCESS", objTTDepr.FNReadResource("P004", strLang, "MSG"), "")
                    objTxn.FuncCommitTransaction(strUnqID)
                    strTxnFlg = "N"
                Else
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "Err006", "Error", objTTDepr.FNReadResource("Err006", strLang, "MSG"), "")
                    objTxn.FuncRollbackTransaction(strUnqID)
                    strTxnFlg = "N"
                End If
                strReje(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Return strReje

            Catch ex As Exception
                If strTxnFlg = "Y" Then
                    objTxn.FuncRollbackTransaction(strUnqID)
                End If
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Reads the request's event values like FnSetToDB, so it also runs on its own. The
        ''' whole dataset, control tables included, is stored as the draft.
        ''' </summary>
        Public Function FnSetDraft(ByVal Xmlstr As String) As String()
            Dim valDet(2) As String
            Dim strKey As String
            Try
                objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                strTName = "BRS_tBillsReceivDet"
                strConn = objBConfg.GetCnStr
                strUnqID = strMnuID & strUsrID & strLogDt
                objTxn.FuncCreateConnection(strUnqID, strConn)
                Dim strXML As String
                ' Serialized before any change, so the draft holds the screen exactly as sent,
                ' control tables included.
                strXML = objTTDepr.FnDSToXML(dsOM)
                strScrMVal = dsOM.Tables(strTName).Rows(0).Item("BrID") & "|" & dsOM.Tables(strTName).Rows(0).Item("BRDID")
                strScrDispVal = dsOM.Tables(strTName).Rows(0).Item("InstrNo") & "|" & dsOM.Tables(strTName).Rows(0).Item("InstrAmt") & "|" & dsOM.Tables(strTName).Rows(0).Item("InstrDt") & "|" & dsOM.Tables(strTName).Rows(0).Item("DrawnBnk") & "|" & dsOM.Tables(strTName).Rows(0).Item("DrawnBr")
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
                strTxnFlg = "Y"
                ' An empty HDU_PK_ID means the screen is not showing a saved draft, so a new draft
                ' is inserted; a non-empty key updates that draft instead.
                strKey = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                With objDrafts
                    If (strKey = "") Then
                        valDet = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strScrDispVal, strXML, strUsrID, strLogDt)
                    Else
                        valDet = .FnUpdateDraft(strUnqID, strKey, strScrDispVal, strXML, strUsrID, strLogDt)
                    End If
                End With

                ' P005 after a commit, or P026 after a rollback.
                If valDet(0) = "-1" Then
                    objTxn.FuncCommitTransaction(strUnqID)
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"), "")
                    valDet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    objTxn.FuncRollbackTransaction(strUnqID)
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"), "")
                    valDet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
                Return valDet
            Catch ex As Exception
                If strTxnFlg = "Y" Then
                    objTxn.FuncRollbackTransaction(strUnqID)
                End If
                Throw
            Finally
                objTxn.FuncCloseConnection(strUnqID)
            End Try

        End Function

        ''' <summary>
        ''' Adds a string column to Tables(0) only, where it has none of that name, and fills every
        ''' row of it. Tables(0) must be the record table. An empty value still adds the column but
        ''' leaves it DBNull. There is no return type, so the result is Nothing.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Try
                If Not DSet.Tables(0).Columns.Contains(ItmName) Then DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
                For i As Integer = 0 To DSet.Tables(0).Rows.Count - 1
                    ' An existing column keeps its values when ItmVal is empty, so only non-empty
                    ' values replace the values in every row.
                    If ItmVal <> "" Then
                        DSet.Tables(0).Rows(i).Item(ItmName) = ItmVal.ToString
                    End If
                Next
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Draws the next value from objSeqGen for the purpose and branch and returns the Value
        ''' field of the first row. When the result has no table or no row, the function ends
        ''' without a Return and gives Nothing.
        ''' </summary>
        Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
            Dim dsSeq As New DataSet
            Dim dsTmp As New DataSet
            Dim strTemp As String

            Try
                With objSeqGen
                    dsSeq = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBrID), "")
                    If dsSeq.Tables.Count > 0 AndAlso dsSeq.Tables(0).Rows.Count > 0 Then
                        strTemp = dsSeq.Tables(0).Rows(0).Item("Value")
                        Return strTemp
                    End If
                End With
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Asks objSeqGen to confirm a current value. If the result row's Changed field is not "0",
        ''' the returned Value replaces it; otherwise the current value is kept, so the caller can
        ''' compare to find out whether the id moved. The result must have a table and a row, or the
        ''' indexing throws.
        ''' </summary>
        Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
            Dim dsSeq As New DataSet
            Dim dsTmp As New DataSet
            Dim strNextVal As String

            Try
                With objSeqGen
                    dsTmp = objTTDepr.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
                    If dsTmp.Tables(0).Rows(0).Item("Changed") <> "0" Then
                        strNextVal = dsTmp.Tables(0).Rows(0).Item("Value")
                    Else
                        strNextVal = strCurVal
                    End If
                    Return strNextVal
                End With
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Splits fetches in two. "V" and "M" pass key validation and read by branch and BRDID
        ''' through FnFetchDetls; "G", "U" and "H" read by HDU_PK_ID through FnFetchHDU.
        ''' </summary>
        Private Function FnView(ByVal strUnqID As String, ByVal XMLStr As String) As String()
            Dim valDet(2) As String
            Try
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                Select Case strOPRTN
                    Case "V", "M"
                        objBL.ScrXmlSchema = XMLSchema
                        objBL.ScrXmlCaption = ScrCaptnSchema
                        valDet = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                        If valDet(0) = "-1" Then
                            valDet = FnFetchDetls(strUnqID, XMLStr)
                        End If

                    Case "G", "U", "H"
                        valDet = FnFetchHDU(strUnqID, XMLStr)
                End Select
                Return valDet
            Catch ex As Exception
                Throw
            End Try
        End Function


        ''' <summary>
        ''' Loads a record for viewing ("V") or modifying ("M"). For a modify, a pending
        ''' unauthorized copy takes precedence over the production row; production reads rebuild
        ''' dsOM around the request's control tables and refresh the record's status into the event
        ''' values.
        ''' </summary>
        Private Function FnFetchDetls(ByVal strUnqID As String, ByVal XMLstr As String) As String()
            Dim dsDBBRadv As New DataSet
            Dim dsNew As DataSet
            ' strTName must already be set by the entry point, since it names this table.
            Dim DtaBrCurExp As New DataTable(strTName)
            Dim DtaCntrl As New DataTable("TBLCONTROLDEF")
            Dim DtaTaskGrp As New DataTable("TBLOMTASK")
            Dim DtaOprDeft As New DataTable("TBLCONTROL")
            Dim valDet(2) As String
            Dim Arraycap(2) As String
            Dim ArrayChdQry(2) As String
            Dim strAdvModrecYN, strRejYN, strID As String
            Dim dsrecStat As DataSet
            Try

                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strID = dsOM.Tables(strTName).Rows(0).Item("BrID") & "|" & dsOM.Tables(strTName).Rows(0).Item("BRDID")
                strScrMVal = strID
                strScrDispVal = dsOM.Tables(strTName).Rows(0).Item("InstrNo") & "|" & dsOM.Tables(strTName).Rows(0).Item("InstrAmt") & "|" & dsOM.Tables(strTName).Rows(0).Item("InstrDt") & "|" & dsOM.Tables(strTName).Rows(0).Item("DrawnBnk") & "|" & dsOM.Tables(strTName).Rows(0).Item("DrawnBr")
                dsNew = New DataSet
                ' The request's control tables are copied so that they can be attached to the
                ' dataset rebuilt from the database.
                DtaCntrl = dsOM.Tables("TBLCONTROLDEF").Copy
                DtaTaskGrp = dsOM.Tables("TBLOMTASK").Copy
                DtaOprDeft = dsOM.Tables("TBLCONTROL").Copy
                If strOPRTN = "M" Then ' Check Data in UnAuth File
                    Arraycap = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"))
                    If Arraycap(0) = "-1" Then
                        ' A pending copy becomes dsOM through FnChkRtnDS, and its status then
                        ' decides whether the production read below is skipped.
                        Arraycap = FnChkRtnDS((objTTDepr.FnXMLToDS(Arraycap(1), "")), XMLstr, strOPRTN) ' carry out the modify opeartion of data from UnAuth File
                    End If
                End If
                ' And binds tighter than Or, so the production read runs for every non-modify, and
                ' for a modify only when no pending copy was found.
                If strOPRTN = "M" And Arraycap(0) = "0" Or strOPRTN <> "M" Then ' check data in production file if modified data not there in unauth file
                    If strOPRTN = "M" Then
                        ' For a modify, FnchkBRSDetl returning "0" stops the fetch with V038
                        ' before the record is read.
                        Arraycap = objDAL.FnchkBRSDetl(strUnqID, strOPRTN, strMnuID, dsOM.Tables(strTName).Rows(0).Item("BrID"), dsOM.Tables(strTName).Rows(0).Item("BRDID"), "")
                        If Arraycap(0) = "0" Then
                            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V038", "Process", objTTDepr.FNReadResource("V038", strLang, "MSG"), "")
                            Arraycap(0) = "0"
                            Arraycap(1) = strErrMsg
                            Arraycap(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            objTxn.FuncCloseConnection(strUnqID)
                            Return Arraycap
                        End If
                    End If
                    ' The result's first table is the record; the table named "table" is removed
                    ' and the new first table is renamed ITEMDET and stored as attribute-format
                    ' XML in GrdActDet_GrdXml for the grid.
                    Arraycap = objDAL.FnSELBRSDetl(strUnqID, strOPRTN, strMnuID, dsOM.Tables(strTName).Rows(0).Item("BrID"), dsOM.Tables(strTName).Rows(0).Item("BRDID"), "")
                    ' check record is modified or rejected
                    If Arraycap(0) <> "0" Then
                        dsDBBRadv = objTTDepr.FnXMLToDS(Arraycap(1), "")

                        DtaBrCurExp = dsDBBRadv.Tables(0).Copy
                        DtaBrCurExp.TableName = strTName
                        dsOM = New DataSet 'DEFINE NEW OBJECT OF dsRecAdv
                        dsOM.Tables.Add(DtaBrCurExp)
                        dsOM.Tables.Add(DtaCntrl)
                        dsOM.Tables.Add(DtaTaskGrp)
                        dsOM.Tables.Add(DtaOprDeft)

                        ' The rebuilt dataset is named DETAIL, and its record table carries the
                        ' name strTName that the rest of the class uses.
                        dsOM.DataSetName = "DETAIL"

                        dsDBBRadv.Tables.Remove("table")
                        dsDBBRadv.Tables(0).TableName = "ITEMDET"
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("GrdActDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsDBBRadv)
                        dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID")
                        Arraycap(0) = "-1"
                        'get last data from BRS_tBRSRecdStat to check modified or rejected by other session
                        strRejYN = "Y"
                        strAdvModrecYN = "N"
                        dsrecStat = New DataSet
                        ArrayChdQry = objDAL.Func_BRS_sBRSRecdStat(strUnqID, dsOM.Tables("BRS_tBillsReceivDet").Rows(0).Item("BrID"), dsOM.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRDID"))
                        If ArrayChdQry(0) <> "0" Then
                            dsrecStat = objTTDepr.FnXMLToDS(ArrayChdQry(1), "")
                            If dsrecStat.Tables.Count > 0 Then
                                If dsrecStat.Tables(0).Rows.Count > 0 Then
                                    ' The record's latest SendToEdit, LstModBy and LstModDt
                                    ' replace the event values, so the response tells the screen
                                    ' its current edit status.
                                    objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsrecStat.Tables(0).Rows(0).Item("SendToEdit")) ' replace old data by new data 
                                    objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsrecStat.Tables(0).Rows(0).Item("LstModBy")) ' replace old data by new data 
                                    objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsrecStat.Tables(0).Rows(0).Item("LstModDt")) ' replace old data by new data 
                                End If
                            End If
                        End If
                    End If
                End If

                ' Runs for every path, including a modify served from the unauthorized copy.
                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"), strRejYN, strAdvModrecYN)


                ' Only editable fetches lock the deposit-date control.
                If strOPRTN <> "V" Then
                    FnTaskGroup(dsOM, "TTDInstrDepDt_TEXT", "n", "y", "y", "n", "n", "", True)
                End If
                Arraycap(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                If Arraycap(0) = "-1" Then
                    ArrayChdQry(0) = "-1"
                    ArrayChdQry(1) = Arraycap(1)

                ElseIf Arraycap(0) = "6" Then ' it is for modified or rejected by other.

                    ArrayChdQry(0) = "0"
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P009", "VALIDATION", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                    ArrayChdQry(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Else
                    ' Any other failure is V017 for a modify and P019 for a view.
                    If strOPRTN = "M" Then
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V017", "Validation", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                    Else
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P019", "VALIDATION", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                    End If
                    ArrayChdQry(0) = "0"
                    ArrayChdQry(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
                Return ArrayChdQry

            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Stores the record XML in the unauthorized store under strMnuID and strScrMVal. For "MC"
        ''' an existing entry is updated with the modifier and time, and a missing one is inserted;
        ''' other operations always insert. When a parent menu is set and has no entry for this key,
        ''' the parent entry (holding _ParentXML) is inserted first, and the child entry only if
        ''' that succeeds. Any insert result other than "-1" becomes "0"; an update returns its own
        ''' result as is.
        ''' </summary>
        Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()
            Dim strArr(2) As String
            Dim strValue(2) As String
            Try

                With objUnAuth
                    .FuncInitComp()

                    If Oprtn = "MC" Then
                        strValue = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                        If strValue(0) = "0" Then
                            If _ParentMnuId <> "" Then
                                strValue = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                                If strValue(0) = "0" Then
                                    strValue = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, _ParentXML)
                                    If strValue(0) = "-1" Then
                                        strValue = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, Xmlstr)
                                        If strValue(0) <> "-1" Then
                                            strValue(0) = "0"
                                        End If
                                    Else
                                        strValue(0) = "0"
                                    End If
                                Else
                                    strValue = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, Xmlstr)
                                    If strValue(0) <> "-1" Then
                                        strValue(0) = "0"
                                    End If
                                End If
                            Else
                                strValue = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, Xmlstr)

                                If strValue(0) <> "-1" Then
                                    strValue(0) = "0"
                                End If

                            End If
                        Else


                            strValue = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strScrDispVal, Xmlstr, ModBy, ModDt)

                        End If
                    Else
                        If _ParentMnuId <> "" Then
                            strValue = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            If strValue(0) = "0" Then
                                strValue = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, _ParentXML)
                                If strValue(0) = "-1" Then
                                    strValue = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, Xmlstr)
                                    If strValue(0) <> "-1" Then
                                        strValue(0) = "0"
                                    End If
                                Else
                                    strValue(0) = "0"
                                End If
                            Else
                                strValue = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, Xmlstr)
                                If strValue(0) <> "-1" Then
                                    strValue(0) = "0"
                                End If
                            End If
                        Else
                            strValue = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, Xmlstr)
                            If strValue(0) <> "-1" Then
                                strValue(0) = "0"
                            End If

                        End If
                    End If
                End With
                Return strValue
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Loads by HDU_PK_ID: "G" from the draft store, "U" from the unauthorized store (both
        ''' through FnChkRtnDS), and "H" from production by key alone. An empty key returns "0" with
        ''' V017, and any non-"-1" result gets V017 appended.
        ''' </summary>
        Private Function FnFetchHDU(ByVal strUnqID As String, ByVal XMLstr As String) As String()
            Dim valDet(2) As String
            Dim strArray(2) As String
            Dim Dset1 As New DataSet
            Dim DtaBrCurExp As New DataTable(strTName)
            Dim DtaCntrl As New DataTable("TBLCONTROLDEF")
            Dim DtaTaskGrp As New DataTable("TBLOMTASK")
            Dim DtaOprDeft As New DataTable("TBLCONTROL")

            Try


                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
                strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                ' The key comes from TBLCONTROLDEF row 0, so that table must be in the request.
                If strKeyID <> "" Then
                    If strOPRTN = "G" Then
                        valDet = objDrafts.FnGetDraft(strUnqID, strKeyID)
                        If valDet(0) = "-1" Then
                            valDet = FnChkRtnDS((objTTDepr.FnXMLToDS(valDet(1), "")), XMLstr, strOPRTN) ' carry out the modify opeartion of data from UnAuth File
                        End If
                    ElseIf strOPRTN = "U" Then
                        valDet = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                        If valDet(0) = "-1" Then
                            valDet = FnChkRtnDS((objTTDepr.FnXMLToDS(valDet(1), "")), XMLstr, strOPRTN) ' carry out the modify opeartion of data from UnAuth File
                        End If
                    ElseIf strOPRTN = "H" Then
                        ' As in FnFetchDetls, the control tables are kept so they can be attached
                        ' to the rebuilt dataset.
                        DtaCntrl = dsOM.Tables("TBLCONTROLDEF").Copy
                        DtaTaskGrp = dsOM.Tables("TBLOMTASK").Copy
                        DtaOprDeft = dsOM.Tables("TBLCONTROL").Copy

                        ' Branch and BRDID are passed empty because the key alone identifies the
                        ' row.
                        valDet = objDAL.FnSELBRSDetl(strUnqID, strOPRTN, strMnuID, "", "", strKeyID)

                        If valDet(0) = "-1" Then
                            Dset1 = objTTDepr.FnXMLToDS(valDet(1), "")
                            DtaBrCurExp = Dset1.Tables(0).Copy
                            DtaBrCurExp.TableName = strTName
                            dsOM = New DataSet 'DEFINE NEW OBJECT OF dsRecAdv
                            dsOM.Tables.Add(DtaBrCurExp)
                            dsOM.Tables.Add(DtaCntrl)
                            dsOM.Tables.Add(DtaTaskGrp)
                            dsOM.Tables.Add(DtaOprDeft)

                            dsOM.DataSetName = "DETAIL"
                            Dset1.Tables.Remove("table")
                            Dset1.Tables(0).TableName = "ITEMDET"
                            dsOM.Tables("TBLCONTROL").Rows(0).Item("GrdActDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(Dset1)
                            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID")
                            If valDet(0) = "-1" Then
                                Dim dsrecStat As New DataSet

                                strArray = objDAL.Func_BRS_sBRSRecdStat(strUnqID, dsOM.Tables("BRS_tBillsReceivDet").Rows(0).Item("BrID"), dsOM.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRDID"))
                                If strArray(0) <> "0" Then
                                    dsrecStat = objTTDepr.FnXMLToDS(strArray(1), "")
                                    If dsrecStat.Tables.Count > 0 Then
                                        If dsrecStat.Tables(0).Rows.Count > 0 Then
                                            objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsrecStat.Tables(0).Rows(0).Item("SendToEdit")) ' replace old data by new data 
                                            objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsrecStat.Tables(0).Rows(0).Item("LstModBy")) ' replace old data by new data 
                                            objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsrecStat.Tables(0).Rows(0).Item("LstModDt")) ' replace old data by new data 
                                        End If
                                    End If
                                End If
                                ' Both flags are fixed at "N" here, unlike the view and modify
                                ' path.
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, OprBrID, "N", "N")
                                valDet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            End If
                        End If
                    End If
                Else
                    valDet(0) = "0"
                    valDet(1) = XMLstr
                End If
                If valDet(0) <> "-1" Then
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V017", "Validation", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                    valDet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If

                ' Set on every path after dsOM is final, so whatever dataset is returned carries
                ' the "D|Y" flag.
                dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("DynTlBrChange") = "D" & "|" & "Y"
                ' Rebuilt last so that the flag and any V017 message are both in the response.
                valDet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                Return valDet

            Catch ex As Exception
                Throw
            End Try

        End Function

        ''' <summary>
        ''' Turns a stored entry into the screen dataset. Column 0 of the first row holds the nested
        ''' XML of a saved dataset, which replaces dsOM with the current request's HDU_PK_ID and
        ''' branch written back into it. With no table or no row in DS, item 0 stays Nothing and
        ''' dsOM remains the request dataset.
        ''' </summary>
        Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
            Dim strva, strKey As String
            Dim strArray(2) As String
            Dim dsrecStat As DataSet
            Try
                Dim dsTemp As New DataSet
                ' Parsed again so that the current key and branch can be read before dsOM is
                ' replaced.
                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
                strKey = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                If DS.Tables.Count > 0 Then
                    If DS.Tables(0).Rows.Count > 0 Then
                        strva = DS.Tables(0).Rows(0).Item(0)
                        DS = New DataSet
                        DS = objTTDepr.FnXMLToDS(strva, "")
                        If DS.Tables.Count > 0 Then
                            If DS.Tables(0).Rows.Count > 0 Then
                                dsOM = New DataSet
                                dsOM = DS.Copy
                                ' The saved dataset may carry an older key or branch; the values
                                ' from this request take priority.
                                dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strKey
                                dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = OprBrID
                                strArray(0) = "-1"

                                ' Pending copies from the unauthorized store ("U", or "M" through
                                ' FnFetchDetls) also get the record's latest edit status; drafts
                                ' do not.
                                If Oprtn = "U" Or Oprtn = "M" Then

                                    dsrecStat = New DataSet
                                    ' The status query's result is kept apart from strArray, so
                                    ' the code returned to the caller stays the "-1" set above.
                                    Dim StatArray(2) As String
                                    ' strUnqID here is the class field, which FnFetchFrmDB set to
                                    ' the same connection name that the callers received.
                                    StatArray = objDAL.Func_BRS_sBRSRecdStat(strUnqID, dsOM.Tables("BRS_tBillsReceivDet").Rows(0).Item("BrID"), dsOM.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRDID"))
                                    If StatArray(0) <> "0" Then
                                        dsrecStat = objTTDepr.FnXMLToDS(StatArray(1), "")
                                        If dsrecStat.Tables.Count > 0 Then
                                            If dsrecStat.Tables(0).Rows.Count > 0 Then
                                                objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsrecStat.Tables(0).Rows(0).Item("SendToEdit")) ' replace old data by new data 
                                                objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsrecStat.Tables(0).Rows(0).Item("LstModBy")) ' replace old data by new data 
                                                objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsrecStat.Tables(0).Rows(0).Item("LstModDt")) ' replace old data by new data 
                                            End If
                                        End If
                                    End If
                                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, OprBrID, "N", "N")
                                End If
                            Else
                                strArray(0) = "0"
                            End If
                        Else
                            strArray(0) = "0"
                        End If
                    End If
                End If
                ' Built from whichever dsOM is current, so a failed parse still returns the
                ' request dataset.
                strArray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Return strArray
            Catch ex As Exception
                Throw
            End Try
        End Function

    End Class

End Namespace
