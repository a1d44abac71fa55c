' Fetches the records for a bills deposit details screen and returns them as screen XML.
' FnFetchFrmDB loads the request into dsobj and colnEntVar, opens one connection keyed by
' strunqid, and picks a branch by strmode: modify, unauthorised, view or history. Each branch that
' finds data puts the grid XML into TBLCONTROL.DataGrid1 and serializes the screen back through
' FuncSetXMLString. The result is a string pair: slot 0 is a status and slot 1 is the XML.
' FnTaskGroup separately records a control's UI flags as one row of TBLOMTASK.
Imports System.Math
Imports WELNONOFRW.FRW
Imports TSRPT
Imports WELNONO.BRValidation
Imports TTDataAccess.FRW
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDeveloper
Namespace BRS_OM
    Partial Public Class OM_BillsDepDetls_BRS
#Region "Fields define for DA's and BL class"
        Dim StrErrMsg1 As String = "<ERRMSG></ERRMSG>"
        ''' <summary>
        ''' FuncAppendMessage adds messages to this fragment, and FuncSetXMLString embeds it in
        ''' every XML string returned to the screen.
        ''' </summary>
        Dim StrErrMsg As String = "<ERRMSG></ERRMSG>" ' Input String combine All Error Msg
        Private _ScrXmlSchema As String
        Private _ScrXmlCaption As String
        Private strscreenxml As String
        Private strconn As String
        Private strunqid As String
        ''' <summary>
        ''' Result pair returned by FnFetchFrmDB; New String(2) gives three slots (0 to 2), though
        ''' only slots 0 and 1 are filled here. Being a field, it keeps its last contents between
        ''' calls.
        ''' </summary>
        Private StrRet() As String = New String(2) {}
        Private strdraft As String
        Private strstatus As String
        Private blnTxnFlag As Boolean
        ''' <summary>
        ''' Receives FnchkStat's status in slot 0 and its message or XML in slot 1.
        ''' </summary>
        Private StrLclRet() As String = New String(2) {}
        Private strchanges As String
        Private colParamName As Collection
        Private dsxml As New DataSet
        Private dsfas As New DataSet
        Private dsfas2 As New DataSet
        Private dsOppxml As New DataSet
        Private dsComm As DataSet
        Private dsOBChrg As DataSet
        Private strmode As String
        Private objPost As Object
        Private strCrtdDt As String
        Private strScrChangXML As String
        Private strScrMVal As String
        Private StrDispFldName As String
        Private strScrID As String
        Private strUsrID As String
        Private strPKID As String
        Private strTblName As String
        Private StrOprBrId As String
        Private strlang As String
        Private strMsgID As String
        Private strlinkid As String
        Private strBusnDt As String
        Private strInputDate As String
        Private strTxnPrdID As String
        Private strTxnAcctID As String
        Private strPrdType As String
        Private InstrNo As String
        Private strTxnBrID As String
        Private strTxnID As String
        Private strInsGrpID As String
        Private StrRtnILP(4) As String
        Private strtxnflag As String
        Private strMnuID As String
        Private strxml As String
        Private IntHdrCnt As Long      'Using for detail/grid table loop increment
        Private InsGrpSlNo As Long
        Private StrXMLPost As String     'Output Post string for JScript After do Add/Modify 
        Private StrFASPost As String
        Private StrHdrXML As String
        Private StrOppXML As String
        Private colnEntVar() As Collection
        Private colparam As Collection
        Private dblCommChrg As Double
        Private dblOBChrg As Double
        Private dblPreClose As Double
        Private dblAcctRealzAmt As Double
        Private SetlmntID As String
        Private SetlmntOptnName As String
        Private colln As Collection
        Private i As Integer
        Private k As Integer
        Private j As Integer
        Private StrInstrNo As String = ""
        Private objds As DataSet = New DataSet
        Private dsnew As DataSet = New DataSet
        ''' <summary>
        ''' Parsed screen data that every branch of FnFetchFrmDB reads and writes; TBLCONTROL row 0
        ''' carries the grid and control values.
        ''' </summary>
        Private dsobj As DataSet = New DataSet
        Private dsapp As DataSet = New DataSet
        Private dsby As DataSet = New DataSet
        Private dsdraft As DataSet = New DataSet
        Private ds As DataSet = New DataSet
        Private ds2 As DataSet = New DataSet
        Private dsHis As DataSet = New DataSet
        Private dssel As DataSet = New DataSet
        Private ds1 As DataSet = New DataSet
        Private dssupd As DataSet = New DataSet
        Private TxnFlag As Boolean
        ''' <summary>
        ''' Source of the bills queries used by the fetch branches; each call takes strunqid so it
        ''' runs on the connection opened for that key.
        ''' </summary>
        Private objdal As New WELNONO.BRS_DAL.DAL_BillsDepDetls_BRS
        Private objdal1 As New WELNONO.DAL_BRS.DAL_BRSPosting_BRS
        Private ObjChrgCal As New clsDmdChrgCalc
        Private objxmlmsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private objsys As New WELNONO.DAL_WELNONO.clsWELNONO
        Private objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
        Private objBnkSys As New WELNONO.DAL_WELNONO.clsWELNONO
        Private objILP As New clsInstLdgrPosting
        Private objtheysdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
        Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        ''' <summary>
        ''' Opens and closes the connection registered under strunqid; FnFetchFrmDB pairs these
        ''' calls through its Finally block.
        ''' </summary>
        Private objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objthedll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objconfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
        Private objbl As New WELNONO.BRS_BL.BL_BillsDepDetls_BRS
        Private BRSpost As New WELNONO.OM_BRS.OM_BRSPosting_BRS
        Private objBRVld As New WELNONO.BRValidation.ClsBRValidation
        Private objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
#End Region

#Region "FNFETCHFRMDB:"
        ''' <summary>
        ''' Status convention: "-1" means data was fetched, "1" means FnchkStat rejected the
        ''' request, and "0" from the view branch means no bills matched. In each case slot 1 holds
        ''' screen XML carrying the messages. A mode outside M, U, V and H returns the field StrRet
        ''' as it already stands.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal XMLStr As String, ByVal allowoverride As Boolean) As String()
            Try
                Dim j As Integer
                ' These locals shadow the class fields of the same names, so each call starts with
                ' empty data sets and leaves the fields untouched.
                Dim dssel As New DataSet
                Dim ds1 As New DataSet
                Dim ds As New DataSet
                Dim dsRec As New DataSet
                ' Every later step reads dsobj and colnEntVar, so this parse has to come first.
                Call FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
                ' The Finally block closes this connection on every exit, early Returns and
                ' rethrown exceptions included.
                objDATxn.FuncCreateConnection(strunqid, strconn)
                ' Clears any grid XML that came in with the request, so only freshly fetched rows
                ' go back.
                dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = ""
                Dim StrSchXML As String
                ' The group ID XML becomes the schema argument of FnchkStat in the M, V and H
                ' branches.
                StrSchXML = objdal.FnFetchGroupID(strunqid, strScrID)
                Select Case strmode
                    Case "M" 'Fetching only for Modification Mode
                        Dim dsvald As DataSet = New DataSet
                        objbl.ScrXmlSchema = _ScrXmlSchema
                        ' Re-serializes the screen after the grid was cleared, so FnchkStat sees
                        ' the current values. This branch passes an empty mode, while V and H pass
                        ' strmode.
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrLclRet = objbl.FnchkStat(strunqid, XMLStr, StrSchXML, "")
                        dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = ""
                        ' Any status other than "-1" is a failed check: its message replaces
                        ' StrErrMsg and the status is recoded to "1".
                        If StrLclRet(0) <> "-1" Then
                            StrErrMsg = StrLclRet(1)
                            StrLclRet(0) = "1"
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet
                        Else
                            ' Looks for a pending unauthorised entry for this menu, key value and
                            ' branch. "6" adds process message P010, "0" means none is pending,
                            ' and any other code carries the pending record.
                            StrRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                            ' After the P010 message, control falls through to the Return below,
                            ' so slot 0 stays "6".
                            If StrRet(0) = "6" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", objthedll.FNReadResource("P010", strlang, "MSG"), "")
                                StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            ElseIf StrRet(0) <> "0" Then
                                ' The pending record is nested: the first cell of the outer data
                                ' set holds the saved screen XML, which is parsed again into ds1.
                                dsvald = objthedll.FnXMLToDS(StrRet(1), "")
                                ds1 = objthedll.FnXMLToDS(dsvald.Tables(0).Rows(0)(0), "")
                                ' If the nested data has no rows, control falls through and
                                ' returns StrRet with the raw slot 1 from FnFetchFrmDB.
                                If ds1.Tables(0).Rows.Count > 0 Then
                                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds1, StrErrMsg)
                                    Return StrRet
                                End If
                            Else
                                'Call Additional method here for extra field fetching from table
                                dsRec = objdal.FnBRS_sRecStatDetls(strunqid, dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("BrID"), dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("BRSAcctID"), dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("FrmBrID"), dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("ToBrID"), dsobj.Tables("TBLCONTROL").Rows(0)("UptoDate"), dsobj.Tables("TBLCONTROL").Rows(0)("DtOfDep"))
                                ' The grid is filled only when the query returned a table with at
                                ' least one row; otherwise DataGrid1 stays empty.
                                If dsRec.Tables.Count > 0 AndAlso dsRec.Tables(0).Rows.Count > 0 Then
                                    dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = dsRec.GetXml()
                                End If
                                XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                StrRet(0) = "-1"
                                StrRet(1) = XMLStr
                            End If
                            Return StrRet
                        End If

                        'Fetching only for UnAuthorised Data
                    Case "U"
                        Dim dsPK As New DataSet
                        Dim strData() As String
                        Dim v_DsStr As New DataSet
                        Dim dsCmnS As New DataSet
                        Dim dsSupp As New DataSet
                        ' Multiselect holds the selected rows as XML; only the first row's PK_ID
                        ' is used.
                        strxml = dsobj.Tables("TBLCONTROL").Rows(0)("Multiselect")
                        ' An empty string or an empty serialized data set means nothing was
                        ' selected, so StrRet is returned as it stands.
                        If strxml <> "" And strxml <> "<NewDataSet />" Then
                            dsPK = objthedll.FnXMLToDS(strxml, "")
                            strPKID = dsPK.Tables(0).Rows(0)("PK_ID")
                            ' The stored entry nests the saved screen XML in the first cell of its
                            ' first table, so it is parsed twice.
                            strData = objuna.FnGETUnAuth(strunqid, strPKID)
                            v_DsStr = objthedll.FnXMLToDS(strData(1), "")
                            dsCmnS = objthedll.FnXMLToDS(v_DsStr.Tables(0).Rows(0)(0), "")
                            ' The saved screen's old grid is cleared before the current
                            ' supplementary rows are attached.
                            dsCmnS.Tables("TBLCONTROL").Rows(0)("DataGrid1") = ""
                            'UnAuth  Supplementary Data
                            dsSupp = objdal.FnBRS_sfetchRecStatDetls(strunqid, strxml)
                            ' Grid rows come from the supplementary query driven by the same
                            ' Multiselect XML.
                            If dsSupp.Tables.Count > 0 AndAlso dsSupp.Tables(0).Rows.Count > 0 Then
                                dsCmnS.Tables("TBLCONTROL").Rows(0)("DataGrid1") = dsSupp.GetXml()
                            End If
                            ' The saved screen (dsCmnS) is returned here, not the request's dsobj;
                            ' the branch then reaches the final Return.
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsCmnS, StrErrMsg)
                            StrRet(0) = "-1"
                        Else
                            Return StrRet
                        End If

                        'Supplementary Data Fetching
                    Case "V"
                        objbl.ScrXmlSchema = _ScrXmlSchema
                        StrLclRet = objbl.FnchkStat(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg), StrSchXML, strmode)
                        If StrLclRet(0) <> "-1" Then
                            StrErrMsg = StrLclRet(1)
                            StrLclRet(0) = "1"
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet
                        Else
                            Dim BRID As String
                            Dim BRSACCTID As String
                            Dim PrdId As String
                            Dim UPTO As String
                            ' Key values come from the table named by strTblName. A missing row 0
                            ' or a DBNull value would throw here, and the exception is rethrown.
                            BRID = dsobj.Tables(strTblName).Rows(0)("BrID")
                            PrdId = dsobj.Tables(strTblName).Rows(0)("BRSPrdId")
                            BRSACCTID = dsobj.Tables(strTblName).Rows(0)("BRSAcctID")
                            UPTO = dsobj.Tables("TBLCONTROL").Rows(0)("UptoDate")
                            Dim strrec() As String
                            strrec = objdal.FnBRS_sSelBillsView(strunqid, BRID, PrdId, BRSACCTID, UPTO)
                            ' Slot 0 "0" means no bills matched; V017 is appended and the
                            ' unchanged screen is returned with status "0".
                            If strrec(0) = "0" Then
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objthedll.FNReadResource("V017", strlang, "MSG"), "")
                                strrec(0) = "0"
                                strrec(1) = StrErrMsg
                                strrec(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                                Return strrec
                            End If
                            ' The result is expected to hold at least three tables, ordered as the
                            ' comments below name them. Indexing Tables(2) throws if fewer arrive.
                            dsHis = objthedll.FnXMLToDS(strrec(1), "")
                            Dim dtHis1 As DataTable
                            Dim dtHis2 As DataTable
                            'BillsReceivDet
                            dtHis1 = dsHis.Tables(0).Copy()
                            dssel.Tables.Add(dtHis1)
                            ' Only this first table reaches the grid, under the row name ITEMDET.
                            dssel.Tables(0).TableName = "ITEMDET"
                            'Billsreceivble
                            dtHis1 = dsHis.Tables(1).Copy()
                            ds.Tables.Add(dtHis1)
                            ds.Tables(0).TableName = "ITEMDET"
                            'BillsCrstbl
                            dtHis2 = dsHis.Tables(2).Copy()
                            ds1.Tables.Add(dtHis2)
                            If dssel.Tables.Count > 0 AndAlso dssel.Tables(0).Rows.Count > 0 Then
                                dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = dssel.GetXml()
                            End If
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            StrRet(0) = -1
                            Return StrRet
                        End If
                        'For Fetching history 
                    Case "H"
                        Dim dsappvr As DataSet = New DataSet
                        objbl.ScrXmlSchema = _ScrXmlSchema
                        StrLclRet = objbl.FnchkStat(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg), StrSchXML, strmode)
                        If StrLclRet(0) <> "-1" Then
                            StrErrMsg = StrLclRet(1)
                            StrLclRet(0) = "1"
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet
                        Else
                            Dim arrHistory() As String
                            Dim dtHis4 As DataTable
                            Dim dtHis6 As DataTable
                            ' HDU_PK_ID in TBLCONTROLDEF links the screen to the history record
                            ' being viewed.
                            strlinkid = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                            arrHistory = objdal.FnBRS_sBillsStat_Sel_H(strunqid, strlinkid)
                            dsappvr = objthedll.FnXMLToDS(arrHistory(1), "")
                            dtHis4 = dsappvr.Tables(0).Copy()
                            dssel.Tables.Add(dtHis4)
                            dssel.Tables(0).TableName = "ITEMDET"
                            dtHis4 = dsappvr.Tables(1).Copy()
                            ds.Tables.Add(dtHis4)
                            dtHis6 = dsappvr.Tables(2).Copy()
                            ds1.Tables.Add(dtHis6)
                            ds.Tables(0).TableName = "ITEMDET"
                            ' Each grid row gets hdnaccdet, a cell holding nested XML for its
                            ' detail rows.
                            dssel.Tables(0).Columns.Add("hdnaccdet")
                            ' For each grid row, every ds1 row with the same BRDID triggers a copy
                            ' of all rows of ds.Tables(0) into the cell, since the view has no row
                            ' filter. If two ds1 rows share a BRDID, the same XML is built twice
                            ' and the second write stands. A grid row with no match keeps
                            ' hdnaccdet empty.
                            For i As Integer = 0 To dssel.Tables(0).Rows.Count - 1
                                For j = 0 To ds1.Tables(0).Rows.Count - 1
                                    Dim dvHistoryRpy As New DataView(ds.Tables(0))
                                    If dssel.Tables(0).Rows(i)("BRDID") = ds1.Tables(0).Rows(j)("BRDID") Then
                                        Dim dsHistoryRpy As New DataSet
                                        dsHistoryRpy.Tables.Add("ITEMDET")
                                        Dim drHistoryRpy As DataRow
                                        For ik As Integer = 0 To dvHistoryRpy.Table.DefaultView.Count - 1
                                            drHistoryRpy = dsHistoryRpy.Tables("ITEMDET").NewRow()
                                            dsHistoryRpy.Tables("ITEMDET").Rows.Add(drHistoryRpy)
                                            For ic As Integer = 0 To dvHistoryRpy.Table.Columns.Count - 1
                                                ' Values pass through Convert.ToString, so DBNull
                                                ' becomes an empty string. Row ik of the copy lines
                                                ' up with row ik of the view.
                                                Call FnAssignToDS1(dsHistoryRpy, dvHistoryRpy.Table.Columns(ic).ColumnName, Convert.ToString(dvHistoryRpy.Table.DefaultView(ik)(ic)), ik)
                                            Next
                                        Next
                                        Dim rpychk As String = objthedll.FnXMLInAttrFrmt(dsHistoryRpy)
                                        dssel.Tables(0).Rows(i)("hdnaccdet") = rpychk
                                    End If
                                Next
                            Next
                            ' History grid XML uses the attribute format, while the M, U and V
                            ' branches use GetXml output.
                            strxml = objthedll.FnXMLInAttrFrmt(dssel)
                            dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strxml
                            dsRec = objdal.FnBRS_sRecStatDetls(strunqid, dsobj.Tables(strTblName).Rows(0)("BrID"), dsobj.Tables(strTblName).Rows(0)("FrmBrID"), dsobj.Tables(strTblName).Rows(0)("ToBrID"), dsobj.Tables(strTblName).Rows(0)("BRSPrdId"), dsobj.Tables(strTblName).Rows(0)("BRSAcctID"), "")
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            StrRet(0) = -1
                            Return StrRet
                        End If
                End Select
                Return StrRet
            Catch ex As Exception
                Throw
            Finally
                objDATxn.FuncCloseConnection(strunqid)
            End Try
        End Function

#End Region

#Region "Fn_FnTaskGroup"
        ''' <summary>
        ''' Targets the last row of TBLOMTASK, or one row past it when IsNewDataRow is True,
        ''' appending that row if needed. With 2 rows, False writes index 1 and True adds and writes
        ''' index 2. With an empty table and False, the index is -1 and the write throws.
        ''' </summary>
        Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
            Try
                Dim drowIndex As Integer
                drowIndex = dsTask.Tables("TBLOMTASK").Rows.Count - 1
                If IsNewDataRow = True Then
                    drowIndex = drowIndex + 1
                    If dsTask.Tables("TBLOMTASK").Rows.Count <= drowIndex Then
                        Dim drowNewRow As DataRow
                        drowNewRow = dsTask.Tables("TBLOMTASK").NewRow()
                        dsTask.Tables("TBLOMTASK").Rows.Add(drowNewRow)
                    End If
                End If
                dsTask.Tables("TBLOMTASK").Rows(drowIndex)("CTLID") = CtlID
                ' Comparing a Char to Nothing tests against ChrW(0), so passing that character
                ' behaves like omitting the argument and stores "".
                If yRnEnable <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(drowIndex)("ENABLE") = yRnEnable
                Else
                    dsTask.Tables("TBLOMTASK").Rows(drowIndex)("ENABLE") = ""
                End If
                If yRnVisible <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(drowIndex)("VISIBLE") = yRnVisible
                Else
                    dsTask.Tables("TBLOMTASK").Rows(drowIndex)("VISIBLE") = ""
                End If
                If yRnReadOnly <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(drowIndex)("READONLY") = yRnReadOnly
                Else
                    dsTask.Tables("TBLOMTASK").Rows(drowIndex)("READONLY") = ""
                End If
                If yRnRowHide <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(drowIndex)("ROWHIDE") = yRnRowHide
                Else
                    dsTask.Tables("TBLOMTASK").Rows(drowIndex)("ROWHIDE") = ""
                End If
                If yRnClearCtl <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(drowIndex)("CLEARCTL") = yRnClearCtl
                Else
                    dsTask.Tables("TBLOMTASK").Rows(drowIndex)("CLEARCTL") = ""
                End If
                ' In VB a String compared with Nothing matches "", so an empty focus target is
                ' also stored as "".
                If FocusToCtlID <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(drowIndex)("FOCUSTOCTRL") = FocusToCtlID
                Else
                    dsTask.Tables("TBLOMTASK").Rows(drowIndex)("FOCUSTOCTRL") = ""
                End If
            Catch ex As Exception
                Throw
            End Try
        End Function
#End Region

#Region "FnDeleteFrmDB:"
        Public Function FnDeleteFrmDB(ByVal XMLStr As String, ByVal allowoverride As Boolean) As String()
        End Function

#End Region

    End Class
End Namespace
