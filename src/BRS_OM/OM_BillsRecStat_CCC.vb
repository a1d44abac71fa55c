' Serves a bills recovery-status screen. FnFetchFrmDB first passes the incoming screen XML to
' FnAssgnEvToStr together with colnEntVar and dsobj. It then opens a connection keyed by strunqid
' and branches on strmode to build a reply from live details (M), pending unauthorized data (U),
' view data (V) or history (H). Each reply is a string array whose slot 0 holds a status code and
' slot 1 the screen XML rebuilt by FuncSetXMLString. The class fields are shared across calls, so
' values left in StrRet, StrErrMsg or strPKID by one call stay visible to the next. FnTaskGroup
' writes one row of control-behaviour flags into a TBLOMTASK table.
Imports System.Xml
Namespace BRS_OM
Partial Public Class OM_BillsRecStat_CCC

    ''' <summary>
    ''' Both messages start as an empty ERRMSG element. StrErrMsg gathers messages through
    ''' FuncAppendMessage and is embedded in every reply built by FuncSetXMLString.
    ''' </summary>
    Private StrErrMsg1 As String = "<ERRMSG></ERRMSG>"
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Private _ScrXmlSchema As String 'to set the Xml Schema fromDataGrid.VB
    Private _ScrXmlCaption As String 'to set the Xml Caption from DataGrid.VB

    Private strscreenxml As String 'to retreive the current screen xml structure
    Private strconn As String
    Private strunqid As String
    ''' <summary>
    ''' Declared with upper bound 2, so it has three slots (0 to 2). The code here uses slot 0 for
    ''' the status code and slot 1 for the reply XML.
    ''' </summary>
    Private StrRet(2) As String        'To store the Return String
    Private strdraft As String 'to store the draft mode
    Private strstatus As String 'to store the status for authorization
    Private blnTxnFlag As Boolean 'Transaction Flag
    ''' <summary>
    ''' Receives the FnchkStat result. Any slot-0 value other than "-1" is treated as a failed
    ''' check.
    ''' </summary>
    Private StrLclRet(2) As String
    Private strchanges As String
    Private colParamName As Collection
    Dim dsxml As New DataSet  'to store the result as per Filter Condition
    Dim dsfas As New DataSet ' to store the posting details for FAS 1
    Dim dsfas2 As New DataSet ' to store the posting details for FAS 1
    Dim dsOppxml As New DataSet ' to store the Filterd result
    Dim dsComm, dsOBChrg As DataSet
    Dim strmode As String 'to hold the value in MODE
    Dim objPost As Object
    Dim strCrtdDt As String
    Dim strScrChangXML As String
    Dim strScrMVal As String
    Dim StrDispFldName As String

    Dim strScrID As String
    Dim strUsrID As String
    Dim strPKID As String
    Dim strTblName As String
    Dim StrOprBrId As String
    Dim strlang As String
    Dim strMsgID As String
    Dim strlinkid As String
    Dim strBusnDt As String
    Dim strInputDate As String
    Dim strTxnPrdID As String
    Dim strTxnAcctID As String
    Dim strPrdType As String
    Dim InstrNo As String
    Dim strTxnBrID As String
    Dim strTxnID As String
    Dim strInsGrpID As String
    Dim StrRtnILP(4) As String
    Dim strtxnflag As String
    Dim strMnuID As String


    Dim strxml As String
    Private IntHdrCnt As Long ' to hold row count for getting perticular xml
    Private InsGrpSlNo As Long
    Dim StrXMLPost, StrFASPost, StrHdrXML, StrOppXML As String
    Dim colnEntVar() As Collection 'to hold the Input column
    Dim colparam As Collection 'to hold colparams corresponding to indivudual graphs 
    Private dblCommChrg, dblOBChrg, dblPreClose, dblAcctRealzAmt, dblAcctRealzAmt1 As Double
    Dim SetlmntID, SetlmntOptnName As String
    Dim colln As Collection
    Private i, k, j As Integer
    Dim StrInstrNo As String = ""

    Dim objds As New DataSet
    Dim dsnew As New DataSet        ' to store the data get from the UI. It is temporary.
    ''' <summary>
    ''' The working screen dataset. It holds TBLCONTROL, TBLCONTROLDEF and the table named by
    ''' strTblName, and each reply is serialised from it.
    ''' </summary>
    Dim dsobj As New DataSet
    Dim dsapp As New DataSet
    Dim dsby As New DataSet
    Dim dsdraft As New DataSet
    Dim ds As New DataSet
    Dim ds2 As New DataSet
    Dim dsHis As New DataSet
    Dim dssel As New DataSet
    Dim ds1 As New DataSet
    Dim dssupd As New DataSet
    Dim TxnFlag As Boolean
    ''' <summary>
    ''' Shared helpers: objdal supplies the group ID and the BRS queries, objuna looks up pending
    ''' unauthorized records, objxmlmsg assembles reply XML and objthedll converts XML to DataSets.
    ''' </summary>
    Dim objdal As New WELNONO.BRS_DAL.DAL_BillsEnty_CCC
    Dim objdal1 As New WELNONO.DAL_BRS.DAL_BRSPosting_CCC
    Dim ObjChrgCal As New clsDmdChrgCalc
    Dim objxmlmsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objsys As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objBnkSys As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objILP As New clsInstLdgrPosting

    Dim objtheysdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objthedll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objconfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objbl As New WELNONO.BRS_BL.BL_BillsEnty_CCC
    Private BRSpost As New WELNONO.OM_BRS.OM_BRSPosting_CCC

    Private objBRVld As New WELNONO.BRValidation.ClsBRValidation
    Private objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator

    ''' <summary>
    ''' Returns StrRet or StrLclRet. Slot 0 is "-1" on success and "1" when the status check fails;
    ''' in mode M the pending-record lookup can also pass its own code through, such as "6".
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, ByVal allowoverride As Boolean) As String()

        Try

            Dim ds As New DataSet
            Dim dsmain As New DataSet
            Dim dsHdr As New DataSet
            Dim dsmain1 As New DataSet
            Dim arerr() As String = New String(2) {}
            Dim arsend() As String = New String(2) {}
            Dim dsRecStat As New DataSet

            ' These locals shadow the class fields i, k and j, so the loops below leave the shared
            ' counters untouched.
            Dim i As Integer
            Dim k As Integer
            Dim j As Integer
            Dim Dtthrudt As String
            Dim oview As DataView
            Dim strGrpID As String

            ' Must run before the connection is opened, because the connection and every later
            ' data call use strunqid and strconn.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            ' The grid is cleared first, so a reply carries grid data only when a branch below
            ' fills DataGrid1 again.
            dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = "" 'Blanking the datagrid when ever controls are disabled

            ' The group ID is passed to FnchkStat in modes M, V and H.
            strGrpID = objdal.FnFetchGroupID(strunqid, strScrID)

            ' Any other mode falls through and returns StrRet as it already stands in the field.
            Select Case strmode
                Case "M"
                    Dim dsDraftMain As New DataSet

                    Dim ardsHdrDraft As New DataSet

                    'Validations same as findy authorization
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    ' XMLStr is rebuilt from dsobj so the check sees the blanked grid. Unlike V
                    ' and H, this branch passes an empty mode string to FnchkStat.
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrLclRet = objbl.FnchkStat(strunqid, XMLStr, strGrpID, "")
                    If StrLclRet(0) <> "-1" Then
                        ' On failure, the message from slot 1 becomes StrErrMsg, the status is
                        ' forced to "1", and the screen XML is rebuilt around the message.
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1" 'Its not Authorzied and hence mark as unauth status
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If

                    Dim dsNewDraft As New DataSet
                    ' The pending-record lookup uses whatever strPKID the field holds; this branch
                    ' does not set it.
                    StrRet = objuna.FnGETUnAuth(strunqid, strPKID)
                    ' For code "6", message P010 is appended and the reply is built around dsHdr,
                    ' which has no tables at this point. Slot 0 stays "6".
                    If StrRet(0) = "6" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", objthedll.FNReadResource("P010", "en-US", "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsHdr, StrErrMsg)
                    ElseIf StrRet(0) <> "0" Then
                        ' The lookup XML is nested: the first cell of the first table is itself
                        ' XML holding the header rows, so it is parsed twice.
                        dsDraftMain = objthedll.FnXMLToDS(StrRet(1), "")
                        dsHdr = objthedll.FnXMLToDS(dsDraftMain.Tables(0).Rows(0).Item(0), "")

                        ' A pending header with rows is returned with the lookup's own status
                        ' code. With no rows, control reaches the final Return, and slot 1 still
                        ' holds the raw lookup XML.
                        If dsHdr.Tables(0).Rows.Count > 0 Then
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsHdr, StrErrMsg)
                            Return StrRet
                        End If
                    Else
                        ' Code "0" means no pending record, so live details are fetched using the
                        ' branch range, product, account, the three screen dates and the menu ID.
                        dsRecStat = objdal.FnBRS_sRecStatDetls(strunqid, dsobj.Tables(strTblName).Rows(0).Item("BrID"), dsobj.Tables(strTblName).Rows(0).Item("FrmBrID"), dsobj.Tables(strTblName).Rows(0).Item("ToBrID"), _
                                                           dsobj.Tables(strTblName).Rows(0).Item("BRSPrdId"), dsobj.Tables(strTblName).Rows(0).Item("BRSAcctID"), dsobj.Tables("TBLCONTROL").Rows(0).Item("UptoDate"), _
                                                           dsobj.Tables("TBLCONTROL").Rows(0).Item("FromDate"), dsobj.Tables("TBLCONTROL").Rows(0).Item("ToDate"), strMnuID)
                        ' Only a non-empty result is written to DataGrid1; otherwise the grid
                        ' stays blank.
                        If dsRecStat.Tables.Count > 0 Then
                            If dsRecStat.Tables(0).Rows.Count > 0 Then
                                dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = dsRecStat.GetXml
                            End If
                        End If
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "-1"
                        StrRet(1) = XMLStr
                    End If

                    Return StrRet

                Case "U"
                    Dim dsmainDBHistory As New DataSet
                    Dim dsDetailsDB As New DataSet
                    Dim dsDetDB As New DataSet
                    Dim dsDetDBHistory As New DataSet
                    Dim dsUnAuthMain As DataSet
                    ' Mode U takes the key from TBLCONTROLDEF and runs no FnchkStat. It reaches
                    ' the final Return because this case has no Return of its own.
                    strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    Dim ardsDBMainHistory() As String
                    ardsDBMainHistory = objuna.FnGETUnAuth(strunqid, strPKID)
                    ' dsobj is replaced by the outer lookup dataset, whose first cell holds the
                    ' XML that becomes the reply.
                    dsobj = objthedll.FnXMLToDS(ardsDBMainHistory(1), "")
                    dsUnAuthMain = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0), "")
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsUnAuthMain, StrErrMsg)
                    StrRet(0) = "-1"

                Case "V"
                    Dim dsViewHistory As New DataSet
                    Dim strBrID As String
                    Dim strPrdId As String
                    Dim strAcctID As String
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    StrLclRet = objbl.FnchkStat(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg), strGrpID, strmode)

                    If StrLclRet(0) <> "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1" 'Its not Authorzied and hence mark as unauth status
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    strBrID = dsobj.Tables(strTblName).Rows(0).Item("BrID")
                    strPrdId = dsobj.Tables(strTblName).Rows(0).Item("BRSPrdId")
                    strAcctID = dsobj.Tables(strTblName).Rows(0).Item("BRSAcctID")
                    Dtthrudt = dsobj.Tables("TBLCONTROL").Rows(0).Item("UptoDate")
                    Dim ardshis() As String
                    ' Slot 1 of the result is XML with at least three tables. Table 0 is the item
                    ' list that fills the grid.
                    ardshis = objdal.FnBRS_sSelBillsView(strunqid, strBrID, strPrdId, strAcctID, Dtthrudt)

                    dsHis = objthedll.FnXMLToDS(ardshis(1), "")
                    Dim dtmain As DataTable
                    Dim dtinstr As DataTable
                    dtmain = dsHis.Tables(0).Copy()
                    dsmain.Tables.Add(dtmain)
                    dsmain.Tables(0).TableName = "ITEMDET"
                    dtmain = dsHis.Tables(1).Copy()
                    dsmain1.Tables.Add(dtmain)
                    dsmain1.Tables(0).TableName = "ITEMDET"
                    dtinstr = dsHis.Tables(2).Copy()
                    dsHdr.Tables.Add(dtinstr)
                    If dsmain.Tables.Count > 0 Then
                        If dsmain.Tables(0).Rows.Count > 0 Then
                            ' Mode V uses plain GetXml for the grid, whereas mode H uses attribute
                            ' format.
                            dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = dsmain.GetXml
                        End If
                    End If

                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ' The integer -1 is stored as the string "-1" under implicit conversion,
                    ' matching the other branches.
                    StrRet(0) = -1
                    Return StrRet
                Case "H"
                    Dim dsDetails As New DataSet
                    Dim ardsDetails() As String
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    StrLclRet = objbl.FnchkStat(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg), strGrpID, strmode)
                    If StrLclRet(0) <> "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1" 'Its not Authorzied and hence mark as unauth status
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If

                    ' History is keyed by the HDU_PK_ID taken from TBLCONTROLDEF.
                    strlinkid = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    ardsDetails = objdal.FnBRS_sBillsStat_Sel_H(strunqid, strlinkid)

                    dsDetails = objthedll.FnXMLToDS(ardsDetails(1), "")
                    Dim dtdetails As DataTable
                    Dim dtretdet As DataTable
                    Dim ardset As DataTable
                    ' Table 0 holds the items, table 1 the account-link rows and table 2 the
                    ' headers. The code reads by position, so the query must return the tables in
                    ' that order.
                    dtdetails = dsDetails.Tables(0).Copy()
                    dsmain.Tables.Add(dtdetails)
                    dsmain.Tables(0).TableName = "ITEMDET"
                    dtretdet = dsDetails.Tables(1).Copy()
                    dsmain1.Tables.Add(dtretdet)
                    ardset = dsDetails.Tables(2).Copy()
                    dsHdr.Tables.Add(ardset)
                    dsmain1.Tables(0).TableName = "ITEMDET"
                    ' The added column carries each item's linked account rows as attribute-format
                    ' XML.
                    dsmain.Tables(0).Columns.Add("hdnaccdet")
                    ' Each item row is compared with each header row. If an item matches several
                    ' headers, the last match's account XML overwrites the earlier ones.
                    For i = 0 To dsmain.Tables(0).Rows.Count - 1
                        For k = 0 To dsHdr.Tables(0).Rows.Count - 1
                            oview = New DataView(dsmain1.Tables(0))
                            ' The filter is set on the table's DefaultView rather than on oview,
                            ' and the copy loop reads that same DefaultView. For a header BRDID of
                            ' 5, only link rows with BRDID_BRS_tInstrAcctLink equal to '5' are
                            ' counted and copied.
                            oview.Table.DefaultView.RowFilter = "BRDID_BRS_tInstrAcctLink='" & dsHdr.Tables(0).Rows(k)("BRDID") & "'"
                            If dsmain.Tables(0).Rows(i)("BRDID") = dsHdr.Tables(0).Rows(k)("BRDID") Then
                                Dim Dstr As New DataSet
                                Dstr.Tables.Add("ITEMDET")
                                For j = 0 To oview.Table.DefaultView.Count - 1
                                    ' The blank row is added before FnAssignToDS1 is given index
                                    ' j, so row j exists when each cell of the filtered row is
                                    ' copied into Dstr.
                                    Dim drs As DataRow = Dstr.Tables("ITEMDET").NewRow()
                                    Dstr.Tables("ITEMDET").Rows.Add(drs)
                                    For ind As Integer = 0 To oview.Table.Columns.Count - 1
                                        FnAssignToDS1(Dstr, oview.Table.Columns(ind).ColumnName, oview.Table.DefaultView.Item(j)(ind), j)
                                    Next
                                Next
                                Dim stract As String

                                stract = objthedll.FnXMLInAttrFrmt(Dstr)
                                dsmain.Tables(0).Rows(i)("hdnaccdet") = stract
                            End If
                        Next
                    Next
                    ' The whole item table, now carrying hdnaccdet, becomes the grid XML.
                    strxml = objthedll.FnXMLInAttrFrmt(dsmain)
                    dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = strxml
                    dsRecStat = objdal.FnBRS_sRecStatDetls(strunqid, dsobj.Tables(strTblName).Rows(0).Item("BrID"), dsobj.Tables(strTblName).Rows(0).Item("FrmBrID"), dsobj.Tables(strTblName).Rows(0).Item("ToBrID"), _
                                                           dsobj.Tables(strTblName).Rows(0).Item("BRSPrdId"), dsobj.Tables(strTblName).Rows(0).Item("BRSAcctID"), dsobj.Tables("TBLCONTROL").Rows(0).Item("UptoDate"), _
                                                           dsobj.Tables("TBLCONTROL").Rows(0).Item("FromDate"), dsobj.Tables("TBLCONTROL").Rows(0).Item("ToDate"), strMnuID)
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                    StrRet(0) = -1

                    Return StrRet
                Case Else

            End Select

            Return StrRet


        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try


    End Function
    ''' <summary>
    ''' Sets flags for CtlID on the last TBLOMTASK row, or on a newly appended row when IsNewDataRow
    ''' is True. Unset flags are written as empty strings.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            ' This is the index of the last row, or -1 for an empty table. Without IsNewDataRow
            ' the table therefore needs at least one row, or Rows(-1) throws.
            Dim lngRowCount As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1

            If IsNewDataRow = True Then
                ' The index becomes Rows.Count, so the check below always holds and a row is
                ' appended. For example, with 3 rows the index is 3 and the new row lands at
                ' position 3.
                lngRowCount = lngRowCount + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= lngRowCount Then
                    Dim drAddForm As DataRow = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(drAddForm)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(lngRowCount).Item("CTLID") = CtlID


            ' An omitted Char parameter defaults to Chr(0), which equals Nothing here, so it is
            ' treated as unset and "" is written instead.
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(lngRowCount).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(lngRowCount).Item("ENABLE") = ""
            End If


            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(lngRowCount).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(lngRowCount).Item("VISIBLE") = ""
            End If

            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(lngRowCount).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(lngRowCount).Item("READONLY") = ""
            End If

            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(lngRowCount).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(lngRowCount).Item("ROWHIDE") = ""
            End If

            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(lngRowCount).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(lngRowCount).Item("CLEARCTL") = ""
            End If
            ' In Visual Basic an empty string compares equal to Nothing, so both an omitted and an
            ' empty FocusToCtlID write "".
            If FocusToCtlID <> Nothing Then

                dsTask.Tables("TBLOMTASK").Rows(lngRowCount).Item("FOCUSTOCTRL") = FocusToCtlID

            Else
                dsTask.Tables("TBLOMTASK").Rows(lngRowCount).Item("FOCUSTOCTRL") = ""
            End If

        Catch
            Throw
        End Try

    End Function

    Public Function FnDeleteFrmDB(ByVal XMLStr As String, ByVal allowoverride As Boolean) As String()

    End Function

End Class
End Namespace
