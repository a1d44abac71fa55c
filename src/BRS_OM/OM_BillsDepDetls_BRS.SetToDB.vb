' Saves a screen's bill-deposit grid rows to the database in one of three modes chosen by strmode:
' "MC" saves edited rows, "A" approves rows, and "R" rejects them. FnInitPage prefills a new
' screen with branch and business-date values. FnSetToDB first fills dsobj and colnEntVar from the
' incoming XML. It then works on the grid XML stored as strings in the TBLCONTROL row, sets the
' approve, reject and send-to-edit flags, and passes the rebuilt XML to objdal. It coordinates
' with an unauthorised-record queue through objuna. Both functions return a string array where
' element 0 is "-1" on success and element 1 is the screen XML with any messages.
Imports System.Xml
Imports System.Data.SqlClient
Imports WELNONO.DAL_WELNONO
Imports WELNONO.BRS_BL
Imports WELNONO.BRS_DAL
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports TTDataAccess.FRW.TTDataAccess

Namespace BRS_OM
#Region " Class OM_BillsDepDetls_BRS "
    Partial Public Class OM_BillsDepDetls_BRS

#Region "Variable Declarations"

#Region "DataAccess Declarations"
#End Region

#Region "Business Layer Declarations"
#End Region

        'TTBS-************************Member Variables************************
        'TTBE-************************Member Variables************************


        'TO track Form ID 
#End Region

#Region "Main Modules"

#Region "FnSetToDB"
        ''' <summary>
        ''' Opens the connection keyed by strunqid, then branches on strmode. Each mode begins its
        ''' own transaction and sets TxnFlag, so the Finally block can roll back any transaction the
        ''' mode left open, including on early returns. The result is StrLclRet, the shared class
        ''' field.
        ''' </summary>
        Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
            Try
                Dim dschkcheq As DataSet
                Dim dsnew1 As DataSet
                Dim btFlag As String
                Dim strGrdXml As String
                Dim dtTable As DataTable
                Dim Grd As Integer
                Dim strStck() As String
                Dim strStck1() As String
                Dim Row As Integer
                Dim Col As Integer
                Dim IntSetCnt As Integer
                Dim strCnt1 As Integer
                Dim strSetXml As String
                Dim strItemXml As String
                Dim dsScreenxml As DataSet
                Dim dsGrdModRow As DataSet
                Dim dsxml1 As DataSet
                Dim strInstrDepId As String
                Dim dsScrxml As DataSet
                Dim RowView As DataView
                Dim RowNew As DataRow
                Dim acctid As String
                Dim prdid As String
                Dim k As Integer
                Dim dsAcctAdd As DataSet
                Dim dsAcctmod As DataSet
                Dim reusnLst As DAL_BillsEnty
                Dim reusnLst1 As DAL_BillsEnty
                Dim BRId As String
                Dim strScrID As String
                Dim strUnAuthResult() As String
                Dim dsScrxml1 As DataSet
                Dim uptodate As String

                dschkcheq = New DataSet
                dsnew1 = New DataSet
                btFlag = "-1"
                ' New String(2) {} creates three slots, indexes 0 to 2.
                strUnAuthResult = New String(2) {}
                strStck = New String(2) {}
                ' Everything below reads the screen tables from dsobj and entity values from
                ' colnEntVar, and both are passed here together with XMLStr.
                FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
                strTblName = "BRS_tBillsReceivDet"

                ' The connection is opened before any transaction starts. The Finally block closes
                ' it on every path.
                objDATxn.FuncCreateConnection(strunqid, strconn)

                ' This local strScrID hides the field of the same name. It is passed to the
                ' updates in the queued "MC" path and in "A" and "R". The direct "MC" update
                ' passes strMnuID instead.
                strScrID = objdal.FnFetchGroupID(strunqid, Me.strScrID)
                Select Case strmode

                    Case "MC"
                        'TTU-Update Record
                        dsScrxml = New DataSet
                        dsnew1 = New DataSet
                        strStck1 = New String(2) {}

                        objbl.ScrXmlSchema = _ScrXmlSchema
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                        objbl.ScrXmlCaption = _ScrXmlCaption

                        'TTBS- Unauth Close************************
                        dsnew1 = dsobj.Copy
                        'TTBE - Unauth Close************************
                        'To Check Cheque Ids are distinct
                        strxml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                        ' The DataGrid1 cell holds the grid rows as an XML string. Its first table
                        ' is copied into dsScrxml so flags can be set there while dschkcheq keeps
                        ' the original rows, whose count drives the detail-XML repetition below.
                        dschkcheq = objthedll.FnXMLToDS(strxml, "")
                        dtTable = dschkcheq.Tables(0).Copy
                        dsScrxml.Tables.Add(dtTable)
                        strconn = objsys.GetCnStr
                        ' TxnFlag is set as soon as the transaction begins, so the early return on
                        ' a failed distinct-cheque check is rolled back by the Finally block.
                        objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                        TxnFlag = True
                        StrLclRet = objdal.BRS_sChequedistinct(strunqid, strxml)
                        ' A "0" from the cheque check ends the call at once. Element 1 then
                        ' carries the screen XML with the check's message appended.
                        If StrLclRet(0) = "0" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "", "Process", StrLclRet(1), "")
                            StrLclRet(0) = "0"
                            StrLclRet(1) = StrErrMsg
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet
                        End If
                        ' Only a "0" from FnChkApprv takes the direct-update branch. Any other
                        ' value saves the rows one at a time and records each one in the
                        ' unauthorised queue.
                        strStck = objuna.FnChkApprv(strunqid, strMnuID)
                        If strStck(0) = "0" Then
                            FnAssignToDS(dsScrxml, "APPROVE", "N")
                            FnAssignToDS(dsScrxml, "RealzLstApprvdBy", "Auto")
                            FnAssignToDS(dsScrxml, "RealzLstApprvdDt", strCrtdDt)
                            FnAssignToDS(dsScrxml, "RealzApprove", "N")
                            FnAssignToDS(dsScrxml, "RealzReject", "N")
                            FnAssignToDS(dsScrxml, "RealzSendToEdit", "N")
                            ' Appends the detail XML once per cheque row with its wrapper tags
                            ' stripped, then wraps the result once. For example, three rows and a
                            ' detail value of "<NewDataSet><A/></NewDataSet>" give
                            ' "<NewDataSet><A/><A/><A/></NewDataSet>". strGrdXml starts as
                            ' Nothing, which concatenation treats as empty.
                            For k = 0 To dschkcheq.Tables(0).Rows.Count - 1
                                strGrdXml = Replace(strGrdXml & dsobj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml"), "<NewDataSet>", "")
                                strGrdXml = Replace(strGrdXml, "</NewDataSet>", "")
                            Next
                            strSetXml = "<NewDataSet>" & strGrdXml & "</NewDataSet>"
                            dsGrdModRow = objthedll.FnXMLToDS(strSetXml, "")
                            FnAssignToDS(dsGrdModRow, "APPROVE", "N")
                            FnAssignToDS(dsGrdModRow, "RealzLstApprvdBy", "")
                            FnAssignToDS(dsGrdModRow, "RealzLstApprvdDt", "")
                            FnAssignToDS(dsGrdModRow, "RealzApprove", "Y")
                            FnAssignToDS(dsGrdModRow, "RealzReject", "N")
                            FnAssignToDS(dsGrdModRow, "RealzSendToEdit", "N")
                            FnAssignToDS(dsGrdModRow, "RealzLstModBy", strUsrID)
                            FnAssignToDS(dsGrdModRow, "RealzLstModDt", strCrtdDt)
                            ' Both datasets are written back in attribute format into the control
                            ' row, so the XML built for the update carries the new flags.
                            strSetXml = objthedll.FnXMLInAttrFrmt(dsScrxml)
                            strGrdXml = objthedll.FnXMLInAttrFrmt(dsGrdModRow)
                            dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strSetXml
                            dsobj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml") = strGrdXml

                            ' Removing these tables from dsobj leaves them out of the update XML.
                            ' dsnew1 was copied earlier and still holds them.
                            dsobj.Tables.Remove("TBLCONTROLDEF")
                            dsobj.Tables.Remove("BRS_tInstrAcctLink")

                            StrLclRet = objdal.FnBRS_sBillsEntry_Upd(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg), strMnuID, AllowOverride)
                            ' btFlag tracks failure. Any result other than "-1" sets it to "0",
                            ' and the block after the branches then rolls back.
                            If StrLclRet(0) <> "-1" Then
                                btFlag = "0"
                            End If


                        Else

                            ' In this branch, each grid row is saved on its own and, when the save
                            ' succeeds, placed in the unauthorised queue.
                            dsScreenxml = New DataSet
                            dsxml1 = New DataSet
                            dsAcctAdd = New DataSet

                            strItemXml = dsnew1.Tables("TBLCONTROL").Rows(0)("DataGrid1")

                            dsScreenxml = objthedll.FnXMLToDS(strItemXml, "")

                            ' For each row, a one-row ITEMDET dataset is built from that row's
                            ' columns. Only that row is then put into dsnew1's DataGrid1.
                            For Row = 0 To dsScreenxml.Tables(0).Rows.Count - 1

                                dsnew1.Tables("TBLCONTROL").Rows(0)("DataGrid1") = ""

                                RowNew = dsScreenxml.Tables(0).Rows(Row)
                                dsAcctmod = New DataSet
                                dsAcctmod.Tables.Add("ITEMDET")
                                Dim row3 As DataRow = dsAcctmod.Tables("ITEMDET").NewRow
                                dsAcctmod.Tables("ITEMDET").Rows.Add(row3)
                                For strCnt1 = 0 To dsScreenxml.Tables(0).Columns.Count - 1
                                    FnAssignToDS1(dsAcctmod, dsScreenxml.Tables(0).Columns(strCnt1).ColumnName, dsScreenxml.Tables(0).Rows(Row).Item(strCnt1), 0)
                                Next
                                strItemXml = objthedll.FnXMLInAttrFrmt(dsAcctmod)
                                ' dsnew1 is reused for every row, so its flags only need setting
                                ' on the first pass.
                                If Row = 0 Then
                                    FnAssignToDS(dsnew1, "RealzLstApprvdBy", "")
                                    FnAssignToDS(dsnew1, "RealzLstApprvdDt", "")
                                    FnAssignToDS(dsnew1, "RealzApprove", "Y")
                                    FnAssignToDS(dsnew1, "RealzReject", "N")
                                    FnAssignToDS(dsnew1, "RealzSendToEdit", "Y")
                                    FnAssignToDS(dsnew1, "RealzLstModBy", strUsrID)
                                    FnAssignToDS(dsnew1, "RealzLstModDt", strCrtdDt)
                                End If

                                ' Key for the unauthorised queue in the form branch|BRDID,
                                ' e.g. branch "001" and BRDID "45" give "001|45".
                                strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + dsAcctmod.Tables(0).Rows(0)("BRDID")
                                ' The display text is OprType and InstrNo joined by "|". For
                                ' example, "D" and "5501" give "D|5501".
                                StrDispFldName = dsAcctmod.Tables(0).Rows(0)("OprType") + "|" + dsAcctmod.Tables(0).Rows(0)("InstrNo")

                                dsnew1.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strItemXml
                                ' Round-trips dsnew1 through XML so the single-row DataGrid1
                                ' string just assigned is the one parsed next.
                                strscreenxml = objthedll.FnDSToXML(dsnew1)
                                dsScrxml1 = New DataSet

                                dsnew1 = objthedll.FnXMLToDS(strscreenxml, "")

                                dsScrxml1 = objthedll.FnXMLToDS(dsnew1.Tables("TBLCONTROL").Rows(0)("DataGrid1"), "")
                                RowView = New DataView(dsScrxml1.Tables(0))
                                ' The filter is set on the table's DefaultView, and the loop reads
                                ' DefaultView rather than RowView. DataGrid1 now holds one row, so
                                ' the loop runs once when that row has Deposited 'Yes' and not at
                                ' all otherwise. A row that is not deposited is neither saved nor
                                ' queued.
                                RowView.Table.DefaultView.RowFilter = "Deposited='Yes'"
                                dsGrdModRow = New DataSet
                                dsGrdModRow.Tables.Add("ItemDet")
                                For Grd = 0 To RowView.Table.DefaultView.Count - 1

                                    RowNew = dsGrdModRow.Tables("ItemDet").NewRow
                                    dsGrdModRow.Tables("ItemDet").Rows.Add(RowNew)
                                    For Col = 0 To RowView.Table.Columns.Count - 1
                                        ' dsGrdModRow is created once per outer row and only gains
                                        ' rows here. Grd is passed as the target row index.
                                        FnAssignToDS1(dsGrdModRow, RowView.Table.Columns(Col).ColumnName, RowView.Table.DefaultView(Grd)(Col), Grd)
                                    Next

                                    dsnew1.Tables("TBLCONTROL").Rows(0)("DataGrid1") = ""
                                    dsnew1.Tables("TBLCONTROL").Rows(0)("DataGrid1") = objthedll.FnXMLInAttrFrmt(dsGrdModRow)

                                    ' Re-serialized after DataGrid1 is replaced, so the XML stored
                                    ' in the queue matches the XML being saved.
                                    strscreenxml = objthedll.FnDSToXML(dsnew1)
                                    prdid = dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("BRSPrdId")
                                    acctid = dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("BRSAcctId")
                                    ' uptodate takes dsobj's DataGrid1, which in this branch is
                                    ' still the full grid XML and not the single row. The result
                                    ' of FnBRS_sUpdateBRSAcctID is not checked and does not affect
                                    ' btFlag.
                                    uptodate = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                                    objdal.FnBRS_sUpdateBRSAcctID(strunqid, uptodate, prdid, acctid)
                                    StrLclRet = objdal.FnBRS_sBillsEntry_Upd(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsnew1, StrErrMsg), strScrID, AllowOverride)
                                    If StrLclRet(0) <> "-1" Then
                                        btFlag = "0"
                                    End If
                                    ' On a successful save, the row is queued under strScrMVal. If
                                    ' FnFetchFrmUnAuth returns anything other than "-1", a new
                                    ' entry is inserted. A "-1" updates the existing entry with
                                    ' the same display text and screen XML.
                                    If StrLclRet(0) = "-1" Then
                                        'Check for Unauth Record Existance
                                        strUnAuthResult = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                                        If strUnAuthResult(0) <> "-1" Then
                                            StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId, StrDispFldName, strUsrID, strCrtdDt, strscreenxml)
                                        Else
                                            StrLclRet = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId, StrDispFldName, strscreenxml, strUsrID, strCrtdDt)
                                        End If

                                        If StrLclRet(0) <> "-1" Then
                                            btFlag = "0"
                                        End If
                                    End If

                                Next
                            Next
                        End If

                        ' btFlag stays "-1" only if no save or queue call returned another value.
                        ' Clearing TxnFlag after the commit or rollback stops the Finally block
                        ' from rolling back a second time.
                        If btFlag = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                        End If
                        ' P006 is appended after either outcome. Element 1 is replaced at the end
                        ' of the function by the screen XML, which carries StrErrMsg.
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", "en-US", "MSG"), "")
                        StrLclRet(1) = StrErrMsg


                    ' "A" calls FnApprove once for the first grid row, and that result decides
                    ' whether the whole batch proceeds.
                    Case "A"

                        dsAcctAdd = New DataSet
                        dsScreenxml = New DataSet
                        dsScrxml = New DataSet
                        dsxml1 = New DataSet

                        objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                        TxnFlag = True
                        'TTBE-READING XML VALUES 

                        strxml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                        dsScreenxml = objthedll.FnXMLToDS(strxml, "")
                        ' Two-part key branch|BRDID, taken from the first grid row because
                        ' IntSetCnt is still 0 here. The loop below uses the same key per row.
                        strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + dsScreenxml.Tables(0).Rows(IntSetCnt)("BRDID")
                        StrDispFldName = dsScreenxml.Tables(0).Rows(0)("OprType") + "|" + dsScreenxml.Tables(0).Rows(0)("InstrNo")
                        strStck = objuna.FnApprove(strunqid, strMnuID, strScrMVal, StrOprBrId, strUsrID, strCrtdDt)

                        reusnLst = New DAL_BillsEnty
                        reusnLst1 = New DAL_BillsEnty
                        BRId = dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("BrID")
                        uptodate = dsobj.Tables("TBLCONTROL").Rows(0)("UptoDate")
                        prdid = dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("BRSPrdId")
                        acctid = dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("BRSAcctId")
                        strInstrDepId = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                        ' Codes "2" to "5" map to messages P014, P007, V040 and P008 with the key
                        ' appended, and set element 0 to "0". No commit or rollback happens on
                        ' these paths, so the still-open transaction is rolled back in Finally.
                        If strStck(0) = "2" Then
                            strMsgID = "P014"
                            StrLclRet(0) = "0"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objthedll.FNReadResource(strMsgID, "en-US", "MSG") + ":" + strScrMVal, "")
                        ElseIf strStck(0) = "3" Then
                            strMsgID = "P007"
                            StrLclRet(0) = "0"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objthedll.FNReadResource(strMsgID, "en-US", "MSG") + ":" + strScrMVal, "")
                        ElseIf strStck(0) = "4" Then
                            strMsgID = "V040"
                            StrLclRet(0) = "0"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objthedll.FNReadResource(strMsgID, "en-US", "MSG") + ":" + strScrMVal, "")
                        ElseIf strStck(0) = "5" Then
                            strMsgID = "P008"
                            StrLclRet(0) = "0"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objthedll.FNReadResource(strMsgID, "en-US", "MSG") + ":" + strScrMVal, "")
                        End If

                        ' Only "0" or "1" goes on to update the rows.
                        If strStck(0) = "1" Or strStck(0) = "0" Then
                            'Update modifyed records

                            strxml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                            dsnew1 = objthedll.FnXMLToDS(strxml, "")

                            dtTable = dsnew1.Tables(0).Copy

                            dsxml1.Tables.Add(dtTable)
                            ' Here the approver is recorded as strUsrID, whereas the direct "MC"
                            ' branch records "Auto".
                            FnAssignToDS(dsxml1, "RealzLstApprvdBy", strUsrID)
                            FnAssignToDS(dsxml1, "RealzLstApprvdDt", strCrtdDt)
                            FnAssignToDS(dsxml1, "RealzApprove", "Y")
                            FnAssignToDS(dsxml1, "RealzReject", "N")
                            FnAssignToDS(dsxml1, "RealzSendToEdit", "N")

                            ' The same repetition as in "MC": the detail XML is appended once for
                            ' each grid row.
                            For Grd = 0 To dsnew1.Tables(0).Rows.Count - 1
                                strGrdXml = strGrdXml + dsobj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml")
                                strGrdXml = Replace(strGrdXml, "<NewDataSet>", "")
                                strGrdXml = Replace(strGrdXml, "</NewDataSet>", "")
                            Next
                            strxml = "<NewDataSet>" & strGrdXml & "</NewDataSet>"
                            dsnew = objthedll.FnXMLToDS(strxml, "")
                            strxml = objthedll.FnXMLInAttrFrmt(dsxml1)
                            strGrdXml = objthedll.FnXMLInAttrFrmt(dsnew)
                            dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strxml
                            dsobj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml") = strGrdXml

                            ' Only TBLCONTROLDEF is removed in this mode, so BRS_tInstrAcctLink
                            ' stays in the XML sent to the update.
                            dsobj.Tables.Remove("TBLCONTROLDEF")
                            strxml = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            StrLclRet = objdal.FnBRS_sBillsEntry_Upd(strunqid, strxml, strScrID, AllowOverride)
                            dsScreenxml = New DataSet
                            strxml = ""
                            ' DataGrid1 now holds the flagged XML. Each row, including the first
                            ' one already approved above, goes through FnApprove again, and its
                            ' queue entry is then deleted.
                            strxml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                            dsScreenxml = objthedll.FnXMLToDS(strxml, "")
                            For IntSetCnt = 0 To dsScreenxml.Tables(0).Rows.Count - 1
                                strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + dsScreenxml.Tables(0).Rows(IntSetCnt)("BRDID")
                                StrDispFldName = dsScreenxml.Tables(0).Rows(IntSetCnt)("OprType") + "|" + dsScreenxml.Tables(0).Rows(IntSetCnt)("InstrNo")
                                strStck = objuna.FnApprove(strunqid, strMnuID, strScrMVal, StrOprBrId, strUsrID, strCrtdDt)
                                ' Any result other than "0" or "1" marks failure, but the loop
                                ' still processes the remaining rows.
                                If strStck(0) <> "0" And strStck(0) <> "1" Then
                                    StrLclRet(0) = "0"
                                End If

                                strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + dsScreenxml.Tables(0).Rows(IntSetCnt)("BRDID")

                                StrDispFldName = dsScreenxml.Tables(0).Rows(IntSetCnt)("InstrNo") + "|" + dsScreenxml.Tables(0).Rows(IntSetCnt)("InstrDepDt") + "|" + dsScreenxml.Tables(0).Rows(IntSetCnt)("InstrAmt") + "|" + dsScreenxml.Tables(0).Rows(IntSetCnt)("InstrDepDt")
                                ' strStck1 is overwritten on every pass, so the commit check below
                                ' sees only the last row's delete result.
                                strStck1 = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                            Next
                            ' Commits only when element 0 is still "-1" and the last delete
                            ' returned "-1". Clearing Multiselect means the returned screen has no
                            ' selection.
                            If StrLclRet(0) = "-1" And strStck1(0) = "-1" Then
                                objDATxn.FuncCommitTransaction(strunqid)
                                dsobj.Tables("TBLCONTROL").Rows(0)("Multiselect") = ""
                                TxnFlag = False
                            Else
                                objDATxn.FuncRollbackTransaction(strunqid)
                                TxnFlag = False
                                StrLclRet(0) = "0"
                            End If
                            ' Element 0 is "-1" only after a commit, so P003 reports a committed
                            ' approval and E014 reports everything else.
                            If StrLclRet(0) = "-1" Then
                                strMsgID = "P003"
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objthedll.FNReadResource(strMsgID, "en-US", "MSG"), "")
                            Else
                                strMsgID = "E014"
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objthedll.FNReadResource(strMsgID, "en-US", "MSG"), "")
                            End If
                        End If
                        ' Returns here, so the shared assignment after the Select is not reached
                        ' for this mode.
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet


                    ' "R" rejects each row's queue entry. StrLclRet is overwritten on every pass
                    ' and then by the update, so the reject results do not decide the commit.
                    Case "R"

                        dsxml1 = New DataSet
                        objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                        TxnFlag = True
                        strxml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                        ds1 = objthedll.FnXMLToDS(strxml, "")

                        For IntSetCnt = 0 To ds1.Tables(0).Rows.Count - 1
                            strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + ds1.Tables(0).Rows(IntSetCnt)("BRDID")
                            StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, StrOprBrId)
                        Next
                        strxml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                        dsnew1 = objthedll.FnXMLToDS(strxml, "")
                        dtTable = dsnew1.Tables(0).Copy
                        dsxml1.Tables.Add(dtTable)
                        ' Sets only the reject-side flags. The approver name and date columns are
                        ' left as they are.
                        FnAssignToDS(dsxml1, "RealzApprove", "N")
                        FnAssignToDS(dsxml1, "RealzReject", "Y")
                        FnAssignToDS(dsxml1, "RealzSendToEdit", "N")
                        For Grd = 0 To dsnew1.Tables(0).Rows.Count - 1
                            strGrdXml = strGrdXml + dsobj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml")
                            strGrdXml = Replace(strGrdXml, "<NewDataSet>", "")
                            strGrdXml = Replace(strGrdXml, "</NewDataSet>", "")
                        Next
                        strxml = "<NewDataSet>" & strGrdXml & "</NewDataSet>"
                        dsnew = objthedll.FnXMLToDS(strxml, "")
                        strxml = objthedll.FnXMLInAttrFrmt(dsxml1)
                        strGrdXml = objthedll.FnXMLInAttrFrmt(dsnew)
                        dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strxml
                        dsobj.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml") = strGrdXml

                        dsobj.Tables.Remove("TBLCONTROLDEF")
                        strxml = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        ' The schema is set on objdal before the update. The other modes set it on
                        ' objbl or do not set it.
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        StrLclRet = objdal.FnBRS_sBillsEntry_Upd(strunqid, strxml, strScrID, AllowOverride)
                        ' If the update does not return "-1", nothing is committed here. TxnFlag
                        ' is still True, so the Finally block rolls back. Inside this branch,
                        ' element 0 is unchanged, so the inner check commits.
                        If StrLclRet(0) = "-1" Then    'txn success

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
                ' Builds element 1 from dsobj and StrErrMsg for "MC" and "R", replacing the
                ' message-only value set earlier.
                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                Return StrLclRet
            Catch ex As Exception
                ' A bare Throw rethrows with the original stack trace. The Finally block still
                ' runs before the exception leaves the method.
                Throw
            Finally

                ' Rolls back only a transaction that was begun and not ended by the mode's own
                ' commit or rollback. The connection is closed in every case.
                If TxnFlag = True Then
                    objDATxn.FuncRollbackTransaction(strunqid)
                End If
                objDATxn.FuncCloseConnection(strunqid)
            End Try
        End Function
#End Region

#Region "FnInitPage"

        ''' <summary>
        ''' Parses strxml into dsxml against _ScrXmlSchema and fills in the operating branch, the
        ''' record branch and the deposit date from entity values. It then returns "-1" with the
        ''' re-serialized XML, without touching the database.
        ''' </summary>
        Public Function FnInitPage(ByVal strxml As String, ByVal allowoverride As Boolean) As String()

            Try

                Dim dsxml As New DataSet
                dsxml.DataSetName = "DETAIL"
                Dim strcmd As String()
                ' ReDim strcmd(2) gives three elements, and only the first two are set.
                ReDim strcmd(2)

                objxmlmsg.FuncGetXMLString(strxml, colnEntVar, dsxml, StrErrMsg, _ScrXmlSchema)
                dsxml.Tables("TBLCONTROL").Rows(0)("OpBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                dsxml.Tables("BRS_tBillsReceivDet").Rows(0)("BrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID")
                ' The business date from the entity values becomes the default deposit date.
                dsxml.Tables("TBLCONTROL").Rows(0)("DtOfDep") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")
                strcmd(0) = "-1"
                strcmd(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsxml, StrErrMsg)
                Return strcmd
            Catch ex As Exception
                Throw
            End Try

        End Function
#End Region

#End Region

    End Class
#End Region

End Namespace
