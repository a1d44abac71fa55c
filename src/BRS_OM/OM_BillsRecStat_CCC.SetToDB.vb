' Saves a bills receivable or payable screen in one of three modes, chosen by strmode: "MC"
' (cancellation), "A" (approval) and "R" (rejection). The screen XML is parsed into the shared
' dsobj dataset; the grid XML held in its TBLCONTROL row is then re-flagged and written back, and
' the result goes through data-layer checks, posting and bills updates, and the unauthorised-entry
' queue in objuna. Database work runs on one connection keyed by strunqid. TxnFlag records whether
' a transaction may still be open, so the Finally block can roll it back before closing the
' connection. Callers get StrLclRet or StrRet: element 0 is a status code and element 1 is the
' screen XML rebuilt with the accumulated messages.
Imports System.Xml
Imports WELNONOFRW.FRW
Imports WELNONO.BRS_BL
Imports System.Math
Imports TTDataAccess.FRW.TTDataAccess
Imports DAL_BRS
Imports DAL_LOANS
Imports WELNONOFRW

Namespace BRS_OM
    Partial Public Class OM_BillsRecStat_CCC
        ''' <summary>
        ''' The status code "-1" means success. "0" means a validation, confirmation or processing
        ''' stop, and "1" means the business-layer record validation failed. Many values are read
        ''' from and written to instance fields (dsobj, colnEntVar, StrErrMsg, TxnFlag, dsnew, ds1,
        ''' strxml, strScrMVal, StrDispFldName), so calls on one instance must not overlap.
        ''' </summary>
        Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String() Implements ITTDLL.FnSetToDB
            'Variable declaration

            Try
                Dim dsold As New DataSet
                Dim idsnew As New System.Data.DataSet
                Dim dtold As DataTable

                Dim i, j As Integer
                ' Queue-write outcome for the cancellation path. It stays "-1" unless an
                ' unauthorised-queue insert or update fails, and it then decides between commit
                ' and rollback.
                Dim strgrpit As String = "-1"
                Dim strStatus(2), strgrpid(2) As String
                Dim stxml1, strmsg As String
                Dim strScrParam As String
                Dim Groupid As String
                Dim inti As Integer
                ' Loads XMLStr into colnEntVar and dsobj. Every later step reads the screen values
                ' from dsobj, including the TBLCONTROL row 0 fields ValueDate, UptoDate, DataGrid1
                ' and GrdActDet_GrdXml.
                FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
                ' The detail table name depends on the menu id. BM3 selects the payable table,
                ' while BM2 and any other menu id select the receivable table. Posting parameters
                ' (BrID, BRSPrdId, BRSAcctID) are later read from row 0 of that table.
                If Me.strMnuID = "BM2" Then
                    strTblName = "BRS_tBillsReceivDet"
                ElseIf Me.strMnuID = "BM3" Then
                    strTblName = "BRS_tBillsPayableDet"
                Else
                    strTblName = "BRS_tBillsReceivDet"
                End If
                ' Opens the connection under strunqid before any data-layer call. The Finally
                ' block closes it on every exit path, including exceptions.
                objDATxn.FuncCreateConnection(Me.strunqid, Me.strconn)
                '***Retriving Group ID
                Groupid = objdal.FnFetchGroupID(strunqid, strScrID)

                Select Case Me.strmode
                    Case "MC"
                        Dim dscan As New DataSet
                        Dim dscancel As New DataSet
                        Dim StrRetCancel(2) As String

                        'Cancellation.

                        objbl.ScrXmlSchema = _ScrXmlSchema
                        ' Rebuilds XMLStr from dsobj after the schema is set on objbl. This
                        ' rebuilt string, not the caller's original, is what FnRecordValdtion
                        ' later validates.
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        objbl.ScrXmlCaption = _ScrXmlCaption

                        Dim strInstno(2) As String
                        Dim strValDate, strvaldateErrStr As String
                        Dim strInstrStat As String
                        ' ValueDate and the grid XML in DataGrid1 both come from the single
                        ' TBLCONTROL row. A missing row or column raises an exception, which the
                        ' Catch block rethrows.
                        strValDate = dsobj.Tables("TBLCONTROL").Rows(0)("ValueDate")
                        stxml1 = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")

                        Dim dsind As New DataSet
                        dsind = objthedll.FnXMLToDS(stxml1, "")
                        ' Each pass overwrites strInstno(0) and strInstrStat. After the loop they
                        ' hold the last grid row's values, and that instrument number is the one
                        ' named in the value-date message.
                        For j = 0 To dsind.Tables(0).Rows.Count - 1
                            strInstno(0) = dsind.Tables(0).Rows(j)("InstrNo")
                            strInstrStat = dsind.Tables(0).Rows(j)("Instrstat")
                        Next
                        ' A "0" result stops the save with message V002, parameterised with the
                        ' instrument number. Element 1 returns the screen XML rather than the bare
                        ' message.
                        StrLclRet = objdal.FnBRS_schkValueDate(strunqid, stxml1, strValDate)
                        If StrLclRet(0) = "0" Then
                            strvaldateErrStr = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("Value Date For Instrument No " & strInstno(0), objthedll.FNReadResource("V002", strlang, "MSG"))
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", strvaldateErrStr, "")
                            StrLclRet(0) = "0"
                            StrLclRet(1) = StrErrMsg
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet
                        End If
                        ' On the first call (AllowOverride False), the method appends confirmation
                        ' P002 and returns "0" without touching the database. The closing ERRMSG
                        ' tag is cut off, a MSGBOXSET block asking for a yes/no box with "no" as
                        ' default focus and event is inserted, and the tag is re-appended. The
                        ' cancellation goes further only when the method is called with
                        ' AllowOverride True.
                        If AllowOverride = False Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P002", "BRExceptions", "Do you want to Confirm", "")
                            StrErrMsg = Replace(StrErrMsg, "</ERRMSG>", "")
                            StrErrMsg = StrErrMsg & "<MSGBOXSET><BTNTYPE>yesno</BTNTYPE><DEFFOCUS>no</DEFFOCUS><DEFEVENT>no</DEFEVENT></MSGBOXSET></ERRMSG>"
                            StrRet(0) = "0"
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrRet
                        End If
                        ' Business-layer validation of the whole record. Any result other than
                        ' "-1" is returned with status "1" and the validator's message text as the
                        ' error.
                        StrLclRet = objbl.FnRecordValdtion(strunqid, XMLStr, Groupid)
                        If StrLclRet(0) <> "-1" Then
                            StrErrMsg = StrLclRet(1)
                            StrLclRet(0) = "1"
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet
                        End If

                        ' Snapshot of the screen dataset, taken before DataGrid1 and the removed
                        ' tables are changed further down. The unauthorised-queue path rebuilds
                        ' its saved screen XML from this copy.
                        dscancel = dsobj.Copy

                        Dim dro As DataRow
                        Dim intloop, intcol As Integer
                        Dim strEditXml As String
                        strxml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                        strScrParam = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                        ' dscan receives a copy of the parsed grid table, because a DataTable can
                        ' belong to only one DataSet. Adding dsold's own table would throw.
                        dsold = objthedll.FnXMLToDS(strxml, "")
                        dtold = dsold.Tables(0).Copy
                        dscan.Tables.Add(dtold)
                        TxnFlag = True

                        ' Element 0 "0" takes the immediate-posting path. In it the cancellation
                        ' is approved as "Auto", posted and saved in one transaction. Any other
                        ' value falls through to queueing the change for later approval.
                        strgrpid = objuna.FnChkApprv(strunqid, strMnuID)
                        If strgrpid(0) = "0" Then
                            Dim strPostXml As String
                            ' FnAssignToDS takes no row index. These flags mark the grid copy as
                            ' approved by "Auto" with the creation date, neither rejected nor sent
                            ' to edit.
                            Call FnAssignToDS(dscan, "RealzLstApprvdBy", "Auto")
                            Call FnAssignToDS(dscan, "RealzLstApprvdDt", strCrtdDt)
                            Call FnAssignToDS(dscan, "RealzApprove", "Y")
                            Call FnAssignToDS(dscan, "RealzReject", "N")
                            Call FnAssignToDS(dscan, "RealzSendToEdit", "N")
                            ' Replace removes every occurrence on its first pass, so the loop
                            ' strips all NewDataSet tags from the grid XML however many rows there
                            ' are. With zero rows nothing is stripped, and the wrapper below adds
                            ' a second root level.
                            For i = 0 To dsold.Tables(0).Rows.Count - 1
                                strScrParam = Replace(strScrParam, "<NewDataSet>", "")
                                strScrParam = Replace(strScrParam, "</NewDataSet>", "")
                            Next
                            ' Re-wrapping under one NewDataSet root turns the stripped fragment
                            ' back into a document that FnXMLToDS can parse.
                            strPostXml = "<NewDataSet>" & strScrParam & "</NewDataSet>"
                            idsnew = objthedll.FnXMLToDS(strPostXml, "")
                            ' FnAssignToDS1 takes a row index, and here only row 0 of the
                            ' account-detail copy is changed: approver cleared, approved Y,
                            ' modified by the current user and date.
                            Call FnAssignToDS1(idsnew, "RealzLstApprvdBy", "", 0)
                            Call FnAssignToDS1(idsnew, "RealzLstApprvdDt", "", 0)
                            Call FnAssignToDS1(idsnew, "RealzApprove", "Y", 0)
                            Call FnAssignToDS1(idsnew, "RealzReject", "N", 0)
                            Call FnAssignToDS1(idsnew, "RealzSendToEdit", "N", 0)
                            Call FnAssignToDS1(idsnew, "RealzLstModBy", strUsrID, 0)
                            Call FnAssignToDS1(idsnew, "RealzLstModDt", strCrtdDt, 0)
                            ' Both grids are converted to attribute-format XML and stored back
                            ' into TBLCONTROL. The posting checks and the posting call receive
                            ' strPostXml, the DataGrid1 form.
                            strPostXml = objthedll.FnXMLInAttrFrmt(dscan)
                            strScrParam = objthedll.FnXMLInAttrFrmt(idsnew)
                            dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strPostXml
                            dsobj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml") = strScrParam
                            ' DataTableCollection.Remove throws ArgumentException when the named
                            ' table is absent. These two tables must therefore exist in the screen
                            ' XML on this path, and they are left out of the XML later sent to the
                            ' bills update.
                            dsobj.Tables.Remove("TBLCONTROLDEF")
                            dsobj.Tables.Remove("BRS_tInstrAcctLink")
                            ' The pre-posting checks run before any transaction begins: posting
                            ' account (V717), status when there is exactly one row (V709),
                            ' repayment account (V716) and distinct cheques. Each returns "0" on
                            ' failure with its own message.
                            StrLclRet = objdal.BRS_schkpostaccount(strunqid, strPostXml)
                            If StrLclRet(0) = "0" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V717", "Process", objthedll.FNReadResource("V717", strlang, "MSG"), "")
                                StrLclRet(0) = "0"
                                StrLclRet(1) = StrErrMsg
                                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                Return StrLclRet
                            End If
                            Dim strcount As String
                            ' Rows.Count is converted to a string, so the status check runs only
                            ' when the grid holds exactly one row. For example, a count of 3
                            ' becomes "3" and skips it.
                            strcount = dsold.Tables(0).Rows.Count
                            If strcount = "1" Then
                                StrLclRet = objdal.FnBRS_schkstatus(strunqid, strPostXml)
                                If StrLclRet(0) = "0" Then
                                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V709", "Process", objthedll.FNReadResource("V709", strlang, "MSG"), "")
                                    StrLclRet(0) = "0"
                                    StrLclRet(1) = StrErrMsg
                                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                    Return StrLclRet
                                End If
                            End If
                            StrLclRet = objdal.BRS_schkrepaccount(strunqid, strPostXml)
                            If StrLclRet(0) = "0" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V716", "Process", objthedll.FNReadResource("V716", strlang, "MSG"), "")
                                StrLclRet(0) = "0"
                                StrLclRet(1) = StrErrMsg
                                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                Return StrLclRet
                            End If
                            StrLclRet = objdal.BRS_sChequedistinct(strunqid, strPostXml)
                            If StrLclRet(0) = "0" Then
                                ' The message id is empty here, and the text comes from the data
                                ' layer's own result element 1.
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "", "Process", StrLclRet(1), "")
                                StrLclRet(0) = "0"
                                StrLclRet(1) = StrErrMsg
                                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                Return StrLclRet
                            End If
                            ' The posting and the bills update below run inside this transaction.
                            ' TxnFlag is already True, so an exception from here on is rolled back
                            ' in Finally.
                            objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.BeginTran)

                            ' BrID, BRSPrdId and BRSAcctID come from row 0 of the detail table
                            ' picked by menu id. The date passed is ValueDate.
                            StrLclRet = objdal.FnBRS_sPosting1(strunqid, dsobj.Tables(strTblName).Rows(0)("BrID"), _
                                                              strBusnDt, strUsrID, _
                                                              dsobj.Tables("TBLCONTROL").Rows(0)("ValueDate"), _
                                                              strMnuID, dsobj.Tables(strTblName).Rows(0)("BRSPrdId"), _
                                                              dsobj.Tables(strTblName).Rows(0)("BRSAcctID"), strPostXml)

                            ' A failed posting is rolled back explicitly. The data layer's result
                            ' text is inserted as the parameter of resource message P037.
                            If StrLclRet(0) <> "-1" Then
                                objDATxn.FuncRollbackTransaction(strunqid)
                                TxnFlag = False
                                StrLclRet(0) = "0"
                                StrErrMsg1 = objthedll.FNReadResource("P037", strlang, "MSG")
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P037", "PROCESS", FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrLclRet(1).ToString, StrErrMsg1), "")
                                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                Return StrLclRet
                            End If
                            ' The posting and the bills update share one transaction, so a
                            ' rollback of the update at 194 also undoes the posting.
                            StrLclRet = objdal.FnBRS_sBillsEntry_Upd(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg), Groupid, AllowOverride)
                            ' TxnFlag is cleared before the rollback or commit, so Finally does
                            ' not roll back a second time.
                            If StrLclRet(0) <> "-1" Then
                                TxnFlag = False
                                objDATxn.FuncRollbackTransaction(strunqid)
                                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                Return StrLclRet
                            Else
                                TxnFlag = False
                                objDATxn.FuncCommitTransaction(strunqid)
                            End If

                            ' Success returns "-1" with message P020.
                            StrLclRet(0) = "-1"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objthedll.FNReadResource("P020", strlang, "MSG"), "")
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                            Return StrLclRet
                        End If

                        ' Queue path. The grid XML comes from the snapshot, and dsnew holds one
                        ' row per instrument to mark as sent to edit.
                        strScrParam = dscancel.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                        dsnew = objthedll.FnXMLToDS(strScrParam, "")
                        For j = 0 To dsnew.Tables(0).Rows.Count - 1
                            ' inti is never assigned and stays 0, so product and account always
                            ' come from row 0 of the snapshot's first table. The key joins the
                            ' screen's evBrID, BRSPrdId, BRSAcctID and UptoDate with "|"; for
                            ' example, branch B1, product P7 and account A3 give "B1|P7|A3|"
                            ' followed by the date.
                            strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + dscancel.Tables(0).Rows(inti)("BRSPrdId") + "|" + dscancel.Tables(0).Rows(0)("BRSAcctID") + "|" + dsobj.Tables("TBLCONTROL").Rows(0)("UptoDate")
                            StrDispFldName = dsnew.Tables(0).Rows(j)("AccountName") + "|" + dsnew.Tables(0).Rows(j)("InstrNo") + "|" + dsnew.Tables(0).Rows(j)("InstrDepDt") + "|" + dsnew.Tables(0).Rows(j)("InstrAmt") + "|" + dsnew.Tables(0).Rows(j)("DrawnBnk") + "|" + dsnew.Tables(0).Rows(j)("DrawnBr")
                            ' Only the first iteration of the outer loop starts from the raw grid
                            ' XML. Later iterations re-wrap and re-parse the attribute-format XML
                            ' that the previous iteration stored in strScrParam, so the row j
                            ' changes accumulate in one dataset.
                            For i = 0 To dsold.Tables(0).Rows.Count - 1
                                strScrParam = Replace(strScrParam, "<NewDataSet>", "")
                                strScrParam = Replace(strScrParam, "</NewDataSet>", "")
                            Next

                            strEditXml = "<NewDataSet>" & strScrParam & "</NewDataSet>"
                            idsnew = objthedll.FnXMLToDS(strEditXml, "")
                            ' Row j is marked not approved and sent to edit (RealzSendToEdit Y),
                            ' with approver and reject cleared and the current user and date
                            ' recorded as last modifier.
                            Call FnAssignToDS1(idsnew, "RealzLstApprvdBy", "", j)
                            Call FnAssignToDS1(idsnew, "RealzLstApprvdDt", "", j)
                            Call FnAssignToDS1(idsnew, "RealzApprove", "N", j)
                            Call FnAssignToDS1(idsnew, "RealzReject", "", j)
                            Call FnAssignToDS1(idsnew, "RealzSendToEdit", "Y", j)
                            Call FnAssignToDS1(idsnew, "RealzLstModBy", strUsrID, j)
                            Call FnAssignToDS1(idsnew, "RealzLstModDt", strCrtdDt, j)
                            ' DataGrid1 gets the unchanged dscan grid on every pass. Only
                            ' GrdActDet_GrdXml carries the sent-to-edit flags.
                            strEditXml = objthedll.FnXMLInAttrFrmt(dscan)
                            strScrParam = objthedll.FnXMLInAttrFrmt(idsnew)
                            dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strEditXml
                            dsobj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml") = strScrParam
                        Next

                        Dim dst As New DataSet
                        Dim dsfetch As New DataSet
                        Dim ds As New DataSet
                        Dim ds2 As New DataSet
                        ' The screen XML saved to the queue is built from the snapshot, not from
                        ' the re-flagged dsobj.
                        strscreenxml = objthedll.FnDSToXML(dscancel)
                        Dim DtTblDet As New DataSet

                        ' The queue write below runs in its own transaction, which is committed or
                        ' rolled back according to strgrpit.
                        objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.BeginTran)
                        TxnFlag = True

                        strxml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                        ds1 = objthedll.FnXMLToDS(strxml, "")

                        ' The key and display string are rebuilt here from row 0 (inti is 0). The
                        ' queue calls use these values, not the ones left over from the loop
                        ' above.
                        strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + dsobj.Tables(0).Rows(inti)("BRSPrdId") + "|" + dsobj.Tables(0).Rows(0)("BRSAcctID") + "|" + dsobj.Tables("TBLCONTROL").Rows(0)("UptoDate")
                        StrDispFldName = ds1.Tables(0).Rows(inti)("AccountName") + "|" + ds1.Tables(0).Rows(inti)("InstrNo") + "|" + ds1.Tables(0).Rows(inti)("InstrDepDt") + "|" + ds1.Tables(0).Rows(inti)("InstrAmt") + "|" + ds1.Tables(0).Rows(inti)("DrawnBnk") + "|" + ds1.Tables(0).Rows(inti)("DrawnBr")
                        ds = objthedll.FnXMLToDS(strscreenxml, "")

                        ' DataGrid1 inside the saved screen XML is re-parsed so its rows can be
                        ' copied into a fresh table named ItemDet.
                        DtTblDet = objthedll.FnXMLToDS(ds.Tables("TBLCONTROL").Rows(0)("DataGrid1"), "")
                        Dim dvsort As New DataView(DtTblDet.Tables(0))
                        Dim dsst As New DataSet
                        dsst.Tables.Add("ItemDet")
                        ' Each row of the grid table's default view is added to ItemDet, and each
                        ' column value is then copied into that row by index. A grid with n rows
                        ' and c columns takes n·c assignments.
                        For intloop = 0 To dvsort.Table.DefaultView.Count - 1
                            dro = dsst.Tables("ItemDet").NewRow
                            dsst.Tables("ItemDet").Rows.Add(dro)
                            For intcol = 0 To dvsort.Table.Columns.Count - 1
                                Call FnAssignToDS1(dsst, dvsort.Table.Columns(intcol).ColumnName, dvsort.Table.DefaultView(intloop)(intcol), intloop)
                            Next
                        Next
                        ' DataGrid1 in the saved screen XML is replaced by the attribute-format
                        ' ItemDet table. The whole dataset is then serialised again as the queue's
                        ' screen XML.
                        ds.Tables("TBLCONTROL").Rows(0)("DataGrid1") = ""
                        ds.Tables("TBLCONTROL").Rows(0)("DataGrid1") = objthedll.FnXMLInAttrFrmt(dsst)
                        strscreenxml = objthedll.FnDSToXML(ds)
                        ' Element 0 "0" from the queue lookup leads to an insert. Any other value
                        ' writes nothing, and the transaction is then committed with message P001.
                        strStatus = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                        If strStatus(0) = "0" Then
                            ' After a successful insert the same entry is also updated with the
                            ' screen XML. A failure of either call sets strgrpit to "0", which
                            ' rolls the queue write back.
                            StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId, StrDispFldName, strUsrID, strCrtdDt, strscreenxml)
                            If StrLclRet(0) <> "-1" Then
                                strgrpit = "0"

                            Else
                                StrLclRet = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId, StrDispFldName, strscreenxml, strUsrID, strCrtdDt)
                            End If
                            If StrLclRet(0) <> "-1" Then
                                strgrpit = "0"

                            End If
                        End If
                        ' TxnFlag is cleared on both branches. Without that, Finally would roll
                        ' back a transaction that was already committed.
                        If strgrpit = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False

                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False

                        End If
                        If strgrpit = "-1" Then
                            ' P001 is read in en-US, not in the session language strlang.
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", _
                                                                                                            "en-US", "MSG"), "")
                        End If

                        ' Element 1 is overwritten again by the common return after the Select,
                        ' which wraps StrErrMsg into the screen XML.
                        StrLclRet(1) = StrErrMsg

                    Case "A"
                        Dim strid1 As New DataSet
                        Dim ds3 As New DataSet
                        Dim imstxml As New DataSet
                        Dim ds2 As New DataSet
                        Dim ds4 As New DataSet
                        Dim StrRetApr(2) As String
                        Dim StrAprRes() As String
                        Dim intRow As Integer
                        Dim strPostMsg, strRealzMsg As String
                        Dim strApprXml, strEdtXml As String

                        ' Approval opens its transaction before the loop. Any return below that
                        ' leaves TxnFlag True is rolled back in Finally.
                        objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.BeginTran)
                        TxnFlag = True
                        strxml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                        imstxml = objthedll.FnXMLToDS(strxml, "")

                        ' One pass per grid row. The key uses that row's BRSPrdId, and the account
                        ' and UptoDate come from row 0 of dsobj.
                        For intRow = 0 To imstxml.Tables(0).Rows.Count - 1
                            strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + dsobj.Tables(0).Rows(intRow)("BRSPrdId") + "|" + dsobj.Tables(0).Rows(0)("BRSAcctID") + "|" + dsobj.Tables("TBLCONTROL").Rows(0)("UptoDate")

                            StrDispFldName = imstxml.Tables(0).Rows(intRow)("AccountName") + "|" + imstxml.Tables(0).Rows(intRow)("InstrNo") + "|" + imstxml.Tables(0).Rows(intRow)("InstrDepDt") + "|" + imstxml.Tables(0).Rows(intRow)("InstrAmt") + "|" + imstxml.Tables(0).Rows(intRow)("DrawnBnk") + "|" + imstxml.Tables(0).Rows(intRow)("DrawnBr")
                            ' The queue approval result picks the branch. "1" continues with
                            ' posting, and "3", "4" and "5" return messages P007, V040 and P008.
                            ' Any other code moves on to the next row, and if the loop ends that
                            ' way the still-open transaction is rolled back in Finally.
                            StrAprRes = objuna.FnApprove(strunqid, strMnuID, strScrMVal, StrOprBrId, strUsrID, strCrtdDt)
                            ' Every path inside this branch returns, so at most the first
                            ' approvable row is processed in one call.
                            If StrAprRes(0) = "1" Then

                                ' Both grid copies (ds4 from DataGrid1 and dsnew from the
                                ' re-wrapped XML) are marked approved by the current user and
                                ' date, then stored back into TBLCONTROL.
                                strxml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                                strScrParam = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                                idsnew = objthedll.FnXMLToDS(strxml, "")
                                dtold = idsnew.Tables(0).Copy
                                ds4.Tables.Add(dtold)
                                Call FnAssignToDS(ds4, "RealzLstApprvdBy", strUsrID)
                                Call FnAssignToDS(ds4, "RealzLstApprvdDt", strCrtdDt)
                                Call FnAssignToDS(ds4, "RealzApprove", "Y")
                                Call FnAssignToDS(ds4, "RealzReject", "N")
                                Call FnAssignToDS(ds4, "RealzSendToEdit", "N")
                                For i = 0 To idsnew.Tables(0).Rows.Count - 1
                                    strScrParam = Replace(strScrParam, "<NewDataSet>", "")
                                    strScrParam = Replace(strScrParam, "</NewDataSet>", "")
                                Next

                                strxml = "<NewDataSet>" & strScrParam & "</NewDataSet>"
                                dsnew = objthedll.FnXMLToDS(strxml, "")
                                Call FnAssignToDS(dsnew, "RealzLstApprvdBy", strUsrID)
                                Call FnAssignToDS(dsnew, "RealzLstApprvdDt", strCrtdDt)
                                Call FnAssignToDS(dsnew, "RealzApprove", "Y")
                                Call FnAssignToDS(dsnew, "RealzReject", "N")
                                Call FnAssignToDS(dsnew, "RealzSendToEdit", "N")
                                strxml = objthedll.FnXMLInAttrFrmt(ds4)
                                strScrParam = objthedll.FnXMLInAttrFrmt(dsnew)
                                dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strxml
                                dsobj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml") = strScrParam
                                strxml = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                                objbl.ScrXmlSchema = _ScrXmlSchema
                                XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                objbl.ScrXmlCaption = _ScrXmlCaption
                                ' ds3 and ds2 are taken after the re-flagging above, so they carry
                                ' the approved values. ds2 owns a copy of the grid table for the
                                ' same single-owner reason as dscan.
                                ds3 = dsobj.Copy
                                strxml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                                strScrParam = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                                dsold = objthedll.FnXMLToDS(strxml, "")
                                dtold = dsold.Tables(0).Copy
                                ds2.Tables.Add(dtold)

                                TxnFlag = True

                                strgrpid = objuna.FnChkApprv(strunqid, strMnuID)

                                ' Here a non-"0" result selects immediate posting, the reverse of
                                ' the cancellation path's test.
                                If strgrpid(0) <> "0" Then
                                    For i = 0 To dsold.Tables(0).Rows.Count - 1
                                        strScrParam = Replace(strScrParam, "<NewDataSet>", "")
                                        strScrParam = Replace(strScrParam, "</NewDataSet>", "")
                                    Next

                                    strApprXml = "<NewDataSet>" & strScrParam & "</NewDataSet>"
                                    idsnew = objthedll.FnXMLToDS(strApprXml, "")
                                    ' Only row 0 of the account-detail copy is updated, with the
                                    ' approver fields cleared and the current user recorded as
                                    ' last modifier.
                                    Call FnAssignToDS1(idsnew, "RealzLstApprvdBy", "", 0)
                                    Call FnAssignToDS1(idsnew, "RealzLstApprvdDt", "", 0)
                                    Call FnAssignToDS1(idsnew, "RealzApprove", "Y", 0)
                                    Call FnAssignToDS1(idsnew, "RealzReject", "N", 0)
                                    Call FnAssignToDS1(idsnew, "RealzSendToEdit", "N", 0)
                                    Call FnAssignToDS1(idsnew, "RealzLstModBy", strUsrID, 0)
                                    Call FnAssignToDS1(idsnew, "RealzLstModDt", strCrtdDt, 0)
                                    strApprXml = objthedll.FnXMLInAttrFrmt(ds2)
                                    strScrParam = objthedll.FnXMLInAttrFrmt(idsnew)
                                    dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strApprXml
                                    dsobj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml") = strScrParam
                                    ' Both removals throw if the table is missing. They must run
                                    ' before the bills-update XML is built from dsobj.
                                    dsobj.Tables.Remove("TBLCONTROLDEF")
                                    dsobj.Tables.Remove("BRS_tInstrAcctLink")

                                    StrLclRet = objdal.FnBRS_sPosting1(strunqid, dsobj.Tables(strTblName).Rows(0)("BrID"), _
                                                          strBusnDt, strUsrID, _
                                                          dsobj.Tables("TBLCONTROL").Rows(0)("ValueDate"), _
                                                          strMnuID, dsobj.Tables(strTblName).Rows(0)("BRSPrdId"), _
                                                          dsobj.Tables(strTblName).Rows(0)("BRSAcctID"), strApprXml)

                                    ' On a failed posting the method returns "0" without an
                                    ' explicit rollback. TxnFlag is still True, so Finally rolls
                                    ' the transaction back.
                                    If StrLclRet(0) <> "-1" Then
                                        StrLclRet(0) = "0"
                                        StrErrMsg1 = objthedll.FNReadResource("P037", strlang, "MSG")
                                        strPostMsg = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrLclRet(1).ToString, StrErrMsg1)
                                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P037", "PROCESS", strPostMsg, "")
                                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                        Return StrLclRet
                                    End If
                                    ' The bills update, the queue deletion and the posting share
                                    ' the open transaction. A failure of either of the first two
                                    ' rolls all of them back explicitly.
                                    StrLclRet = objdal.FnBRS_sBillsEntry_Upd(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg), Groupid, AllowOverride)

                                    If StrLclRet(0) <> "-1" Then
                                        TxnFlag = False
                                        objDATxn.FuncRollbackTransaction(strunqid)
                                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                        Return StrLclRet
                                    Else
                                        TxnFlag = False

                                        ' The approved entry is removed from the unauthorised
                                        ' queue under the same key it was approved with. It must
                                        ' succeed before the commit.
                                        Dim StrRetD() As String = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                                        If StrRetD(0) <> "-1" Then
                                            objDATxn.FuncRollbackTransaction(strunqid)
                                            StrLclRet(0) = "0"
                                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                            Return StrLclRet
                                        End If
                                        objDATxn.FuncCommitTransaction(strunqid)
                                    End If

                                    ' Success returns "-1" with P003, read in en-US.
                                    StrLclRet(0) = "-1"
                                    strMsgID = "P003"
                                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objthedll.FNReadResource(strMsgID, "en-US", "MSG"), "")
                                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                    Return StrLclRet
                                Else
                                    '--- in the case of Manual Approval Code goes here
                                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                    ' The DataGrid1 XML, already flagged as approved, is sent to
                                    ' FnBRS_sBills_Upd. A failure returns "0", and the open
                                    ' transaction is rolled back in Finally.
                                    ds3 = dsobj.Copy
                                    strScrParam = ds3.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                                    StrLclRet = objdal.FnBRS_sBills_Upd(strunqid, strScrParam)
                                    If StrLclRet(0) <> "-1" Then
                                        StrLclRet(0) = "0"
                                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                        Return StrLclRet
                                    End If
                                    dsnew = objthedll.FnXMLToDS(strScrParam, "")

                                    For j = 0 To dsnew.Tables(0).Rows.Count - 1
                                        ' The key is rebuilt from row intRow of the grid dataset
                                        ' and from the UptoDate in dsobj's first table, with the
                                        ' account taken from row 0.
                                        strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + imstxml.Tables(0).Rows(intRow)("BRSPrdId") + "|" + imstxml.Tables(0).Rows(0)("BRSAcctID") + "|" + dsobj.Tables(0).Rows(0)("UptoDate")
                                        StrDispFldName = dsnew.Tables(0).Rows(j)("AccountName") + "|" + dsnew.Tables(0).Rows(j)("InstrNo") + "|" + dsnew.Tables(0).Rows(j)("InstrDepDt") + "|" + dsnew.Tables(0).Rows(j)("InstrAmt") + "|" + dsnew.Tables(0).Rows(j)("DrawnBnk") + "|" + dsnew.Tables(0).Rows(j)("DrawnBr")

                                        '--- Delete all occurrances of <NewDataSet> and </NewDataSet>

                                        For i = 0 To idsnew.Tables(0).Rows.Count - 1
                                            strScrParam = Replace(strScrParam, "<NewDataSet>", "")
                                            strScrParam = Replace(strScrParam, "</NewDataSet>", "")
                                        Next

                                        '--- Create the XML for the new record set

                                        strEdtXml = "<NewDataSet>" & strScrParam & "</NewDataSet>"
                                        ' Each row j is marked sent to edit in the account-detail
                                        ' XML. The previous iteration's attribute-format output is
                                        ' re-parsed, so the changes for earlier rows carry
                                        ' forward.
                                        idsnew = objthedll.FnXMLToDS(strEdtXml, "")

                                        Call FnAssignToDS1(idsnew, "RealzLstApprvdBy", "", j)
                                        Call FnAssignToDS1(idsnew, "RealzLstApprvdDt", "", j)
                                        Call FnAssignToDS1(idsnew, "RealzApprove", "N", j)
                                        Call FnAssignToDS1(idsnew, "RealzReject", "", j)
                                        Call FnAssignToDS1(idsnew, "RealzSendToEdit", "Y", j)
                                        Call FnAssignToDS1(idsnew, "RealzLstModBy", strUsrID, j)
                                        Call FnAssignToDS1(idsnew, "RealzLstModDt", strCrtdDt, j)

                                        '--- Compose the XML in proper format

                                        strEdtXml = objthedll.FnXMLInAttrFrmt(ds2)
                                        strScrParam = objthedll.FnXMLInAttrFrmt(idsnew)

                                        '--- Assigning results to dsobj

                                        dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strEdtXml
                                        dsobj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml") = strScrParam
                                    Next

                                    ' This path calls FnBRS_sPosting, not FnBRS_sPosting1. It
                                    ' passes UptoDate instead of ValueDate, and strxml, which at
                                    ' this point holds the DataGrid1 XML read just after the
                                    ' approval flags were stored.
                                    StrLclRet = objdal.FnBRS_sPosting(strunqid, dsobj.Tables(strTblName).Rows(0)("BrID"), _
                                                                      strBusnDt, strUsrID, _
                                                                      dsobj.Tables("TBLCONTROL").Rows(0)("UptoDate"), _
                                                                      strMnuID, dsobj.Tables(strTblName).Rows(0)("BRSPrdId"), _
                                                                      dsobj.Tables(strTblName).Rows(0)("BRSAcctID"), strxml)

                                    ' A failure returns "0" with P037, and Finally rolls back
                                    ' because TxnFlag is True.
                                    If StrLclRet(0) <> "-1" Then
                                        StrLclRet(0) = "0"
                                        StrErrMsg1 = objthedll.FNReadResource("P037", strlang, "MSG")
                                        strPostMsg = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrLclRet(1).ToString, StrErrMsg1)
                                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P037", "PROCESS", strPostMsg, "")
                                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                        Return StrLclRet
                                    End If

                                    ' The bills update runs after another FuncBeginTransaction
                                    ' call on the same id. It is committed or rolled back
                                    ' explicitly according to its own result.
                                    objDATxn.FuncBeginTransaction(Me.strunqid, DAComCon.UdtTransactionLevel.BeginTran)
                                    StrLclRet = objdal.FnBRS_sBillsEntry_Upd(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg), Groupid, AllowOverride)
                                    If StrLclRet(0) <> "-1" Then
                                        TxnFlag = False
                                        objDATxn.FuncRollbackTransaction(strunqid)
                                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                        Return StrLclRet
                                    Else
                                        TxnFlag = False
                                        objDATxn.FuncCommitTransaction(strunqid)
                                    End If

                                    StrLclRet(0) = "-1"
                                    ' The bills update's result text fills the parameter of P023.
                                    ' P023 is appended after the general success message P020.
                                    strRealzMsg = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrLclRet(1).ToString, objthedll.FNReadResource("P023", strlang, "MSG"))
                                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objthedll.FNReadResource("P020", strlang, "MSG"), "")
                                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P023", "Process", strRealzMsg, "")
                                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                    Return StrLclRet
                                End If
                            End If

                            ' These codes stop the approval with status "0". Their messages are
                            ' read in en-US.
                            If StrAprRes(0) = "3" Then
                                StrLclRet(0) = "0"
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P007", "PROCESS", objthedll.FNReadResource("P007", _
                                                                                                      "en-US", "MSG"), "")
                                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                Return StrLclRet
                            ElseIf StrAprRes(0) = "4" Then
                                StrLclRet(0) = "0"
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V040", "PROCESS", objthedll.FNReadResource("V040", _
                                                                                                      "en-US", "MSG"), "")
                                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                Return StrLclRet
                            ElseIf StrAprRes(0) = "5" Then
                                StrLclRet(0) = "0"
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P008", "PROCESS", objthedll.FNReadResource("P008", _
                                                                                                      "en-US", "MSG"), "")
                                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                Return StrLclRet
                            End If
                        Next

                    Case "R"
                        Dim dsrj As New DataSet
                        Dim intCntr As Integer
                        ' Rejection opens its transaction first. An early return after a failed
                        ' queue rejection leaves TxnFlag True, so Finally rolls back any rows
                        ' already rejected.
                        objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.BeginTran)

                        TxnFlag = True

                        strxml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                        ds1 = objthedll.FnXMLToDS(strxml, "")
                        ' Each grid row is rejected in the queue under a key built from that row's
                        ' BRSPrdId, row 0's BRSAcctID, and UptoDate from dsobj's first table.
                        For intCntr = 0 To ds1.Tables(0).Rows.Count - 1
                            strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + ds1.Tables(0).Rows(intCntr)("BRSPrdId") + "|" + ds1.Tables(0).Rows(0)("BRSAcctID") + "|" + dsobj.Tables(0).Rows(0)("UptoDate")
                            StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, StrOprBrId)
                            If StrLclRet(0) <> "-1" Then
                                StrLclRet(0) = "0"
                                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                Return StrLclRet
                            End If
                        Next
                        strxml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                        idsnew = objthedll.FnXMLToDS(strxml, "")
                        dtold = idsnew.Tables(0).Copy
                        dsrj.Tables.Add(dtold)

                        ' The grid copy is marked rejected: approve N, reject Y, not sent to edit.
                        Call FnAssignToDS(dsrj, "RealzApprove", "N")
                        Call FnAssignToDS(dsrj, "RealzReject", "Y")
                        Call FnAssignToDS(dsrj, "RealzSendToEdit", "N")

                        ' The account grid XML is taken once from GrdActDet_GrdXml and wrapped
                        ' under one NewDataSet root at 535.
                        For i = 0 To idsnew.Tables(0).Rows.Count - 1
                            ' The account-detail XML is read fresh from GrdActDet_GrdXml on each
                            ' pass and stripped of its NewDataSet tags. The final value is the
                            ' same whatever the row count, as long as there is at least one row.
                            strScrParam = dsobj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml")
                            strScrParam = Replace(strScrParam, "<NewDataSet>", "")
                            strScrParam = Replace(strScrParam, "</NewDataSet>", "")
                        Next
                        strxml = "<NewDataSet>" & strScrParam & "</NewDataSet>"
                        dsnew = objthedll.FnXMLToDS(strxml, "")
                        Call FnAssignToDS(dsnew, "RealzApprove", "N")
                        Call FnAssignToDS(dsnew, "RealzReject", "Y")
                        Call FnAssignToDS(dsnew, "RealzSendToEdit", "N")
                        strxml = objthedll.FnXMLInAttrFrmt(dsrj)
                        strScrParam = objthedll.FnXMLInAttrFrmt(dsnew)
                        dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strxml
                        dsobj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml") = strScrParam
                        ' Only TBLCONTROLDEF is removed on this path. It must exist, or Remove
                        ' throws.
                        dsobj.Tables.Remove("TBLCONTROLDEF")

                        strxml = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        ' On success the rejection commits with P004. On failure no commit or
                        ' rollback happens here; TxnFlag stays True and Finally rolls back, and
                        ' the method returns the update's own status code.
                        StrLclRet = objdal.FnBRS_sBillsEntry_Upd(strunqid, strxml, Groupid, AllowOverride)
                        If StrLclRet(0) = "-1" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", _
                                                                                                   "en-US", "MSG"), "")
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
                ' Common exit for modes that do not return early, and for unknown modes, which
                ' skip the Select entirely. The status code is whatever StrLclRet(0) last held.
                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                Return StrLclRet


            Catch ex As Exception
                ' Rethrows with the original stack trace. Cleanup is left to Finally.
                Throw
            Finally

                ' Rolls back only when a path left TxnFlag True. Paths that commit or roll back
                ' themselves clear it first.
                If TxnFlag Then
                    objDATxn.FuncRollbackTransaction(strunqid)
                End If
                ' Runs on every exit, so the connection opened at the start is always closed.
                objDATxn.FuncCloseConnection(strunqid)

            End Try
        End Function
    End Class
End Namespace
