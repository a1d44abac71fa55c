' Loads record-status data for a screen and returns it as XML, branching on a mode value read from
' the incoming screen XML. FnFetchFrmDB opens a connection keyed by strunqid and runs the branch
' for the mode; the connection is closed in Finally on every exit. The branches share class-level
' fields such as dsobj, StrRet, StrLclRet and StrErrMsg. Results come back as a string array:
' element 0 is a status code, and element 1 is the screen XML rebuilt through
' objxmlmsg.FuncSetXMLString. FnTaskGroup fills TBLOMTASK rows that carry per-control display
' flags.
Imports WELNONO.BRS_BL
Imports System.Data
Imports System.Data.SqlClient
Imports TTDataAccess.FRW
Imports WELNONOFRW.FRW
Imports WELNONO.BRS_DAL
Imports WELNONO.OM_BRS
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.BRValidation
Imports WELNONOFRW.FRW.TTSeqCreator
Namespace BRS_OM

Partial Public Class OM_BillsRecStat


#Region "Declarations"
    ''' <summary>
    ''' Both error holders start as an empty ERRMSG element, and messages are appended to it. They
    ''' are instance fields, so their content carries over between calls on the same object.
    ''' </summary>
    Dim StrErrMsg1 As String = "<ERRMSG></ERRMSG>"
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"

#Region "Variable"

    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    Dim strscreenxml, strconn, strunqid As String
    ''' <summary>
    ''' Return buffers sized 0 to 2. By the convention below, index 0 holds the status ("-1" means
    ''' success, "1" means a check failed) and index 1 holds the XML.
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
    Dim strmode As String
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
    Dim IntHdrCnt As Long
    Dim InsGrpSlNo As Long
    Dim StrXMLPost As String
    Dim StrFASPost As String
    Dim StrHdrXML As String
    Dim StrOppXML As String
    Dim colnEntVar() As Collection
    Dim colparam As Collection
    Dim dblCommChrg As Double
    Dim dblOBChrg As Double
    Dim dblPreClose As Double
    Dim dblAcctRealzAmt, dblAcctRealzAmt1 As Double
    Dim SetlmntID As String
    Dim SetlmntOptnName As String
    Dim colln As Collection
    Dim i As Integer
    Dim k As Integer
    Dim j As Integer
    Dim StrInstrNo As String = ""
#End Region

    Dim objds As New DataSet, dsnew As New DataSet, dsobj As New DataSet, dsapp As New DataSet, dsby As New DataSet
    Dim dsdraft As New DataSet, ds As New DataSet, ds2 As New DataSet, dsHis As New DataSet, dssel As New DataSet, ds1 As New DataSet, dssupd As New DataSet
    Dim TxnFlag As Boolean
    Dim objdal As New BRS_DAL.DAL_BillsEnty
    Dim objdal1 As New DAL_BRS.DAL_BRSPosting
    Dim ObjChrgCal As New clsDmdChrgCalc
    Dim objxmlmsg As New TTXMLMessage.clsXMLMessage
    Dim objsys As New DAL_WELNONO.clsWELNONO
    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Dim objBnkSys As New DAL_WELNONO.clsWELNONO
    Dim objILP As New clsInstLdgrPosting
    Dim objtheysdll As New TTDeveloper.StrManip
    Dim objdraft As New TTDraft.DAL_Draft
    Dim objuna As New TTUnAuthorized.TTUnAuthorized
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objthedll As New TTDeveloper.StrManip
    Dim objconfig As New CBS_Config.CBS_Config
    Dim objbl As New BL_BillsEnty
    Dim BRSpost As New OM_BRS.OM_BRSPosting
    Dim objBRVld As New BRValidation.ClsBRValidation
    Dim objSeqGen As New TTSeqCreator.DAComCon_SeqCreator
#End Region

    ''' <summary>
    ''' The mode is read from strmode after FnAssgnEvToStr runs. "M" and "H" check status and fetch
    ''' grid data, "V" builds a grid from a bills view, and "U" merges several pending records. Each
    ''' branch returns its own array. Any other mode falls through to the final Return with StrRet
    ''' unchanged.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, ByVal allowoverride As Boolean) As String()

        Try
            Dim dsFAS1, dsHisGrid, ds, dsInstGrid, dsAuth As New DataSet, dtHisGrid, dtAccGrid As DataTable

            Dim index, index2 As Integer, StrRet1(2), StrRet2(2) As String
            Dim ind As Integer
            Dim strGridXml As String, strAuthXml As String
            Dim strdisplayid As String
            Dim iIndex As Integer, i_IndexLoop As Integer
            ' Everything below reads dsobj and the class fields that are available after this
            ' call, including strunqid, strmode, strTblName, strMnuID and strScrMVal.
            Call FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)

            ' The connection is tied to strunqid, and the Finally block closes it by the same key.
            objDATxn.FuncCreateConnection(strunqid, strconn)

            ' The grid is cleared first, so a mode that finds no rows returns an empty grid
            ' instead of the one that came in.
            dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = ""

            ' This id is passed to every FnchkStat call below.
            strdisplayid = objdal.FnFetchGroupID(strunqid, strScrID)


            Select Case strmode

                Case "M"
                    Dim dsAccount As New DataSet
                    Dim Dsval As New DataSet
                    objbl.ScrXmlSchema = Me._ScrXmlSchema
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ' The status check runs on XML rebuilt from the current dsobj. Any result
                    ' other than "-1" stops the branch and returns code "1" with the returned
                    ' message embedded in the screen XML.
                    StrLclRet = objbl.FnchkStat(strunqid, XMLStr, strdisplayid, "")
                    If StrLclRet(0) <> "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If

                    Dim Dshdr As New DataSet
                    ' This looks for a pending unauthorised entry for this menu and key. Code "6"
                    ' adds message P010 and falls through to the Return below with that XML. Codes
                    ' other than "0" and "6" return the pending record. Code "0" loads live
                    ' details.
                    StrRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)

                    If StrRet(0) = "6" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", objthedll.FNReadResource("P010", "en-US", "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ElseIf StrRet(0) <> "0" Then
                        dsAccount = objthedll.FnXMLToDS(StrRet(1), "")
                        ' The pending data is XML nested in the first cell of the first table, so
                        ' it is parsed twice. If that inner table has no rows, StrRet(1) keeps the
                        ' raw value returned by FnFetchFrmUnAuth.
                        ds = objthedll.FnXMLToDS(dsAccount.Tables(0).Rows(0)(0), "")
                        If (ds.Tables(0).Rows.Count > 0) Then
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        End If
                        Return StrRet
                    Else
                        ' Branch, product, account and the UptoDate control value select the
                        ' details. DataGrid1 is set only when the first result table has rows.
                        dsAuth = objdal.FnBRS_sRecStatDetls(strunqid, dsobj.Tables(strTblName).Rows(0)("BrID"), dsobj.Tables(strTblName).Rows(0)("BRSPrdId"), dsobj.Tables(strTblName).Rows(0)("BRSAcctID"), dsobj.Tables("TBLCONTROL").Rows(0)("UptoDate"), strMnuID)
                        If dsAuth.Tables.Count > 0 Then
                            If dsAuth.Tables(0).Rows.Count > 0 Then
                                dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = dsAuth.GetXml
                            End If
                        End If
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "-1"
                        StrRet(1) = XMLStr
                    End If
                    Return StrRet


                Case "U"
                    Dim StrUnAuth() As String, dsMulti As New DataSet, dsunc As New DataSet, dsMulti1 As New DataSet, dsunc1 As New DataSet
                    ' Multiselect holds an XML grid with a PK_ID column for each selected pending
                    ' record. An empty value, or the empty-dataset literal, returns StrRet without
                    ' change.
                    strxml = dsobj.Tables("TBLCONTROL").Rows(0)("Multiselect")
                    If strxml <> "" And strxml <> "<NewDataSet />" Then
                        dsMulti = objthedll.FnXMLToDS(strxml, "")
                        For index2 = 0 To dsMulti.Tables(0).Rows.Count - 1
                            strPKID = dsMulti.Tables(0).Rows(index2)("PK_ID")

                            StrUnAuth = objuna.FnGETUnAuth(strunqid, strPKID)
                            dsunc = objthedll.FnXMLToDS(StrUnAuth(1), "")
                            dsobj = objthedll.FnXMLToDS(dsunc.Tables(0).Rows(0)(0), "")
                            ' The first selected record becomes the base. For each later record,
                            ' every row of its DataGrid1 is added as a new ITEMDET row to the base
                            ' grid.
                            If index2 = 0 Then

                                ' The copy decouples the base from dsobj, which the next iteration
                                ' overwrites. For example, with three selections whose grids have
                                ' 2, 1 and 4 rows, the merged DataGrid1 ends with 7 ITEMDET rows.
                                dsMulti1 = dsobj.Copy

                            Else
                                strGridXml = dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1")
                                dsunc = objthedll.FnXMLToDS(strGridXml, "")
                                strAuthXml = dsMulti1.Tables("TBLCONTROL").Rows(0).Item("DataGrid1")
                                dsunc1 = objthedll.FnXMLToDS(strAuthXml, "")
                                Dim drUnc As DataRow
                                For index = 0 To dsunc.Tables(0).Rows.Count - 1
                                    ' The base grid must already contain an ITEMDET table. Each
                                    ' source row gets a new row, and FnAssignToDS1 receives every
                                    ' column name and value along with the index of that new last
                                    ' row.
                                    drUnc = dsunc1.Tables("ITEMDET").NewRow
                                    dsunc1.Tables("ITEMDET").Rows.Add(drUnc)
                                    For ind = 0 To dsunc.Tables(0).Columns.Count - 1
                                        Call FnAssignToDS1(dsunc1, dsunc.Tables(0).Columns(ind).ColumnName, dsunc.Tables(0).Rows(index)(ind), dsunc1.Tables("ITEMDET").Rows.Count - 1)
                                    Next
                                Next
                                ' The merged grid is written back as XML, so the next record
                                ' appends to the accumulated result.
                                strAuthXml = objthedll.FnDSToXML(dsunc1)
                                dsMulti1.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = (strAuthXml)
                            End If
                        Next
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsMulti1, StrErrMsg)
                        StrRet(0) = "-1"
                    Else : Return StrRet
                    End If

                Case "V"
                    Dim dsAcc As New DataSet
                    objbl.ScrXmlSchema = Me._ScrXmlSchema
                    ' This is the same status gate as in mode M, except that the mode is passed as
                    ' the last argument.
                    StrLclRet = objbl.FnchkStat(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg), strdisplayid, strmode)
                    If StrLclRet(0) <> "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If

                    Dim BrId, brsPrdId, brsAcct, UptoDate As String

                    BrId = dsobj.Tables(strTblName).Rows(0)("BrID")
                    brsPrdId = dsobj.Tables(strTblName).Rows(0)("BRSPrdId")
                    brsAcct = dsobj.Tables(strTblName).Rows(0)("BRSAcctID")
                    UptoDate = dsobj.Tables("TBLCONTROL").Rows(0)("UptoDate")

                    Dim StrColn() As String
                    ' The result is expected to hold at least three tables: history rows,
                    ' instrument rows and account rows. Only the first is put into the returned
                    ' grid.
                    StrColn = objdal.FnBRS_sSelBillsView(strunqid, BrId, brsPrdId, brsAcct, UptoDate)
                    dsHis = objthedll.FnXMLToDS(StrColn(1), "")
                    dtHisGrid = dsHis.Tables(0).Copy
                    dsHisGrid.Tables.Add(dtHisGrid)
                    ' The grid table is renamed ITEMDET, the table name used for grid rows
                    ' elsewhere in this class.
                    dsHisGrid.Tables(0).TableName = "ITEMDET"

                    dtHisGrid = dsHis.Tables(1).Copy
                    dsInstGrid.Tables.Add(dtHisGrid)
                    dsInstGrid.Tables(0).TableName = "ITEMDET"

                    dtAccGrid = dsHis.Tables(2).Copy
                    ds.Tables.Add(dtAccGrid)


                    If dsHisGrid.Tables.Count > 0 Then
                        If dsHisGrid.Tables(0).Rows.Count > 0 Then
                            dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = dsHisGrid.GetXml
                        End If
                    End If

                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ' The integer -1 converts to the string "-1", the success code.
                    StrRet(0) = -1

                    Return StrRet
                Case "H"
                    Dim dsHistory As New DataSet

                    objbl.ScrXmlSchema = Me._ScrXmlSchema
                    StrLclRet = objbl.FnchkStat(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg), strdisplayid, strmode)
                    If StrLclRet(0) <> "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If

                    ' The history lookup is keyed by the HDU_PK_ID value in TBLCONTROLDEF, not by
                    ' branch and account.
                    strlinkid = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

                    Dim StrHist() As String
                    StrHist = objdal.FnBRS_sBillsStat_Sel_H(strunqid, strlinkid)


                    dsHistory = objthedll.FnXMLToDS(StrHist(1), "")

                    ' Table 0 supplies the grid rows, table 1 the instrument links and table 2 the
                    ' account rows. Each is copied so it can be added to a different DataSet.
                    dtHisGrid = dsHistory.Tables(0).Copy
                    dsHisGrid.Tables.Add(dtHisGrid)
                    dsHisGrid.Tables(0).TableName = "ITEMDET"

                    dtHisGrid = dsHistory.Tables(1).Copy
                    dsInstGrid.Tables.Add(dtHisGrid)

                    dtAccGrid = dsHistory.Tables(2).Copy
                    ds.Tables.Add(dtAccGrid)

                    dsInstGrid.Tables(0).TableName = "ITEMDET"
                    ' This new column holds, for each grid row, an attribute-format XML list of
                    ' its linked instrument rows.
                    dsHisGrid.Tables(0).Columns.Add("hdnaccdet")
                    Dim asd As DataView

                    ' Each history row is compared against each account row by BRDID. For example,
                    ' if a history row and an account row both have BRDID 5, and three instrument
                    ' rows have BRDID_BRS_tInstrAcctLink '5', that row's hdnaccdet gets three
                    ' ITEMDET entries.
                    For i_IndexLoop = 0 To dsHisGrid.Tables(0).Rows.Count - 1
                        For index = 0 To ds.Tables(0).Rows.Count - 1

                            asd = New DataView(dsInstGrid.Tables(0))
                            ' The filter is set on the instrument table's DefaultView, and the
                            ' copy loop below reads that same view, so it sees only the rows
                            ' linked to the current account BRDID. The value is wrapped in single
                            ' quotes and compared as text.
                            asd.Table.DefaultView.RowFilter = ("BRDID_BRS_tInstrAcctLink='" & ds.Tables(0).Rows(index)("BRDID") & "'")

                            If (dsHisGrid.Tables(0).Rows(i_IndexLoop)("BRDID") = ds.Tables(0).Rows(index)("BRDID")) Then
                                Dim accdet As New DataSet
                                accdet.Tables.Add("ITEMDET")
                                For index2 = 0 To asd.Table.DefaultView.Count - 1
                                    Dim drnew3 As DataRow
                                    drnew3 = accdet.Tables("ITEMDET").NewRow
                                    accdet.Tables("ITEMDET").Rows.Add(drnew3)
                                    For iIndex = 0 To asd.Table.Columns.Count - 1

                                        ' index2 is the position in the filtered view, which
                                        ' matches the row just added to accdet.
                                        Call FnAssignToDS1(accdet, asd.Table.Columns(iIndex).ColumnName, asd.Table.DefaultView(index2)(iIndex), index2)
                                    Next
                                Next
                                Dim str2 As String
                                ' If several account rows share the BRDID, each match rebuilds the
                                ' list and the last one written remains.
                                str2 = objthedll.FnXMLInAttrFrmt(accdet)
                                dsHisGrid.Tables(0).Rows(i_IndexLoop)("hdnaccdet") = str2
                            End If
                        Next
                    Next
                    ' The whole grid, including the nested hdnaccdet XML, is serialised in
                    ' attribute format into DataGrid1.
                    strxml = objthedll.FnXMLInAttrFrmt(dsHisGrid)
                    dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strxml

                    dsAuth = objdal.FnBRS_sRecStatDetls(strunqid, dsobj.Tables(strTblName).Rows(0)("BrID"), dsobj.Tables(strTblName).Rows(0)("BRSPrdId"), dsobj.Tables(strTblName).Rows(0)("BRSAcctID"), dsobj.Tables("TBLCONTROL").Rows(0)("UptoDate"), strMnuID)


                    If dsAuth.Tables.Count > 0 Then
                        If dsAuth.Tables(0).Rows.Count > 0 Then
                        End If
                    End If

                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrRet(0) = -1
                    Return StrRet

            End Select
            Return StrRet
        Catch ex As Exception
            ' Exceptions propagate unchanged. The Finally block still closes the connection.
            Throw
        Finally
            ' This runs after every Return in the Try block as well, so no branch needs to close
            ' the connection itself.
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function



    ''' <summary>
    ''' This writes one control's display settings into a row of TBLOMTASK. A flag left at Chr(0),
    ''' its default, is stored as an empty string, which marks that setting as not supplied.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Chr(0), Optional ByVal yRnVisible As Char = Chr(0), _
                Optional ByVal yRnReadOnly As Char = Chr(0), Optional ByVal yRnRowHide As Char = Chr(0), Optional ByVal yRnClearCtl As Char = Chr(0), _
                Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)

        Try

            Dim iRowNo As Integer

            ' By default the last existing row is updated. Without IsNewDataRow the table must
            ' already have a row, because an empty table gives index -1.
            iRowNo = dsTask.Tables("TBLOMTASK").Rows.Count - 1

            ' With IsNewDataRow set, the index moves one past the end and a row is appended, so
            ' each call with True adds exactly one row.
            If IsNewDataRow = True Then
                iRowNo = iRowNo + 1

                If dsTask.Tables("TBLOMTASK").Rows.Count <= iRowNo Then
                    Dim dtrow As DataRow
                    dtrow = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(dtrow)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(iRowNo)("CTLID") = CtlID

            If yRnEnable <> Chr(0) Then
                dsTask.Tables("TBLOMTASK").Rows(iRowNo)("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRowNo)("ENABLE") = ""
            End If

            If yRnVisible <> Chr(0) Then
                dsTask.Tables("TBLOMTASK").Rows(iRowNo)("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRowNo)("VISIBLE") = ""
            End If

            If yRnReadOnly <> Chr(0) Then
                dsTask.Tables("TBLOMTASK").Rows(iRowNo)("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRowNo)("READONLY") = ""
            End If

            If yRnRowHide <> Chr(0) Then
                dsTask.Tables("TBLOMTASK").Rows(iRowNo)("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRowNo)("ROWHIDE") = ""
            End If

            If yRnClearCtl <> Chr(0) Then
                dsTask.Tables("TBLOMTASK").Rows(iRowNo)("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRowNo)("CLEARCTL") = ""
            End If

            ' In VB, comparing a string with Nothing treats Nothing as an empty string, so an
            ' empty FocusToCtlID is also stored as "".
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRowNo)("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRowNo)("FOCUSTOCTRL") = ""
            End If

        Catch ex As Exception
            Throw
        End Try

    End Function
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, ByVal allowoverride As Boolean) As String()


    End Function
End Class
End Namespace
