' Loads and shows bills-payable details for a reconciliation period, account and date range,
' driven by XML request messages from a screen. Each public entry point parses the incoming XML
' into the shared entity collection and dataset, reads request values such as operation tag, user,
' menu and branch, and returns a string array. Slot 0 holds a status code, where "-1" marks
' success, and slot 1 holds the rebuilt response XML. FnFetchFrmDB must run first for a view: it
' sets the fields and the connection that FnView and FnFetchDetls then use.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml
Imports WELNONOFRW
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW.FRW
Imports WELNONO.BRS_BL
Imports WELNONO.BRS_DAL
Imports TTDataAccess.FRW.TTDataAccess

Namespace BRS_OM
Public Class OM_BillsPayEntry
    ''' <summary>
    ''' Request dataset, replaced on every FuncGetXMLString call, so each method works on the XML
    ''' most recently parsed on this instance.
    ''' </summary>
    Dim dsOM As DataSet
    ''' <summary>
    ''' Entity values parsed from the request header; FnRtnEntColValue looks values up here by names
    ''' such as "evUsrId".
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim strLang As String
    Dim strTxnFlg As String = "N"
    Dim strKeyID As String
    Dim strScrMVal As String
    Dim strConn As String
    Dim StrErrMsg As String
    Dim XMLSchema As String
    Dim ScrCaptnSchema As String
    Dim strScrID As String
    Dim strUsrID As String
    Dim OprBrID As String
    Dim strOPRTN As String
    Dim strMnuID As String
    Dim strLogDt As String
    Dim strUnqID As String
    Dim strBRSID As String
    Dim strLyears As String
    Dim strLMon As String
    Dim strLDay As String
    Dim strUYears As String
    Dim strUmon As String
    Dim strUday As String
    Dim strLAmt As String
    Dim strUAmt As String
    Dim dsUna As New DataSet
    Dim strLper As String
    Dim strUper As String
    Dim strslabdet As String
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String
    Dim objBSyGen As New WELNONOGEN.clsWELNONOGEN
    Dim strOprBrID As String
    Dim strTName As String
    Dim objDALBSy As New clsWELNONO
    Dim objBL As New BL_BillsPayEntry
    Dim objDAL As New DAL_BillsPayEntry
    Dim objTxn As New DAComCon
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objBConfg As New CBS_Config.CBS_Config
    Dim objSeqGen As New TTSeqCreator.DAComCon_SeqCreator
    Dim objUnAuth As New TTUnAuthorized.TTUnAuthorized
    Dim objTTDepr As New TTDeveloper.StrManip
    Dim objDrafts As New TTDraft.DAL_Draft
    Dim objDALBills As New DAL_BillsEnty

#Region "PROPERTY PROCEDURES"
    ''' <summary>
    ''' Schema handed to every XML parse in this class and forwarded to the business layer before
    ''' validation.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            ScrXmlSchema = XMLSchema
        End Get
        Set(ByVal Value As String)
            XMLSchema = Value
        End Set
    End Property
    Public Property ScrXmlCaption() As String
        Get
            ScrXmlCaption = ScrCaptnSchema
        End Get
        Set(ByVal Value As String)
            ScrCaptnSchema = Value
        End Set
    End Property
    Public Property ParentScrId() As String
        Get
            ParentScrId = _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property
    Public Property ParentMnuId() As String
        Get
            ParentMnuId = _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property

    Public Property ParentXML() As String
        Get
            ParentXML = _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property

#End Region

#Region "PUBLIC SUBS-CONTROLLER"

    ''' <summary>
    ''' Entry point for reads. Only operation tag "V" does any work; any other tag returns a
    ''' three-element array whose entries stay Nothing.
    ''' </summary>
    Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try
            Dim strKeyVal As String
            ' VB bounds are inclusive, so (2) gives three slots, indexes 0 to 2.
            Dim FnOUTPUT(2) As String

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")    'Screen/Form ID
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")    'User ID/Role ID
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag") 'Operation Name like Add, view Update etc
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")    'Menu ID
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime") 'User Date and Time
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")    'User Language
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strTName = "BRS_tBillsPayableDet"
            ' Record key joins branch, period, account and both dates with "|". For example,
            ' branch 01, period P1, account A9 and dates D1 and D2 give "01|P1|A9|D1|D2". Row 0 of
            ' both tables must exist, or this line throws before any connection opens.
            strKeyVal = dsOM.Tables(strTName).Rows(0).Item("BrID") & "|" & dsOM.Tables(strTName).Rows(0).Item("BRSPrdID") & "|" & dsOM.Tables(strTName).Rows(0).Item("BRSAcctId") & "|" & dsOM.Tables("TBLCONTROL").Rows(0).Item("FrmDt") & "|" & dsOM.Tables("TBLCONTROL").Rows(0).Item("ToDt")
            strScrMVal = strKeyVal
            ' Connection key formed from menu, user and request time; every DAL call in this
            ' request is passed this key to find its connection.
            strUnqID = strMnuID & strUsrID & strLogDt
            strConn = objBConfg.GetCnStr
            ' Opened here and closed in Finally, so FnView and the DAL calls beneath it must
            ' finish inside this Try.
            objTxn.FuncCreateConnection(strUnqID, strConn)

            Select Case strOPRTN
                Case "V"
                    FnOUTPUT = FnView(strUnqID, XMLStr)
            End Select
            Return FnOUTPUT
        Catch ex As Exception
            Throw
        Finally
            ' Runs on success and on a rethrown error alike, so the keyed connection is released
            ' either way.
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' Parses the request and stores its header values in fields; the listed operation tags have no
    ''' body here, so the returned slots stay Nothing.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()

        Try
            Dim FnOUTPUT(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")    'Screen/Form ID
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")    'User ID/Role ID
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag") 'Operation Name like Add, view Update etc
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")    'Menu ID
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")    'User Date and Time
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")   'User Language
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strTName = "BRS_tBillsPayableDet"

            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R", "NF", "GF"

            End Select
            Return FnOUTPUT
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Echoes the parsed request back as XML in slot 1. The rollback and close use whatever
    ''' strUnqID already holds, because this method never sets it.
    ''' </summary>
    Function FnDeleteFrmDB(ByVal Xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim FnOUTPUT(2) As String
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            FnOUTPUT(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return FnOUTPUT
        Catch ex As Exception
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    ''' <summary>
    ''' Ignores the control and event arguments and returns the parsed request unchanged, with
    ''' status "-1".
    ''' </summary>
    Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsEvent As New DataSet
            Dim funcout(2) As String

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' Set before serialising so the caller sees success even though no data changed.
            funcout(0) = "-1"
            funcout(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return funcout
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Starts a blank dataset for a new page and stamps the operator's branch from the request
    ''' header into it.
    ''' </summary>
    Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim funcout(2) As String
            dsOM = New DataSet


            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' Both the control table and the detail row get the same branch, so a later
            ' FnFetchFrmDB key starts with this branch.
            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            dsOM.Tables("BRS_tBillsPayableDet").Rows(0).Item("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            funcout(0) = "-1"
            funcout(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return funcout
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns list-box items for the given purpose as XML. It passes empty field-name and
    ''' field-value collections, so the DAL receives only the purpose as a filter.
    ''' </summary>
    Function FnRtnListItem(ByVal purpose As String, ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String
        Try
            dsOM = New DataSet
            Dim ColFldVal As New Collection
            Dim ColFldName As New Collection
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime") 'User Date and Time
            strUnqID = strMnuID & strUsrID & strLogDt
            ' Called before FnRtnListItem on the same object; the list query relies on this
            ' initialisation.
            objDALBSy.FuncInitComp()
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, ColFldName, ColFldVal)
            FnRtnListItem = objTTDepr.FnDSToXML(dsOM)
            Exit Function
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Adds a string column to the first table and writes the value into every row. An empty value
    ''' leaves the column as DBNull, and a column name already present makes Columns.Add throw.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim Intctr As Integer
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            For Intctr = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(Intctr).Item(ItmName) = ItmVal.ToString
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region "PRIVATE METHODS"

    ''' <summary>
    ''' Validates the key fields through the business layer, then fetches details only when
    ''' validation returns "-1". Its output is otherwise passed straight back.
    ''' </summary>
    Private Function FnView(ByVal strUnqID As String, ByVal XMLStr As String) As String()
        Try
            Dim strGroupID As String
            Dim FnOUTPUT(2) As String

            ' Parsed again here, so dsOM and ColnEntVar reflect this XML rather than any earlier
            ' state.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            Select Case strOPRTN
                Case "V"
                    objBL.ScrXmlSchema = XMLSchema
                    objBL.ScrXmlCaption = ScrCaptnSchema
                    ' The group ID for this screen decides which key-field rules
                    ' FnKeyFiledValdtion applies.
                    strGroupID = objDALBills.FnFetchGroupID(strUnqID, strScrID)
                    FnOUTPUT = objBL.FnKeyFiledValdtion(strUnqID, XMLStr, strGroupID)
                    If FnOUTPUT(0) = "-1" Then
                        FnOUTPUT = FnFetchDetls(strUnqID, XMLStr)
                    End If
                Case "G"
                Case "U"
                Case "H"
            End Select

            Return FnOUTPUT
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Fetches bills-payable rows for the key, nests each item's account-link rows as XML inside
    ''' that item, and stores the grid XML in TBLCONTROL.PayDet_GrdXml. It then maps the outcome to
    ''' a status and a message.
    ''' </summary>
    Private Function FnFetchDetls(ByVal strUnqID As String, ByVal XMLstr As String) As String()
        Try
            Dim FnOUTPUT(2) As String
            Dim TBECKG As String
            Dim strOprCtlID As String
            Dim strKeyID As String
            Dim ColLSGrd(2) As String
            Dim ColEVENTS(2) As String
            Dim funcout(2) As String

            Dim strBrID As String
            Dim strBRSPrdId As String
            Dim strBRSAcctId As String
            Dim strFrmDt As String
            Dim strToDt As String
            Dim strGrdXml As String
            Dim dsPayable As New DataSet
            Dim dtPayable As New DataTable(strTName)
            Dim dtTblControlDef As New DataTable("TBLCONTROLDEF")
            Dim dtTblOMTask As New DataTable("TBLOMTASK")
            Dim dtTblControl As New DataTable("TBLCONTROL")
            Dim dsResult As New DataSet

            Dim dsMNnt As New DataSet
            Dim dsTtl As New DataSet
            Dim dsItmDet As New DataSet
            Dim dt As DataTable
            Dim dt1 As DataTable

            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' Same five-part key as in FnFetchFrmDB, kept in strScrMVal for the record-status call
            ' below.
            strKeyID = dsOM.Tables(strTName).Rows(0).Item("BrID") & "|" & dsOM.Tables(strTName).Rows(0).Item("BRSPrdID") & "|" & dsOM.Tables(strTName).Rows(0).Item("BRSAcctId") & "|" & dsOM.Tables("TBLCONTROL").Rows(0).Item("FrmDt") & "|" & dsOM.Tables("TBLCONTROL").Rows(0).Item("ToDt")
            strScrMVal = strKeyID

            If strOPRTN = "M" Then

            End If
            ' VB evaluates And before Or, so for any tag other than "M" this block always runs.
            If strOPRTN = "M" And FnOUTPUT(0) = "0" Or Not strOPRTN = "M" Then
                strBrID = dsOM.Tables(strTName).Rows(0).Item("BrID")
                strBRSPrdId = dsOM.Tables(strTName).Rows(0).Item("BRSPrdId")
                strBRSAcctId = dsOM.Tables(strTName).Rows(0).Item("BRSAcctID")
                strFrmDt = dsOM.Tables("TBLCONTROL").Rows(0).Item("FrmDt")
                strToDt = dsOM.Tables("TBLCONTROL").Rows(0).Item("ToDt")
                ' On success slot 1 holds XML whose dataset must contain at least three tables:
                ' item rows, account-link rows and a BRDID list.
                ColLSGrd = objDAL.FnBRS_sSelBillsPayView(strUnqID, strBrID, strBRSPrdId, strBRSAcctId, strFrmDt, strToDt)
                If ColLSGrd(0) = "-1" Then
                    'to form xml format to fill the grid
                    dsResult = objTTDepr.FnXMLToDS(ColLSGrd(1), "")

                    ' Tables are copied because a DataTable can belong to only one DataSet, and
                    ' dsResult still owns the originals.
                    dt = dsResult.Tables(0).Copy
                    dsItmDet.Tables.Add(dt)
                    dsItmDet.Tables(0).TableName = "ITEMDET"

                    ' Table 1 holds the account-link rows, matched to items through column
                    ' BRDID_BRS_tInstrAcctLink.
                    dt = dsResult.Tables(1).Copy
                    dsMNnt.Tables.Add(dt)
                    dsMNnt.Tables(0).TableName = "ITEMDET"

                    ' Table 2 lists the BRDID values that drive the matching loop below.
                    dt1 = dsResult.Tables(2).Copy
                    dsTtl.Tables.Add(dt1)

                    ' Filled per item below with nested XML; an item whose BRDID appears in no
                    ' table-2 row keeps DBNull here.
                    dsItmDet.Tables(0).Columns.Add("AccDetail")
                    For i As Integer = 0 To dsItmDet.Tables(0).Rows.Count - 1
                        For j As Integer = 0 To dsTtl.Tables(0).Rows.Count - 1
                            Dim dv As DataView = New DataView(dsMNnt.Tables(0))
                            ' The filter is set on the table's DefaultView, and the loops below
                            ' read that view. For example, BRDID 5 keeps only link rows whose
                            ' BRDID_BRS_tInstrAcctLink is '5'.
                            dv.Table.DefaultView.RowFilter = "BRDID_BRS_tInstrAcctLink='" & dsTtl.Tables(0).Rows(j).Item("BRDID") & "'"
                            ' If table 2 lists the same BRDID twice, the later match rebuilds and
                            ' overwrites AccDetail with the same filtered rows.
                            If dsItmDet.Tables(0).Rows(i).Item("BRDID") = dsTtl.Tables(0).Rows(j).Item("BRDID") Then
                                Dim dsItmDetl As New DataSet
                                ' A fresh one-table dataset per match, so one item's link rows
                                ' never mix with another's.
                                dsItmDetl.Tables.Add("ITEMDET")
                                For k As Integer = 0 To dv.Table.DefaultView.Count - 1
                                    Dim dr As DataRow = dsItmDetl.Tables("ITEMDET").NewRow()
                                    dsItmDetl.Tables("ITEMDET").Rows.Add(dr)
                                    For l As Integer = 0 To dv.Table.Columns.Count - 1
                                        ' Copies each filtered cell as a string. On the first row,
                                        ' k = 0, FnAssignToDS1 also creates the column.
                                        FnAssignToDS1(dsItmDetl, dv.Table.Columns(l).ColumnName, Convert.ToString(dv.Table.DefaultView(k).Item(l)), k)
                                    Next
                                Next
                                ' Attribute-style XML is what the grid cell stores and what the
                                ' screen expands into detail rows.
                                Dim strItmdet As String = objTTDepr.FnXMLInAttrFrmt(dsItmDetl)
                                dsItmDet.Tables(0).Rows(i).Item("AccDetail") = strItmdet
                            End If
                        Next
                    Next
                    ' The key columns are dropped because every row shares the header key already
                    ' sent in the request.
                    dsItmDet.Tables(0).Columns.Remove("BrID")
                    dsItmDet.Tables(0).Columns.Remove("BRSPrdID")
                    dsItmDet.Tables(0).Columns.Remove("BRSAcctId")

                    strGrdXml = objTTDepr.FnXMLInAttrFrmt(dsItmDet)
                    dsOM.Tables("TBLCONTROL").Rows(0).Item("PayDet_GrdXml") = strGrdXml
                    ' The integer -1 is converted to the string "-1" when stored, so the
                    ' comparison below matches it.
                    FnOUTPUT(0) = -1
                Else
                    FnOUTPUT(0) = "0"
                End If
            End If

            ' Record status is always updated from the shared fields, whether or not the fetch
            ' found data.
            objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"), TBECKG, strOprCtlID)
            FnOUTPUT(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            ' Status "-1" returns the XML unchanged. Status "6" adds message P009. Any other
            ' status adds V017 for tags "M" and "V", or P019 for other tags.
            If FnOUTPUT(0) = "-1" Then
                funcout(0) = "-1"
                funcout(1) = FnOUTPUT(1)
            ElseIf FnOUTPUT(0) = "6" Then
                funcout(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "VALIDATION", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                funcout(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                ' For a view, a DAL failure leaves status "0", so this branch adds V017.
                If strOPRTN = "M" Or strOPRTN = "V" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "VALIDATION", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                End If
                funcout(0) = "0"
                funcout(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return funcout
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Expects DS to carry a whole screen dataset as XML in its first cell. It rebuilds dsOM from
    ''' that XML but keeps the primary-key ID and operator branch from the current request.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()
        Try
            Dim FnOUTPUT(2) As String
            Dim dsEvent As New DataSet
            Dim strPK As String
            Dim strdsXml As String


            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            ' Saved before dsOM is replaced, because the rebuilt dataset would otherwise carry its
            ' own value.
            strPK = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    ' Only the first cell of the first row is read; any other rows or columns are
                    ' ignored.
                    strdsXml = DS.Tables(0).Rows(0).Item(0)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(strdsXml, "")
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy
                            ' Restoring the request's key and branch keeps the reply tied to the
                            ' current record and operator.
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPK
                            dsOM.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = OprBrID
                            FnOUTPUT(0) = "-1"
                            ' Record status is refreshed only for tags "U" and "M", with both
                            ' flags passed as "N".
                            If Oprtn = "U" Or Oprtn = "M" Then
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, OprBrID, "N", "N")
                            End If
                        Else
                            FnOUTPUT(0) = "0"
                        End If
                    Else
                        FnOUTPUT(0) = "0"
                    End If
                End If
            End If
            ' If DS has no tables or no rows, slot 0 stays Nothing and the XML returned is the
            ' request as parsed.
            FnOUTPUT(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return FnOUTPUT
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Writes one cell into row RowID of the first table. The caller must add that row beforehand.
    ''' </summary>
    Private Function FnAssignToDS1(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Integer)
        Try

            ' Columns are created only while the first row is filled, so every later row depends
            ' on row 0 having added the full column set.
            If RowID = 0 Then
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            End If
            DSet.Tables(0).Rows(RowID).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

End Class
End Namespace
