' Saves a bills screen submission to the database, picking its path from strmode. Mode MC
' validates the record and then either posts it at once, when FnChkApprv returns 0, or queues one
' record for authorization. Mode A approves queued rows and then posts and updates the entries.
' Mode R rejects queued rows and writes rejection flags. Every path first fills shared class state
' (dsobj, colnEntVar, strmode, strMnuID) through FnAssgnEvToStr, then rewrites the DataGrid1 and
' GrdActDet_GrdXml columns of the TBLCONTROL row with flag-stamped grid XML before the data layer
' reads dsobj; the result is a two-element array whose element 0 is -1 on success.
Imports System.Data.OleDb
Imports System.Math
Imports System.Resources
Imports WELNONOFRW
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.BRS_OM
Imports TTDataAccess.FRW.TTDataAccess

Namespace BRS_OM
Partial Public Class OM_BillsRecStat_EMP

    ''' <summary>
    ''' XMLStr is the screen XML parsed into dsobj; AllowOverride False stops mode MC at a yes/no
    ''' confirmation, and it is passed on to FnBRS_sBillsEntry_Upd. Element 1 of the returned array
    ''' always carries the reserialized screen with appended messages. On failure element 0 is "0",
    ''' or "1" for a failed record validation. Exceptions are rethrown after the Finally block has
    ''' run.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        ' Declared outside the Try so each Select branch can share it; it holds grid XML that is
        ' unwrapped, rewrapped and finally replaced by attribute-format output.
        Dim GrdActDet_GrdXml As String
        Try
            ' Nwds holds the parsed grid and dsIns the working copy whose rows receive the
            ' approval flags.
            Dim Nwds As New DataSet
            Dim dsIns As New DataSet
            Dim dtTmp As DataTable
            Dim strNwXml As String
            ' Stays "-1" unless a queue insert or update fails; in mode MC it decides between
            ' commit and rollback of the queue write.
            Dim strTxnChrgFlg As String = "-1"
            Dim strMsg As String
            Dim j As Integer, k As Integer
            ' Upper bound 2 gives three slots, but both arrays are replaced wholesale by the
            ' objuna calls that fill them.
            Dim arrStrFormn(2) As String
            Dim arrStrApprv(2) As String

            ' Must run before anything else: it parses XMLStr into colnEntVar and dsobj, and every
            ' later step reads the dsobj tables it creates.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)

            'Assign tblName based upon the menuID
            If strMnuID = "BM2" Then
                strTblName = "BRS_tBillsReceivDet"
            ElseIf strMnuID = "BM3" Then
                strTblName = "BRS_tBillsPayableDet"
            Else
                strTblName = "BRS_tBillsReceivDet"
            End If

            ' The connection is keyed by strunqid; every data and transaction call below passes
            ' the same key, and the Finally block closes it on every exit.
            objDATxn.FuncCreateConnection(strunqid, strconn)
            Dim strGroupID As String
            ' The group ID is passed to both record validation and the bills entry update.
            strGroupID = objdal.FnFetchGroupID(strunqid, strScrID)
            ' Any mode other than MC, A or R skips every branch and reaches the common exit, which
            ' overwrites only element 1 of StrLclRet.
            Select Case strmode
                Case "MC"
                    Dim OrgDs As DataSet = New DataSet
                    Dim ModDs As DataSet = New DataSet
                    Dim arrStrCmnt(2) As String
                    Dim strInstrVal2 As String
                    Dim i As Integer


                    ' XMLStr is rebuilt from dsobj between setting schema and caption, so the
                    ' validation below sees the parsed state rather than the raw input.
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, strErrMsg)
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    'Perform Record Validation
                    If AllowOverride = False Then
                        strErrMsg = objxmlmsg.FuncAppendMessage(strErrMsg, "P002", "BRExceptions", "Do you want to Confirm", String.Empty)
                        ' Every closing ERRMSG tag is stripped, then one is appended after
                        ' MSGBOXSET, so the yes/no settings end up nested inside the message
                        ' block.
                        strErrMsg = Replace(strErrMsg, "</ERRMSG>", "")
                        strErrMsg = strErrMsg + "<MSGBOXSET><BTNTYPE>yesno</BTNTYPE><DEFFOCUS>no</DEFFOCUS><DEFEVENT>no</DEFEVENT></MSGBOXSET></ERRMSG>"
                        StrRet(0) = "0"
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, strErrMsg)
                        Return StrRet
                    End If
                    ' A validation status other than "-1" is reported as status "1", with the
                    ' validator's own message as the appended text.
                    StrLclRet = objbl.FnRecordValdtion(strunqid, XMLStr, strGroupID)
                    If StrLclRet(0) <> "-1" Then
                        strErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, strErrMsg)
                        Return StrLclRet
                    End If

                    ' Snapshot taken before any flag is stamped; the queue path later builds its
                    ' stored screen XML from this copy.
                    ModDs = dsobj.Copy
                    strxml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                    GrdActDet_GrdXml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                    Nwds = objthedll.FnXMLToDS(strxml, "")
                    ' The table is copied because a DataTable that already belongs to one DataSet
                    ' cannot be added to another.
                    dtTmp = Nwds.Tables(0).Copy
                    OrgDs.Tables.Add(dtTmp)

                    ' From here on, leaving the function while TxnFlag is True makes the Finally
                    ' block call FuncRollbackTransaction.
                    TxnFlag = True
                    'Checking for Approval option in the ScrGeninfo table -Biginng

                    arrStrApprv = objuna.FnChkApprv(strunqid, strMnuID)
                    If arrStrApprv(0) = "0" Then
                        ' OrgDs is stamped with "Auto" as approver, while the GrdActDet_GrdXml
                        ' copy below keeps the approver fields blank and records the modifier
                        ' instead.
                        FnAssignToDS(OrgDs, "RealzLstApprvdBy", "Auto")
                        FnAssignToDS(OrgDs, "RealzLstApprvdDt", strCrtdDt)
                        FnAssignToDS(OrgDs, "RealzApprove", "Y")
                        FnAssignToDS(OrgDs, "RealzReject", "N")
                        FnAssignToDS(OrgDs, "RealzSendToEdit", "N")

                        ' Replace removes every occurrence on the first pass, so later passes
                        ' change nothing. With zero grid rows the body never runs and the original
                        ' wrapper tags stay inside the new wrapper.
                        For i = 0 To Nwds.Tables(0).Rows.Count - 1
                            'Removes the <NewDataSet> & </NewDataSet>
                            GrdActDet_GrdXml = Replace(GrdActDet_GrdXml, "<NewDataSet>", "")
                            GrdActDet_GrdXml = Replace(GrdActDet_GrdXml, "</NewDataSet>", "")
                        Next
                        ' Example: "<NewDataSet><Table A/><Table B/></NewDataSet>" becomes "<Table
                        ' A/><Table B/>" and is wrapped once again here before reparsing.
                        strNwXml = "<NewDataSet>" & GrdActDet_GrdXml & "</NewDataSet>"
                        dsIns = objthedll.FnXMLToDS(strNwXml, "")

                        ' The last argument of FnAssignToDS1 is the row position, so only row 0 of
                        ' dsIns receives these values.
                        FnAssignToDS1(dsIns, "RealzLstApprvdBy", "", 0)
                        FnAssignToDS1(dsIns, "RealzLstApprvdDt", "", 0)
                        FnAssignToDS1(dsIns, "RealzApprove", "Y", 0)
                        FnAssignToDS1(dsIns, "RealzReject", "N", 0)
                        FnAssignToDS1(dsIns, "RealzSendToEdit", "N", 0)
                        FnAssignToDS1(dsIns, "RealzLstModBy", strUsrID, 0)
                        FnAssignToDS1(dsIns, "RealzLstModDt", strCrtdDt, 0)

                        ' strNwXml now holds the attribute-format grid from OrgDs, and that string
                        ' is what the account checks and the posting receive.
                        strNwXml = objthedll.FnXMLInAttrFrmt(OrgDs)
                        GrdActDet_GrdXml = objthedll.FnXMLInAttrFrmt(dsIns)

                        dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strNwXml
                        dsobj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml") = GrdActDet_GrdXml
                        ' Both tables are dropped before any later serialization;
                        ' DataTableCollection.Remove by name throws ArgumentException when the
                        ' table is absent, and the Catch rethrows it.
                        dsobj.Tables.Remove("TBLCONTROLDEF")
                        dsobj.Tables.Remove("BRS_tInstrAcctLink")

                        ' Three checks run in this order before any transaction is opened: posting
                        ' account, status (single-row grids only) and report account. A "0" from
                        ' any of them returns status "0" with its resource message.
                        StrLclRet = objdal.BRS_schkpostaccount_EMP(strunqid, strNwXml)
                        If StrLclRet(0) = "0" Then
                            'Account has no arithematic condition to update
                            strErrMsg = objxmlmsg.FuncAppendMessage(strErrMsg, "V717", "Process", objthedll.FNReadResource("V717", strlang, "MSG"), String.Empty)
                            StrLclRet(0) = "0"
                            StrLclRet(1) = strErrMsg
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, strErrMsg)
                            Return StrLclRet
                        End If

                        ' The integer row count is converted to a string, so the status check runs
                        ' only for exactly one grid row; with three rows the value is "3" and the
                        ' check is skipped.
                        strInstrVal2 = Nwds.Tables(0).Rows.Count
                        If strInstrVal2 = "1" Then
                            StrLclRet = objdal.FnBRS_schkstatus(strunqid, strNwXml)
                            If StrLclRet(0) = "0" Then
                                'Conformation status have posted only the respective txns posted can be modified
                                strErrMsg = objxmlmsg.FuncAppendMessage(strErrMsg, "V709", "Process", objthedll.FNReadResource("V709", strlang, "MSG"), String.Empty)
                                StrLclRet(0) = "0"
                                StrLclRet(1) = strErrMsg
                                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, strErrMsg)
                                Return StrLclRet
                            End If
                        End If

                        StrLclRet = objdal.BRS_schkrepaccount(strunqid, strNwXml)
                        If StrLclRet(0) = "0" Then
                            'Account has no report, Repricing or Folio or Interest Type Mapped for the Date
                            strErrMsg = objxmlmsg.FuncAppendMessage(strErrMsg, "V716", "Process", objthedll.FNReadResource("V716", strlang, "MSG"), String.Empty)
                            StrLclRet(0) = "0"
                            StrLclRet(1) = strErrMsg
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, strErrMsg)
                            Return StrLclRet
                        End If
                        ' The transaction covers only the posting call, which takes branch,
                        ' product, account and value date from row 0 of the chosen table and
                        ' UptoDate from TBLCONTROL.
                        objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)

                        StrLclRet = objdal.FnBRS_sPosting1(strunqid, dsobj.Tables(strTblName).Rows(0).Item("BrID"), strBusnDt, strUsrID, dsobj.Tables("TBLCONTROL").Rows(0)("UptoDate"), strMnuID, dsobj.Tables(strTblName).Rows(0).Item("BRSPrdId"), dsobj.Tables(strTblName).Rows(0).Item("BRSAcctID"), dsobj.Tables(strTblName).Rows(0).Item("Valuedate"), strNwXml)
                        ' On a failed post the transaction is rolled back here, and the posting's
                        ' own element 1 is merged into the P037 resource text by FnAssgnMsgParam.
                        If StrLclRet(0) <> "-1" Then
                            'PostExceptionHandler
                            objDATxn.FuncRollbackTransaction(strunqid)
                            StrLclRet(0) = "0"
                            strErrMsg1 = objthedll.FNReadResource("P037", strlang, "MSG")
                            strMsg = clsXMLMessage.FnAssgnMsgParam(StrLclRet(1).ToString(), strErrMsg1)
                            strErrMsg = objxmlmsg.FuncAppendMessage(strErrMsg, "P037", "PROCESS", strMsg, String.Empty)
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, strErrMsg)
                            Return StrLclRet
                        Else
                            ' After the commit the branch returns status "-1" with the P001
                            ' message.
                            objDATxn.FuncCommitTransaction(strunqid)
                        End If

                        StrLclRet(0) = "-1"
                        strErrMsg = objxmlmsg.FuncAppendMessage(strErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strlang, "MSG"), String.Empty)
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, strErrMsg)
                        Return StrLclRet

                    End If

                    ' Queue path for a non-"0" approval setting: the grid is reparsed from the
                    ' ModDs snapshot, not from the current dsobj.
                    GrdActDet_GrdXml = ModDs.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                    dsnew = objthedll.FnXMLToDS(GrdActDet_GrdXml, "")

                    ' The variable i is still 0 here, because the only loop that advances it
                    ' belongs to the auto-approve branch, and that branch always returns.
                    For k = 0 To dsnew.Tables(0).Rows.Count - 1
                        ' The key is joined with "|" in this order: branch entity value, product,
                        ' account, UptoDate. For example "10", "P1", "77" and "U" give
                        ' "10|P1|77|U".
                        strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + ModDs.Tables(0).Rows(i).Item("BRSPrdId") + "|" + ModDs.Tables(0).Rows(0).Item("BRSAcctID") + "|" + dsobj.Tables("TBLCONTROL").Rows(0)("UptoDate")
                        ' The display text joins six grid columns with "|" in the order account
                        ' name, instrument number, deposit date, amount, drawn bank and drawn
                        ' branch.
                        StrDispFldName = dsnew.Tables(0).Rows(k).Item("AccountName") + "|" + dsnew.Tables(0).Rows(k).Item("InstrNo") + "|" + dsnew.Tables(0).Rows(k).Item("InstrDepDt") + "|" + dsnew.Tables(0).Rows(k).Item("InstrAmt") + "|" + dsnew.Tables(0).Rows(k).Item("DrawnBnk") + "|" + dsnew.Tables(0).Rows(k).Item("DrawnBr")

                        For j = 0 To Nwds.Tables(0).Rows.Count - 1
                            'Removes the <NewDataSet> & </NewDataSet>
                            GrdActDet_GrdXml = Replace(GrdActDet_GrdXml, "<NewDataSet>", "")
                            GrdActDet_GrdXml = Replace(GrdActDet_GrdXml, "</NewDataSet>", "")
                        Next
                        strNwXml = "<NewDataSet>" & GrdActDet_GrdXml & "</NewDataSet>"
                        dsIns = objthedll.FnXMLToDS(strNwXml, "")

                        ' Row k is marked as not approved and sent to edit. Each pass reparses the
                        ' previous pass's output, so flags set on earlier rows carry forward.
                        FnAssignToDS1(dsIns, "RealzLstApprvdBy", "", k)
                        FnAssignToDS1(dsIns, "RealzLstApprvdDt", "", k)
                        FnAssignToDS1(dsIns, "RealzApprove", "N", k)
                        FnAssignToDS1(dsIns, "RealzReject", "", k)
                        FnAssignToDS1(dsIns, "RealzSendToEdit", "Y", k)
                        FnAssignToDS1(dsIns, "RealzLstModBy", strUsrID, k)
                        FnAssignToDS1(dsIns, "RealzLstModDt", strCrtdDt, k)

                        ' OrgDs gets no flags on this path, so DataGrid1 is set to the unmodified
                        ' grid on every pass.
                        strNwXml = objthedll.FnXMLInAttrFrmt(OrgDs)
                        GrdActDet_GrdXml = objthedll.FnXMLInAttrFrmt(dsIns)

                        dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strNwXml
                        dsobj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml") = GrdActDet_GrdXml
                    Next
                    Dim dsInst As DataSet
                    Dim dsglinfo As New DataSet
                    Dim CheckDs As New DataSet
                    Dim dsAuthUnAuth As New DataSet
                    Dim SCrDs As New DataSet
                    Dim dv As DataView
                    Dim dr As DataRow

                    ' The queued screen XML comes from the ModDs snapshot, so it does not carry
                    ' the GrdActDet_GrdXml written into dsobj by the loop above.
                    strscreenxml = objthedll.FnDSToXML(ModDs)
                    Dim DsTemp As New DataSet

                    ' The queue write runs in its own transaction, and TxnFlag True keeps the
                    ' Finally rollback armed until the commit below.
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True

                    strxml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") 'Grid data 
                    ds1 = objthedll.FnXMLToDS(strxml, "")

                    ' Recomputed with i at 0, so the queued record is keyed and labelled by the
                    ' first grid row, whatever the loop above assigned.
                    strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + dsobj.Tables(0).Rows(i).Item("BRSPrdId") + "|" + dsobj.Tables(0).Rows(0).Item("BRSAcctID") + "|" + dsobj.Tables("TBLCONTROL").Rows(0)("UptoDate")
                    StrDispFldName = ds1.Tables(0).Rows(i).Item("AccountName") + "|" + ds1.Tables(0).Rows(i).Item("InstrNo") + "|" + ds1.Tables(0).Rows(i).Item("InstrDepDt") + "|" + ds1.Tables(0).Rows(i).Item("InstrAmt") + "|" + ds1.Tables(0).Rows(i).Item("DrawnBnk") + "|" + ds1.Tables(0).Rows(i).Item("DrawnBr")

                    'create instrumentwise dataset and send to unauth
                    dsAuthUnAuth = objthedll.FnXMLToDS(strscreenxml, "")
                    ' DsTemp holds the grid rows of the snapshot; the new ItemDet table starts
                    ' with no columns and gets its values by column name, row by row.
                    DsTemp = objthedll.FnXMLToDS(dsAuthUnAuth.Tables("TBLCONTROL").Rows(0)("DataGrid1"), "")
                    dv = New DataView(DsTemp.Tables(0))
                    dsInst = New DataSet
                    dsInst.Tables.Add("ItemDet")
                    ' The table's DefaultView has no filter, so it counts every row of DsTemp;
                    ' each cell is copied into the matching row i of ItemDet.
                    For i = 0 To dv.Table.DefaultView.Count - 1
                        dr = dsInst.Tables("ItemDet").NewRow
                        dsInst.Tables("ItemDet").Rows.Add(dr)
                        For j = 0 To dv.Table.Columns.Count - 1
                            FnAssignToDS1(dsInst, dv.Table.Columns(j).ColumnName, dv.Table.DefaultView(i).Item(j), i)
                        Next
                    Next
                    ' In the queued copy, DataGrid1 ends up as the attribute-format ItemDet table
                    ' instead of the original grid XML.
                    dsAuthUnAuth.Tables("TBLCONTROL").Rows(0)("DataGrid1") = ""
                    dsAuthUnAuth.Tables("TBLCONTROL").Rows(0)("DataGrid1") = objthedll.FnXMLInAttrFrmt(dsInst)
                    strscreenxml = objthedll.FnDSToXML(dsAuthUnAuth)
                    ' Writing happens only when FnFetchFrmUnAuth returns "0"; for any other value
                    ' nothing is written, the flag stays "-1", and the empty transaction is
                    ' committed with P001 reported.
                    arrStrFormn = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                    If arrStrFormn(0) = "0" Then
                        ' A failed insert sets the flag to "0". A successful insert ("-1") is
                        ' followed by FnUpdateUnAuth for the same key, and a failed update also
                        ' sets the flag to "0".
                        StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId, StrDispFldName, strUsrID, strCrtdDt, strscreenxml)
                        If StrLclRet(0) <> "-1" Then
                            strTxnChrgFlg = "0"
                        Else
                            StrLclRet = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId, StrDispFldName, strscreenxml, strUsrID, strCrtdDt)
                            If StrLclRet(0) <> "-1" Then
                                strTxnChrgFlg = "0"
                            End If
                        End If
                    End If

                    ' Commit clears TxnFlag so the Finally block does not roll back again; after a
                    ' rollback TxnFlag stays True and the Finally block calls
                    ' FuncRollbackTransaction once more.
                    If strTxnChrgFlg = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = True
                    End If
                    If strTxnChrgFlg = "-1" Then
                        ' The success text is read for the fixed culture en-US rather than
                        ' strlang.
                        strErrMsg = objxmlmsg.FuncAppendMessage(strErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", "en-US", "MSG"), String.Empty)
                    End If
                    ' Element 1 is overwritten at the common exit. Element 0 is whatever the last
                    ' call returned: "-1" from validation or the queue writes on success,
                    ' otherwise the failing call's code.
                    StrLclRet(1) = strErrMsg
                Case "A"
                    Dim i As Integer
                    Dim OrgDss As DataSet = New DataSet
                    Dim ModDss As DataSet = New DataSet
                    Dim dsTemp1 As New DataSet
                    Dim OrgDs1 As New DataSet
                    Dim NewDs2 As New DataSet
                    Dim arrStrCmnt(2) As String
                    Dim strxml1 As String
                    Dim arrStrDelU() As String

                    ' The single transaction opened here covers the whole approval loop; every
                    ' early return leaves TxnFlag True, so the Finally block rolls it back.
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True

                    'create instrumentwise dataset and send to unauth
                    strxml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") 'Grid data 
                    dsTemp1 = objthedll.FnXMLToDS(strxml, "")
                    ' Rows whose FnApprove result is not 1, 3, 4 or 5 are skipped. Each of those
                    ' four results ends in a Return, so at most one row is acted on per call.
                    For i = 0 To dsTemp1.Tables(0).Rows.Count - 1
                        ' The product comes from row i of dsobj's first table, while the account
                        ' always comes from row 0 and UptoDate from TBLCONTROL.
                        strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + dsobj.Tables(0).Rows(i).Item("BRSPrdId") + "|" + dsobj.Tables(0).Rows(0).Item("BRSAcctID") + "|" + dsobj.Tables("TBLCONTROL").Rows(0)("UptoDate")
                        StrDispFldName = dsTemp1.Tables(0).Rows(i).Item("AccountName") + "|" + dsTemp1.Tables(0).Rows(i).Item("InstrNo") + "|" + dsTemp1.Tables(0).Rows(i).Item("InstrDepDt") + "|" + dsTemp1.Tables(0).Rows(i).Item("InstrAmt") + "|" + dsTemp1.Tables(0).Rows(i).Item("DrawnBnk") + "|" + dsTemp1.Tables(0).Rows(i).Item("DrawnBr")
                        ' FnApprove is keyed only by menu, key value and operating branch; the
                        ' display text built above is not passed to it.
                        arrStrApprv = objuna.FnApprove(strunqid, strMnuID, strScrMVal, StrOprBrId, strUsrID, strCrtdDt)

                        ' NewDs2 is created once outside the loop; it is safe to add the table
                        ' here because this branch returns before the loop can reach it again.
                        If arrStrApprv(0) = "1" Then
                            strxml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                            GrdActDet_GrdXml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                            dsIns = objthedll.FnXMLToDS(strxml, "")
                            dtTmp = dsIns.Tables(0).Copy
                            NewDs2.Tables.Add(dtTmp)

                            ' Unlike the auto path of mode MC, the approver recorded here is the
                            ' current user rather than "Auto".
                            FnAssignToDS(NewDs2, "RealzLstApprvdBy", strUsrID)
                            FnAssignToDS(NewDs2, "RealzLstApprvdDt", strCrtdDt)
                            FnAssignToDS(NewDs2, "RealzApprove", "Y")
                            FnAssignToDS(NewDs2, "RealzReject", "N")
                            FnAssignToDS(NewDs2, "RealzSendToEdit", "N")

                            ' The Replace passes only strip the wrapper once, as in mode MC; dsnew
                            ' is the unwrapped-and-rewrapped element copy.
                            For j = 0 To dsIns.Tables(0).Rows.Count - 1
                                'Removes the <NewDataSet> & </NewDataSet>
                                GrdActDet_GrdXml = Replace(GrdActDet_GrdXml, "<NewDataSet>", "")
                                GrdActDet_GrdXml = Replace(GrdActDet_GrdXml, "</NewDataSet>", "")
                            Next
                            strxml = "<NewDataSet>" & GrdActDet_GrdXml & "</NewDataSet>"
                            dsnew = objthedll.FnXMLToDS(strxml, "")

                            ' FnAssignToDS takes no row position, unlike FnAssignToDS1.
                            FnAssignToDS(dsnew, "RealzLstApprvdBy", strUsrID)
                            FnAssignToDS(dsnew, "RealzLstApprvdDt", strCrtdDt)
                            FnAssignToDS(dsnew, "RealzApprove", "Y")
                            FnAssignToDS(dsnew, "RealzReject", "N")
                            FnAssignToDS(dsnew, "RealzSendToEdit", "N")

                            ' The grid written back to DataGrid1 is the stamped NewDs2, so the
                            ' reparse below picks up the approval flags.
                            strxml = objthedll.FnXMLInAttrFrmt(NewDs2)
                            GrdActDet_GrdXml = objthedll.FnXMLInAttrFrmt(dsnew)

                            dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strxml
                            dsobj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml") = GrdActDet_GrdXml

                            'Changing the MakerID,Maker Date and Approving Date to Maker at Autoauthorization
                            strxml = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, strErrMsg)

                            ' XMLStr and OrgDss are refreshed from dsobj after the write-back;
                            ' OrgDs1 then receives a copy of the stamped grid table.
                            objbl.ScrXmlSchema = _ScrXmlSchema
                            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, strErrMsg)
                            objbl.ScrXmlCaption = _ScrXmlCaption
                            OrgDss = dsobj.Copy
                            strxml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                            GrdActDet_GrdXml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                            ' Nwds now reflects the stamped grid; its row count drives the unwrap
                            ' loop below.
                            Nwds = objthedll.FnXMLToDS(strxml, "")
                            dtTmp = Nwds.Tables(0).Copy
                            OrgDs1.Tables.Add(dtTmp)

                            TxnFlag = True

                            ' Approval setting is read again here: non-"0" posts through
                            ' FnBRS_sPosting1 and deletes the queued record, while "0" (per the
                            ' comment below) takes the FnBRS_sBills_Upd and FnBRS_sPosting route.
                            arrStrApprv = objuna.FnChkApprv(strunqid, strMnuID)
                            If arrStrApprv(0) <> "0" Then

                                For j = 0 To Nwds.Tables(0).Rows.Count - 1
                                    'Removes the <NewDataSet> & </NewDataSet>
                                    GrdActDet_GrdXml = Replace(GrdActDet_GrdXml, "<NewDataSet>", "")
                                    GrdActDet_GrdXml = Replace(GrdActDet_GrdXml, "</NewDataSet>", "")
                                Next
                                strNwXml = "<NewDataSet>" & GrdActDet_GrdXml & "</NewDataSet>"
                                dsIns = objthedll.FnXMLToDS(strNwXml, "")

                                FnAssignToDS1(dsIns, "RealzLstApprvdBy", "", 0)
                                FnAssignToDS1(dsIns, "RealzLstApprvdDt", "", 0)
                                FnAssignToDS1(dsIns, "RealzApprove", "Y", 0)
                                FnAssignToDS1(dsIns, "RealzReject", "N", 0)
                                FnAssignToDS1(dsIns, "RealzSendToEdit", "N", 0)
                                FnAssignToDS1(dsIns, "RealzLstModBy", strUsrID, 0)
                                FnAssignToDS1(dsIns, "RealzLstModDt", strCrtdDt, 0)

                                strNwXml = objthedll.FnXMLInAttrFrmt(OrgDs1)
                                GrdActDet_GrdXml = objthedll.FnXMLInAttrFrmt(dsIns)

                                dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strNwXml
                                dsobj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml") = GrdActDet_GrdXml
                                ' Same table removal as mode MC, done before posting so every
                                ' later serialization of dsobj omits them.
                                dsobj.Tables.Remove("TBLCONTROLDEF")
                                dsobj.Tables.Remove("BRS_tInstrAcctLink")
                                ' This runs inside the transaction opened at the start of mode A;
                                ' no new transaction is begun for it.
                                StrLclRet = objdal.FnBRS_sPosting1(strunqid, dsobj.Tables(strTblName).Rows(0).Item("BrID"), strBusnDt, strUsrID, dsobj.Tables("TBLCONTROL").Rows(0)("UptoDate"), strMnuID, dsobj.Tables(strTblName).Rows(0).Item("BRSPrdId"), dsobj.Tables(strTblName).Rows(0).Item("BRSAcctID"), dsobj.Tables(strTblName).Rows(0).Item("Valuedate"), strNwXml)
                                ' No explicit rollback on this failure: TxnFlag was set True just
                                ' above, so the Finally block rolls back.
                                If StrLclRet(0) <> "-1" Then
                                    'PostExceptionHandler
                                    StrLclRet(0) = "0"
                                    strErrMsg1 = objthedll.FNReadResource("P037", strlang, "MSG")
                                    strMsg = clsXMLMessage.FnAssgnMsgParam(StrLclRet(1).ToString(), strErrMsg1)
                                    strErrMsg = objxmlmsg.FuncAppendMessage(strErrMsg, "P037", "PROCESS", strMsg, String.Empty)
                                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, strErrMsg)
                                    Return StrLclRet
                                End If

                                ' The entries update receives dsobj freshly serialized with the
                                ' current messages; on failure TxnFlag is cleared because the
                                ' rollback is done here.
                                StrRet = objdal.FnBRS_sBillsEntry_Upd(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, strErrMsg), strGroupID, AllowOverride)
                                If StrRet(0) <> "-1" Then
                                    TxnFlag = False
                                    objDATxn.FuncRollbackTransaction(strunqid)
                                    StrLclRet(0) = "0"
                                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, strErrMsg)
                                    Return StrLclRet
                                Else
                                    TxnFlag = False
                                    ' The queued record is deleted under the same key that
                                    ' FnApprove used; a failed delete rolls back the posting and
                                    ' the entries update together.
                                    arrStrDelU = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                                    If arrStrDelU(0) <> "-1" Then
                                        objDATxn.FuncRollbackTransaction(strunqid)
                                        StrLclRet(0) = "0"
                                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, strErrMsg)
                                        Return StrLclRet
                                    End If
                                    objDATxn.FuncCommitTransaction(strunqid)
                                End If

                                ' StrLclRet still holds the posting result at this point, so its
                                ' element 1 is what gets merged into the P023 text.
                                StrLclRet(0) = "-1"

                                ' Two messages are appended in order, P020 then the parameterized
                                ' P023.
                                strMsg = clsXMLMessage.FnAssgnMsgParam(StrLclRet(1).ToString(), objthedll.FNReadResource("P023", strlang, "MSG"))
                                strErrMsg = objxmlmsg.FuncAppendMessage(strErrMsg, "P020", "Process", objthedll.FNReadResource("P020", strlang, "MSG"), String.Empty)
                                strErrMsg = objxmlmsg.FuncAppendMessage(strErrMsg, "P023", "Process", strMsg, String.Empty)
                                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, strErrMsg)
                                Return StrLclRet

                            Else
                                'When Approvals option set to no
                                XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, strErrMsg)
                                OrgDss = dsobj.Copy
                                GrdActDet_GrdXml = OrgDss.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                                ' The flagged attribute-format DataGrid1 from the dsobj copy is
                                ' what gets updated.
                                StrLclRet = objdal.FnBRS_sBills_Upd(strunqid, GrdActDet_GrdXml)
                                If StrLclRet(0) <> "-1" Then
                                    StrLclRet(0) = "0"
                                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, strErrMsg)
                                    Return StrLclRet
                                End If
                                ' Each row k is marked not approved and sent to edit, reparsing
                                ' the previous pass's output so marks accumulate; OrgDs1 is
                                ' written to DataGrid1 unchanged.
                                dsnew = objthedll.FnXMLToDS(GrdActDet_GrdXml, "")
                                For k = 0 To dsnew.Tables(0).Rows.Count - 1
                                    ' Product comes from row i of dsTemp1, the current outer row,
                                    ' and account from its row 0, while UptoDate is read from
                                    ' dsobj's first table.
                                    strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + dsTemp1.Tables(0).Rows(i).Item("BRSPrdId") + "|" + dsTemp1.Tables(0).Rows(0).Item("BRSAcctID") + "|" + dsobj.Tables(0).Rows(0).Item("UptoDate")
                                    StrDispFldName = dsnew.Tables(0).Rows(k).Item("AccountName") + "|" + dsnew.Tables(0).Rows(k).Item("InstrNo") + "|" + dsnew.Tables(0).Rows(k).Item("InstrDepDt") + "|" + dsnew.Tables(0).Rows(k).Item("InstrAmt") + "|" + dsnew.Tables(0).Rows(k).Item("DrawnBnk") + "|" + dsnew.Tables(0).Rows(k).Item("DrawnBr")

                                    For j = 0 To dsIns.Tables(0).Rows.Count - 1
                                        'Removes the <NewDataSet> & </NewDataSet>
                                        GrdActDet_GrdXml = Replace(GrdActDet_GrdXml, "<NewDataSet>", "")
                                        GrdActDet_GrdXml = Replace(GrdActDet_GrdXml, "</NewDataSet>", "")
                                    Next
                                    strxml1 = "<NewDataSet>" & GrdActDet_GrdXml & "</NewDataSet>"
                                    dsIns = objthedll.FnXMLToDS(strxml1, "")

                                    ' The row position k selects the row of dsIns, which is
                                    ' reparsed from GrdActDet_GrdXml on every pass.
                                    FnAssignToDS1(dsIns, "RealzLstApprvdBy", "", k)
                                    FnAssignToDS1(dsIns, "RealzLstApprvdDt", "", k)
                                    FnAssignToDS1(dsIns, "RealzApprove", "N", k)
                                    FnAssignToDS1(dsIns, "RealzReject", "", k)
                                    FnAssignToDS1(dsIns, "RealzSendToEdit", "Y", k)
                                    FnAssignToDS1(dsIns, "RealzLstModBy", strUsrID, k)
                                    FnAssignToDS1(dsIns, "RealzLstModDt", strCrtdDt, k)

                                    ' strxml1 is rebuilt from OrgDs1 each pass; the posting below
                                    ' instead receives strxml, which still holds the DataGrid1
                                    ' value read before this loop.
                                    strxml1 = objthedll.FnXMLInAttrFrmt(OrgDs1)
                                    GrdActDet_GrdXml = objthedll.FnXMLInAttrFrmt(dsIns)

                                    dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strxml1
                                    dsobj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml") = GrdActDet_GrdXml

                                Next
                                ' Unlike FnBRS_sPosting1, this posting call takes no value date. A
                                ' failure returns with TxnFlag True, so the Finally block rolls
                                ' back.
                                StrLclRet = objdal.FnBRS_sPosting(strunqid, dsobj.Tables(strTblName).Rows(0).Item("BrID"), strBusnDt, strUsrID, dsobj.Tables("TBLCONTROL").Rows(0)("UptoDate"), strMnuID, dsobj.Tables(strTblName).Rows(0).Item("BRSPrdId"), dsobj.Tables(strTblName).Rows(0).Item("BRSAcctID"), strxml)
                                If StrLclRet(0) <> "-1" Then
                                    'PostExceptionHandler
                                    StrLclRet(0) = "0"
                                    strErrMsg1 = objthedll.FNReadResource("P037", strlang, "MSG")
                                    strMsg = clsXMLMessage.FnAssgnMsgParam(StrLclRet(1).ToString(), strErrMsg1)
                                    strErrMsg = objxmlmsg.FuncAppendMessage(strErrMsg, "P037", "PROCESS", strMsg, String.Empty)
                                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, strErrMsg)
                                    Return StrLclRet
                                End If
                                ' TxnFlag is cleared on both outcomes because the rollback or
                                ' commit is done explicitly here.
                                objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                                StrRet = objdal.FnBRS_sBillsEntry_Upd(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, strErrMsg), strGroupID, AllowOverride)

                                If StrRet(0) <> "-1" Then
                                    TxnFlag = False
                                    objDATxn.FuncRollbackTransaction(strunqid)
                                    StrLclRet(0) = "0"
                                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, strErrMsg)
                                    Return StrLclRet
                                Else
                                    TxnFlag = False
                                    ' After the commit the same P020 and P023 messages are built
                                    ' as in the other approval route, with P023 parameterized by
                                    ' the posting's element 1.
                                    objDATxn.FuncCommitTransaction(strunqid)
                                End If

                                StrLclRet(0) = "-1"

                                strMsg = clsXMLMessage.FnAssgnMsgParam(StrLclRet(1).ToString(), objthedll.FNReadResource("P023", strlang, "MSG"))
                                strErrMsg = objxmlmsg.FuncAppendMessage(strErrMsg, "P020", "Process", objthedll.FNReadResource("P020", strlang, "MSG"), String.Empty)
                                strErrMsg = objxmlmsg.FuncAppendMessage(strErrMsg, "P023", "Process", strMsg, String.Empty)
                                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, strErrMsg)
                                Return StrLclRet
                            End If

                        ElseIf arrStrApprv(0) = "3" Then

                            ' Statuses 3, 4 and 5 map to fixed en-US messages P007, V040 and P008
                            ' and return status "0"; the transaction opened for the loop is rolled
                            ' back by the Finally block.
                            StrLclRet(0) = "0"
                            strErrMsg = objxmlmsg.FuncAppendMessage(strErrMsg, "P007", "PROCESS", objthedll.FNReadResource("P007", "en-US", "MSG"), String.Empty)
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, strErrMsg)
                            Return StrLclRet
                        ElseIf arrStrApprv(0) = "4" Then
                            StrLclRet(0) = "0"
                            strErrMsg = objxmlmsg.FuncAppendMessage(strErrMsg, "V040", "PROCESS", objthedll.FNReadResource("V040", "en-US", "MSG"), String.Empty)
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, strErrMsg)
                            Return StrLclRet
                        ElseIf arrStrApprv(0) = "5" Then
                            StrLclRet(0) = "0"
                            strErrMsg = objxmlmsg.FuncAppendMessage(strErrMsg, "P008", "PROCESS", objthedll.FNReadResource("P008", "en-US", "MSG"), String.Empty)
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, strErrMsg)
                            Return StrLclRet
                        End If
                    Next
                ' Each grid row's queued record is rejected by its key. A failed FnReject stops
                ' the call, and after the loop StrLclRet is reassigned by the entries update.
                Case "R"
                    Dim i As Integer
                    Dim RejDs As New DataSet

                    ' One transaction covers every FnReject call and the entries update that
                    ' follows.
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    'create instrumentwise dataset and send to unauth
                    strxml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") 'Grid data 
                    ds1 = objthedll.FnXMLToDS(strxml, "")
                    For i = 0 To ds1.Tables(0).Rows.Count - 1
                        ' The key mixes sources: product from row i of ds1, account from row 0 of
                        ' ds1, and UptoDate from dsobj's first table rather than TBLCONTROL.
                        strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + ds1.Tables(0).Rows(i).Item("BRSPrdId") + "|" + ds1.Tables(0).Rows(0).Item("BRSAcctID") + "|" + dsobj.Tables(0).Rows(0).Item("UptoDate")
                        ' A failed reject returns status "0" with TxnFlag True, so rejects already
                        ' made in earlier passes are rolled back by the Finally block.
                        StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, StrOprBrId)
                        If StrLclRet(0) <> "-1" Then
                            StrLclRet(0) = "0"
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, strErrMsg)
                            Return StrLclRet
                        End If
                    Next i

                    ' RejDs is stamped with the rejection flags only; the approver and modifier
                    ' fields are left as they were.
                    strxml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                    dsIns = objthedll.FnXMLToDS(strxml, "")
                    dtTmp = dsIns.Tables(0).Copy
                    RejDs.Tables.Add(dtTmp)

                    ' Rejection sets approve to N, reject to Y and send-to-edit to N.
                    FnAssignToDS(RejDs, "RealzApprove", "N")
                    FnAssignToDS(RejDs, "RealzReject", "Y")
                    FnAssignToDS(RejDs, "RealzSendToEdit", "N")

                    ' Each pass reads the stored GrdActDet_GrdXml afresh, so one copy is
                    ' wrapped.
                    For j = 0 To dsIns.Tables(0).Rows.Count - 1
                        'Removes the <NewDataSet> & </NewDataSet>
                        GrdActDet_GrdXml = dsobj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml")
                        GrdActDet_GrdXml = Replace(GrdActDet_GrdXml, "<NewDataSet>", "")
                        GrdActDet_GrdXml = Replace(GrdActDet_GrdXml, "</NewDataSet>", "")
                    Next
                    strxml = "<NewDataSet>" & GrdActDet_GrdXml & "</NewDataSet>"
                    dsnew = objthedll.FnXMLToDS(strxml, "")

                    ' The element copy receives the same three flags as RejDs, so DataGrid1 and
                    ' GrdActDet_GrdXml agree.
                    FnAssignToDS(dsnew, "RealzApprove", "N")
                    FnAssignToDS(dsnew, "RealzReject", "Y")
                    FnAssignToDS(dsnew, "RealzSendToEdit", "N")

                    strxml = objthedll.FnXMLInAttrFrmt(RejDs)
                    GrdActDet_GrdXml = objthedll.FnXMLInAttrFrmt(dsnew)

                    dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strxml
                    dsobj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml") = GrdActDet_GrdXml
                    ' Only TBLCONTROLDEF is dropped on this path; BRS_tInstrAcctLink stays in
                    ' dsobj.
                    dsobj.Tables.Remove("TBLCONTROLDEF")
                    strxml = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, strErrMsg)
                    ' The schema is set on objdal here, not on objbl as in the other modes.
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    ' A failed update gets no handling inside the branch: TxnFlag is still True,
                    ' so the Finally block rolls back, and the update's own element 0 reaches the
                    ' caller.
                    StrLclRet = objdal.FnBRS_sBillsEntry_Upd(strunqid, strxml, strGroupID, AllowOverride)
                    If StrLclRet(0) = "-1" Then
                        strErrMsg = objxmlmsg.FuncAppendMessage(strErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", "en-US", "MSG"), String.Empty)
                        StrLclRet(1) = strErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, strErrMsg)
                        ' Element 0 is still "-1" here, so the commit branch is the one taken.
                        If StrLclRet(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                        End If
                    End If
            End Select

            ' Common exit for the mode MC queue path, mode R and unknown modes: only element 1 is
            ' replaced, element 0 keeps the last status set above.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, strErrMsg)
            Return StrLclRet
        Catch ex As Exception
            ' A bare Throw keeps the original stack trace; the Finally block still runs before the
            ' exception leaves the function.
            Throw
        Finally
            ' Runs after every Return and exception: rolls back whenever TxnFlag is still True,
            ' then closes the connection opened for strunqid.
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

End Class
End Namespace
