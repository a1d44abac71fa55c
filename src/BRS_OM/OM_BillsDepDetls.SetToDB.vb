' Implements the save, approve and reject actions of the bills deposit screen, plus the initial
' values for a new screen. FnSetToDB reads the incoming screen XML into the shared colnEntVar and
' dsobj, opens a connection keyed by strunqid and picks a branch by strmode. Each branch that
' posts data opens a ReadCommitted transaction and sets TxnFlag. It rewrites the grid XML held in
' the TBLCONTROL row and posts it through FnBRS_sBillsEntry_Upd, working with the authorization
' queue through objuna. A status of "-1" counts as success and leads to commit, while the Finally
' block rolls back whatever is still open and always closes the connection.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Namespace BRS_OM
Partial Public Class OM_BillsDepDetls
    'CP0008 - added

#Region "Dimensions"
    ''' <summary>
    ''' Schema text passed to objbl before the MC update, to objdal before the R update, and to the
    ''' XML parser in FnInitPage.
    ''' </summary>
    Private _ScrXmlSchema As String
#End Region

#Region "Function Set To DB"
#Region "Procedure Description"
    '----------------------------------------------------------
    'Procedure          : FnSetToDB
    'Description        : This procedure acts as a router, and Calls different types of business 
    '                       logic based on the screen mode.
    'Arguments          : The XMLString
    'Return Values      : String array with the status and the result XML
    'Assumptions        : *An Unique ID exists for the particular transaction.
    '                    *A connection is already available. (strconn)
    '                    *The .Net XML object may be used to receive the messages.
    '-----------------------------------------------------------
#End Region
    ''' <summary>
    ''' Returns a status/XML pair: element 0 is the status, with "-1" treated as success, and
    ''' element 1 is the screen XML rebuilt from dsobj with any appended messages; strmode "MC"
    ''' saves, "A" approves, "R" rejects, and any other mode only rebuilds the response.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()

#Region "Dimensions - FnSetToDB"

        Dim I As Int32
        Dim Strtable As String

#End Region

        Try
            Dim dsrecptList As New DataSet   'CP0008 - added code
            Dim dsrecptListnew As New DataSet
            ' Stays "-1" only while every entry update and queue call in the MC branch returns
            ' "-1"; a single other status flips it to "0", and that alone decides commit versus
            ' rollback.
            Dim strRcptList As String = "-1"
            Dim StrError(2) As String
            Dim AthrztnRqrd(2) As String

            ' Receives XMLStr together with colnEntVar and dsobj, which every branch below then
            ' reads and edits in place.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            strTblName = "BRS_tBillsReceivDet"
            ' Opens the connection under strunqid; every later transaction call uses this key, and
            ' the Finally block closes it.
            objDATxn.FuncCreateConnection(strunqid, strconn)

            '2 get the group id
            Dim StrGroupId As String
            StrGroupId = objdal.FnFetchGroupID(strunqid, strScrID)

            Dim objTblCntrlMC As DataTable
            Dim strstring1 As String

            ' Modes are matched exactly and are case sensitive; a mode with no matching Case skips
            ' all data work and falls through to the shared response at the end.
            Select Case strmode
                Case "MC"
                    Dim dsrecptsmnew As New DataSet
                    Dim dsEntry As New DataSet
                    Dim StrLclerror(2) As String
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    dsEntry = dsobj.Copy
                    ' DataGrid1 holds the selected receipt rows as grid XML; they are parsed into
                    ' dsrecptList and later rewritten in place.
                    strxml = dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1")
                    dsrecptList = objthedll.FnXMLToDS(strxml, "")
                    ' Copy is needed because a DataTable already owned by one DataSet cannot be
                    ' added to another; Tables.Add would throw.
                    objTblCntrlMC = dsrecptList.Tables(0).Copy
                    dsrecptsmnew.Tables.Add(objTblCntrlMC)

                    strconn = objsys.GetCnStr
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    ' Runs inside the new transaction; status "0" stops the save with the returned
                    ' text as a message, and the Finally block then rolls the open transaction
                    ' back because TxnFlag is still True.
                    StrLclRet = objdal.BRS_sChequedistinct(strunqid, strxml)

                    If StrLclRet(0) = "0" Then

                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "", "Process", StrLclRet(1), "")

                        StrLclRet(0) = "0"
                        StrLclRet(1) = StrErrMsg

                        ' Replaces the plain message assigned just above with the full screen XML
                        ' that carries it.
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                        Return StrLclRet

                    Else

                        '3 check for authorisation
                        AthrztnRqrd = objuna.FnChkApprv(strunqid, strMnuID)

                        ' Status "0" from FnChkApprv takes the direct path: the rows are stamped
                        ' with Auto as last approver and posted in one update. Any other status
                        ' posts each row separately and places it in the authorization queue.
                        If AthrztnRqrd(0) = "0" Then
                            FnAssignToDS(dsrecptsmnew, "APPROVE", "N")
                            FnAssignToDS(dsrecptsmnew, "RealzLstApprvdBy", "Auto")
                            FnAssignToDS(dsrecptsmnew, "RealzLstApprvdDt", strCrtdDt)
                            FnAssignToDS(dsrecptsmnew, "RealzApprove", "N")
                            FnAssignToDS(dsrecptsmnew, "RealzReject", "N")
                            FnAssignToDS(dsrecptsmnew, "RealzSendToEdit", "N")

                            For I = 0 To dsrecptList.Tables(0).Rows.Count - 1
                                ' Appends the whole GrdActDet_GrdXml once per receipt row and
                                ' strips the wrappers each time. For example, with 2 rows and a
                                ' grid of "<NewDataSet><A/></NewDataSet>", the rewrapped result
                                ' below is "<NewDataSet><A/><A/></NewDataSet>".
                                Strtable = Replace(Strtable & dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdActDet_GrdXml"), "<NewDataSet>", "")
                                Strtable = Replace(Strtable, "</NewDataSet>", "")
                            Next
                            strstring1 = "<NewDataSet>" + Strtable + "</NewDataSet>"
                            dsrecptListnew = objthedll.FnXMLToDS(strstring1, "")

                            FnAssignToDS(dsrecptListnew, "APPROVE", "N")
                            FnAssignToDS(dsrecptListnew, "RealzLstApprvdBy", "")
                            FnAssignToDS(dsrecptListnew, "RealzLstApprvdDt", "")
                            FnAssignToDS(dsrecptListnew, "RealzApprove", "Y")
                            FnAssignToDS(dsrecptListnew, "RealzReject", "N")
                            FnAssignToDS(dsrecptListnew, "RealzSendToEdit", "N")
                            FnAssignToDS(dsrecptListnew, "RealzLstModBy", strUsrID)
                            FnAssignToDS(dsrecptListnew, "RealzLstModDt", strCrtdDt)

                            ' Both grids are serialized back in attribute format and stored in the
                            ' TBLCONTROL row, so FuncSetXMLString includes the stamped values in
                            ' the update XML.
                            strstring1 = objthedll.FnXMLInAttrFrmt(dsrecptsmnew)
                            Strtable = objthedll.FnXMLInAttrFrmt(dsrecptListnew)

                            dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = strstring1
                            dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdActDet_GrdXml") = Strtable

                            ' DataTableCollection.Remove throws if a table is absent, so the
                            ' incoming screen XML must contain both tables on this path.
                            dsobj.Tables.Remove("TBLCONTROLDEF")
                            dsobj.Tables.Remove("BRS_tInstrAcctLink")

                            StrLclRet = objdal.FnBRS_sBillsEntry_Upd(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg), strMnuID, AllowOverride)

                            ' Only a status other than "-1" marks failure; the update's result is
                            ' otherwise kept in StrLclRet for the response.
                            If StrLclRet(0) <> "-1" Then
                                strRcptList = "0"
                            End If
                        Else
                            'CP0008 - modified code

                            Dim dsEntrynew As New DataSet
                            Dim dsEntrysm As New DataSet
                            Dim dsEntrydet As New DataSet
                            Dim strxml As String

                            ' dsEntry was copied from dsobj before any stamping, so this reads the
                            ' original, unmodified receipt grid.
                            strxml = dsEntry.Tables("TBLCONTROL").Rows(0).Item("DataGrid1")
                            dsEntrysm = objthedll.FnXMLToDS(strxml, "")

                            ' Each receipt row is posted and queued on its own, so the rows can be
                            ' authorized one at a time.
                            For I = 0 To dsEntrysm.Tables(0).Rows.Count - 1
                                Dim dtrEntrysm As DataRow
                                ' Cleared first so that dsEntry never serializes with the previous
                                ' row's grid.
                                dsEntry.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = ""
                                dtrEntrysm = dsEntrysm.Tables(0).Rows(I)

                                Dim objDSDetail As New DataSet
                                Dim objDtrDetail As DataRow
                                Dim intCol As Int32

                                objDSDetail.Tables.Add("ITEMDET")
                                objDtrDetail = objDSDetail.Tables("ITEMDET").NewRow
                                objDSDetail.Tables("ITEMDET").Rows.Add(objDtrDetail)

                                For intCol = 0 To dsEntrysm.Tables(0).Columns.Count - 1

                                    ' Row index 0 is used because ITEMDET holds exactly the one
                                    ' row added above.
                                    FnAssignToDS1(objDSDetail, dsEntrysm.Tables(0).Columns(intCol).ColumnName, dsEntrysm.Tables(0).Rows(I).Item(intCol), 0)

                                Next

                                strxml = objthedll.FnXMLInAttrFrmt(objDSDetail)

                                ' Stamped only for the first row; dsEntry is later rebuilt from
                                ' its own XML, which carries these values into later iterations.
                                If I = 0 Then
                                    FnAssignToDS(dsEntry, "RealzLstApprvdBy", "")
                                    FnAssignToDS(dsEntry, "RealzLstApprvdDt", "")
                                    FnAssignToDS(dsEntry, "RealzApprove", "Y")
                                    FnAssignToDS(dsEntry, "RealzReject", "N")
                                    FnAssignToDS(dsEntry, "RealzSendToEdit", "Y")
                                    FnAssignToDS(dsEntry, "RealzLstModBy", strUsrID)
                                    FnAssignToDS(dsEntry, "RealzLstModDt", strCrtdDt)
                                End If

                                ' The queue key is branch|BRDID. The same key is used to
                                ' fetch, insert and update the queued entry.
                                strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + objDSDetail.Tables(0).Rows(0).Item("BRDID")
                                ' Display text OprType|InstrNo is stored with the queued entry
                                ' alongside the key.
                                StrDispFldName = objDSDetail.Tables(0).Rows(0).Item("OprType") + "|" + objDSDetail.Tables(0).Rows(0).Item("InstrNo")

                                dsEntry.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = strxml
                                strscreenxml = objthedll.FnDSToXML(dsEntry)

                                Dim dsEntryupt As New DataSet
                                Dim dsrecptamnt As New DataSet
                                Dim dtrrecptamnt As DataRow
                                Dim dsview As DataView
                                Dim intcolamnt As Int32

                                ' Round-trips dsEntry through XML, so from here its DataGrid1
                                ' holds only the current row.
                                dsEntry = objthedll.FnXMLToDS(strscreenxml, "")
                                dsEntryupt = objthedll.FnXMLToDS(dsEntry.Tables("TBLCONTROL").Rows(0).Item("DataGrid1"), "")

                                dsview = New DataView(dsEntryupt.Tables(0))
                                ' The filter is set on the table's DefaultView, which the loop
                                ' below reads, not on dsview itself.
                                dsview.Table.DefaultView.RowFilter = "Deposited='Yes'"

                                dsrecptamnt.Tables.Add("ItemDet")
                                ' dsrecptamnt grows by one row per deposited row, and each pass
                                ' posts all rows gathered so far. With 2 rows marked 'Yes', the
                                ' first update carries 1 row and the second carries 2.
                                For intcolamnt = 0 To dsview.Table.DefaultView.Count - 1
                                    dtrrecptamnt = dsrecptamnt.Tables("ItemDet").NewRow
                                    dsrecptamnt.Tables("ItemDet").Rows.Add(dtrrecptamnt)
                                    For n As Int32 = 0 To dsview.Table.Columns.Count - 1
                                        FnAssignToDS1(dsrecptamnt, dsview.Table.Columns(n).ColumnName, dsview.Table.DefaultView(intcolamnt).Item(n), intcolamnt)
                                    Next

                                    dsEntry.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = ""
                                    dsEntry.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = objthedll.FnXMLInAttrFrmt(dsrecptamnt)

                                    strscreenxml = objthedll.FnDSToXML(dsEntry)
                                    Dim BrsprdId As String, BrsacctId As String, DeptChkLst As String

                                    BrsprdId = dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSPrdId")
                                    BrsacctId = dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSAcctId")
                                    DeptChkLst = dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1")
                                    ' The check list comes from dsobj, which still holds the full
                                    ' original grid because dsEntry is a separate copy.
                                    objdal.FnBRS_sUpdateBRSAcctID(strunqid, DeptChkLst, BrsprdId, BrsacctId)
                                    StrLclRet = objdal.FnBRS_sBillsEntry_Upd(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsEntry, StrErrMsg), StrGroupId, AllowOverride)
                                    If StrLclRet(0) <> "-1" Then
                                        strRcptList = "0"
                                    End If

                                    ' A row is queued for authorization only after its entry
                                    ' update succeeds; a queue failure also flips strRcptList and
                                    ' forces rollback.
                                    If StrLclRet(0) = "-1" Then
                                        ' When the fetch status is other than "-1", the entry is
                                        ' inserted into the queue; when it is "-1", the existing
                                        ' queued entry under the same key is updated.
                                        StrError = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)

                                        If StrError(0) <> "-1" Then

                                            StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId, StrDispFldName, strUsrID, strCrtdDt, strscreenxml)
                                        Else

                                            StrLclRet = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId, StrDispFldName, strscreenxml, strUsrID, strCrtdDt)
                                        End If

                                        If StrLclRet(0) <> "-1" Then
                                            strRcptList = "0"
                                        End If
                                    End If
                                Next

                            Next


                        End If

                        '' 23 If the record is inserted Sucessfully.
                        If strRcptList = "-1" Then
                            ' Commits only when strRcptList stayed "-1"; otherwise every update
                            ' made in this call is rolled back together.
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                        End If

                        ' P006 is appended whether the transaction was committed or rolled back.
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", "en-US", "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                    End If


                ' Approval: the first row's queue status decides whether anything is posted. On
                ' success, every row is approved and removed from the queue inside one
                ' transaction.
                Case "A"
                    Dim dsPayRecd As New DataSet
                    Dim dsrecpt As New DataSet
                    Dim dsEntry As New DataSet
                    Dim dsrecptAcc As New DataSet
                    'Start - CP008 - added - Begin
                    Dim strrcptsub As String
                    Dim AthrtzCltn() As String
                    'End - CP008 - added - End

                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True

                    strxml = dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1")
                    dsrecptList = objthedll.FnXMLToDS(strxml, "")

                    strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + dsrecptList.Tables(0).Rows(I).Item("BRDID")
                    StrDispFldName = dsrecptList.Tables(0).Rows(0).Item("OprType") + "|" + dsrecptList.Tables(0).Rows(0).Item("InstrNo")

                    Dim Brid As String, UptoDate As String, PrdId As String, AcctId As String, RcptNolst As String
                    ' This first FnApprove result only selects the path and message; the rows are
                    ' approved again in the loop below.
                    AthrztnRqrd = objuna.FnApprove(strunqid, strMnuID, strScrMVal, StrOprBrId, strUsrID, strCrtdDt)
                    Dim objDepInv As New BRS_DAL.DAL_BillsEnty
                    Dim objDSPopu As New BRS_DAL.DAL_BillsEnty
                    Brid = dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BrID")
                    UptoDate = dsobj.Tables("TBLCONTROL").Rows(0).Item("UptoDate")
                    PrdId = dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSPrdId")
                    AcctId = dsobj.Tables("BRS_tBillsReceivDet").Rows(0).Item("BRSAcctId")
                    RcptNolst = dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1")

                    ' Statuses "2" to "5" each add their own message with the key appended and
                    ' post nothing. The open transaction is then rolled back by the Finally block,
                    ' since TxnFlag stays True.
                    If AthrztnRqrd(0) = "2" Then
                        strMsgID = "P014"
                        StrLclRet(0) = "0"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objthedll.FNReadResource(strMsgID, "en-US", "MSG") & ":" & strScrMVal, "")
                    ElseIf AthrztnRqrd(0) = "3" Then
                        strMsgID = "P007"
                        StrLclRet(0) = "0"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objthedll.FNReadResource(strMsgID, "en-US", "MSG") & ":" & strScrMVal, "")
                    ElseIf AthrztnRqrd(0) = "4" Then
                        strMsgID = "V040"
                        StrLclRet(0) = "0"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objthedll.FNReadResource(strMsgID, "en-US", "MSG") & ":" & strScrMVal, "")
                    ElseIf AthrztnRqrd(0) = "5" Then
                        strMsgID = "P008"
                        StrLclRet(0) = "0"
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objthedll.FNReadResource(strMsgID, "en-US", "MSG") & ":" & strScrMVal, "")
                    End If
                    ' Only statuses "0" and "1" lead to posting; any other status not listed above
                    ' posts nothing and adds no message.
                    If AthrztnRqrd(0) = "1" Or AthrztnRqrd(0) = "0" Then
                        strxml = dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1")
                        dsrecpt = objthedll.FnXMLToDS(strxml, "")
                        objTblCntrlMC = dsrecpt.Tables(0).Copy
                        dsrecptAcc.Tables.Add(objTblCntrlMC)

                        ' Every selected row is stamped with the current user and date as
                        ' approver.
                        FnAssignToDS(dsrecptAcc, "RealzLstApprvdBy", strUsrID)
                        FnAssignToDS(dsrecptAcc, "RealzLstApprvdDt", strCrtdDt)
                        FnAssignToDS(dsrecptAcc, "RealzApprove", "Y")
                        FnAssignToDS(dsrecptAcc, "RealzReject", "N")
                        FnAssignToDS(dsrecptAcc, "RealzSendToEdit", "N")
                        ' Same per-row concatenation of the detail grid as in the MC branch.
                        For I = 0 To dsrecpt.Tables(0).Rows.Count - 1
                            strrcptsub += dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdActDet_GrdXml")
                            strrcptsub = Replace(strrcptsub, "<NewDataSet>", "")
                            strrcptsub = Replace(strrcptsub, "</NewDataSet>", "")
                        Next
                        strxml = "<NewDataSet>" + strrcptsub + "</NewDataSet>"
                        dsnew = objthedll.FnXMLToDS(strxml, "")
                        strxml = objthedll.FnXMLInAttrFrmt(dsrecptAcc)
                        strrcptsub = objthedll.FnXMLInAttrFrmt(dsnew)
                        dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = strxml
                        dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdActDet_GrdXml") = strrcptsub
                        dsobj.Tables.Remove("TBLCONTROLDEF")

                        strxml = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrLclRet = objdal.FnBRS_sBillsEntry_Upd(strunqid, strxml, StrGroupId, AllowOverride)
                        ' DataGrid1 is re-read after being rewritten above, so the loop walks the
                        ' stamped rows, which are the same rows in the same order.
                        dsrecptList = New DataSet
                        strxml = ""
                        strxml = dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1")
                        dsrecptList = objthedll.FnXMLToDS(strxml, "")
                        For I = 0 To dsrecptList.Tables(0).Rows.Count - 1

                            strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + dsrecptList.Tables(0).Rows(I).Item("BRDID")
                            StrDispFldName = dsrecptList.Tables(0).Rows(I).Item("OprType") + "|" + dsrecptList.Tables(0).Rows(I).Item("InstrNo")
                            ' Each row is approved, then removed from the approval queue, under
                            ' the key branch|BRDID.
                            AthrztnRqrd = objuna.FnApprove(strunqid, strMnuID, strScrMVal, StrOprBrId, strUsrID, strCrtdDt)
                            ' Any row whose approval returns a status other than "0" or "1" sets
                            ' the status to "0", which forces the rollback below.
                            If AthrztnRqrd(0) <> "0" And AthrztnRqrd(0) <> "1" Then
                                StrLclRet(0) = "0"
                            End If

                            strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + dsrecptList.Tables(0).Rows(I).Item("BRDID")
                            StrDispFldName = dsrecptList.Tables(0).Rows(I).Item("InstrNo") + "|" + dsrecptList.Tables(0).Rows(I).Item("InstrDepDt") + "|" + dsrecptList.Tables(0).Rows(I).Item("InstrAmt") + "|" + dsrecptList.Tables(0).Rows(I).Item("InstrDepDt")
                            AthrtzCltn = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                        Next
                        ' AthrtzCltn is overwritten on each pass, so only the last row's queue
                        ' deletion is tested here, together with the entry update and row
                        ' approvals.
                        If StrLclRet(0) = "-1" And AthrtzCltn(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            ' Multiselect is cleared only after a commit, so the returned screen
                            ' XML shows it empty only when the approval was saved.
                            dsobj.Tables("TBLCONTROL").Rows(0).Item("Multiselect") = ""
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrLclRet(0) = "0"
                        End If

                        ' The success message depends on the entry update and each row's approval.
                        If StrLclRet(0) = "-1" Then
                            strMsgID = "P003"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objthedll.FNReadResource(strMsgID, "en-US", "MSG"), "")
                        Else
                            strMsgID = "E014"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objthedll.FNReadResource(strMsgID, "en-US", "MSG"), "")
                        End If
                    End If

                    ' This branch returns here, so the shared response step after the Select is
                    ' never reached from it.
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet
                ' Rejection removes every selected row from the queue, then posts the rows stamped
                ' as rejected.
                Case "R"
                    Dim dsInstr As New DataSet
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True

                    strxml = dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1")
                    ds1 = objthedll.FnXMLToDS(strxml, "")
                    Dim intRej As Int32

                    For intRej = 0 To ds1.Tables(0).Rows.Count - 1

                        ' Rejection uses the key branch|BRDID. Each FnReject
                        ' result is overwritten, first by the next row and then by the update
                        ' below.
                        strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + ds1.Tables(0).Rows(intRej).Item("BRDID")
                        StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, StrOprBrId)

                    Next

                    strxml = dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1")
                    Dim objTblCntrlMC1 As DataTable
                    dsrecptList = objthedll.FnXMLToDS(strxml, "")
                    objTblCntrlMC1 = dsrecptList.Tables(0).Copy
                    dsInstr.Tables.Add(objTblCntrlMC1)

                    ' Rejected rows are stamped with RealzReject Y and RealzApprove and
                    ' RealzSendToEdit N; the approver fields are left as they came in.
                    FnAssignToDS(dsInstr, "RealzApprove", "N")
                    FnAssignToDS(dsInstr, "RealzReject", "Y")
                    FnAssignToDS(dsInstr, "RealzSendToEdit", "N")
                    For I = 0 To dsrecptList.Tables(0).Rows.Count - 1
                        ' Same per-row concatenation of the detail grid as in the other branches.
                        Strtable += dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdActDet_GrdXml")
                        Strtable = Replace(Strtable, "<NewDataSet>", "")
                        Strtable = Replace(Strtable, "</NewDataSet>", "")
                    Next
                    strxml = "<NewDataSet>" + Strtable + "</NewDataSet>"
                    dsnew = objthedll.FnXMLToDS(strxml, "")
                    strxml = objthedll.FnXMLInAttrFrmt(dsInstr)

                    Strtable = objthedll.FnXMLInAttrFrmt(dsnew)
                    dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = strxml

                    dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdActDet_GrdXml") = Strtable
                    dsobj.Tables.Remove("TBLCONTROLDEF")
                    strxml = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    StrLclRet = objdal.FnBRS_sBillsEntry_Upd(strunqid, strxml, StrGroupId, AllowOverride)

                    ' On a status other than "-1" the update's result is returned without a
                    ' message, and the Finally block rolls the still-open transaction back.
                    If StrLclRet(0) = "-1" Then

                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", "en-US", "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                        If StrLclRet(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False

                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                        End If
                    End If


            End Select

            ' Builds the response for the MC branch and for any unmatched mode from dsobj as it
            ' stands, with all messages appended.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

            Return StrLclRet

        Catch ex As Exception
            Throw
        Finally
            ' TxnFlag is still True after an exception, an early return or any path that neither
            ' committed nor rolled back, so each of those ends in rollback here.
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            ' Runs on every exit, including a rethrown exception.
            objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function

#End Region

#Region "FnInitPage"
    ''' <summary>
    ''' Retrieve data during page initializing
    ''' </summary> 
    Public Function FnInitPage(ByVal strxml As String, ByVal allowoverride As Boolean) As String()

        ' Builds a new screen's initial values and returns them in the same status/XML pair shape
        ' as FnSetToDB.
        Dim dsScree As New DataSet
        Dim StrLclRet(2) As String

        Try
            ' Named before filling, so the parsed tables and the XML serialized below sit under
            ' DETAIL.
            dsScree.DataSetName = "DETAIL"
            ' Parses the request XML into dsScree, checked against _ScrXmlSchema, and fills
            ' colnEntVar for the lookups below.
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, dsScree, StrErrMsg, _ScrXmlSchema)
            ' The operating branch and the entry branch both default to the user's branch, and the
            ' deposit date defaults to the business date, all taken from the entity variables.
            dsScree.Tables("TBLCONTROL").Rows(0).Item("OpBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            dsScree.Tables("BRS_tBillsReceivDet").Rows(0).Item("BrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID")
            dsScree.Tables("TBLCONTROL").Rows(0).Item("DtOfDep") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")

            ' "-1" is the same success status that FnSetToDB returns.
            StrLclRet(0) = "-1"
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsScree, StrErrMsg)

            Return StrLclRet

        Catch
            ' Rethrows unchanged, so parse or missing-table errors reach the caller with their
            ' original stack.
            Throw
        End Try
    End Function

#End Region

End Class
End Namespace
