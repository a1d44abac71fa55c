' Serves a bills-payable status screen. It turns incoming screen XML into data sets, builds a
' payment grid in which each row carries its own account rows, and moves records through an
' unauthorised queue to be maintained, approved or rejected. Each public entry first parses the
' XML into the shared dsobj and the event fields, then derives strunqid from user, menu and date
' and uses it as the key for the connection that its Finally block closes. FnFetchFrmDB and
' FnSetToDB branch on the operation tag in strmode. Grid rows travel as XML inside the TBLCONTROL
' columns GrdPayDet_GrdXml and GrdAccDet_GrdXml. Results come back as a string array: element 0 is
' a status code, where "-1" marks success, and element 1 is the screen XML with its messages.
Imports WELNONOFRW

Namespace BRS_OM
Public Class OM_BillsPayStat
    ''' <summary>
    ''' Starts as an empty ERRMSG element. FuncAppendMessage adds entries to it, and every
    ''' FuncSetXMLString call receives it, so the messages travel inside the returned screen XML.
    ''' </summary>
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' _ScrXmlSchema is set through the ScrXmlSchema property. It is passed to FuncGetXMLString
    ''' during parsing and to objbl before status checks, so it must be set before any public entry
    ''' is called.
    ''' </summary>
    Private _ScrXmlSchema, _ScrXmlCaption As String
    Private strscreenxml As String
    Private strconn As String
    ''' <summary>
    ''' Built as user id &amp; menu id &amp; date time. It keys the connection and transaction held
    ''' by objDATxn and is passed to every data and queue call.
    ''' </summary>
    Private strunqid As String
    ''' <summary>
    ''' A three-slot array (indexes 0 to 2). FnSetToDB and FnCallFrmUIEvent declare a local StrRet
    ''' that hides this field.
    ''' </summary>
    Private StrRet(2) As String
    Private strdraft As String
    Private strstatus As String
    Private StrLclRet(2) As String
    Private strchanges As String
    Private strmode As String
    Private strCrtdDt As String
    Private strScrChangXML As String
    ''' <summary>
    ''' FnAssgnEvToStr first sets this to a pipe-joined header key. The fetch and save loops then
    ''' overwrite it with each row's BRDID, which is the key used for queue lookups.
    ''' </summary>
    Private strScrMVal As String
    Private strScrID As String
    Private strUsrID As String
    ''' <summary>
    ''' Taken from TBLCONTROLDEF HDU_PK_ID during parsing. Mode "U" overwrites it with each selected
    ''' row's PK_ID.
    ''' </summary>
    Private strPKID As String
    ''' <summary>
    ''' Name of the first table in the parsed screen. It holds the header fields BrID, BRSPrdId and
    ''' BRSAcctID that FnAssgnEvToStr and mode "V" read.
    ''' </summary>
    Private strTblName As String
    Private StrOprBrId As String
    Private strlang As String
    Private strMsgID As String
    Private strlinkid As String
    Private strtxnflag As String
    Private strMnuID As String
    Private strxml As String

    Dim colnEntVar() As Collection
    Dim colparam, colln As Collection
    Dim objds As New DataSet
    Dim dsnew As New DataSet
    Dim dsobj As New DataSet
    Dim dsapp As New DataSet
    Dim dsby As New DataSet
    Dim dsdraft As New DataSet
    Dim ds As New DataSet
    Dim dsHis As New DataSet
    Dim dssel As New DataSet
    Dim ds1 As New DataSet
    Dim dssupd As New DataSet
    ''' <summary>
    ''' True while a transaction begun in FnSetToDB is open. Each commit or rollback resets it, and
    ''' the Finally block rolls back whenever it is still True.
    ''' </summary>
    Dim TxnFlag As Boolean
    Dim objdal As New BRS_DAL.DAL_BillsEnty
    Dim objxmlmsg As New FRW.TTXMLMessage.clsXMLMessage
    Dim objsys As New DAL_WELNONO.clsWELNONO
    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Dim objtheysdll As New FRW.TTDeveloper.StrManip
    Dim objdraft As New FRW.TTDraft.DAL_Draft
    Dim objuna As New FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' Holds connections and transactions keyed by strunqid. FuncCreateConnection must run before
    ''' any data call, and FuncCloseConnection in each Finally releases the connection.
    ''' </summary>
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objthedll As New FRW.TTDeveloper.StrManip
    Dim objconfig As New FRW.CBS_Config.CBS_Config
    Dim objbl As New BRS_BL.BL_BillsEnty
    Dim objSeqGen As New FRW.TTSeqCreator.DAComCon_SeqCreator

    ''' <summary>
    ''' Returns screen data for the mode in strmode. "M" checks status and looks up the queued
    ''' record. "U" merges the selected queued records into one screen. "V" and "H" build the
    ''' payment grid with nested account details. Any other mode returns the StrRet field unchanged.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, ByVal allowoverride As Boolean) As String()
        Try
            ' Parsing comes first because it sets dsobj, strmode, strunqid and strconn, all of
            ' which the next lines use.
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            Dim dsnew1, dsold, dsold1, dsnewacc As New DataSet
            Dim dtaccnew, dtaccold As DataTable
            Dim intKey As Integer
            Dim intKey1 As Integer
            Dim StrRet1(2) As String
            Dim ConfigXML As String
            objDATxn.FuncCreateConnection(strunqid, strconn)
            ' The group id XML for the screen. It is passed unchanged to every status check and
            ' update in this method.
            ConfigXML = objdal.FnFetchGroupID(strunqid, strScrID)
            Select Case strmode
                Case "M"
                    Dim ds, dssel As New DataSet
                    Dim dssel1 As New DataSet
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ' Runs the status check with an empty mode. Any code other than "-1" stops
                    ' here: the returned text becomes the message, the code becomes "1", and the
                    ' current screen is rebuilt around that message.
                    StrLclRet = objbl.FnchkStat(strunqid, XMLStr, ConfigXML, "")
                    If StrLclRet(0) <> "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        FnFetchFrmDB = StrLclRet
                        Exit Function
                    End If
                    Dim dsSel2 As New DataSet
                    'Comments : unauth purpose
                    StrRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                    ' Code "6" from the queue lookup adds message P010 and returns the screen
                    ' built from the screen data in dsobj.
                    If StrRet(0) = "6" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", objthedll.FNReadResource("P010", "en-US", "MSG"), "")
                        StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Else
                        ' For codes other than "0" and "6", the queued screen XML sits in the
                        ' first cell of the first row of the lookup result, so it is parsed a
                        ' second time to reach the screen tables.
                        If StrRet(0) <> "0" Then
                            dssel = objthedll.FnXMLToDS(StrRet(1))
                            dssel1 = objthedll.FnXMLToDS(dssel.Tables(0).Rows(0).Item(0))
                            ' If the queued screen's first table has no rows, control falls to the
                            ' end of the case and returns the lookup's own code and XML.
                            If dssel1.Tables(0).Rows.Count > 0 Then
                                StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dssel1, StrErrMsg)
                                FnFetchFrmDB = StrRet
                                Exit Function
                            End If
                        Else
                            ' On "0", the current screen is returned with status "-1".
                            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            StrRet(0) = "-1"
                            StrRet(1) = XMLStr
                        End If
                    End If
                    FnFetchFrmDB = StrRet
                Case "U"
                    Dim dsselm, dssel As New DataSet
                    Dim dss, dsnewm, dsnewmn As New DataSet
                    ' Multiselect holds an XML list of the selected rows, each carrying a PK_ID.
                    ' Each selected record is fetched from the queue by that key.
                    strxml = dsobj.Tables("TBLCONTROL").Rows(0).Item("Multiselect")
                    dsselm = objthedll.FnXMLToDS(strxml)
                    For Key As Integer = 0 To dsselm.Tables(0).Rows.Count - 1
                        strPKID = dsselm.Tables(0).Rows(Key).Item("PK_ID")
                        Dim StrRet2() As String
                        StrRet2 = objuna.FnGETUnAuth(strunqid, strPKID)
                        dss = objthedll.FnXMLToDS(StrRet2(1))
                        dsobj = objthedll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0))
                        ' The first selected record's whole screen becomes the base. Every later
                        ' record adds only row 0 of its own payment grid to the base grid.
                        If Key = 0 Then
                            dsnewmn = dsobj.Copy()
                        Else
                            Dim dsnewm1 As New DataSet
                            Dim strnew As String
                            Dim strnewm As String
                            strnew = dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml")
                            dss = objthedll.FnXMLToDS(strnew)
                            strnewm = dsnewmn.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml")
                            dsnewm1 = objthedll.FnXMLToDS(strnewm)
                            Dim drnewmn As DataRow
                            drnewmn = dsnewm1.Tables("ITEMDET").NewRow()
                            dsnewm1.Tables("ITEMDET").Rows.Add(drnewmn)
                            Dim intAdd As Integer
                            For intAdd = 0 To dss.Tables(0).Columns.Count - 1
                                ' The writes go to row index Key. FnAssignToDS1 adds a column only
                                ' when that index is 0, so for Key 1 and above the column must
                                ' already exist in the base grid. When the base grid began with
                                ' one row, Key 2 finds rows 0, 1 and 2 and fills row 2.
                                FnAssignToDS1(dsnewm1, dss.Tables(0).Columns(intAdd).ColumnName, dss.Tables(0).Rows(0)(intAdd), Key)
                            Next
                            strnewm = objthedll.FnDSToXML(dsnewm1)
                            dsnewmn.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml") = strnewm
                        End If
                    Next
                    ' The status is set here, and the function result is assigned after the Select
                    ' block ends.
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsnewmn, StrErrMsg)
                    StrRet(0) = "-1"
                Case "V"
                    Dim dtSel As New DataSet
                    Dim strFromDt, strToDt As String
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    ' The same status check as mode "M", except that the operation tag is passed
                    ' through.
                    StrLclRet = objbl.FnchkStat(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg), ConfigXML, strmode)
                    If StrLclRet(0) <> "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        FnFetchFrmDB = StrLclRet
                        Exit Function
                    End If
                    Dim OFftAcctID, OfftAcct, OffPrdID As String
                    ' The header's product, account and branch, together with the TBLCONTROL date
                    ' range, are the arguments of the view query.
                    OffPrdID = dsobj.Tables(strTblName).Rows(0).Item("BRSPrdId")
                    OFftAcctID = dsobj.Tables(strTblName).Rows(0).Item("BRSAcctID")
                    strFromDt = dsobj.Tables("TBLCONTROL").Rows(0).Item("FromDate")
                    strToDt = dsobj.Tables("TBLCONTROL").Rows(0).Item("ToDate")
                    OfftAcct = dsobj.Tables(strTblName).Rows(0).Item("BrID")
                    StrRet1 = objdal.FnBRS_sSelBillsPayView(strunqid, OfftAcct, OffPrdID, OFftAcctID, strFromDt, strToDt)
                    ' The query's XML is read as three tables. Table 0 holds the grid rows keyed
                    ' by BRDID. Table 1 holds account rows linked through
                    ' BRDID_BRS_tInstrAcctLink. Table 2 is a BRDID list that drives the matching.
                    dsHis = objthedll.FnXMLToDS(StrRet1(1))
                    Dim dt As DataTable = dsHis.Tables(0).Copy()
                    Dim dt1 As DataTable = dsHis.Tables(1).Copy()
                    Dim dt2 As DataTable = dsHis.Tables(2).Copy()
                    dtSel.Tables.Add(dt)
                    dtSel.Tables(0).TableName = "ITEMDET"
                    dsnew1.Tables.Add(dt1)
                    dsnew1.Tables(0).TableName = "ITEMDET"
                    dsold1.Tables.Add(dt2)
                    ' Each grid row gets its account rows stored as attribute-format XML in this
                    ' column. The save paths later merge these values into GrdAccDet_GrdXml.
                    dtSel.Tables(0).Columns.Add("hdnaccdet")
                    Dim dv As DataView
                    ' For each grid row, every BRDID in table 2 filters the account rows, and a
                    ' matching BRDID fills hdnaccdet. Example: a grid row with BRDID 7 and two
                    ' account rows linked to 7 gets a two-row ITEMDET at the pass where table 2
                    ' yields 7.
                    For intKey = 0 To dtSel.Tables(0).Rows.Count - 1
                        For intKey1 = 0 To dsold1.Tables(0).Rows.Count - 1
                            dv = New DataView(dsnew1.Tables(0))
                            ' The filter is placed on the table's DefaultView, not on dv itself,
                            ' and the inner loop reads DefaultView, so the filter in force is the
                            ' one set on the current pass.
                            dv.Table.DefaultView.RowFilter = "BRDID_BRS_tInstrAcctLink='" & dsold1.Tables(0).Rows(intKey1).Item("BRDID") & "'"
                            If dtSel.Tables(0).Rows(intKey).Item("BRDID") = dsold1.Tables(0).Rows(intKey1).Item("BRDID") Then
                                Dim dsacc As New DataSet
                                dsacc.Tables.Add("ITEMDET")
                                Dim dracc As DataRow
                                For intk = 0 To dv.Table.DefaultView.Count - 1
                                    dracc = dsacc.Tables("ITEMDET").NewRow()
                                    dsacc.Tables("ITEMDET").Rows.Add(dracc)
                                    Dim intAddacc As Integer
                                    For intAddacc = 0 To dv.Table.Columns.Count - 1
                                        ' Columns are added only when intk is 0, so the first
                                        ' filtered row creates them and later rows fill them. A
                                        ' filter with no matches leaves an ITEMDET table with no
                                        ' rows.
                                        FnAssignToDS1(dsacc, dv.Table.Columns(intAddacc).ColumnName, dv.Table.DefaultView(intk).Item(intAddacc), intk)
                                    Next
                                Next
                                Dim straccdet As String
                                straccdet = objthedll.FnXMLInAttrFrmt(dsacc)
                                dtSel.Tables(0).Rows(intKey).Item("hdnaccdet") = straccdet
                            End If
                        Next
                    Next
                    ' The grid, with hdnaccdet now filled, replaces GrdPayDet_GrdXml in the
                    ' returned screen.
                    strxml = objthedll.FnXMLInAttrFrmt(dtSel)
                    dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml") = strxml
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ' The numeric -1 is stored as the string "-1" in the String array, so callers
                    ' that compare against "-1" still match.
                    StrRet(0) = -1
                    FnFetchFrmDB = StrRet
                    Exit Function
                Case "H"
                    Dim ds As New DataSet
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    StrLclRet = objbl.FnchkStat(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg), ConfigXML, strmode)
                    If StrLclRet(0) <> "-1" Then
                        StrErrMsg = StrLclRet(1)
                        StrLclRet(0) = "1"
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        FnFetchFrmDB = StrLclRet
                        Exit Function
                    End If
                    ' History mode uses HDU_PK_ID as the link id. The result has the same
                    ' three-table layout as mode "V" and is nested the same way.
                    strlinkid = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    StrRet1 = objdal.FnBRS_sBillsPayStat_Sel_H(strunqid, strlinkid)
                    ds = objthedll.FnXMLToDS(StrRet1(1))
                    Dim dt As DataTable = ds.Tables(0).Copy()
                    Dim dt1 As DataTable = ds.Tables(1).Copy()
                    Dim dtgrid As DataTable = ds.Tables(2).Copy()
                    dsnewacc.Tables.Add(dt)
                    dsnewacc.Tables(0).TableName = "ITEMDET"
                    dsnew1.Tables.Add(dt1)
                    dsold1.Tables.Add(dtgrid)
                    dsnew1.Tables(0).TableName = "ITEMDET"
                    dsnewacc.Tables(0).Columns.Add("hdnaccdet")

                    Dim dv As DataView
                    For intKey = 0 To dsnewacc.Tables(0).Rows.Count - 1
                        For intKey1 = 0 To dsold1.Tables(0).Rows.Count - 1
                            dv = New DataView(dsnew1.Tables(0))
                            dv.Table.DefaultView.RowFilter = "BRDID_BRS_tInstrAcctLink='" & dsold1.Tables(0).Rows(intKey1).Item("BRDID") & "'"
                            ' The account rows for a grid row are gathered only at the pass whose
                            ' table 2 BRDID equals that row's BRDID.
                            If dsnewacc.Tables(0).Rows(intKey).Item("BRDID") = dsold1.Tables(0).Rows(intKey1).Item("BRDID") Then
                                Dim dsacc As New DataSet
                                dsacc.Tables.Add("ITEMDET")
                                Dim dracc As DataRow
                                For intk = 0 To dv.Table.DefaultView.Count - 1
                                    dracc = dsacc.Tables("ITEMDET").NewRow()
                                    dsacc.Tables("ITEMDET").Rows.Add(dracc)
                                    Dim intAddacc As Integer
                                    For intAddacc = 0 To dv.Table.Columns.Count - 1
                                        FnAssignToDS1(dsacc, dv.Table.Columns(intAddacc).ColumnName, dv.Table.DefaultView(intk).Item(intAddacc), intk)
                                    Next
                                Next
                                Dim straccdet As String
                                straccdet = objthedll.FnXMLInAttrFrmt(dsacc)
                                dsnewacc.Tables(0).Rows(intKey).Item("hdnaccdet") = straccdet
                            End If
                        Next
                    Next
                    ' The grid with its nested details goes back through GrdPayDet_GrdXml, exactly
                    ' as in mode "V".
                    strxml = objthedll.FnXMLInAttrFrmt(dsnewacc)
                    dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml") = strxml
                    StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrRet(0) = -1
                    FnFetchFrmDB = StrRet
                    Exit Function
            End Select
            FnFetchFrmDB = StrRet
        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

    Public Function FnDeleteFrmDB(ByVal XMLStr As String, ByVal allowoverride As Boolean) As String()
    End Function

    ''' <summary>
    ''' Writes by mode. "MC" saves directly when approval is not needed, or otherwise queues one
    ''' screen per grid row. "A" approves the queued rows and writes them. "R" rejects them. Every
    ''' path runs inside one transaction that commits only if no step failed.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            Dim dt As DataTable
            Dim strKey As String
            ' Starts at "-1" and becomes "0" when any step fails. It decides between commit and
            ' rollback.
            Dim strFlg As String = "-1"
            Dim StrRet(2) As String
            Dim StrRet1() As String
            Dim ConfigXML As String
            Dim straccnew As String
            objDATxn.FuncCreateConnection(strunqid, strconn)
            ConfigXML = objdal.FnFetchGroupID(strunqid, strScrID)
            Select Case strmode
                Case "MC"
                    Dim ds, dsgrid, dsnew1, dsnewacc As New DataSet
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, (dsobj), StrErrMsg)
                    ' An untouched copy of the incoming screen. The queue branch rebuilds per-row
                    ' screens from it after dsobj's grid has been changed.
                    dsnew1 = dsobj.Copy()
                    strxml = dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml")
                    ds = objthedll.FnXMLToDS(strxml)
                    dt = ds.Tables(0).Copy()
                    dsgrid.Tables.Add(dt)
                    ' hdnaccdet is dropped so that GrdPayDet_GrdXml carries only payment columns.
                    ' The account rows are merged separately into GrdAccDet_GrdXml.
                    dsgrid.Tables(0).Columns.Remove("hdnaccdet")
                    strconn = objsys.GetCnStr
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    Dim StrRet2() As String
                    ' A result of "0" takes the direct-save branch with automatic approval stamps.
                    ' Any other result queues every row for authorisation.
                    StrRet2 = objuna.FnChkApprv(strunqid, strMnuID)
                    If StrRet2(0) = "0" Then
                        ' FnAssignToDS adds each column to every grid row. An empty value adds the
                        ' column but leaves each row DBNull.
                        FnAssignToDS(dsgrid, "ColltLstApprvdBy", "Auto")
                        FnAssignToDS(dsgrid, "ColltLstApprvdDt", strCrtdDt)
                        FnAssignToDS(dsgrid, "ColltApprove", "Y")
                        FnAssignToDS(dsgrid, "ColltReject", "N")
                        FnAssignToDS(dsgrid, "ColltSendToEdit", "N")
                        ' Each hdnaccdet value is appended, and any NewDataSet wrapper tags are
                        ' stripped after each append. One wrapper is added back afterwards, so the
                        ' account rows of all grid rows parse as a single table. straccnew starts
                        ' as Nothing, which string concatenation treats as empty.
                        For inti = 0 To ds.Tables(0).Rows.Count - 1
                            straccnew = straccnew + ds.Tables(0).Rows(inti).Item("hdnaccdet")
                            straccnew = Replace(straccnew, "<NewDataSet>", "")
                            straccnew = Replace(straccnew, "</NewDataSet>", "")
                        Next
                        Dim strincs As String
                        strincs = "<NewDataSet>" & straccnew & "</NewDataSet>"
                        dsnewacc = objthedll.FnXMLToDS(strincs)
                        FnAssignToDS(dsnewacc, "RealzLstApprvdBy", "")
                        FnAssignToDS(dsnewacc, "RealzLstApprvdDt", "")
                        FnAssignToDS(dsnewacc, "RealzApprove", "Y")
                        FnAssignToDS(dsnewacc, "RealzReject", "N")
                        FnAssignToDS(dsnewacc, "RealzSendToEdit", "N")
                        FnAssignToDS(dsnewacc, "RealzLstModBy", strUsrID)
                        FnAssignToDS(dsnewacc, "RealzLstModDt", strCrtdDt)
                        strincs = objthedll.FnXMLInAttrFrmt(dsgrid)
                        straccnew = objthedll.FnXMLInAttrFrmt(dsnewacc)
                        dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml") = strincs
                        dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdAccDet_GrdXml") = straccnew
                        ' TBLCONTROLDEF is removed so that it is not part of the XML sent to
                        ' FnBRS_sBillsEntry_Upd.
                        dsobj.Tables.Remove("TBLCONTROLDEF")
                        StrLclRet = objdal.FnBRS_sBillsEntry_Upd(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg), ConfigXML, AllowOverride)
                        If Not StrLclRet(0) = "-1" Then
                            strFlg = "0"
                        End If
                    Else
                        ' The queue branch re-reads the original grid from the dsnew1 copy,
                        ' because dsobj's grid has already lost hdnaccdet.
                        straccnew = dsnew1.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml")
                        dsnew = objthedll.FnXMLToDS(straccnew)
                        For intKey = 0 To dsnew.Tables(0).Rows.Count - 1
                            strScrMVal = dsnew.Tables(0).Rows(intKey)("BRDID")
                            ' The queue key joins InstrNo, InstrDt, InstrAmt, IssuedBnk and
                            ' IssuedBr with pipes. For example, instrument 101 for 500 gives a key
                            ' that starts "101|", continues with the date and ends
                            ' "|500|bank|branch".
                            strKey = dsnew.Tables(0).Rows(intKey).Item("InstrNo") + "|" + dsnew.Tables(0).Rows(intKey).Item("InstrDt") + "|" + dsnew.Tables(0).Rows(intKey).Item("InstrAmt") + "|" + dsnew.Tables(0).Rows(intKey).Item("IssuedBnk") + "|" + dsnew.Tables(0).Rows(intKey).Item("IssuedBr")
                            'Comments : unauth purpose
                            StrRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                            ' When the lookup returns "0", the row is marked for sending to edit
                            ' and written through the update. FnAssignToDS1 adds a column only
                            ' when intKey is 0, so later rows rely on columns created on that
                            ' first pass.
                            If StrRet(0) = "0" Then
                                FnAssignToDS1(dsgrid, "ColltLstApprvdBy", "", intKey)
                                FnAssignToDS1(dsgrid, "ColltLstApprvdDt", "", intKey)
                                FnAssignToDS1(dsgrid, "ColltApprove", "N", intKey)
                                FnAssignToDS1(dsgrid, "ColltReject", "", intKey)
                                FnAssignToDS1(dsgrid, "ColltSendToEdit", "Y", intKey)
                                FnAssignToDS1(dsgrid, "ColltLstModBy", strUsrID, intKey)
                                FnAssignToDS1(dsgrid, "ColltLstModDt", strCrtdDt, intKey)
                                For inti = 0 To ds.Tables(0).Rows.Count - 1
                                    straccnew = straccnew + ds.Tables(0).Rows(inti).Item("hdnaccdet")
                                    straccnew = Replace(straccnew, "<NewDataSet>", "")
                                    straccnew = Replace(straccnew, "</NewDataSet>", "")
                                Next
                                Dim strincs As String
                                strincs = "<NewDataSet>" & straccnew & "</NewDataSet>"
                                dsnewacc = objthedll.FnXMLToDS(strincs)
                                FnAssignToDS1(dsnewacc, "RealzLstApprvdBy", "", intKey)
                                FnAssignToDS1(dsnewacc, "RealzLstApprvdDt", "", intKey)
                                FnAssignToDS1(dsnewacc, "RealzApprove", "N", intKey)
                                FnAssignToDS1(dsnewacc, "RealzReject", "", intKey)
                                FnAssignToDS1(dsnewacc, "RealzSendToEdit", "Y", intKey)
                                FnAssignToDS1(dsnewacc, "RealzLstModBy", strUsrID, intKey)
                                FnAssignToDS1(dsnewacc, "RealzLstModDt", strCrtdDt, intKey)
                                strincs = objthedll.FnXMLInAttrFrmt(dsgrid)
                                straccnew = objthedll.FnXMLInAttrFrmt(dsnewacc)
                                dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml") = strincs
                                dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdAccDet_GrdXml") = straccnew
                                StrLclRet = objdal.FnBRS_sBillsEntry_Upd(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg), ConfigXML, AllowOverride)
                                If Not StrLclRet(0) = "-1" Then
                                    strFlg = "0"
                                End If
                            End If
                        Next intKey
                        ' Each grid row becomes its own screen. The copy's GrdPayDet_GrdXml is
                        ' replaced with a one-row ITEMDET, and the whole screen is serialized as
                        ' the queue entry for that row's BRDID.
                        Dim dsselm, dsnewm, dsnewmn As New DataSet
                        Dim strnewmn As String
                        strnewmn = dsnew1.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml")
                        dsselm = objthedll.FnXMLToDS(strnewmn)
                        For Key1 As Integer = 0 To dsselm.Tables(0).Rows.Count - 1
                            dsnew1.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml") = ""
                            Dim drtab As DataRow
                            drtab = dsselm.Tables(0).Rows(Key1)
                            Dim dstab As New DataSet
                            dstab.Tables.Add("ITEMDET")
                            Dim drcopy As DataRow
                            drcopy = dstab.Tables("ITEMDET").NewRow()
                            dstab.Tables("ITEMDET").Rows.Add(drcopy)
                            Dim intAdd As Integer
                            For intAdd = 0 To dsselm.Tables(0).Columns.Count - 1
                                ' RowID 0 makes FnAssignToDS1 add each column to the fresh dstab
                                ' before filling its single row.
                                FnAssignToDS1(dstab, dsselm.Tables(0).Columns(intAdd).ColumnName, dsselm.Tables(0).Rows(Key1)(intAdd), 0)
                            Next
                            strnewmn = objthedll.FnXMLInAttrFrmt(dstab)
                            strScrMVal = dstab.Tables(0).Rows(0)("BRDID")
                            strKey = dstab.Tables(0).Rows(0).Item("InstrNo") + "|" + dstab.Tables(0).Rows(0).Item("InstrDt") + "|" + dstab.Tables(0).Rows(0).Item("InstrAmt") + "|" + dstab.Tables(0).Rows(0).Item("IssuedBnk") + "|" + dstab.Tables(0).Rows(0).Item("IssuedBr")
                            dsnew1.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml") = strnewmn
                            strscreenxml = objthedll.FnDSToXML(dsnew1)
                            StrRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                            ''To insert Unauth if record not exists in the unauth table, otherwise it will update the existing record
                            If StrRet(0) <> "-1" Then
                                ' The insert takes user and date before the screen XML, while the
                                ' update below takes them after it. Keep the argument orders
                                ' distinct when changing either call.
                                StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId, strKey, strUsrID, strCrtdDt, strscreenxml)
                            Else
                                StrLclRet = objuna.FnUpdateUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId, strKey, strscreenxml, strUsrID, strCrtdDt)
                            End If
                            If Not StrLclRet(0) = "-1" Then
                                strFlg = "0"
                            End If
                        Next
                    End If
                    ' Commits only if no update or queue write failed, and adds P001 on commit. On
                    ' rollback the returned code is "0".
                    If strFlg = "-1" Then
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", "en-US", "MSG"), "")
                    Else
                        objDATxn.FuncRollbackTransaction(strunqid)
                        TxnFlag = False
                        StrLclRet(0) = "0"
                    End If
                    ' Element 1 is replaced at the end of the method by the screen XML built with
                    ' StrErrMsg.
                    StrLclRet(1) = StrErrMsg
                ' Approval checks each selected grid row with FnApprove. Codes "2" to "5" add
                ' messages P014, P007, V040 and P008, each followed by the row's BRDID.
                Case "A"
                    Dim ds, dsnew1, dsnewacc As New DataSet
                    Dim ds1 As DataSet
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    strxml = dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml")
                    ds1 = objthedll.FnXMLToDS(strxml)
                    For Key1 As Integer = 0 To ds1.Tables(0).Rows.Count - 1
                        strScrMVal = ds1.Tables(0).Rows(Key1)("BRDID")
                        StrRet1 = objuna.FnApprove(strunqid, strMnuID, strScrMVal, StrOprBrId, strUsrID, strCrtdDt)
                        If StrRet1(0) = "2" Then
                            strMsgID = "P014"
                            StrLclRet(0) = "0"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objthedll.FNReadResource(strMsgID, "en-US", "MSG") & ":" & strScrMVal, "")
                        ElseIf StrRet1(0) = "3" Then
                            strMsgID = "P007"
                            StrLclRet(0) = "0"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objthedll.FNReadResource(strMsgID, "en-US", "MSG") & ":" & strScrMVal, "")

                        ElseIf StrRet1(0) = "4" Then
                            strMsgID = "V040"
                            StrLclRet(0) = "0"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objthedll.FNReadResource(strMsgID, "en-US", "MSG") & ":" & strScrMVal, "")
                        ElseIf StrRet1(0) = "5" Then
                            strMsgID = "P008"
                            StrLclRet(0) = "0"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objthedll.FNReadResource(strMsgID, "en-US", "MSG") & ":" & strScrMVal, "")
                        End If
                        ' Any code other than "1" marks the batch as failed, including codes
                        ' outside "2" to "5" that add no message.
                        If StrRet1(0) <> "1" Then strFlg = "0"
                    Next
                    ' StrRet1 holds only the result for the last selected row; strFlg records
                    ' whether any selected row failed its approve check.
                    If StrRet1(0) = "1" And strFlg = "-1" Then
                        ' Runs only when every row passed. The user and date stamps with approve
                        ' "Y" are set on both the payment grid and the merged account rows, and
                        ' then the entry is updated.
                        strxml = dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml")
                        ds = objthedll.FnXMLToDS(strxml)
                        dt = ds.Tables(0).Copy()
                        dsnew1.Tables.Add(dt)
                        dsnew1.Tables(0).Columns.Remove("hdnaccdet")

                        FnAssignToDS(dsnew1, "ColltLstApprvdBy", strUsrID)
                        FnAssignToDS(dsnew1, "ColltLstApprvdDt", strCrtdDt)
                        FnAssignToDS(dsnew1, "ColltApprove", "Y")
                        FnAssignToDS(dsnew1, "ColltReject", "N")
                        FnAssignToDS(dsnew1, "ColltSendToEdit", "N")
                        For intkey = 0 To ds.Tables(0).Rows.Count - 1
                            straccnew = straccnew + ds.Tables(0).Rows(intkey).Item("hdnaccdet")
                            straccnew = Replace(straccnew, "<NewDataSet>", "")
                            straccnew = Replace(straccnew, "</NewDataSet>", "")
                        Next
                        strxml = "<NewDataSet>" & straccnew & "</NewDataSet>"
                        dsnew = objthedll.FnXMLToDS(strxml)

                        FnAssignToDS(dsnew, "RealzLstApprvdBy", strUsrID)
                        FnAssignToDS(dsnew, "RealzLstApprvdDt", strCrtdDt)
                        FnAssignToDS(dsnew, "RealzApprove", "Y")
                        FnAssignToDS(dsnew, "RealzReject", "N")
                        FnAssignToDS(dsnew, "RealzSendToEdit", "N")
                        strxml = objthedll.FnXMLInAttrFrmt(dsnew1)
                        straccnew = objthedll.FnXMLInAttrFrmt(dsnew)
                        dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml") = strxml
                        dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdAccDet_GrdXml") = straccnew

                        dsobj.Tables.Remove("TBLCONTROLDEF")
                        strxml = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrLclRet = objdal.FnBRS_sBillsEntry_Upd(strunqid, strxml, ConfigXML, AllowOverride)
                        ' GrdPayDet_GrdXml is re-read after the update, when it already holds the
                        ' stamped rows, and each row's BRDID is deleted from the queue.
                        ds = New DataSet
                        strxml = ""
                        strxml = dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml")
                        ds = objthedll.FnXMLToDS(strxml)
                        Dim StrRet2() As String
                        For Key1 As Integer = 0 To ds.Tables(0).Rows.Count - 1
                            strScrMVal = ds.Tables(0).Rows(Key1)("BRDID")
                            StrRet2 = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                            If Not StrRet2(0) = "-1" Then strFlg = "0"
                        Next
                        ' The commit requires the entry update and every queue delete to return
                        ' "-1". StrRet2 holds only the last delete's result; strFlg records any failure.
                        If StrLclRet(0) = "-1" And StrRet2(0) = "-1" And strFlg = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                            ' Multiselect is cleared on commit, so the returned screen carries no
                            ' selection.
                            dsobj.Tables("TBLCONTROL").Rows(0).Item("Multiselect") = ""
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            ' When the update succeeded but a delete failed, the code is forced to
                            ' "0" so that the message below becomes E014.
                            If StrLclRet(0) = "-1" Then StrLclRet(0) = "0"
                        End If

                        ' Adds P003 on success and E014 otherwise. If the approval checks failed,
                        ' this block is skipped and only the per-row messages are returned.
                        If StrLclRet(0) = "-1" Then
                            strMsgID = "P003"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objthedll.FNReadResource(strMsgID, "en-US", "MSG"), "")
                        Else
                            strMsgID = "E014"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objthedll.FNReadResource(strMsgID, "en-US", "MSG"), "")
                        End If
                    End If
                    ' Returns here and bypasses the shared tail after the Select block.
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    FnSetToDB = StrLclRet
                    Exit Function
                ' Rejection runs FnReject for each selected row, then stamps reject "Y" on the
                ' grid and account rows and writes the update.
                Case "R"
                    Dim dsgrid As New DataSet
                    Dim dsrej As DataSet
                    Dim Key As Integer
                    objDATxn.FuncBeginTransaction(strunqid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    strxml = dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml")
                    ds1 = objthedll.FnXMLToDS(strxml)
                    For Key = 0 To ds1.Tables(0).Rows.Count - 1
                        strScrMVal = ds1.Tables(0).Rows(Key)("BRDID")
                        ' StrLclRet is overwritten on every pass and then again by the update
                        ' below, so strFlg records any failed reject for the commit decision.
                        StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, StrOprBrId)
                        If Not StrLclRet(0) = "-1" Then strFlg = "0"
                    Next

                    ' The grid is parsed, serialized and parsed again into dsrej. dsrej supplies
                    ' both the payment grid and the hdnaccdet values.
                    ds = (objthedll.FnXMLToDS(dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml")))
                    strxml = objthedll.FnDSToXML(ds)
                    dsrej = objthedll.FnXMLToDS(strxml)
                    dt = dsrej.Tables(0).Copy()
                    dsgrid.Tables.Add(dt)
                    dsgrid.Tables(0).Columns.Remove("hdnaccdet")

                    FnAssignToDS(dsgrid, "ColltApprove", "N")
                    FnAssignToDS(dsgrid, "ColltReject", "Y")
                    FnAssignToDS(dsgrid, "ColltSendToEdit", "N")
                    For inti = 0 To dsrej.Tables(0).Rows.Count - 1
                        straccnew = straccnew + dsrej.Tables(0).Rows(inti).Item("hdnaccdet")
                        straccnew = Replace(straccnew, "<NewDataSet>", "")
                        straccnew = Replace(straccnew, "</NewDataSet>", "")
                    Next
                    strxml = "<NewDataSet>" & straccnew & "</NewDataSet>"
                    dsnew = objthedll.FnXMLToDS(strxml)

                    FnAssignToDS(dsnew, "RealzApprove", "N")
                    FnAssignToDS(dsnew, "RealzReject", "Y")
                    FnAssignToDS(dsnew, "RealzSendToEdit", "N")
                    strxml = objthedll.FnXMLInAttrFrmt(dsgrid)
                    straccnew = objthedll.FnXMLInAttrFrmt(dsnew)
                    dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml") = strxml
                    dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdAccDet_GrdXml") = straccnew
                    dsobj.Tables.Remove("TBLCONTROLDEF")
                    strxml = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    ' The reject path sets the schema on objdal before its update.
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    StrLclRet = objdal.FnBRS_sBillsEntry_Upd(strunqid, strxml, ConfigXML, AllowOverride)
                    ' Any failed reject forces a failure code, even when the update itself
                    ' succeeded.
                    If strFlg = "0" Then StrLclRet(0) = "0"
                    ' Commit and rollback happen only inside this success check. When the update
                    ' fails, TxnFlag stays True and the Finally block rolls back.
                    If StrLclRet(0) = "-1" Then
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
            ' The shared tail for "MC" and "R": element 1 becomes the screen XML with the
            ' accumulated messages.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, (dsobj), StrErrMsg)
            FnSetToDB = StrLclRet
        Catch ex As Exception
            Throw
        Finally
            ' TxnFlag is still True only if a path left the transaction open, either through an
            ' exception or through the reject path's failed update.
            If TxnFlag = True Then objDATxn.FuncRollbackTransaction(strunqid)
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

    ''' <summary>
    ''' Parses into a fresh DETAIL data set without opening a connection. It defaults the operating
    ''' branch in TBLCONTROL and the header branch from the branch event values, then returns status
    ''' "-1" with the screen.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, ByVal allowoverride As Boolean) As String()
        Try
            Dim dsInitPage As New DataSet
            Dim strinitret(2) As String
            dsInitPage.DataSetName = "DETAIL"
            Call objxmlmsg.FuncGetXMLString(strxml, colnEntVar, dsInitPage, StrErrMsg, _ScrXmlSchema)
            dsInitPage.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            dsInitPage.Tables("BRS_tBillsPayableDet").Rows(0).Item("BrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID")
            strinitret(0) = "-1"
            strinitret(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsInitPage, StrErrMsg)
            FnInitPage = strinitret

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes one control-behaviour row into TBLOMTASK. A flag left at Chr(0) counts as not given
    ''' and is written as an empty string. Example: with 3 rows and IsNewDataRow False, row 2 is
    ''' overwritten; with True, lint becomes 3, which is not below the count, so a row is added and
    ''' filled. With an empty table, IsNewDataRow must be True.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String,
                Optional ByVal yRnEnable As Char = Chr(0),
                Optional ByVal yRnVisible As Char = Chr(0),
                Optional ByVal yRnReadOnly As Char = Chr(0),
                Optional ByVal yRnRowHide As Char = Chr(0),
                Optional ByVal yRnClearCtl As Char = Chr(0),
                Optional ByVal FocusToCtlID As String = Nothing,
                Optional ByVal IsNewDataRow As Boolean = False)
        Dim dr As DataRow
        Dim lint As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
        Try
            If IsNewDataRow = True Then
                lint += 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= lint Then
                    dr = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(dr)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(lint).Item("CTLID") = CtlID
            If Not yRnEnable = Chr(0) Then dsTask.Tables("TBLOMTASK").Rows(lint).Item("ENABLE") = yRnEnable Else dsTask.Tables("TBLOMTASK").Rows(lint).Item("ENABLE") = ""
            If Not yRnVisible = Chr(0) Then dsTask.Tables("TBLOMTASK").Rows(lint).Item("VISIBLE") = yRnVisible Else dsTask.Tables("TBLOMTASK").Rows(lint).Item("VISIBLE") = ""
            If Not yRnReadOnly = Chr(0) Then dsTask.Tables("TBLOMTASK").Rows(lint).Item("READONLY") = yRnReadOnly Else dsTask.Tables("TBLOMTASK").Rows(lint).Item("READONLY") = ""
            If Not yRnRowHide = Chr(0) Then dsTask.Tables("TBLOMTASK").Rows(lint).Item("ROWHIDE") = yRnRowHide Else dsTask.Tables("TBLOMTASK").Rows(lint).Item("ROWHIDE") = ""
            If Not yRnClearCtl = Chr(0) Then dsTask.Tables("TBLOMTASK").Rows(lint).Item("CLEARCTL") = yRnClearCtl Else dsTask.Tables("TBLOMTASK").Rows(lint).Item("CLEARCTL") = ""
            ' Visual Basic compares a string to Nothing as if Nothing were empty, so an empty
            ' FocusToCtlID is also written as an empty string.
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(lint).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(lint).Item("FOCUSTOCTRL") = ""
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the grid for the rows in Multiselect. It sets the event fields itself instead of
    ''' calling FnAssgnEvToStr, then opens a connection under the same strunqid scheme so that the
    ''' Finally block closes the matching one.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal Allowoverride As Boolean)
        Try
            Dim StrRet(2), fkrf(2) As String
            Dim ds, dsnew1, dsnewdef, dsnew As New DataSet
            Dim dtnew, dtreqd, dtaccnew As DataTable
            Dim dsold, dsold1, dsoldacc As New DataSet
            Dim intkey1, intKey2, intkey, intk As Integer
            Dim xmls, xmln, ucid, strnewm, xmlapp, xmlunauth As String
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, dsobj, StrErrMsg, _ScrXmlSchema)

            strUsrID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strMnuID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            strmode = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            strunqid = strUsrID & strMnuID & strCrtdDt
            strconn = objconfig.GetCnStr
            objDATxn.FuncCreateConnection(strunqid, strconn)
            Dim dssel, dsnews, dsnewm, dsnewmn As New DataSet
            Dim strnewmn As String
            Dim dtother As New DataTable
            Dim dtAdd As New DataTable
            strxml = dsobj.Tables("TBLCONTROL").Rows(0).Item("Multiselect")
            ' An empty Multiselect returns the parsed screen unchanged with status "-1".
            If strxml <> "" Then
                dsnewm = objthedll.FnXMLToDS(strxml)
                ' On "1", the result holds grid rows, account rows and a BRDID list. Table1 and
                ' Table2 are removed after copying, so only the grid stays in dssel, renamed to
                ' ITEMDET.
                StrLclRet = objdal.FnBRS_sBillsPayAcc_sel(strunqid, strxml)
                If StrLclRet(0) = "1" Then


                    dssel = objthedll.FnXMLToDS(StrLclRet(1))
                    Dim dtgrid = dssel.Tables(0).Copy()
                    dtaccnew = dssel.Tables(1).Copy()
                    Dim dtaccold = dssel.Tables(2).Copy()
                    dssel.Tables.Remove("Table1")
                    dssel.Tables.Remove("Table2")
                    dssel.Tables(0).Columns.Add("hdnaccdet")
                    dssel.Tables(0).TableName = "ITEMDET"
                    dsnews.Tables.Add(dtaccnew)
                    dsnews.Tables(0).TableName = "ITEMDET"
                    strnewmn = objthedll.FnXMLInAttrFrmt(dsnews)
                    dsnewdef.Tables.Add(dtaccold)
                    ' Nests the account rows into hdnaccdet by BRDID, using the same matching as
                    ' fetch modes "V" and "H".
                    For intkey = 0 To dssel.Tables(0).Rows.Count - 1
                        For intKey2 = 0 To dsnewdef.Tables(0).Rows.Count - 1
                            Dim dv1 As New DataView(dsnews.Tables(0))
                            dv1.Table.DefaultView.RowFilter = "BRDID_BRS_tInstrAcctLink='" & dsnewdef.Tables(0).Rows(intKey2).Item("BRDID") & "'"
                            If dssel.Tables(0).Rows(intkey).Item("BRDID") = dsnewdef.Tables(0).Rows(intKey2).Item("BRDID") Then
                                Dim dsacc As New DataSet
                                dsacc.Tables.Add("ITEMDET")
                                Dim dracc As DataRow
                                For intk = 0 To dv1.Table.DefaultView.Count - 1
                                    dracc = dsacc.Tables("ITEMDET").NewRow()
                                    dsacc.Tables("ITEMDET").Rows.Add(dracc)
                                    For intl = 0 To dv1.Table.Columns.Count - 1
                                        FnAssignToDS1(dsacc, dv1.Table.Columns(intl).ColumnName, dv1.Table.DefaultView(intk).Item(intl), intk)
                                    Next
                                Next
                                Dim straccdet As String
                                straccdet = objthedll.FnXMLInAttrFrmt(dsacc)
                                dssel.Tables(0).Rows(intkey).Item("hdnaccdet") = straccdet
                            End If
                        Next
                    Next
                    ' Each selected BRDID is looked up in the queue. When found, row 0 of the
                    ' queued screen's grid is added as a new ITEMDET row.
                    For intKey1 = 0 To dsnewm.Tables(0).Rows.Count - 1
                        strScrMVal = dsnewm.Tables(0).Rows(intKey1).Item("Brdid")
                        StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                        If StrLclRet(0) = "-1" Then
                            ds = objthedll.FnXMLToDS(StrLclRet(1))
                            dsnew = objthedll.FnXMLToDS(ds.Tables(0).Rows(0).Item(0))
                            strnewm = dsnew.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml")
                            dsnews = objthedll.FnXMLToDS(strnewm)
                            Dim dr As DataRow
                            dr = dssel.Tables("ITEMDET").NewRow()
                            dssel.Tables("ITEMDET").Rows.Add(dr)
                            For intAdd = 0 To dsnews.Tables(0).Columns.Count - 1
                                ' The index Count - 1 targets the row just added. Example: 3 rows
                                ' grow to 4 and index 3 is filled. A column is added only when
                                ' that index is 0, so otherwise the queued grid's columns must
                                ' already exist in dssel.
                                FnAssignToDS1(dssel, dsnews.Tables(0).Columns(intAdd).ColumnName, dsnews.Tables(0).Rows(0)(intAdd), dssel.Tables("ITEMDET").Rows.Count - 1)
                            Next

                        End If
                    Next
                    strnewmn = objthedll.FnXMLInAttrFrmt(dssel)
                    dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml") = strnewmn
                    xmlstr = objxmlmsg.FuncSetXMLString(colnEntVar, (dsobj), StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = xmlstr
                Else

                    ' Any code other than "1" builds the screen from queued records alone. The
                    ' first record found supplies the whole screen, and each later one adds row 0
                    ' of its grid.
                    For intKey1 = 0 To dsnewm.Tables(0).Rows.Count - 1
                        strScrMVal = dsnewm.Tables(0).Rows(intKey1).Item("Brdid")
                        StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                        If StrLclRet(0) = "-1" Then
                            ds = objthedll.FnXMLToDS(StrLclRet(1))
                            dsobj = objthedll.FnXMLToDS(ds.Tables(0).Rows(0).Item(0))
                            ' dsnewdef has no TBLCONTROL until the first queued record is copied
                            ' in, so this test marks the first match. If nothing is found,
                            ' dsnewdef stays empty.
                            If dsnewdef.Tables("TBLCONTROL") Is Nothing Then
                                dsnewdef = dsobj.Copy()
                            Else
                                Dim dsnewm1 As New DataSet
                                Dim strnew As String
                                Dim dr1 As DataRow
                                strnew = dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml")
                                dsnew1 = objthedll.FnXMLToDS(strnew)
                                strnewm = dsnewdef.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml")
                                dsnewm1 = objthedll.FnXMLToDS(strnewm)
                                dr1 = dsnewm1.Tables("ITEMDET").NewRow()
                                dsnewm1.Tables("ITEMDET").Rows.Add(dr1)
                                For intAdd = 0 To dsnew1.Tables(0).Columns.Count - 1
                                    FnAssignToDS1(dsnewm1, dsnew1.Tables(0).Columns(intAdd).ColumnName, dsnew1.Tables(0).Rows(0)(intAdd), dsnewm1.Tables("ITEMDET").Rows.Count - 1)
                                Next
                                strnewm = objthedll.FnDSToXML(dsnewm1)
                                dsnewdef.Tables("TBLCONTROL").Rows(0).Item("GrdPayDet_GrdXml") = strnewm

                            End If
                        End If
                    Next
                    xmlstr = objxmlmsg.FuncSetXMLString(colnEntVar, (dsnewdef), StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = xmlstr
                End If
            Else
                xmlstr = objxmlmsg.FuncSetXMLString(colnEntVar, (dsobj), StrErrMsg)
                StrRet(0) = "-1"
                StrRet(1) = xmlstr
            End If
            FnCallFrmUIEvent = StrRet
            Exit Function
        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

    ''' <summary>
    ''' Returns the list items for strPurpose as XML. It relies on the strunqid left by an earlier
    ''' entry call on this instance.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim dsObj As New DataSet
            objsys.FuncInitComp()
            dsObj = objsys.FnRtnListItem(strunqid, strPurpose, Nothing, Nothing)
            Return objthedll.FnDSToXML(dsObj)
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property

    ''' <summary>
    ''' Adds ItmName as a string column to the first table and sets it on every row. Columns.Add
    ''' throws if the name already exists. An empty value leaves every row DBNull, for example three
    ''' DBNull rows for "RealzLstApprvdBy".
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Dim intKey As Integer
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            For intKey = 0 To DSet.Tables(0).Rows.Count - 1
                If Not ItmVal = "" Then DSet.Tables(0).Rows(intKey).Item(ItmName) = ItmVal.ToString
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Sets one cell at row RowID and adds the column only when RowID is 0. Callers must fill row 0
    ''' first for each new column name, and row RowID must already exist.
    ''' </summary>
    Private Function FnAssignToDS1(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Integer)
        Try
            If RowID = 0 Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If
            DSet.Tables(0).Rows(RowID).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Parsing and the status and update calls read this schema, so it must be set before any
    ''' public entry runs.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property

    ''' <summary>
    ''' Parses the XML twice. The first pass goes into a new data set that replaces DS, using the
    ''' entity collection and schema. The second fills dsold, whose first table supplies the event
    ''' values. It then derives the shared fields. Missing TBLCONTROL dates, header fields or
    ''' TBLCONTROLDEF make it throw.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        DS = New DataSet
        Dim dtold As DataTable
        Dim dsold As New DataSet
        objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
        objxmlmsg.FuncGetXMLString(strXML, dsold, DS, StrErrMsg)
        strScrID = dsold.Tables(0).Rows(0).Item("evScrId")
        strUsrID = dsold.Tables(0).Rows(0).Item("evUsrId")
        strmode = dsold.Tables(0).Rows(0).Item("evOprtnTag")
        strMnuID = dsold.Tables(0).Rows(0).Item("evMnuId")
        strCrtdDt = dsold.Tables(0).Rows(0).Item("evDateTime")
        strlang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
        StrOprBrId = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
        strTblName = DS.Tables(0).TableName
        strunqid = strUsrID & strMnuID & strCrtdDt
        strconn = objconfig.GetCnStr
        ' Joins branch, product, account and the two dates with pipes. For example, branch 01,
        ' product P1 and account A9 give "01|P1|A9|" followed by the from and to dates.
        strScrMVal = DS.Tables(strTblName).Rows(0).Item("BrID") + "|" + DS.Tables(strTblName).Rows(0).Item("BRSPrdId") + "|" + DS.Tables(strTblName).Rows(0).Item("BRSAcctID") + "|" + DS.Tables("TBLCONTROL").Rows(0).Item("FromDate") + "|" + DS.Tables("TBLCONTROL").Rows(0).Item("ToDate")
        strscreenxml = objthedll.FnDSToXML(DS)
        strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
    End Function
End Class
End Namespace
