Imports System.Data
Imports TTDataAccess
Imports WELNONOFRW
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW
Imports WELNONO.BRS.DAL
Imports WELNONO.DAL_WELNONO

Namespace BRS.OM
    ''' <summary>
    ''' Screen-level business object for a batch-opening screen. Each public method takes a request
    ''' XML, loads its control values into the shared fields through FnAssgnEvToStr, and opens a
    ''' connection keyed by strUnqID. It then acts on the operation tag in strOPRTN and returns a
    ''' string array: element 0 is "-1" for success and "0" for failure, and element 1 holds the
    ''' response XML with the accumulated messages. Every call on an instance reads and overwrites
    ''' the same fields.
    ''' </summary>
    Public Class OM_BatchOpening

        ''' <summary>
        ''' Declared with upper bound 2, so it has three slots (0 to 2). The methods only use slot 0
        ''' (status flag) and slot 1 (response XML).
        ''' </summary>
        Private StrRet(2) As String
        ''' <summary>
        ''' Receives the status/XML pairs returned by the DAL, BL, validation and
        ''' unauthorized-record helpers before they are copied into the method result.
        ''' </summary>
        Private StrLclRet(2) As String
        Private strXML As String
        Private strScrID As String
        Private strUsrID As String
        Private strOPRTN As String
        Private strMnuID As String
        Private StringXml As String
        Private strScrMVal As String
        Private strTblName As String
        Private strConn As String
        ''' <summary>
        ''' Built in FnAssgnEvToStr from user id, screen id and request date-time. Every DAComCon
        ''' call uses it to name the connection and transaction, so create, begin, commit, rollback
        ''' and close must all pass the same value.
        ''' </summary>
        Private strUnqID As String
        Private strPkid As String
        Private strDtTime As String
        Private strscreenxml As String
        Private ColnEntVar() As Collection
        Private _ScrXmlSchema As String
        Private _ScrXmlCaption As String
        ''' <summary>
        ''' Message accumulator. FuncAppendMessage adds entries to it, and it is serialized into
        ''' every response through FuncSetXMLString.
        ''' </summary>
        Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
        Private dsobj As New DataSet
        Private ds As New DataSet
        Private dssel As New DataSet
        Private dsun As New DataSet
        ''' <summary>
        ''' True from just before a transaction begins until it is committed or explicitly rolled
        ''' back. The Finally blocks roll back whenever it is still True, which covers both
        ''' exceptions and early returns.
        ''' </summary>
        Private TxnFlag As Boolean
        Private StrBrid As String
        Private StrCusId As String
        Private strLang As String
        Private strbusnsdt As String
        Private _ParentMnuId As String
        Private _ParentScrId As String
        Private _ParentXML As String
        ''' <summary>
        ''' Operating branch taken from the evBrId control value. It is passed to
        ''' FnBRS_sInsClrProcessStatus during the "E" operation.
        ''' </summary>
        Private StrOprBrId As String
        Private StrDispFld As String
        Private dsStat As New DataSet
        Private StrRetLcl(2) As String
        Private Ret(2) As String
        Private dsDesc As New DataSet
        ''' <summary>
        ''' Commit decision for deletes: "-1" means commit, and any step that fails sets it to "0"
        ''' so the transaction is rolled back instead.
        ''' </summary>
        Private StrCommitFld As String
        Private dsRtn As New DataSet
        Private dsDes As New DataSet
        Private StrEdit As String
        Private StrLclBR(2) As String

        Private objTheDll As New FRW.TTDeveloper.StrManip
        Private objDraft As New FRW.TTDraft.DAL_Draft
        Private objXMLMsg As New FRW.TTXMLMessage.clsXMLMessage
        Private objSeqGen As New FRW.TTSeqCreator.DAComCon_SeqCreator
        Private objuna As New FRW.TTUnAuthorized.TTUnAuthorized
        Private objdal As New DAL.DAL_BatchOpening
        Private objBSGen As New WELNONOGEN.clsWELNONOGEN
        Private objBConfg As New FRW.CBS_Config.CBS_Config
        Private objDATxn As New DAComCon
        Private objDALComm As New clsYrEndRoutine
        Private objbr As New WELNONO.BRValidation.ClsBRValidation
        Private objbl As New WELNONO.BRS.BL.BL_BatchOpening
        Private objadd As New DAL_Address

        Private objsys As New DAL_WELNONO.clsWELNONO

        ''' <summary>
        ''' Serves read requests. "N" proposes the next country code, while "M" and "V" load an
        ''' existing record by CouCode and copy CouCode and CouName into the response. Other tags
        ''' skip the Select and only re-serialize the request data.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

            Try
                ' Must run first, because it sets strOPRTN, strUnqID, strConn and strLang, which
                ' everything below depends on.
                FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsRtn, StrErrMsg, _ScrXmlSchema)
                XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)

                ' The connection opened here is closed by the Finally block on every path,
                ' including the early returns inside the Select.
                objDATxn.FuncCreateConnection(strUnqID, strConn)
                Select Case strOPRTN
                    Case "N"
                        ' FnGetAutoNum only calls GetNextValue. The sequence is written back
                        ' through SetNextValue only in FnSetAutoNum, after a successful "NC"
                        ' insert. The code shown here is only a proposal.
                        dsRtn.Tables("SAM_tCountryMaster").Rows(0)("CouCode") = FnGetAutoNum(strUnqID, "CONMT", "")
                        ' Closes the connection early for "N". The Finally block calls
                        ' FuncCloseConnection again with the same id.
                        objDATxn.FuncCloseConnection(strUnqID)

                        StrRet(0) = "-1"
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)

                    Case "M"
                        Dim StrCouCode As String

                        objbl.ScrXmlSchema = _ScrXmlSchema
                        objbl.ScrXmlCaption = _ScrXmlCaption

                        StrCouCode = CType(dsRtn.Tables("SAM_tCountryMaster").Rows(0)("CouCode"), String)
                        ' A "0" status from the select means the record could not be read. The
                        ' V017 message is resolved in the user's language (strLang) and returned
                        ' with status "0".
                        StrLclRet = objdal.FuncCUS_sSelEnt(strUnqID, StrCouCode)
                        If StrLclRet(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTheDll.FNReadResource("V017", strLang, "MSG"), "")
                            StrRet(0) = "0"
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                            Return StrRet
                        End If
                        ' The DAL returns its rows as XML in element 1. A result with no tables is
                        ' treated like a failed read and produces the same V017 response.
                        dsDes = objTheDll.FnXMLToDS(StrLclRet(1), "")
                        If dsDes.Tables.Count > 0 Then
                            ' Only the first row of the first returned table is used, and only its
                            ' CouCode and CouName are copied back.
                            dsRtn.Tables("SAM_tCountryMaster").Rows(0)("CouCode") = dsDes.Tables(0).Rows(0)("CouCode")
                            dsRtn.Tables("SAM_tCountryMaster").Rows(0)("CouName") = dsDes.Tables(0).Rows(0)("CouName")
                            StrRet(0) = "-1"
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTheDll.FNReadResource("V017", strLang, "MSG"), "")
                            StrRet(0) = "0"
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                        End If

                    Case "V"
                        Dim StrCouCode As String
                        objbl.ScrXmlSchema = _ScrXmlSchema
                        objbl.ScrXmlCaption = _ScrXmlCaption

                        StrCouCode = CType(dsRtn.Tables("SAM_tCountryMaster").Rows(0)("CouCode"), String)
                        ' Same flow as "M", except the record is read through FuncCUS_sView.
                        StrLclRet = objdal.FuncCUS_sView(strUnqID, StrCouCode)
                        If StrLclRet(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTheDll.FNReadResource("V017", strLang, "MSG"), "")
                            StrRet(0) = "0"
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                            Return StrRet
                        End If
                        dsDes = objTheDll.FnXMLToDS(StrLclRet(1), "")
                        If dsDes.Tables.Count > 0 Then
                            dsRtn.Tables("SAM_tCountryMaster").Rows(0)("CouCode") = dsDes.Tables(0).Rows(0)("CouCode")
                            dsRtn.Tables("SAM_tCountryMaster").Rows(0)("CouName") = dsDes.Tables(0).Rows(0)("CouName")
                            StrRet(0) = "-1"
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTheDll.FNReadResource("V017", strLang, "MSG"), "")
                            StrRet(0) = "0"
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                        End If
                End Select
                ' Common exit for branches that do not return early: element 1 is rebuilt from the
                ' current dsRtn and StrErrMsg.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                Return StrRet
            Catch ex As Exception
                Throw
            Finally
                objDATxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

        ''' <summary>
        ''' Serves save requests. "NC" inserts a record stamped as already approved and then
        ''' reserves the sequence number. "E" validates, runs ledger posting and records a process
        ''' status. "MC" updates with last-approved and last-modified stamps. Each write runs in its
        ''' own ReadCommitted transaction.
        ''' </summary>
        Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
            Dim autonum As String
            Dim StrNewRecord As String = "N"
            Dim StrEditRecord As String = "Y"
            Dim dsret As New DataSet
            Dim StrRetval(2) As String
            Dim StrLclRetval(2) As String
            Dim strDateRt As String
            Dim Filestr As String
            Dim Txndate As String
            Dim Clearing_Option As String
            Dim CLR_Pur As String

            ' Default statuses. StrRet(0) stays "-1" unless a branch overwrites it, so any path
            ' that reaches the common exit reports success.
            StrCommitFld = "-1"
            strDateRt = "-1"
            StrRet(0) = "-1"

            Try

                FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsRtn, StrErrMsg, _ScrXmlSchema)
                ' Snapshot of the request data taken before any audit columns are added. The "E"
                ' branch sends this snapshot to FnBRS_sInsClrProcessStatus, and "MC" rebuilds it
                ' after stamping.
                strXML = objTheDll.FnDSToXML(dsRtn)

                objDATxn.FuncCreateConnection(strUnqID, strConn)
                Select Case strOPRTN
                    Case "NC"
                        'Approver Details
                        FnAssignToDS(dsRtn, "Approve", "Y")
                        FnAssignToDS(dsRtn, "Reject", "N")
                        FnAssignToDS(dsRtn, "SendToEdit", "N")

                        'CREATE DETAILS
                        FnAssignToDS(dsRtn, "CrtdDt", strDtTime)
                        FnAssignToDS(dsRtn, "CrtdBy", strUsrID)

                        'APPROVE DETAILS
                        FnAssignToDS(dsRtn, "ApprvdDt", strDtTime)
                        FnAssignToDS(dsRtn, "ApprvdBy", strUsrID)

                        ' Re-serialized after the columns above were added, so the insert receives
                        ' the stamped data.
                        XMLStr = objTheDll.FnDSToXML(dsRtn)

                        TxnFlag = True
                        ' TxnFlag is set before the transaction begins, so an exception from here
                        ' on leads to a rollback in Finally.
                        objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                        StrLclRet = objdal.FuncCUS_sInsNGO(strUnqID, XMLStr, AllowOverride)
                        If StrLclRet(0) = "-1" Then
                            ' The sequence is advanced only after the insert reports "-1" and
                            ' before the commit, so it is part of the same transaction.
                            autonum = CType(FnSetAutoNum(strUnqID, "CONMT", ""), String)
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                            ' Messages in this method are read with the fixed culture "en-US", not
                            ' with strLang.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objTheDll.FNReadResource("P006", "en-US", "MSG"), "")
                            StrRet(0) = "-1"
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)

                            Return StrRet
                        Else
                            ' Returns with TxnFlag still True, so the Finally block rolls back the
                            ' failed insert.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTheDll.FNReadResource("E001", "en-US", "MSG"), "")
                            StrRet(0) = "0"
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                            Return StrRet
                        End If

                    Case "E"
                        ' Inputs for ledger posting come from the first TBLCONTROL row. The
                        ' Purpose column is passed as the transaction-date argument (Txndate).
                        Filestr = CType(dsRtn.Tables("TBLCONTROL").Rows(0)("BusnsDt"), String)
                        Clearing_Option = CType(dsRtn.Tables("TBLCONTROL").Rows(0)("ClrOptn"), String)
                        CLR_Pur = CType(dsRtn.Tables("TBLCONTROL").Rows(0)("ClrType"), String)
                        Txndate = CType(dsRtn.Tables("TBLCONTROL").Rows(0)("Purpose"), String)


                        ' Branch and user are re-read from the entity collection, which replaces
                        ' the user id set by FnAssgnEvToStr.
                        StrBrid = objBSGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                        strUsrID = objBSGen.FnRtnEntColValue(ColnEntVar, "evUsrId")

                        TxnFlag = True
                        objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)

                        Dim strXMLBR As String
                        ' Wraps the request in a MAINTAG root element before it is passed to
                        ' FnBrValidation.
                        strXMLBR = "<MAINTAG>" & XMLStr & "</MAINTAG>"
                        StrLclBR = objbr.FnBrValidation(strMnuID, strXMLBR, strOPRTN, strUnqID, strLang, False, "", "", "", "", "")
                        ' On a validation failure, the validation result becomes the whole
                        ' message, and the response is built from dsobj. TxnFlag is still True, so
                        ' Finally rolls back.
                        If StrLclBR(0) = "0" Then
                            StrErrMsg = StrLclBR(1)
                            StrLclRet(0) = "0"
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet
                        End If

                        ' Posting uses the business date, clearing option, clearing type,
                        ' transaction date, branch and user gathered above.
                        StrLclRet = objDALComm.FNAutoLdgrPost(strUnqID, Filestr, Clearing_Option, CLR_Pur, Txndate, StrBrid, strUsrID)

                        If StrLclRet(0) = "-1" Then

                            ' The status record is written only after posting reports "-1", and
                            ' both writes share one transaction. A failure here returns and is
                            ' rolled back by Finally.
                            StrLclRet = objdal.FnBRS_sInsClrProcessStatus(strUnqID, StrOprBrId, strXML, Txndate)
                            If StrLclRet(0) <> "-1" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTheDll.FNReadResource("E001", "en-US", "MSG"), "")
                                StrLclRet(0) = "0"
                                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                                Return StrLclRet
                            End If
                            ' Commits posting and status together. TxnFlag is cleared only after
                            ' the If, at the end of this case.
                            objDATxn.FuncCommitTransaction(strUnqID)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V446", "PROCESS", objTheDll.FNReadResource("V446", "en-US", "MSG"), "")
                            StrLclRet(1) = StrErrMsg
                            StrErrMsg = StrLclRet(1)
                            ' StrLclRet(0) is set to "0" here, but the method returns StrRet. Its
                            ' slot 0 still holds "-1" from the start, so the caller gets "-1"
                            ' together with the V446 message.
                            StrLclRet(0) = "0"
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTheDll.FNReadResource("E001", "en-US", "MSG"), "")
                            StrLclRet(0) = "0"
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                            Return StrLclRet

                        End If
                        TxnFlag = False
                    Case "MC"
                        'MODIFY
                        FnAssignToDS(dsRtn, "LstApprvdDt", strDtTime)
                        FnAssignToDS(dsRtn, "LstApprvdBy", strUsrID)
                        FnAssignToDS(dsRtn, "LstModDt", strDtTime)
                        FnAssignToDS(dsRtn, "LstModBy", strUsrID)

                        TxnFlag = True
                        objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                        ' strXML is rebuilt here so the update carries the stamps added just
                        ' above.
                        strXML = objTheDll.FnDSToXML(dsRtn)
                        StrLclRet = objdal.FuncCUS_sUpdEnt(strUnqID, strXML, AllowOverride)

                        If StrLclRet(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False

                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objTheDll.FNReadResource("P001", "en-US", "MSG"), "")
                            StrRet(0) = "-1"
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                            Return StrRet
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTheDll.FNReadResource("E001", "en-US", "MSG"), "")
                            StrRet(0) = "0"
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                            Return StrRet
                        End If

                End Select
                ' Reached by "E" after a successful commit, and by tags that match no case, which
                ' return StrRet(0) as "-1".
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                Return StrRet
            Catch ex As Exception
                Throw
            Finally
                ' Rolls back any transaction left open by an exception or an early return, then
                ' always closes the connection.
                If TxnFlag Then
                    objDATxn.FuncRollbackTransaction(strUnqID)
                End If
                objDATxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

        ''' <summary>
        ''' Has no body, so every call returns Nothing.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        End Function

        ''' <summary>
        ''' Serves delete requests. Keys are read from CUS_tOthBnkAcct and SAM_tCountryMaster, and a
        ''' transaction is opened before the operation tag is checked. For "D", unauthorized records
        ''' are removed, then the account, and the whole result is committed or rolled back as one
        ''' unit.
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal AllowOverride As Boolean = False)

            Try
                StrRet(0) = "-1"
                StrLclRet(0) = "-1"
                StrCommitFld = "-1"
                FnAssgnEvToStr(strXML, ColnEntVar, dsobj)
                objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsRtn, StrErrMsg, _ScrXmlSchema)
                strTblName = dsRtn.Tables("CUS_tOthBnkAcct").TableName
                StrDispFld = CType(dsRtn.Tables("CUS_tOthBnkAcct").Rows(0)("DCusId"), String)
                StrBrid = CType(dsRtn.Tables("SAM_tCountryMaster").Rows(0)("BrID"), String)
                StrCusId = CType(dsRtn.Tables("CUS_tOthBnkAcct").Rows(0)("CusId"), String)
                ' Key for the unauthorized records, in the form branch "|" customer. For example,
                ' BrID "001" and CusId "C10" give "001|C10".
                strScrMVal = StrBrid & "|" & StrCusId
                ' Replaces the request's business date with the one read from the control values.
                dsRtn.Tables("TBLCONTROL").Rows(0)("BusnsDt") = strbusnsdt
                objDATxn.FuncCreateConnection(strUnqID, strConn)
                ' The transaction starts for every tag. For a tag other than "D", nothing in the
                ' Select runs, TxnFlag stays True, and Finally rolls back.
                objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                TxnFlag = True


                Select Case strOPRTN
                    Case "D"

                        objbl.ScrXmlSchema = _ScrXmlSchema
                        objbl.ScrXmlCaption = _ScrXmlCaption

                        ' A "-1" from record validation leads straight to the delete. Any other
                        ' result first goes through FnOthBnkseditChk below.
                        StrLclRet = objbl.FnRecValdtn(strUnqID, strXML)
                        If StrLclRet(0) = "-1" Then
                            ' Unauthorized records are removed before the account itself. Each
                            ' failing step sets StrCommitFld to "0" and stops the steps after it.
                            StrLclRet = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If StrLclRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If

                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objdal.FnDelOthBnkAcct(strUnqID, strMnuID, strXML, strOPRTN, StrBrid, StrCusId, strLang)
                                If StrLclRet(0) <> "-1" Then
                                    StrCommitFld = "0"
                                End If

                                If StrLclRet(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTheDll.FNReadResource("P002", strLang, "MSG"), "")
                                    StrLclRet(1) = StrErrMsg
                                Else
                                    ' On failure, the DAL's element 1 is used as the message,
                                    ' replacing the accumulated messages.
                                    StrErrMsg = StrLclRet(1)
                                    StrLclRet(0) = "0"
                                End If
                            End If
                        Else
                            ' The check returns a single value, which is stored only in slot 0. If
                            ' it is not "-1", no delete runs, StrCommitFld stays "-1", and that
                            ' value becomes the returned status.
                            StrLclRet(0) = objdal.FnOthBnkseditChk(strUnqID, StrBrid, StrCusId)
                            If StrLclRet(0) = "-1" Then

                                StrLclRet = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                                If StrLclRet(0) <> "-1" Then
                                    StrCommitFld = "0"
                                End If

                                If StrLclRet(0) = "-1" Then
                                    StrLclRet = objdal.FnDelOthBnkAcct(strUnqID, strMnuID, strXML, strOPRTN, StrBrid, StrCusId, strLang)
                                    If StrLclRet(0) <> "-1" Then
                                        StrCommitFld = "0"
                                    End If

                                    If StrLclRet(0) = "-1" Then
                                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTheDll.FNReadResource("P002", strLang, "MSG"), "")
                                        StrLclRet(1) = StrErrMsg
                                    Else
                                        StrErrMsg = StrLclRet(1)
                                        StrLclRet(0) = "0"
                                    End If

                                End If
                            End If
                        End If

                        ' TxnFlag is cleared on both branches, so the Finally block does not roll
                        ' back a second time.
                        If StrCommitFld = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                        End If
                End Select
                ' The response XML is built from dsRtn and the messages, and the status is taken
                ' from StrLclRet(0).
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                StrRet(1) = StrLclRet(1)
                StrRet(0) = StrLclRet(0)
                Return StrRet
            Catch ex As Exception
                Throw
            Finally
                If TxnFlag Then
                    objDATxn.FuncRollbackTransaction(strUnqID)
                End If
                objDATxn.FuncCloseConnection(strUnqID)
            End Try

        End Function

        ''' <summary>
        ''' Builds the initial page data. It does not call FnAssgnEvToStr, so the connection uses
        ''' the strUnqID and strConn left by an earlier call on this instance.
        ''' </summary>
        Public Function FnInitPage(ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String()

            Try
                Dim dsRet As New DataSet
                Dim dsInitialXML As New DataSet
                Dim strLclRet(2) As String

                ' The response dataset is named DETAIL before the request is parsed into it.
                dsRet.DataSetName = "DETAIL"
                objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, dsRet, StrErrMsg, _ScrXmlSchema)
                ' A second parse fills dsInitialXML with the request's control data.
                objXMLMsg.FuncGetXMLString(strxml, dsInitialXML, dsRet, StrErrMsg)
                objDATxn.FuncCreateConnection(strUnqID, strConn)
                ' The business date is taken from the entity collection's evBusnsDt value. Status
                ' "-1" is always returned unless an exception is thrown.
                dsRet.Tables("TBLCONTROL").Rows(0)("BusnsDt") = objBSGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                strLclRet(0) = "-1"
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRet, StrErrMsg)
                Return strLclRet
            Catch ex As Exception
                Throw
            Finally
                objDATxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

        ''' <summary>
        ''' Reads the proposed next value for a purpose and branch without writing it back. It
        ''' returns the first row's Value, or Nothing when the first table has no rows. At least one
        ''' table must be present, because Tables(0) is read directly.
        ''' </summary>
        Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String) As Object
            Try
                Dim dsSeqDS As New DataSet
                Dim dsSegParam As New DataSet

                dsSeqDS = objTheDll.FnXMLToDS(objSeqGen.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If dsSeqDS.Tables(0).Rows.Count > 0 Then
                    Dim strNumVal As String = CType(dsSeqDS.Tables(0).Rows(0)("Value"), String)
                    Return strNumVal
                End If
                Return Nothing
            Catch ex As Exception
                Throw
            Finally

            End Try
        End Function

        ''' <summary>
        ''' Loads the request's control values into the shared fields, from the first row of the
        ''' first control table. It must run before any DAComCon call, since it sets strUnqID and
        ''' strConn.
        ''' </summary>
        Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet) As Object
            Try
                Dim CtrlDS As New DataSet
                objXMLMsg.FuncGetXMLString(strXML, CtrlDS, DS, StrErrMsg)
                strScrID = CType(CtrlDS.Tables(0).Rows(0)("evScrId"), String)
                strUsrID = CType(CtrlDS.Tables(0).Rows(0)("evUsrId"), String)
                strLang = CType(CtrlDS.Tables(0).Rows(0)("evUsrBrwLang"), String)
                strOPRTN = CType(CtrlDS.Tables(0).Rows(0)("evOprtnTag"), String)
                strMnuID = CType(CtrlDS.Tables(0).Rows(0)("evMnuId"), String)
                strbusnsdt = CType(CtrlDS.Tables(0).Rows(0)("evBusnsDt"), String)
                strDtTime = CType(CtrlDS.Tables(0).Rows(0)("evDateTime"), String)
                ' Spaces are removed after concatenation. For example, user "U1", screen "S2" and
                ' date-time "10 30" give "U1S21030".
                strUnqID = strUsrID & strScrID & strDtTime
                strUnqID = Replace(strUnqID, " ", "")

                StrOprBrId = CType(CtrlDS.Tables(0).Rows(0)("evBrId"), String)
                ' The connection string comes from CBS_Config on every call.
                strConn = objBConfg.GetCnStr()
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Adds ItmName as a new string column to SAM_tCountryMaster and sets every row to ItmVal.
        ''' The row count is taken from Tables(0), so SAM_tCountryMaster is expected to be the first
        ''' table. Adding a column name that already exists raises an exception.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String) As Object

            Try
                Dim i As Integer
                DSet.Tables("SAM_tCountryMaster").Columns.Add(ItmName, System.Type.GetType("System.String"))
                For i = 0 To DSet.Tables(0).Rows.Count - 1
                    DSet.Tables("SAM_tCountryMaster").Rows(i)(ItmName) = ItmVal.ToString()
                Next
            Catch ex As Exception
                Throw
            End Try

        End Function

        ''' <summary>
        ''' Reserves a sequence value by fetching the next one and writing it back through
        ''' SetNextValue. If the reply's Changed field is not "0", its Value is returned instead.
        ''' For example, a fetched "105" with Changed "1" and Value "106" returns "106"; with
        ''' Changed "0", it returns "105". It returns Nothing when no table or row comes back.
        ''' </summary>
        Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String) As Object
            Try

                Dim dsSeqDS As New DataSet
                Dim dsSegParam As New DataSet

                dsSeqDS = objTheDll.FnXMLToDS(objSeqGen.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If dsSeqDS.Tables.Count > 0 Then
                    If dsSeqDS.Tables(0).Rows.Count > 0 Then
                        Dim strNewSeq As String = CType(dsSeqDS.Tables(0).Rows(0)("Value"), String)

                        dsSegParam = objTheDll.FnXMLToDS(objSeqGen.SetNextValue(strUnqID, strNewSeq, strPurpose, "", strBrID), "")
                        If dsSegParam.Tables(0).Rows(0)("Changed") <> "0" Then
                            strNewSeq = CType(dsSegParam.Tables(0).Rows(0)("Value"), String)
                        End If
                        Return strNewSeq
                    End If
                End If
            Catch ex As Exception
                Throw
            Finally

            End Try
        End Function

        ''' <summary>
        ''' Returns list items for a purpose as XML. Both Select cases are empty, so Coln and
        ''' Colvalue are passed to FnRtnListItem with no entries.
        ''' </summary>
        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String

            Dim dsdet As New DataSet
            Dim Coln As New Collection
            Dim Colvalue As New Collection
            Dim strListItemxml As String
            Try
                FnAssgnEvToStr(strxml, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)

                Select Case strPurpose
                    Case "BSOPR"

                    Case "CY"


                End Select


                ' Component initialization runs before each list lookup. The lookup uses strUnqID
                ' as set by FnAssgnEvToStr above.
                objsys.FuncInitComp()
                dsdet = objsys.FnRtnListItem(strUnqID, strPurpose, Coln, Colvalue)
                strListItemxml = objTheDll.FnDSToXML(dsdet)
                Return strListItemxml
            Catch ex As Exception
                Throw
            Finally
                ' Runs after the return value has already been serialized, so it does not affect
                ' the returned XML.
                dsdet = Nothing
            End Try

        End Function

        ''' <summary>
        ''' The parent screen, menu and XML properties only store and return their values; the code
        ''' shown never reads them.
        ''' </summary>
        Public Property ParentScrId() As String
            Get
                Return _ParentScrId
            End Get
            Set(ByVal value As String)
                _ParentScrId = value
            End Set
        End Property
        Public Property ParentMnuId() As String
            Get
                Return _ParentMnuId
            End Get
            Set(ByVal value As String)
                _ParentMnuId = value
            End Set
        End Property

        Public Property ParentXML() As String
            Get
                Return _ParentXML
            End Get
            Set(ByVal value As String)
                _ParentXML = value
            End Set
        End Property
        ''' <summary>
        ''' Schema passed to every FuncGetXMLString parse. It is copied into objbl, together with
        ''' ScrXmlCaption, before BL calls, so it must be set before any request method runs.
        ''' </summary>
        Public Property ScrXmlSchema() As String
            Get
                Return _ScrXmlSchema
            End Get
            Set(ByVal value As String)
                _ScrXmlSchema = value
            End Set
        End Property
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
