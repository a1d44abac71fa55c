' Serves a bills-deposit screen: FnFetchFrmDB takes the screen XML, unpacks it into the shared
' dsobj DataSet, opens a connection keyed by strunqid, and then branches on strmode ("M", "U", "V"
' or "H") to fill the TBLCONTROL DataGrid1 cell from BRS queries or from the unauthorised-record
' store. Each branch answers with a string array whose element 0 is a status ("-1" when the checks
' passed, "1" when FnchkStat rejected the request, "0" when the view query found nothing) and
' whose element 1 is screen XML rebuilt from colnEntVar, dsobj and StrErrMsg. The connection is
' closed in the Finally block on every exit, including exceptions. FnTaskGroup separately writes
' one TBLOMTASK row that tells the screen how to treat a control.
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports WELNONO.OM_BRS.OM_BRSPosting

Namespace BRS_OM
Partial Public Class OM_BillsDepDetls

    ''' <summary>
    ''' Empty ERRMSG element that messages are appended to; StrErrMsg is passed to every
    ''' FuncSetXMLString call so the reply carries any appended codes such as P010 or V017.
    ''' </summary>
    Private StrErrMsg1 As String = "<ERRMSG></ERRMSG>"
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"

    Private _ScrXmlCaption As String
    Private strscreenxml As String

    Private strconn As String
    Private strunqid As String

    ''' <summary>
    ''' Three-slot reply array (indexes 0 to 2) shared by the branches of FnFetchFrmDB; slot 0 is
    ''' the status string and slot 1 the reply XML.
    ''' </summary>
    Private StrRet(2) As String
    Private strdraft As String
    Private strstatus As String
    Private blnTxnFlag As Boolean
    ''' <summary>
    ''' Receives the FnchkStat result; slot 0 must be "-1" for a branch to continue, and slot 1 then
    ''' holds the message text on failure.
    ''' </summary>
    Private StrLclRet(2) As String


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
    Private IntHdrCnt As Int64
    Private InsGrpSlNo As Int64

    Private StrXMLPost As String
    Private StrFASPost As String
    Private StrHdrXML As String
    Private StrOppXML As String

    ''' <summary>
    ''' Entity variable collections passed to FnAssgnEvToStr and to every FuncSetXMLString call,
    ''' pairing the screen fields with dsobj when XML is built.
    ''' </summary>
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
    Private objds As New DataSet
    Private dsnew As New DataSet
    ''' <summary>
    ''' Screen data unpacked from the request; FnFetchFrmDB reads TBLCONTROL, TBLCONTROLDEF and the
    ''' table named by strTblName from it.
    ''' </summary>
    Private dsobj As New DataSet
    Private dsapp As New DataSet
    Private dsby As New DataSet
    Private dsdraft As New DataSet
    Private ds As New DataSet
    Private ds2 As New DataSet
    Private dsHis As New DataSet
    Private dssel As New DataSet
    Private ds1 As New DataSet
    Private dssupd As New DataSet
    Private TxnFlag As Boolean

    ''' <summary>
    ''' Helper objects below are created once per instance; objdal runs the BRS queries, objthedll
    ''' converts between XML and DataSets, and objxmlmsg builds reply XML and messages.
    ''' </summary>
    Dim objdal As New WELNONO.BRS_DAL.DAL_BillsDepDetls
    Dim objdal1 As New WELNONO.DAL_BRS.DAL_BRSPosting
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
    Dim objbl As New WELNONO.BRS_BL.BL_BillsDepDetls
    Dim BRSpost As New WELNONO.OM_BRS.OM_BRSPosting
    Dim objBRVld As New WELNONO.BRValidation.ClsBRValidation
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator

#Region "Generic Web Service Code"

    Public Overloads Function FnFetchFrmDB(ByVal XMLStr As String, ByVal allowoverride As Boolean) As String()

        Try
            ' These locals shadow the fields of the same names (ds, ds1, objds, dsnew, j), so each
            ' call starts with empty DataSets and j = 0, while dsobj, dsHis and StrRet remain
            ' shared fields.
            Dim ds1 As New DataSet
            Dim ds As New DataSet
            Dim objds As New DataSet
            Dim dsnew As New DataSet
            Dim dths As DataTable
            Dim dtms As DataTable
            Dim j As Integer
            Dim dsapp As DataSet
            Dim objdraft1 As New DataSet
            Dim StrError As String() = New String(2) {}
            Dim strRet1 As String() = New String(2) {}

            ' Fills dsobj from the request XML; the code after this reads strmode, strunqid,
            ' strScrID, strTblName and related fields, so they must hold this request's values by
            ' this point.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            objDATxn.FuncCreateConnection(strunqid, strconn)
            ' Clears the grid cell so a grid sent in with the request is not echoed back unless a
            ' branch fills it again.
            dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = ""

            ' The screen's group ID is passed to every FnchkStat call below.
            Dim strsG As String = objdal.FnFetchGroupID(strunqid, strScrID)
            Select Case strmode
                Case "M"
                    'Validate upto Approve
                    Dim ds2 As New DataSet
                    Dim dsapprMod As New DataSet
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    ' Rebuilds XMLStr from the current dsobj so the status check sees the cleared
                    ' grid rather than the original request text.
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrLclRet = objbl.FnchkStat(strunqid, XMLStr, strsG, "")
                    dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = ""

                    ' Any status other than "-1" is turned into reply status "1" with the check's
                    ' message placed in the reply XML.
                    If StrLclRet(0) <> "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    Dim dsdraft As New Data.DataSet
                    ' Looks for a pending unauthorised record for this menu, screen key and
                    ' branch; the status decides which of the three paths below runs.
                    StrRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                    ' A "6" from the unauthorised store adds P010. That message is read in the
                    ' user's language, strlang.
                    If StrRet(0) = "6" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", objthedll.FNReadResource("P010", strlang, "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                    ElseIf StrRet(0) <> "0" Then
                        ''Unmarhsell
                        ''selection of Master
                        ds1 = objthedll.FnXMLToDS(StrRet(1), "")
                        ds = objthedll.FnXMLToDS(ds1.Tables(0).Rows(0).Item(0), "")
                        If ds.Tables(0).Rows.Count > 0 Then
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            Return StrRet
                        End If
                    Else
                        ' No pending record ("0"): loads status details for the branch and account
                        ' between UptoDate and DtOfDep, and the grid is filled only when the first
                        ' result table has rows.
                        dsnew = objdal.FnBRS_sRecStatDetls(strunqid, _
                                                           dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("BrID"), _
                                                           dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("BRSAcctID"), _
                                                           dsobj.Tables("TBLCONTROL").Rows(0)("UptoDate"), _
                                                           dsobj.Tables("TBLCONTROL").Rows(0)("DtOfDep"))

                        If dsnew.Tables.Count > 0 Then
                            If dsnew.Tables(0).Rows.Count > 0 Then
                                dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = dsnew.GetXml
                            End If
                        End If

                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "-1"
                        StrRet(1) = XMLStr
                    End If

                Case "U"

                    Dim dsfetchXml As New DataSet
                    Dim strchanges As String
                    Dim dsfetch As New DataSet
                    ds1 = New DataSet
                    Dim dsflag As New DataSet
                    ' Multiselect holds the selected grid rows as XML; "<NewDataSet />" is what an
                    ' empty DataSet serialises to, so both it and "" mean nothing is selected.
                    strxml = dsobj.Tables("TBLCONTROL").Rows(0).Item("Multiselect")
                    If strxml <> "" And strxml <> "<NewDataSet />" Then
                        dsfetchXml = objthedll.FnXMLToDS(strxml, "")
                        ' j is the local declared above and is still 0 here, so only the first
                        ' selected row's PK_ID is used to fetch the unauthorised record.
                        strPKID = dsfetchXml.Tables(0).Rows(j).Item("PK_ID")
                        strRet1 = objuna.FnGETUnAuth(strunqid, strPKID)
                        ds1 = objthedll.FnXMLToDS(strRet1(1), "")
                        dsfetch = objthedll.FnXMLToDS(ds1.Tables(0).Rows(0).Item(0), "")
                        dsfetch.Tables("TBLCONTROL").Rows(0)("DataGrid1") = ""
                        ' The details query receives the whole Multiselect XML, not just the first
                        ' PK_ID.
                        dsflag = objdal.FnBRS_sfetchRecStatDetls(strunqid, strxml)
                        If dsflag.Tables.Count > 0 Then
                            If dsflag.Tables(0).Rows.Count > 0 Then
                                dsfetch.Tables("TBLCONTROL").Rows(0)("DataGrid1") = dsflag.GetXml
                            End If
                        End If
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsfetch, StrErrMsg)
                        StrRet(0) = "-1"
                    Else
                        ' With nothing selected, StrRet is returned as it stands and no new reply
                        ' XML is built.
                        Return StrRet
                    End If

                Case "V"
                    Dim dsapppop As New DataSet
                    'Validate upto Approve
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    ' Same status check as mode "M", but the current mode is passed so FnchkStat
                    ' can apply the view rules.
                    StrLclRet = objbl.FnchkStat(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg), strsG, strmode)
                    If StrLclRet(0) <> "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If

                    Dim strBrID, strPrdID, strAcctID, dtuptodate As String
                    strBrID = dsobj.Tables(strTblName).Rows(0)("BrID")
                    strPrdID = dsobj.Tables(strTblName).Rows(0)("BRSPrdId")
                    strAcctID = dsobj.Tables(strTblName).Rows(0)("BRSAcctID")
                    dtuptodate = dsobj.Tables("TBLCONTROL").Rows(0)("UptoDate")

                    Dim SAW() As String
                    SAW = objdal.FnBRS_sSelBillsView(strunqid, strBrID, strPrdID, strAcctID, dtuptodate)

                    ' Status "0" means no bills were found; V017 in the user's language is
                    ' appended, and slot 1 is then overwritten with the full screen XML so the
                    ' message travels inside it.
                    If SAW(0) = "0" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objthedll.FNReadResource("V017", strlang, "MSG"), "")
                        SAW(0) = "0"
                        SAW(1) = StrErrMsg
                        SAW(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return SAW
                    Else
                        ' The view result carries at least three tables; table 0 becomes the
                        ' ITEMDET grid. Copy is needed because a DataTable can belong to only one
                        ' DataSet at a time.
                        dsHis = objthedll.FnXMLToDS(SAW(1), "")
                        dtms = dsHis.Tables(0).Copy
                        dsapppop.Tables.Add(dtms)
                        dsapppop.Tables(0).TableName = "ITEMDET"
                        dtms = dsHis.Tables(1).Copy
                        ds.Tables.Add(dtms)
                        ds.Tables(0).TableName = "ITEMDET"

                        dths = dsHis.Tables(2).Copy
                        objds.Tables.Add(dths)
                    End If

                    If dsapppop.Tables.Count > 0 Then
                        If dsapppop.Tables(0).Rows.Count > 0 Then
                            dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = dsapppop.GetXml
                        End If
                    End If
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ' The integer -1 is converted to the string "-1" on assignment to the String
                    ' slot.
                    StrRet(0) = -1
                    Return StrRet
                Case "H"

                    Dim dsauth As New DataSet
                    Dim dsappr As New DataSet
                    Dim dtauth As DataTable

                    'Validate upto Approve
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    StrLclRet = objbl.FnchkStat(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg), strsG, strmode)
                    If StrLclRet(0) <> "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                    ' The linked header key comes from TBLCONTROLDEF and selects the bill status
                    ' rows for this mode.
                    strlinkid = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

                    Dim SCW() As String
                    SCW = objdal.FnBRS_sBillsStat_Sel_H(strunqid, strlinkid)

                    ' The result is read as three tables: header rows (dsauth), detail rows (ds)
                    ' and link rows keyed by BRDID (objds).
                    dsappr = objthedll.FnXMLToDS(SCW(1), "")

                    dtauth = dsappr.Tables(0).Copy
                    dsauth.Tables.Add(dtauth)
                    dsauth.Tables(0).TableName = "ITEMDET"
                    dtauth = dsappr.Tables(1).Copy
                    ds.Tables.Add(dtauth)

                    dtauth = dsappr.Tables(2).Copy
                    objds.Tables.Add(dtauth)

                    ds.Tables(0).TableName = "ITEMDET"
                    ' Extra column that carries, per header row, the detail rows as
                    ' attribute-format XML.
                    dsauth.Tables(0).Columns.Add("hdnaccdet")

                    ' For each header row and each link row with the same BRDID, every row of the
                    ' detail table is copied into a fresh ITEMDET table and stored in hdnaccdet.
                    ' For example, with 3 detail rows, a header row matching one link row gets an
                    ' ITEMDET of 3 rows, while a header row with no match keeps hdnaccdet empty.
                    For i As Integer = 0 To dsauth.Tables(0).Rows.Count - 1
                        For j = 0 To objds.Tables(0).Rows.Count - 1
                            Dim dsn As DataView = New DataView(ds.Tables(0))
                            If dsauth.Tables(0).Rows(i)("BRDID") = objds.Tables(0).Rows(j)("BRDID") Then
                                Dim strdv As String
                                Dim ds3 As New DataSet
                                ds3.Tables.Add("ITEMDET")
                                For k As Integer = 0 To dsn.Table.DefaultView.Count - 1
                                    Dim drowNew As DataRow
                                    ' The row is added before its columns are filled so
                                    ' FnAssignToDS1 can be handed its index k.
                                    drowNew = ds3.Tables("ITEMDET").NewRow
                                    ds3.Tables("ITEMDET").Rows.Add(drowNew)
                                    For l As Integer = 0 To dsn.Table.Columns.Count - 1
                                        ' Convert.ToString turns DBNull cells into empty strings,
                                        ' so null columns serialise as "".
                                        FnAssignToDS1(ds3, dsn.Table.Columns(l).ColumnName, Convert.ToString(dsn.Table.DefaultView(k).Item(l)), k)
                                    Next
                                Next
                                strdv = objthedll.FnXMLInAttrFrmt(ds3)
                                dsauth.Tables(0).Rows(i)("hdnaccdet") = strdv
                            End If
                        Next

                    Next

                    ' The grid gets the header rows, with their hdnaccdet payloads, in attribute
                    ' format.
                    strxml = objthedll.FnXMLInAttrFrmt(dsauth)
                    dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strxml

                    dsnew = objdal.FnBRS_sRecStatDetls(strunqid, dsobj.Tables(strTblName).Rows(0)("BrID"), dsobj.Tables(strTblName).Rows(0)("BRSPrdId"), dsobj.Tables(strTblName).Rows(0)("BRSAcctID"), "")

                    If dsnew.Tables.Count > 0 Then
                        If dsnew.Tables(0).Rows.Count > 0 Then
                        End If
                    End If

                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrRet(0) = -1
                    Return StrRet

            End Select

            ' Reached by the "M" paths that do not return early and by any mode other than M, U, V
            ' or H, in which case StrRet is returned unchanged.
            Return StrRet
        Catch ex As Exception
            ' Rethrows with the original stack trace; the Finally block still closes the
            ' connection.
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    ''' <summary>
    ''' Writes one TBLOMTASK row. Without IsNewDataRow it overwrites the last existing row; with it
    ''' a row is appended. For example, with 2 rows, False gives i = 1 and overwrites row 1, while
    ''' True gives i = 2 and adds a row. On an empty table the caller must pass True, because i
    ''' would otherwise be -1. Any flag left at Chr(0) is stored as "".
    ''' </summary>
    Public Overloads Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Chr(0), Optional ByVal yRnVisible As Char = Chr(0), Optional ByVal yRnReadOnly As Char = Chr(0), Optional ByVal yRnRowHide As Char = Chr(0), Optional ByVal yRnClearCtl As Char = Chr(0), Optional ByVal FocusToCtlID As String = vbNullString, Optional ByVal IsNewDataRow As Boolean = False)
        '//This Function can be used to Set which control has to be take care by OM.
        'Also the generic behaviour such as Hide, Read Only, etc
        Try
            Dim i As Int32 = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow Then
                i += 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= i Then
                    Dim dnewrow As DataRow
                    dnewrow = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(dnewrow)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(i).Item("CTLID") = CtlID
            If yRnEnable <> Chr(0) Then
                dsTask.Tables("TBLOMTASK").Rows(i).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(i).Item("ENABLE") = ""
            End If
            If yRnVisible <> Chr(0) Then
                dsTask.Tables("TBLOMTASK").Rows(i).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(i).Item("VISIBLE") = ""
            End If
            If yRnReadOnly <> Chr(0) Then
                dsTask.Tables("TBLOMTASK").Rows(i).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(i).Item("READONLY") = ""
            End If
            If yRnRowHide <> Chr(0) Then
                dsTask.Tables("TBLOMTASK").Rows(i).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(i).Item("ROWHIDE") = ""
            End If
            If yRnClearCtl <> Chr(0) Then
                dsTask.Tables("TBLOMTASK").Rows(i).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(i).Item("CLEARCTL") = ""
            End If
            ' An empty or null FocusToCtlID falls through to the line after this block, which
            ' clears FOCUSTOCTRL; a given ID is stored and Exit Try skips that clearing.
            If FocusToCtlID = vbNullString Then
            Else
                dsTask.Tables("TBLOMTASK").Rows(i).Item("FOCUSTOCTRL") = FocusToCtlID
                Exit Try
            End If
            dsTask.Tables("TBLOMTASK").Rows(i).Item("FOCUSTOCTRL") = ""
        Catch ex As Exception
            Throw
        End Try

    End Function

    Public Overloads Function FnDeleteFrmDB(ByVal XMLStr As String, ByVal allowoverride As Boolean) As String()

    End Function

#End Region

End Class
End Namespace
