' Serves a bills record-status screen. FnFetchFrmDB loads the incoming screen XML into the shared
' dataset dsobj and opens a connection keyed by strunqid. It then branches on strmode: M loads one
' entry from the unauthorized store or live status details, U merges several selected unauthorized
' entries into one grid, V runs a view query, and H rebuilds a history record with nested account
' details per grid row. Each branch writes its grid as XML into TBLCONTROL.DataGrid1 and returns a
' string array with a status code in index 0 and screen XML rebuilt from colnEntVar in index 1.
' FnTaskGroup fills TBLOMTASK rows that describe control states.
Imports System.Data.SqlClient
Imports System.Data
Imports System.Drawing.Color
Imports System.Math
Imports WELNONO.BRS_DAL
Imports WELNONO.DAL_BRS

Namespace BRS_OM
Partial Public Class OM_BillsRecStat_EMP


    Dim StrErrMsg1 As String = "<ERRMSG></ERRMSG>"
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>" '//Format: <ERRMSG><MSG NO="" TYPE="" VALUE=""/></ERRMSG>
    Dim _ScrXmlSchema As String
    Dim _ScrXmlCaption As String
    ''' <summary>
    ''' strunqid keys the connection opened by FuncCreateConnection together with strconn, and is
    ''' passed to every data call; the Finally block closes the connection by the same key.
    ''' </summary>
    Dim strscreenxml, strconn, strunqid As String
    ''' <summary>
    ''' Reply array shared by the fetch branches: index 0 holds the status code ("-1" success, "1"
    ''' rejected by FnchkStat), and index 1 holds the screen XML. Because it is a field, a branch
    ''' that returns it untouched hands back whatever an earlier step left in it.
    ''' </summary>
    Dim StrRet(2) As String
    Dim strdraft As String
    Dim strstatus As String
    Dim blnTxnFlag As Boolean
    Dim StrLclRet(2) As String
    Dim strchanges As String
    Dim colParamName As Collection
    Dim dsxml As New DataSet
    Dim dsfas As New DataSet
    Dim dsfas2 As New DataSet
    Dim dsOppxml As New DataSet
    Dim dsComm As DataSet
    Dim dsOBChrg As DataSet
    ''' <summary>
    ''' Picks the FnFetchFrmDB branch; only "M", "U", "V" and "H" are handled.
    ''' </summary>
    Dim strmode As String
    Dim objPost As Object
    Dim strCrtdDt As String
    Dim strScrChangXML As String
    Dim strScrMVal As String
    Dim StrDispFldName As String
    Dim strScrID As String
    Dim strUsrID As String
    Dim strPKID As String
    ''' <summary>
    ''' Name of the dsobj table whose first row supplies BrID, BRSPrdId, BRSAcctID and CMPID for the
    ''' queries.
    ''' </summary>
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
    Dim IntHdrCnt As Long    '// ILP Posting input: Please refer ILP document (Line No 9)
    Dim InsGrpSlNo As Long
    Dim StrXMLPost As String
    Dim StrFASPost As String
    Dim StrHdrXML As String
    Dim StrOppXML As String
    ''' <summary>
    ''' Passed to FnAssgnEvToStr and to every FuncSetXMLString call, so the reply XML is always
    ''' built from the same field list the request was read with.
    ''' </summary>
    Dim colnEntVar() As Collection
    Dim colparam As Collection
    Dim dblCommChrg As Double
    Dim dblOBChrg As Double
    Dim dblPreClose As Double
    Dim dblAcctRealzAmt As Double
    Dim dblAcctRealzAmt1 As Double
    Dim SetlmntID As String
    Dim SetlmntOptnName As String
    Dim colln As Collection
    Dim i, k, j As Integer
    Dim StrInstrNo As String = ""
     Dim objds As New DataSet
    Dim dsnew As New DataSet
    ''' <summary>
    ''' Screen dataset shared by all branches; it must hold TBLCONTROL, and also TBLCONTROLDEF and
    ''' the strTblName table where a branch reads them.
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
    Dim objdal As New BRS_DAL.DAL_BillsEnty_EMP
    Dim objdal1 As New DAL_BRS.DAL_BRSPosting
    Dim ObjChrgCal As New clsDmdChrgCalc
    Dim objxmlmsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objsys As New DAL_WELNONO.clsWELNONO
    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Dim objBnkSys As New DAL_WELNONO.clsWELNONO
    Dim objILP As New clsInstLdgrPosting
    Dim objtheysdll As New WELNONOFRW.FRW.TTDeveloper.StrManip

    Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    ''' <summary>
    ''' Source of entries not yet authorized: FnFetchFrmUnAuth for mode M, FnGETUnAuth for each
    ''' selected key in mode U.
    ''' </summary>
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon()
    ''' <summary>
    ''' Used for every XML to DataSet conversion and back, including the attribute-format output in
    ''' mode H.
    ''' </summary>
    Dim objthedll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objconfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config

    Dim objbl As New BRS_BL.BL_BillsEnty_EMP
    Dim BRSpost As New OM_BRS.OM_BRSPosting
    Dim objBRVld As New BRValidation.ClsBRValidation
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator

#Region "Standard Functions"
#Region " Fetch Functions  "
    ''' <summary>
    ''' FnAssgnEvToStr runs with the input XML, colnEntVar and dsobj before any dsobj table is read,
    ''' and each branch then works on dsobj.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, ByVal allowoverride As Boolean) As String()
        Try
            Dim stringvalue As String
            Dim strGridXml As String
            Dim DS, DSInstr, ds1, dsAcctdet As DataSet
            Dim Dth As DataTable
            Dim DtInstr, dth2 As DataTable
            Dim i, j, k As Integer
            Dim strRetUna(), StrTxnID() As String
            Dim dsGrid As DataSet
            Dim dsxml1 As DataSet
            Dim dsdrmain1 As DataSet
            Dim dtrnew As DataRow
            Dim dsSelect As DataSet
            Dim dsInstrUpd As DataSet
            Dim StrHpkid() As String
            Dim l As Integer
            Dim dvInstrAcct As DataView
            Dim dsTempAccDet As DataSet
            Dim drnew As DataRow
            Dim strAcctDet As String

            DS = New DataSet
            dsGrid = New DataSet
            dsAcctdet = New DataSet
            dsInstrUpd = New DataSet
            ReDim strRetUna(2)
            ReDim StrTxnID(2)
            DSInstr = New DataSet

            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            ' Clearing the grid first means a branch that finds no rows replies with an empty grid
            ' instead of the grid the request carried.
            dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = ""

            ' The group ID is fetched once per call and passed to every FnchkStat.
            Dim strGroup As String = objdal.FnFetchGroupID(strunqid, strScrID)
            Select Case strmode
                Case "M"
                    Dim dsxml11 As New DataSet
                    Dim dsdrmain11 As New DataSet
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ' The check runs on XML rebuilt from dsobj, so it sees the parsed screen
                    ' values rather than the raw input.
                    StrLclRet = objbl.FnchkStat(strunqid, XMLStr, strGroup)
                    ' Any code other than "-1" is a rejection: the message text becomes StrErrMsg,
                    ' the code is forced to "1", and the screen is returned with that message.
                    ' Modes V and H reject the same way.
                    If StrLclRet(0) <> "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    Dim dsunauthview1 As New DataSet
                    StrRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                    ' Code "6" adds message P010 and builds the reply from the screen data in
                    ' dsobj. StrRet(0) stays "6" for the caller.
                    If StrRet(0) = "6" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", objthedll.FNReadResource("P010", "en-US", "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ElseIf StrRet(0) <> "0" Then
                        ' Any other non-zero code carries XML whose first cell holds a second XML
                        ' document, the stored screen data. It is parsed twice and returned only
                        ' when it has rows; otherwise StrRet is returned as received.
                        dsxml1 = objthedll.FnXMLToDS(StrRet(1))
                        dsdrmain1 = objthedll.FnXMLToDS(dsxml1.Tables(0).Rows(0).Item(0))
                        If dsdrmain1.Tables(0).Rows.Count > 0 Then
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsdrmain1, StrErrMsg)
                            Return StrRet
                        End If
                    Else
                        ' Code "0" means the unauthorized store had nothing to return, so details
                        ' are read live for the screen's branch, product, account, cut-off date
                        ' and CMPID. The grid is filled only when the first returned table has
                        ' rows.
                        DSInstr = objdal.FnBRS_sRecStatDetls_EMP(strunqid, _
                                                         CStr(dsobj.Tables(strTblName).Rows(0).Item("BrID")), _
                                                         CStr(dsobj.Tables(strTblName).Rows(0).Item("BRSPrdId")), _
                                                         CStr(dsobj.Tables(strTblName).Rows(0).Item("BRSAcctID")), _
                                                         CStr(dsobj.Tables("TBLCONTROL").Rows(0).Item("UptoDate")), _
                                                         CStr(dsobj.Tables(strTblName).Rows(0).Item("CMPID")), _
                                                         strMnuID)

                        If DSInstr.Tables.Count > 0 Then
                            If DSInstr.Tables(0).Rows.Count > 0 Then
                                dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = DSInstr.GetXml()
                            End If
                        End If
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "-1"
                        StrRet(1) = XMLStr
                    End If
                    Return StrRet

                Case "U"
                    Dim dsupd1 As New DataSet
                    Dim dsxml11 As New DataSet
                    Dim dsdrmain11 As New DataSet
                    Dim dsmulti As New DataSet
                    ' Multiselect holds the chosen entries as dataset XML; an empty string or an
                    ' empty NewDataSet means nothing was chosen, and StrRet goes back as it
                    ' stands.
                    strxml = CStr(dsobj.Tables("TBLCONTROL").Rows(0).Item("Multiselect"))
                    If strxml <> "" And strxml <> "<NewDataSet />" Then
                        dsmulti = objthedll.FnXMLToDS(strxml)
                        For i = 0 To dsmulti.Tables(0).Rows.Count - 1
                            strPKID = dsmulti.Tables(0).Rows(i).Item("PK_ID")


                            ' Each PK_ID is fetched from the unauthorized store, and its stored
                            ' screen XML replaces dsobj. The first entry becomes dsupd1, so its
                            ' header fields are the ones returned.
                            strRetUna = objuna.FnGETUnAuth(strunqid, strPKID)
                            ds1 = objthedll.FnXMLToDS(strRetUna(1))
                            dsobj = objthedll.FnXMLToDS(ds1.Tables(0).Rows(0)(0))
                            If i = 0 Then
                                dsupd1 = dsobj.Copy()
                            Else
                                strGridXml = CStr(dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1"))
                                ' Every row of each later entry's grid is read.
                                ds1 = objthedll.FnXMLToDS(strGridXml)
                                stringvalue = CStr(dsupd1.Tables("TBLCONTROL").Rows(0).Item("DataGrid1"))
                                dsSelect = objthedll.FnXMLToDS(stringvalue)
                                ' Each new row is addressed by its own index after it is appended.
                                For k = 0 To ds1.Tables(0).Rows.Count - 1
                                    ' Example: with 3 ITEMDET rows in the base grid and 2 rows in
                                    ' a later entry, rows are appended at indexes 3 and 4, and
                                    ' each is filled column by column with FnAssignToDS1 at
                                    ' Rows.Count - 1.
                                    dtrnew = dsSelect.Tables("ITEMDET").NewRow
                                    dsSelect.Tables("ITEMDET").Rows.Add(dtrnew)
                                    For j = 0 To ds1.Tables(0).Columns.Count - 1
                                        FnAssignToDS1(dsSelect, ds1.Tables(0).Columns(j).ColumnName, _
                                                     CStr(ds1.Tables(0).Rows(k).Item(j)), dsSelect.Tables("ITEMDET").Rows.Count - 1)
                                    Next j
                                Next k
                                stringvalue = objthedll.FnDSToXML(dsSelect)
                                dsupd1.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = stringvalue

                            End If

                        Next i
                        ' The reply is built from the merged dsupd1; after the loop, dsobj holds
                        ' only the last entry read.
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsupd1, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        Return StrRet
                    End If


                Case "V"
                    Dim dsview1 As New DataSet
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrLclRet = objbl.FnchkStat(strunqid, XMLStr, strGroup, strmode)
                    If StrLclRet(0) <> "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    Dim BrId, PrdId, AcctID, UptoDt As String
                    BrId = CStr(dsobj.Tables(strTblName).Rows(0).Item("BrID"))
                    PrdId = CStr(dsobj.Tables(strTblName).Rows(0).Item("BRSPrdId"))
                    AcctID = CStr(dsobj.Tables(strTblName).Rows(0).Item("BRSAcctID"))
                    UptoDt = CStr(dsobj.Tables("TBLCONTROL").Rows(0).Item("UptoDate"))
                    ' The returned XML must hold at least three tables, since indexes 0 to 2 are
                    ' copied below. The first becomes the ITEMDET grid, and the second and third
                    ' are copied into their own datasets.
                    Dim strHis() As String = objdal.FnBRS_sSelBillsView(strunqid, BrId, PrdId, AcctID, UptoDt)
                    dsHis = objthedll.FnXMLToDS(strHis(1))

                    Dth = dsHis.Tables(0).Copy()
                    dsGrid.Tables.Add(Dth)
                    dsGrid.Tables(0).TableName = "ITEMDET"

                    DtInstr = dsHis.Tables(1).Copy()
                    dsInstrUpd.Tables.Add(DtInstr)
                    dsInstrUpd.Tables(0).TableName = "ITEMDET"

                    Dth2 = dsHis.Tables(2).Copy()
                    dsAcctdet.Tables.Add(Dth2)

                    If dsGrid.Tables.Count > 0 Then
                        If dsGrid.Tables(0).Rows.Count > 0 Then
                            dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = dsGrid.GetXml()
                        End If
                    End If
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ' The Integer -1 is stored in a String element as "-1", the same success code
                    ' the other branches set.
                    StrRet(0) = -1
                    Return StrRet
                Case "H"
                    Dim dsHis As New DataSet

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrLclRet = objbl.FnchkStat(strunqid, XMLStr, strGroup, strmode)
                    If StrLclRet(0) <> "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If

                    ' The history key comes from TBLCONTROLDEF.HDU_PK_ID; the returned XML must
                    ' again hold three tables.
                    strlinkid = CStr(dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"))
                    StrHpkid = objdal.FnBRS_sBillsStat_Sel_H(strunqid, strlinkid)

                    dsHis = objthedll.FnXMLToDS(StrHpkid(1))
                    Dth = dsHis.Tables(0).Copy()
                    dsGrid.Tables.Add(Dth)
                    dsGrid.Tables(0).TableName = "ITEMDET"
                    DtInstr = dsHis.Tables(1).Copy()
                    dsInstrUpd.Tables.Add(DtInstr)
                    dsInstrUpd.Tables(0).TableName = "ITEMDET"
                    Dth2 = dsHis.Tables(2).Copy()
                    dsAcctdet.Tables.Add(Dth2)
                    ' hdnaccdet gives each grid row its own nested XML of matching link rows, so
                    ' the column has to exist before the loop writes it.
                    dsGrid.Tables(0).Columns.Add("hdnaccdet")
                    For i = 0 To dsGrid.Tables(0).Rows.Count - 1
                        For j = 0 To dsAcctdet.Tables(0).Rows.Count - 1
                            dvInstrAcct = New DataView(dsInstrUpd.Tables(0))
                            ' The filter is set on the table's DefaultView, not on the new
                            ' DataView, and the copy loop reads DefaultView too. Example: an
                            ' account-detail BRDID of 7 leaves only link rows whose
                            ' BRDID_BRS_tInstrAcctLink is '7'.
                            dvInstrAcct.Table.DefaultView.RowFilter = "BRDID_BRS_tInstrAcctLink='" & (dsAcctdet.Tables(0).Rows(j).Item("BRDID")) & "'"
                            ' A grid row with no equal BRDID in the third table keeps hdnaccdet as
                            ' DBNull.
                            If dsGrid.Tables(0).Rows(i).Item("BRDID") = dsAcctdet.Tables(0).Rows(j).Item("BRDID") Then
                                ' A fresh dataset per match keeps one grid row's link rows from
                                ' mixing with another's; the rows are written by index k, the row
                                ' just added.
                                dsTempAccDet = New DataSet
                                dsTempAccDet.Tables.Add("ITEMDET")

                                For k = 0 To dvInstrAcct.Table.DefaultView.Count - 1
                                    drnew = dsTempAccDet.Tables("ITEMDET").NewRow
                                    dsTempAccDet.Tables("ITEMDET").Rows.Add(drnew)
                                    For l = 0 To dvInstrAcct.Table.Columns.Count - 1
                                        FnAssignToDS1(dsTempAccDet, dvInstrAcct.Table.Columns(l).ColumnName, _
                                                      dvInstrAcct.Table.DefaultView.Item(k).Item(l), k)
                                    Next
                                Next
                                ' The filtered rows are serialized in attribute format and stored
                                ' in the grid row's hdnaccdet.
                                strAcctDet = objthedll.FnXMLInAttrFrmt(dsTempAccDet)
                                dsGrid.Tables(0).Rows(i).Item("hdnaccdet") = strAcctDet
                            End If
                        Next
                    Next
                    ' The whole grid, nested hdnaccdet values included, replaces DataGrid1 in
                    ' attribute-format XML.
                    strxml = objthedll.FnXMLInAttrFrmt(dsGrid)
                    dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = strxml

                    DSInstr = objdal.FnBRS_sRecStatDetls(strunqid, _
                                                 CStr(dsobj.Tables(strTblName).Rows(0).Item("BrID")), _
                                                CStr(dsobj.Tables(strTblName).Rows(0).Item("BRSPrdId")), _
                                                CStr(dsobj.Tables(strTblName).Rows(0).Item("BRSAcctID")), _
                                                CStr(dsobj.Tables("TBLCONTROL").Rows(0).Item("UptoDate")), _
                                                strMnuID)

                    If DSInstr.Tables.Count > 0 Then
                        If DSInstr.Tables(0).Rows.Count > 0 Then
                        End If

                    End If

                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrRet(0) = -1
                    Return StrRet

            End Select
            ' Reached after mode U, or for any unlisted mode, which gets StrRet back unchanged
            ' from before the call.
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' Runs on every exit, the early rejections and rethrown errors included, so the
            ' connection keyed by strunqid is released each time.
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

    
#End Region

#Region "Task "

    ''' <summary>
    ''' Without IsNewDataRow the last existing TBLOMTASK row is overwritten, so the table needs at
    ''' least one row; an empty table gives index -1. With IsNewDataRow a new row is appended and
    ''' filled.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = "", Optional ByVal yRnVisible As Char = "", Optional ByVal yRnReadOnly As Char = "", Optional ByVal yRnRowHide As Char = "", Optional ByVal yRnClearCtl As Char = "", Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim i As Integer
            i = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow = True Then
                i = i + 1
                ' i equals Rows.Count here, so this test always passes and a row is always added.
                If dsTask.Tables("TBLOMTASK").Rows.Count <= i Then
                    Dim drNew As DataRow
                    drNew = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(drNew)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(i).Item("CTLID") = CtlID
            ' A flag equal to Nothing, the Char zero value, stores an empty string, so a caller
            ' skips a setting by leaving it out; a set flag is stored as its single character.
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(i).Item("ENABLE") = ""
            End If
            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(i).Item("VISIBLE") = ""
            End If
            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(i).Item("READONLY") = ""
            End If
            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(i).Item("ROWHIDE") = ""
            End If
            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(i).Item("CLEARCTL") = ""
            End If
            ' For a String, VB compares Nothing and "" as equal, so either one writes an empty
            ' string.
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(i).Item("FOCUSTOCTRL") = ""
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing for any input; neither parameter is read.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, ByVal allowoverride As Boolean) As String()
        Return Nothing

    End Function
#End Region

#End Region

End Class
End Namespace
