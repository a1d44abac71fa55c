' Saves a bills receivable or bills payable realisation screen in one of three modes picked by
' strmode: MC either posts the grid at once or queues it in the unauthorised store, A approves
' queued entries and posts them, and R rejects them. Every path works on the screen state in
' dsobj. Its TBLCONTROL row holds the instrument grid as XML in DataGrid1 and a detail copy in
' GrdActDet_GrdXml. These are parsed into DataSets, approval flag columns are stamped, and both
' strings are written back before dsobj is reserialised. Database work goes through objdal, objuna
' and objDATxn on the connection keyed by strunqid, with ReadCommitted transactions around the
' writes. TxnFlag tells the Finally block whether a rollback is still owed, and the connection is
' closed there on every exit.
Option Strict Off

Namespace BRS_OM
Partial Public Class OM_BillsRecStat
    ''' <summary>
    ''' Returns a string array whose first element is the status and whose second is the screen XML
    ''' with messages appended. A status of "-1" means success; "0" and "1" are failures. With
    ''' AllowOverride False the MC path stops at a yes/no confirmation before validating, so only a
    ''' call with True gets past that prompt. The flag is also passed to FnBRS_sBillsEntry_Upd in
    ''' every mode.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        ' The Catch block rethrows with Throw, which keeps the original stack trace. On every
        ' exit, returns included, Finally rolls back while TxnFlag is True and then closes the
        ' connection opened below.
        Try
            Dim ds, DSTemp, dsXml As DataSet
            Dim dsGrid As DataSet
            Dim dtn As DataTable
            Dim ind As Integer
            Dim k As Integer
            Dim StrOprId() As String
            Dim StrRecFnd() As String
            Dim strDpgrpID As String
            Dim strgrd As String
            Dim StrGrdXml As String
            Dim StrOldDgrd As String


            Dim dsLatest As DataSet
            Dim Strgrd1() As String
            Dim StrValueDate As String
            Dim StrAct As DataSet
            Dim dvnew As DataView
            Dim Rt As Integer
            Dim StrNewXML As String
            Dim StrNewXMLD As String
            Dim Drw As DataRow
            Dim RowIdx As Integer
            Dim j As Integer
            Dim ApprInd As Integer
            Dim RejInd As Integer

            Dim DS11, DSTemp11, dsXml11, dsLatest11, DsNew11, dsLatest22 As DataSet
            Dim StrAcPrvSts() As String
            Dim StrActMvals As String
            Dim StrActDispMVals As String
            Dim StrErrMsgPrm As String
            Dim Strgrd10() As String
            Dim ErrMsg As String

            '******** Initializing Objects *********
            ds = New DataSet
            DSTemp = New DataSet
            ' strgrd starts at "-1" for success. Only a failed unauthorised-queue write in MC sets
            ' it to "0", which turns that path's commit into a rollback.
            strgrd = "-1"

            StrOprId = New String(2) {}
            StrRecFnd = New String(2) {}
            '******** End Of Initialization *******
            
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)

            ' The menu ID picks the detail table whose first row supplies BrID, BRSPrdId and
            ' BRSAcctID for posting. BM3 selects BRS_tBillsPayableDet, while BM2 and any other ID
            ' use BRS_tBillsReceivDet.
            If strMnuID = "BM2" Then
                strTblName = "BRS_tBillsReceivDet"
            ElseIf strMnuID = "BM3" Then
                strTblName = "BRS_tBillsPayableDet"
            Else
                strTblName = "BRS_tBillsReceivDet"
            End If

            ' Every data-access and transaction call below reuses this strunqid key, and Finally
            ' closes the connection with the same key.
            objDATxn.FuncCreateConnection(strunqid, strconn)

            ' The group ID is passed both to record validation and to FnBRS_sBillsEntry_Upd.
            strDpgrpID = objdal.FnFetchGroupID(strunqid, strScrID)

            ' Any strmode other than MC, A or R skips all database writes and goes straight to the
            ' repackaging after End Select.
            Select Case strmode

                ' MC checks value dates, asks for confirmation and validates. If FnChkApprv
                ' reports "0" it posts at once with "Auto" as approver; otherwise it stores the
                ' screen in the unauthorised store for a later A or R call.
                Case "MC"
                    '******** Initializing Objects *********

                    dsXml = New DataSet
                    dsLatest = New DataSet
                    Strgrd10 = New String(2) {}
                    '******** End Of Initialization *******
                    objbl.ScrXmlSchema = _ScrXmlSchema


                    ' XMLStr is rebuilt from dsobj, so FnRecordValdtion further down validates the
                    ' current state rather than the raw request.
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                    objbl.ScrXmlCaption = _ScrXmlCaption
                    Dim StrPrvId(2) As String

                    ' ValueDate from the control row is the date that FnBRS_schkValueDate checks
                    ' against the grid.
                    StrActMvals = dsobj.Tables("TBLCONTROL").Rows(0)("ValueDate")

                    StrGrdXml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")

                    dsGrid = New DataSet
                    dsGrid = objthedll.FnXMLToDS(StrGrdXml, "")

                    ' Each pass overwrites StrPrvId, so after the loop it holds the instrument
                    ' number and status of the last grid row. That number is the one the V002
                    ' message names.
                    For ind = 0 To dsGrid.Tables(0).Rows.Count - 1
                        StrPrvId(0) = dsGrid.Tables(0).Rows(ind)("InstrNo")
                        StrPrvId(1) = dsGrid.Tables(0).Rows(ind)("Instrstat")
                    Next

                    ' A "0" status means the value-date check failed. The V002 message is then
                    ' returned with status "0" and nothing is written.
                    StrLclRet = objdal.FnBRS_schkValueDate(strunqid, StrGrdXml, StrActMvals)

                    If StrLclRet(0) = "0" Then

                        StrActDispMVals = objthedll.FNReadResource("V002", strlang, "MSG")
                        ' The resource text is a template; FnAssgnMsgParam fills its parameter
                        ' with "Value Date For Instrument No " followed by the instrument number.
                        StrActDispMVals = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("Value Date For Instrument No " & StrPrvId(0), StrActDispMVals)

                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", StrActDispMVals, "")
                        StrLclRet(0) = "0"
                        StrLclRet(1) = StrErrMsg
                        ' This assignment replaces the one above it, so the caller receives the
                        ' whole screen XML with the error appended rather than the bare message.
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet

                    End If

                    ' Without override the method returns status "0" with a P002 confirmation. The
                    ' closing ERRMSG tag is stripped so a MSGBOXSET block requesting yes/no
                    ' buttons, with "no" as focus and default, can sit inside the message element
                    ' before the tag is closed again.
                    If Not AllowOverride Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P002", "BRExceptions", "Do you want to Confirm", "")
                        StrErrMsg = Replace(StrErrMsg, "</ERRMSG>", "")

                        StrErrMsg = StrErrMsg & "<MSGBOXSET><BTNTYPE>yesno</BTNTYPE><DEFFOCUS>no</DEFFOCUS><DEFEVENT>no</DEFEVENT></MSGBOXSET></ERRMSG>"

                        ' This exit returns the StrRet array rather than StrLclRet.
                        StrRet(0) = "0"
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                        Return StrRet
                    End If


                    ' Validation passes only on "-1". Any other status becomes "1" rather than the
                    ' "0" used by the other failures, and its message in element 1 is folded into
                    ' the returned screen XML.
                    StrLclRet = objbl.FnRecordValdtion(strunqid, XMLStr, strDpgrpID)

                    If StrLclRet(0) <> "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If

                    ' DataSet.Copy takes a snapshot of the validated screen before the grid
                    ' columns are rewritten. The queue path reads DataGrid1 and the stored screen
                    ' XML from this snapshot, not from dsobj.
                    dsLatest = dsobj.Copy

                    strxml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                    StrOldDgrd = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")

                    ' The grid is parsed once. dsXml gets a copy of its first table for stamping,
                    ' while ds stays unchanged and its row count drives the loops and checks
                    ' below.
                    ds = objthedll.FnXMLToDS(strxml, "")
                    dtn = ds.Tables(0).Copy
                    dsXml.Tables.Add(dtn)



                    TxnFlag = True

                    '****** Checking Value for ChkApprv Flag *******

                    StrRecFnd = objuna.FnChkApprv(strunqid, strMnuID)

                    If StrRecFnd(0) = "0" Then

                        ' In the direct-post case the grid copy records "Auto" as approver, with
                        ' approve Y, reject N and send-to-edit N.
                        Call FnAssignToDS(dsXml, "RealzLstApprvdBy", "Auto")
                        Call FnAssignToDS(dsXml, "RealzLstApprvdDt", strCrtdDt)

                        Call FnAssignToDS(dsXml, "RealzApprove", "Y")
                        Call FnAssignToDS(dsXml, "RealzReject", "N")
                        Call FnAssignToDS(dsXml, "RealzSendToEdit", "N")

                        ' Replace removes every occurrence in one call, so only the first pass
                        ' changes the string. With an empty grid the loop does not run, the
                        ' original wrapper stays, and the next line adds a second one around it.
                        For k = 0 To ds.Tables(0).Rows.Count - 1
                            StrOldDgrd = Replace(StrOldDgrd, "<NewDataSet>", "")
                            StrOldDgrd = Replace(StrOldDgrd, "</NewDataSet>", "")
                        Next

                        ' Rewrapping gives the detail grid a single NewDataSet root so FnXMLToDS
                        ' can parse it: "<NewDataSet>X</NewDataSet>" becomes "X" and then
                        ' "<NewDataSet>X</NewDataSet>" again.
                        StrNewXMLD = "<NewDataSet>" + StrOldDgrd + "</NewDataSet>"

                        DSTemp = objthedll.FnXMLToDS(StrNewXMLD, "")


                        ' In this branch the detail copy gets empty approver fields while dsXml
                        ' records "Auto". Every FnAssignToDS1 call here passes row index 0.
                        Call FnAssignToDS1(DSTemp, "RealzLstApprvdBy", "", 0)
                        Call FnAssignToDS1(DSTemp, "RealzLstApprvdDt", "", 0)



                        Call FnAssignToDS1(DSTemp, "RealzApprove", "Y", 0)
                        Call FnAssignToDS1(DSTemp, "RealzReject", "N", 0)
                        Call FnAssignToDS1(DSTemp, "RealzSendToEdit", "N", 0)

                        Call FnAssignToDS1(DSTemp, "RealzLstModBy", strUsrID, 0)
                        Call FnAssignToDS1(DSTemp, "RealzLstModDt", strCrtdDt, 0)

                        ' StrNewXMLD, the attribute-format form of dsXml, becomes DataGrid1 and is
                        ' also the grid string used by the checks and posting below. DSTemp
                        ' becomes GrdActDet_GrdXml.
                        StrNewXMLD = objthedll.FnXMLInAttrFrmt(dsXml)
                        StrOldDgrd = objthedll.FnXMLInAttrFrmt(DSTemp)

                        dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = StrNewXMLD
                        dsobj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml") = StrOldDgrd

                        ' DataTableCollection.Remove throws ArgumentException when the named table
                        ' is absent, so both tables must exist at this point. Once removed, they
                        ' are left out of every later serialisation of dsobj.
                        dsobj.Tables.Remove("TBLCONTROLDEF")
                        dsobj.Tables.Remove("BRS_tInstrAcctLink")


                        ' Each pre-posting check signals failure with "0" and stops the save with
                        ' its own message: V717 here, then V709 and V716. All of them run before
                        ' the transaction opens, so a failed check writes nothing.
                        StrLclRet = objdal.BRS_schkpostaccount(strunqid, StrNewXMLD)

                        If StrLclRet(0) = "0" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V717", "Process", objthedll.FNReadResource("V717", strlang, "MSG"), "")
                            StrLclRet(0) = "0"
                            StrLclRet(1) = StrErrMsg
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet
                        End If


                        ' Option Strict Off turns the Integer row count into a string. One row
                        ' gives "1" and FnBRS_schkstatus runs; three rows give "3" and the status
                        ' check is skipped.
                        StrValueDate = ds.Tables(0).Rows.Count

                        If StrValueDate = "1" Then
                            StrLclRet = objdal.FnBRS_schkstatus(strunqid, StrNewXMLD)
                            If StrLclRet(0) = "0" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V709", "Process", objthedll.FNReadResource("V709", strlang, "MSG"), "")
                                StrLclRet(0) = "0"
                                StrLclRet(1) = StrErrMsg
                                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                Return StrLclRet

                            End If
                        End If

                        StrLclRet = objdal.BRS_schkrepaccount(strunqid, StrNewXMLD)
                        If StrLclRet(0) = "0" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V716", "Process", objthedll.FNReadResource("V716", strlang, "MSG"), "")
                            StrLclRet(0) = "0"
                            StrLclRet(1) = StrErrMsg
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet
                        End If

                        ' For the distinct-cheque check, the callee's own text in element 1
                        ' becomes the message, appended with an empty message code.
                        StrLclRet = objdal.BRS_sChequedistinct(strunqid, StrNewXMLD)
                        If StrLclRet(0) = "0" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "", "Process", StrLclRet(1), "")
                            StrLclRet(0) = "0"
                            StrLclRet(1) = StrErrMsg
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet
                        End If

                        ' Posting and the entry update share one transaction, so a failure in the
                        ' update also undoes the entry posted here.
                        objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)

                        ' Posting takes branch, product and account from the first row of the
                        ' detail table, the control row's ValueDate as the date, and StrNewXMLD as
                        ' the grid.
                        StrLclRet = objdal.FnBRS_sPosting1(strunqid, dsobj.Tables(strTblName).Rows(0)("BrID"), _
                        strBusnDt, strUsrID, dsobj.Tables("TBLCONTROL").Rows(0)("ValueDate"), strMnuID, _
                        dsobj.Tables(strTblName).Rows(0)("BRSPrdId"), dsobj.Tables(strTblName).Rows(0)("BRSAcctID"), StrNewXMLD)


                        ' Any status other than "-1" rolls back and returns P037, with the
                        ' callee's text in element 1 as its parameter.
                        If StrLclRet(0) <> "-1" Then

                            objDATxn.FuncRollbackTransaction(strunqid)
                            StrLclRet(0) = "0"
                            StrErrMsg1 = objthedll.FNReadResource("P037", strlang, "MSG")

                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P037", "PROCESS", WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrLclRet(1).ToString, StrErrMsg1), "")
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                            Return StrLclRet

                        End If

                        ' The entry update receives the whole reserialised screen, including both
                        ' grids rewritten above.
                        StrRet = objdal.FnBRS_sBillsEntry_Upd(strunqid, _
                                            objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg), strDpgrpID, AllowOverride)

                        If StrRet(0) <> "-1" Then
                            ' TxnFlag is cleared before the explicit rollback or commit so Finally
                            ' does not roll back a second time.
                            TxnFlag = False
                            objDATxn.FuncRollbackTransaction(strunqid)
                            StrLclRet(0) = "0"
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet
                        Else
                            TxnFlag = False
                            objDATxn.FuncCommitTransaction(strunqid)
                        End If
                        '******** End Of Transaction Block *******
                        StrLclRet(0) = "-1"
                        ' Success is reported as "-1" together with message P020.
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objthedll.FNReadResource("P020", strlang, "MSG"), "")
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                        Return StrLclRet
                    End If


                    ' The queue path takes its grid from the snapshot made after validation, not
                    ' from the stamped dsobj.
                    StrOldDgrd = dsLatest.Tables("TBLCONTROL").Rows(0)("DataGrid1")


                    dsnew = objthedll.FnXMLToDS(StrOldDgrd, "")

                    For ind = 0 To dsnew.Tables(0).Rows.Count - 1
                        ' strScrMVal is the unauthorised-queue key in the form
                        ' branch|product|account|up-to date, for example "B1|P1|A1|D1". RowIdx is
                        ' never assigned in this method, so it is 0 and the product always comes
                        ' from the first row.
                        strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + _
                                                                        dsLatest.Tables(0).Rows(RowIdx)("BRSPrdId") + "|" + _
                                                                        dsLatest.Tables(0).Rows(0)("BRSAcctID") + "|" + _
                                                                        dsobj.Tables("TBLCONTROL").Rows(0)("UptoDate")

                        ' StrDispFldName joins account name, instrument number, deposit date,
                        ' amount, drawn bank and drawn branch with "|". Both it and the key are
                        ' overwritten on each pass and rebuilt after the loop.
                        StrDispFldName = dsnew.Tables(0).Rows(ind)("AccountName") + "|" + _
                                                   dsnew.Tables(0).Rows(ind)("InstrNo") + "|" + _
                                                   dsnew.Tables(0).Rows(ind)("InstrDepDt") + "|" + _
                                                   dsnew.Tables(0).Rows(ind)("InstrAmt") + "|" + _
                                                   dsnew.Tables(0).Rows(ind)("DrawnBnk") + "|" + _
                                                   dsnew.Tables(0).Rows(ind)("DrawnBr")


                        ' StrOldDgrd carries over between passes, so each pass reparses the grid
                        ' written by the previous pass and adds the send-to-edit flags for row
                        ' ind. After n passes, all n row indexes have been passed.
                        For k = 0 To ds.Tables(0).Rows.Count - 1
                            StrOldDgrd = Replace(StrOldDgrd, "<NewDataSet>", "")
                            StrOldDgrd = Replace(StrOldDgrd, "</NewDataSet>", "")
                        Next

                        StrNewXML = "<NewDataSet>" + StrOldDgrd + "</NewDataSet>"

                        DSTemp = objthedll.FnXMLToDS(StrNewXML, "")

                        ' Queued rows get empty approver fields, approve N, an empty reject value
                        ' and send-to-edit Y, plus the modifying user and date.
                        Call FnAssignToDS1(DSTemp, "RealzLstApprvdBy", "", ind)
                        Call FnAssignToDS1(DSTemp, "RealzLstApprvdDt", "", ind)

                        Call FnAssignToDS1(DSTemp, "RealzApprove", "N", ind)
                        Call FnAssignToDS1(DSTemp, "RealzReject", "", ind)
                        Call FnAssignToDS1(DSTemp, "RealzSendToEdit", "Y", ind)

                        Call FnAssignToDS1(DSTemp, "RealzLstModBy", strUsrID, ind)
                        Call FnAssignToDS1(DSTemp, "RealzLstModDt", strCrtdDt, ind)


                        ' dsXml does not change inside the loop, so DataGrid1 gets the same value
                        ' on every pass; only GrdActDet_GrdXml builds up.
                        StrNewXML = objthedll.FnXMLInAttrFrmt(dsXml)
                        StrOldDgrd = objthedll.FnXMLInAttrFrmt(DSTemp)

                        dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = StrNewXML
                        dsobj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml") = StrOldDgrd

                    Next

                    DsNew11 = New DataSet
                    dsLatest22 = New DataSet
                    DS11 = New DataSet
                    DSTemp11 = New DataSet

                    ' strscreenxml is the serialised pre-stamp snapshot, and it is what ends up in
                    ' the queue, not dsobj.
                    strscreenxml = objthedll.FnDSToXML(dsLatest)
                    dsXml11 = New DataSet

                    '****** Begin Transaction Block *******
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)

                    ' From here an exception before the commit decision leaves TxnFlag True, so
                    ' Finally rolls back.
                    TxnFlag = True

                    strxml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")

                    ' ds1 with RowIdx 0 rebuilds the key and display string from the first grid
                    ' row, replacing the values left by the loop.
                    ds1 = objthedll.FnXMLToDS(strxml, "")

                    strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + _
                                                                       dsobj.Tables(0).Rows(RowIdx)("BRSPrdId") + "|" + _
                                                                       dsobj.Tables(0).Rows(0)("BRSAcctID") + "|" + _
                                                                       dsobj.Tables("TBLCONTROL").Rows(0)("UptoDate")

                    StrDispFldName = ds1.Tables(0).Rows(RowIdx)("AccountName") + "|" + _
                                                ds1.Tables(0).Rows(RowIdx)("InstrNo") + "|" + _
                                                ds1.Tables(0).Rows(RowIdx)("InstrDepDt") + "|" + _
                                                ds1.Tables(0).Rows(RowIdx)("InstrAmt") + "|" + _
                                                ds1.Tables(0).Rows(RowIdx)("DrawnBnk") + "|" + _
                                                ds1.Tables(0).Rows(RowIdx)("DrawnBr")


                    '** Taking Latest XML into DS **
                    dsLatest22 = objthedll.FnXMLToDS(strscreenxml, "")
                    ' The snapshot's DataGrid1 is parsed separately so its rows can be copied into
                    ' a table named ItemDet.
                    DsNew11 = objthedll.FnXMLToDS(dsLatest22.Tables("TBLCONTROL").Rows(0)("DataGrid1"), "")

                    dvnew = New DataView(DsNew11.Tables(0))

                    StrAct = New DataSet
                    StrAct.Tables.Add("ItemDet")
                    ' For each row a new ItemDet row is added first, then every column is assigned
                    ' by name with index Rt. Two rows of five columns give two NewRow calls and
                    ' ten FnAssignToDS1 calls.
                    For Rt = 0 To dvnew.Table.DefaultView.Count - 1
                        Drw = StrAct.Tables("ItemDet").NewRow
                        StrAct.Tables("ItemDet").Rows.Add(Drw)
                        For j = 0 To dvnew.Table.Columns.Count - 1
                            Call FnAssignToDS1(StrAct, dvnew.Table.Columns(j).ColumnName, dvnew.Table.DefaultView(Rt)(j), Rt)
                        Next
                    Next

                    ' The snapshot's grid is replaced by the ItemDet form and reserialised into
                    ' strscreenxml for storage.
                    dsLatest22.Tables("TBLCONTROL").Rows(0)("DataGrid1") = ""
                    dsLatest22.Tables("TBLCONTROL").Rows(0)("DataGrid1") = objthedll.FnXMLInAttrFrmt(StrAct)
                    strscreenxml = objthedll.FnDSToXML(dsLatest22)

                    ' A "0" from FnFetchFrmUnAuth leads to an insert. When the insert succeeds,
                    ' the same key is then updated with the same screen XML, and failure of either
                    ' sets strgrd to "0". Any other fetch status skips both writes and leaves
                    ' strgrd at "-1".
                    StrOprId = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)


                    If StrOprId(0) = "0" Then

                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId, StrDispFldName, strUsrID, strCrtdDt, strscreenxml)

                        If StrLclRet(0) <> "-1" Then
                            strgrd = "0"
                        Else

                            StrLclRet = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId, StrDispFldName, strscreenxml, strUsrID, strCrtdDt)

                        End If


                        If StrLclRet(0) <> "-1" Then
                            strgrd = "0"
                        End If

                    End If


                    ' "-1" commits and appends P001; "0" rolls back with no message added. After
                    ' that rollback TxnFlag is set True, so Finally calls FuncRollbackTransaction
                    ' once more.
                    If strgrd = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid) '**Commit
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = True

                        '**Rollback
                    End If
                    '******** End Of Transaction Block *******

                    If strgrd = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strlang, "MSG"), "")
                    End If

                    ' The end of the method replaces this with the full screen XML. Element 0
                    ' keeps the status of the last call that filled StrLclRet.
                    StrLclRet(1) = StrErrMsg


                ' A approves the queue entry of each grid row inside a transaction opened here.
                ' The FnApprove status picks the branch, and each handled status returns from
                ' within the loop.
                Case "A"
                    '******** Initializing Objects *********
                    dsXml = New DataSet
                    dsXml11 = New DataSet
                    DS11 = New DataSet
                    DSTemp11 = New DataSet
                    dsLatest11 = New DataSet
                    Strgrd1 = New String(2) {}

                    '****** Begin Transaction Block *******
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)

                    TxnFlag = True

                    strxml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")

                    DS11 = objthedll.FnXMLToDS(strxml, "")


                    For ApprInd = 0 To DS11.Tables(0).Rows.Count - 1
                        ' The product comes from dsobj's first table at row ApprInd, so that table
                        ' needs at least as many rows as the grid.
                        strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + _
                                                                        dsobj.Tables(0).Rows(ApprInd)("BRSPrdId") + "|" + _
                                                                        dsobj.Tables(0).Rows(0)("BRSAcctID") + "|" + _
                                                                        dsobj.Tables("TBLCONTROL").Rows(0)("UptoDate")

                        StrDispFldName = DS11.Tables(0).Rows(ApprInd)("AccountName") + "|" + _
                                                  DS11.Tables(0).Rows(ApprInd)("InstrNo") + "|" + _
                                                  DS11.Tables(0).Rows(ApprInd)("InstrDepDt") + "|" + _
                                                  DS11.Tables(0).Rows(ApprInd)("InstrAmt") + "|" + _
                                                  DS11.Tables(0).Rows(ApprInd)("DrawnBnk") + "|" + _
                                                  DS11.Tables(0).Rows(ApprInd)("DrawnBr")


                        ' FnApprove statuses: "1" goes on to update and post; "3", "4" and "5"
                        ' return P007, V040 and P008; any other value moves on to the next row.
                        StrAcPrvSts = objuna.FnApprove(strunqid, strMnuID, strScrMVal, StrOprBrId, strUsrID, strCrtdDt)


                        If StrAcPrvSts(0) = "1" Then

                            strxml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                            StrOldDgrd = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")

                            DSTemp = objthedll.FnXMLToDS(strxml, "")

                            ' dsLatest11 gets a copy of the grid stamped with the approving user
                            ' and date. dsnew below gets the same stamps on the detail grid, and
                            ' both are written back to the control row.
                            dtn = DSTemp.Tables(0).Copy
                            dsLatest11.Tables.Add(dtn)


                            Call FnAssignToDS(dsLatest11, "RealzLstApprvdBy", strUsrID)
                            Call FnAssignToDS(dsLatest11, "RealzLstApprvdDt", strCrtdDt)

                            Call FnAssignToDS(dsLatest11, "RealzApprove", "Y")
                            Call FnAssignToDS(dsLatest11, "RealzReject", "N")
                            Call FnAssignToDS(dsLatest11, "RealzSendToEdit", "N")


                            For k = 0 To DSTemp.Tables(0).Rows.Count - 1
                                StrOldDgrd = Replace(StrOldDgrd, "<NewDataSet>", "")
                                StrOldDgrd = Replace(StrOldDgrd, "</NewDataSet>", "")
                            Next

                            strxml = "<NewDataSet>" + StrOldDgrd + "</NewDataSet>"

                            dsnew = objthedll.FnXMLToDS(strxml, "")

                            Call FnAssignToDS(dsnew, "RealzLstApprvdBy", strUsrID)
                            Call FnAssignToDS(dsnew, "RealzLstApprvdDt", strCrtdDt)


                            Call FnAssignToDS(dsnew, "RealzApprove", "Y")
                            Call FnAssignToDS(dsnew, "RealzReject", "N")
                            Call FnAssignToDS(dsnew, "RealzSendToEdit", "N")


                            strxml = objthedll.FnXMLInAttrFrmt(dsLatest11)
                            StrOldDgrd = objthedll.FnXMLInAttrFrmt(dsnew)


                            dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strxml
                            dsobj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml") = StrOldDgrd

                            '****** Taking the Old XMl to Auth *****
                            strxml = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                            '****** Checks Added For Condition Attachment *****
                            objbl.ScrXmlSchema = _ScrXmlSchema
                            ' XMLStr is rebuilt after the approval stamps, with ScrXmlSchema and
                            ' ScrXmlCaption set on objbl around it as in MC.
                            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                            objbl.ScrXmlCaption = _ScrXmlCaption

                            '********Taking the New XMl into a DS for Branch Specific *****

                            dsLatest = dsobj.Copy

                            strxml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                            StrOldDgrd = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")

                            ' As in MC, ds row count drives the wrapper loop and dsXml takes its
                            ' own copy of the grid.
                            ds = objthedll.FnXMLToDS(strxml, "")
                            dtn = ds.Tables(0).Copy
                            dsXml.Tables.Add(dtn)



                            ' TxnFlag stays True through the posting below, so an early return
                            ' after a failed posting still ends in a rollback in Finally.
                            TxnFlag = True

                            '****** Checking Value for ChkApprv Flag *******

                            StrRecFnd = objuna.FnChkApprv(strunqid, strMnuID)

                            ' This test is the reverse of MC. A value other than "0" posts with
                            ' FnBRS_sPosting1, updates the entry, deletes the queue entry and
                            ' commits. A "0" falls through to the FnBRS_sBills_Upd path.
                            If StrRecFnd(0) <> "0" Then

                                For k = 0 To ds.Tables(0).Rows.Count - 1
                                    StrOldDgrd = Replace(StrOldDgrd, "<NewDataSet>", "")
                                    StrOldDgrd = Replace(StrOldDgrd, "</NewDataSet>", "")
                                Next

                                StrNewXMLD = "<NewDataSet>" + StrOldDgrd + "</NewDataSet>"

                                DSTemp = objthedll.FnXMLToDS(StrNewXMLD, "")

                                Call FnAssignToDS1(DSTemp, "RealzLstApprvdBy", "", 0)
                                Call FnAssignToDS1(DSTemp, "RealzLstApprvdDt", "", 0)


                                Call FnAssignToDS1(DSTemp, "RealzApprove", "Y", 0)
                                Call FnAssignToDS1(DSTemp, "RealzReject", "N", 0)
                                Call FnAssignToDS1(DSTemp, "RealzSendToEdit", "N", 0)

                                Call FnAssignToDS1(DSTemp, "RealzLstModBy", strUsrID, 0)
                                Call FnAssignToDS1(DSTemp, "RealzLstModDt", strCrtdDt, 0)

                                StrNewXMLD = objthedll.FnXMLInAttrFrmt(dsXml)
                                StrOldDgrd = objthedll.FnXMLInAttrFrmt(DSTemp)

                                dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = StrNewXMLD
                                dsobj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml") = StrOldDgrd

                                dsobj.Tables.Remove("TBLCONTROLDEF")
                                dsobj.Tables.Remove("BRS_tInstrAcctLink")

                                ' Unlike MC, the up-to date rather than ValueDate is passed as the
                                ' posting date.
                                StrLclRet = objdal.FnBRS_sPosting1(strunqid, dsobj.Tables(strTblName).Rows(0)("BrID"), _
                                strBusnDt, strUsrID, dsobj.Tables("TBLCONTROL").Rows(0)("UptoDate"), strMnuID, dsobj.Tables(strTblName).Rows(0)("BRSPrdId"), _
                                dsobj.Tables(strTblName).Rows(0)("BRSAcctID"), StrNewXMLD)


                                ' This failure path has no explicit rollback; TxnFlag is still
                                ' True, so Finally rolls back the transaction opened when the mode
                                ' began.
                                If StrLclRet(0) <> "-1" Then
                                    StrLclRet(0) = "0"
                                    StrErrMsg1 = objthedll.FNReadResource("P037", strlang, "MSG")
                                    StrErrMsgPrm = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrLclRet(1).ToString, StrErrMsg1)
                                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P037", "PROCESS", StrErrMsgPrm, "")
                                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                    Return StrLclRet
                                End If

                                StrRet = objdal.FnBRS_sBillsEntry_Upd(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg), strDpgrpID, AllowOverride)
                                If StrRet(0) <> "-1" Then
                                    TxnFlag = False
                                    objDATxn.FuncRollbackTransaction(strunqid)
                                    StrLclRet(0) = "0"
                                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                    Return StrLclRet
                                Else
                                    TxnFlag = False

                                    Dim StrDelRet() As String
                                    ' The queue entry is deleted in the same transaction, so a
                                    ' failed delete also undoes the posting and the entry update.
                                    StrDelRet = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                                    If StrDelRet(0) <> "-1" Then
                                        objDATxn.FuncRollbackTransaction(strunqid)
                                        StrLclRet(0) = "0"
                                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                        Return StrLclRet
                                    End If


                                    objDATxn.FuncCommitTransaction(strunqid)
                                End If

                                StrLclRet(0) = "-1"
                                ' StrLclRet(1) still holds the text returned by FnBRS_sPosting1,
                                ' which becomes the parameter of P023. The reply carries both P020
                                ' and P023.
                                StrActDispMVals = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrLclRet(1).ToString, objthedll.FNReadResource("P023", strlang, "MSG"))


                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objthedll.FNReadResource("P020", strlang, "MSG"), "")
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P023", "Process", StrActDispMVals, "")
                                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)


                                Return StrLclRet

                            End If

                            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                            '********Taking the New XMl into a DS for Branch Specific *****

                            dsLatest = dsobj.Copy


                            StrOldDgrd = dsLatest.Tables("TBLCONTROL").Rows(0)("DataGrid1")

                            ' FnBRS_sBills_Upd receives the grid XML. On failure it returns status
                            ' "0" without an explicit rollback, leaving that to Finally through
                            ' TxnFlag.
                            StrLclRet = objdal.FnBRS_sBills_Upd(strunqid, StrOldDgrd)
                            If StrLclRet(0) <> "-1" Then
                                StrLclRet(0) = "0"
                                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                Return StrLclRet
                            End If

                            dsnew = objthedll.FnXMLToDS(StrOldDgrd, "")

                            ' This is the same cumulative send-to-edit marking as the MC queue
                            ' path, one row per pass. The key uses DS11 at row ApprInd and the
                            ' up-to date from row 0 of dsobj's first table.
                            For ind = 0 To dsnew.Tables(0).Rows.Count - 1
                                strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + _
                                                            DS11.Tables(0).Rows(ApprInd)("BRSPrdId") + "|" + _
                                                        DS11.Tables(0).Rows(0)("BRSAcctID") + "|" + _
                                                        dsobj.Tables(0).Rows(0)("UptoDate")

                                StrDispFldName = dsnew.Tables(0).Rows(ind)("AccountName") + "|" + _
                                                    dsnew.Tables(0).Rows(ind)("InstrNo") + "|" + _
                                                    dsnew.Tables(0).Rows(ind)("InstrDepDt") + "|" + _
                                                    dsnew.Tables(0).Rows(ind)("InstrAmt") + "|" + _
                                                    dsnew.Tables(0).Rows(ind)("DrawnBnk") + "|" + _
                                                    dsnew.Tables(0).Rows(ind)("DrawnBr")


                                For k = 0 To DSTemp.Tables(0).Rows.Count - 1
                                    StrOldDgrd = Replace(StrOldDgrd, "<NewDataSet>", "")
                                    StrOldDgrd = Replace(StrOldDgrd, "</NewDataSet>", "")
                                Next

                                StrNewXMLD = "<NewDataSet>" + StrOldDgrd + "</NewDataSet>"

                                DSTemp = objthedll.FnXMLToDS(StrNewXMLD, "")

                                Call FnAssignToDS1(DSTemp, "RealzLstApprvdBy", "", ind)
                                Call FnAssignToDS1(DSTemp, "RealzLstApprvdDt", "", ind)


                                Call FnAssignToDS1(DSTemp, "RealzApprove", "N", ind)
                                Call FnAssignToDS1(DSTemp, "RealzReject", "", ind)
                                Call FnAssignToDS1(DSTemp, "RealzSendToEdit", "Y", ind)

                                Call FnAssignToDS1(DSTemp, "RealzLstModBy", strUsrID, ind)
                                Call FnAssignToDS1(DSTemp, "RealzLstModDt", strCrtdDt, ind)

                                StrNewXMLD = objthedll.FnXMLInAttrFrmt(dsXml)
                                StrOldDgrd = objthedll.FnXMLInAttrFrmt(DSTemp)

                                dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = StrNewXMLD
                                dsobj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml") = StrOldDgrd

                            Next
                            '******************

                            '******** Posting the Records *******

                            StrLclRet = objdal.FnBRS_sPosting(strunqid, dsobj.Tables(strTblName).Rows(0)("BrID"), _
                                        strBusnDt, strUsrID, dsobj.Tables("TBLCONTROL").Rows(0)("UptoDate"), strMnuID, _
                                        dsobj.Tables(strTblName).Rows(0)("BRSPrdId"), dsobj.Tables(strTblName).Rows(0)("BRSAcctID"), strxml)

                            ' strxml still holds the DataGrid1 value read after the approval
                            ' stamps, not the send-to-edit grid written in the loop.
                            If StrLclRet(0) <> "-1" Then
                                StrLclRet(0) = "0"
                                StrErrMsg1 = objthedll.FNReadResource("P037", strlang, "MSG")
                                StrErrMsgPrm = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrLclRet(1).ToString, StrErrMsg1)
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P037", "PROCESS", StrErrMsgPrm, "")
                                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                Return StrLclRet
                            End If


                            '******** Begin Transaction Block *******


                            objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                            ' This entry update gets its own begin, commit or rollback, with
                            ' TxnFlag cleared before either outcome.
                            StrRet = objdal.FnBRS_sBillsEntry_Upd(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg), strDpgrpID, AllowOverride)
                            If StrRet(0) <> "-1" Then
                                TxnFlag = False
                                objDATxn.FuncRollbackTransaction(strunqid)
                                StrLclRet(0) = "0"
                                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                Return StrLclRet
                            Else
                                TxnFlag = False
                                objDATxn.FuncCommitTransaction(strunqid)
                            End If
                            '******** End Of Transaction Block *******
                            StrLclRet(0) = "-1"
                            ' The parameter of P023 here is the text that FnBRS_sPosting returned.
                            StrActDispMVals = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrLclRet(1).ToString, objthedll.FNReadResource("P023", strlang, "MSG"))


                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objthedll.FNReadResource("P020", strlang, "MSG"), "")
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P023", "Process", StrActDispMVals, "")
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                            Return StrLclRet

                        ElseIf StrAcPrvSts(0) = "3" Then
                            StrLclRet(0) = "0"
                            ' The P007, V040 and P008 messages are read with the "en-US" culture
                            ' rather than strlang.
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P007", "PROCESS", objthedll.FNReadResource("P007", "en-US", "MSG"), "")

                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet

                        ElseIf StrAcPrvSts(0) = "4" Then
                            StrLclRet(0) = "0"

                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V040", "PROCESS", objthedll.FNReadResource("V040", "en-US", "MSG"), "")

                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                            Return StrLclRet

                        ElseIf StrAcPrvSts(0) = "5" Then
                            StrLclRet(0) = "0"

                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P008", "PROCESS", objthedll.FNReadResource("P008", "en-US", "MSG"), "")

                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                            Return StrLclRet
                        End If
                    Next

                ' R rejects the queue entry of every row, marks both grids as rejected and saves
                ' the entry, all in one transaction opened here.
                Case "R"
                    '******** Initializing Objects *********
                    dsLatest11 = New DataSet

                    '****** Begin Transaction Block *******
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)

                    TxnFlag = True

                    strxml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                    ds1 = objthedll.FnXMLToDS(strxml, "")

                    For RejInd = 0 To ds1.Tables(0).Rows.Count - 1
                        ' The key takes the product from ds1 row RejInd and the account from row
                        ' 0. The first failed reject returns status "0", and because TxnFlag is
                        ' True, Finally rolls back any earlier rejects.
                        strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + _
                                                                        ds1.Tables(0).Rows(RejInd)("BRSPrdId") + "|" + _
                                                                        ds1.Tables(0).Rows(0)("BRSAcctID") + "|" + _
                                                                        dsobj.Tables(0).Rows(0)("UptoDate")

                        StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, StrOprBrId)
                        If StrLclRet(0) <> "-1" Then
                            StrLclRet(0) = "0"
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet
                        End If
                    Next

                    strxml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                    
                    DSTemp11 = objthedll.FnXMLToDS(strxml, "")
                    dtn = DSTemp11.Tables(0).Copy
                    dsLatest11.Tables.Add(dtn)


                    ' Rejection sets approve N, reject Y and send-to-edit N, leaving the approver
                    ' fields as they were.
                    Call FnAssignToDS(dsLatest11, "RealzApprove", "N")
                    Call FnAssignToDS(dsLatest11, "RealzReject", "Y")
                    Call FnAssignToDS(dsLatest11, "RealzSendToEdit", "N")

                    
                    ' Each pass reloads GrdActDet_GrdXml and strips its wrapper, so the result
                    ' matches a single pass. With an empty grid StrOldDgrd is never assigned and
                    ' the next line yields an empty NewDataSet.
                    For k = 0 To DSTemp11.Tables(0).Rows.Count - 1
                        StrOldDgrd = dsobj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml")
                        StrOldDgrd = Replace(StrOldDgrd, "<NewDataSet>", "")
                        StrOldDgrd = Replace(StrOldDgrd, "</NewDataSet>", "")
                    Next

                    strxml = "<NewDataSet>" + StrOldDgrd + "</NewDataSet>"
                    dsnew = objthedll.FnXMLToDS(strxml, "")

                    Call FnAssignToDS(dsnew, "RealzApprove", "N")
                    Call FnAssignToDS(dsnew, "RealzReject", "Y")
                    Call FnAssignToDS(dsnew, "RealzSendToEdit", "N")

                    strxml = objthedll.FnXMLInAttrFrmt(dsLatest11)
                    StrOldDgrd = objthedll.FnXMLInAttrFrmt(dsnew)

                    dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strxml
                    dsobj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml") = StrOldDgrd

                    ' Only TBLCONTROLDEF is removed in this mode, so BRS_tInstrAcctLink stays in
                    ' the saved XML.
                    dsobj.Tables.Remove("TBLCONTROLDEF")

                    strxml = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ' Here ScrXmlSchema is set on objdal, whereas the other modes set it on objbl.
                    objdal.ScrXmlSchema = _ScrXmlSchema

                    ' "-1" appends P004 and commits. Any other status adds no message and falls
                    ' through with TxnFlag True, so Finally rolls back the rejects together with
                    ' the update.
                    StrLclRet = objdal.FnBRS_sBillsEntry_Upd(strunqid, strxml, strDpgrpID, AllowOverride)

                    If StrLclRet(0) = "-1" Then

                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", "en-US", "MSG"), "")

                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                        ' Only element 1 was reassigned above, so element 0 is still "-1" at this
                        ' test.
                        If StrLclRet(0) = "-1" Then
                            '******** Commit Transaction *******
                            objDATxn.FuncCommitTransaction(strunqid)
                            '******** End Of Transaction Block *******
                            TxnFlag = False

                        Else

                            '******** RollBack Transaction *******
                            objDATxn.FuncRollbackTransaction(strunqid)
                            '******** End Of Transaction Block *******
                            TxnFlag = False


                        End If
                    End If


            End Select

            ' Paths reaching here are the MC queue path, R, an A loop that ends without a handled
            ' status, and an unknown mode. Each returns the reserialised screen with accumulated
            ' messages and the last status left in element 0.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            Return StrLclRet

        Catch exp As Exception
            Throw
        Finally
            ' Finally rolls back whenever a path ends with TxnFlag True: an exception, a failed
            ' posting, or an A or R run that never commits. It then closes the connection in every
            ' case.
            If TxnFlag Then objDATxn.FuncRollbackTransaction(strunqid)
            objDATxn.FuncCloseConnection(strunqid)
        End Try

    End Function
End Class
End Namespace
