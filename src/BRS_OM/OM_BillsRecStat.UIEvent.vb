' Prepares and answers the screen events of a bills-receivable status page, moving everything as
' XML strings that are parsed into DataSets and serialized back. FnInitPage fills a fresh page
' with branch and business-date values. FnCallFrmUIEvent opens a connection keyed by user, menu
' and timestamp, rebuilds the grid from the selected bills and from pending entries fetched
' through objuna, and closes the connection in its Finally block. Both event methods need
' FuncGetXMLString to fill colnEntVar before FnRtnEntColValue reads from it. They share class
' fields such as dsobj, strunqid and StrLclRet, which FnAssgnEvToStr also sets.
Imports WELNONO.BRS_DAL
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.WELNONOGEN
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.UpDelCrt
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTListValue
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.CBS_Config

Namespace BRS_OM
Partial Public Class OM_BillsRecStat


    Public Function FnInitPage(ByVal strxml As String, ByVal allowoverride As Boolean) As String()
        'Declaration
        Dim DS As System.Data.DataSet
        ' StrRet(2) gives three slots (0 to 2), but only slots 0 and 1 are filled: a status of
        ' "-1" and the rebuilt XML.
        Dim StrRet(2) As String
        Try
            'Initialization
            DS = New System.Data.DataSet
            DS.DataSetName = "DETAIL"
            ' The writes below use Rows(0) of TBLCONTROL and BRS_tBillsReceivDet, so the parsed
            ' XML must give each table at least one row or an exception is raised.
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
            DS.Tables("TBLCONTROL").Rows(0).Item("OpBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            DS.Tables("BRS_tBillsReceivDet").Rows(0).Item("BrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID")
            ' TransDate and UptoDate both get the business date, so a new page opens on a range of
            ' that one day.
            DS.Tables("TBLCONTROL").Rows(0).Item("TransDate") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")
            DS.Tables("TBLCONTROL").Rows(0).Item("UptoDate") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")

            'Assignment
            StrRet(0) = "-1"
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, DS, StrErrMsg)
            Return StrRet
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' The return type is not declared, so the function returns Object. The callers receive the
    ''' StrRet array or whatever FnPage returns.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal Allowoverride As Boolean)
        Dim dsAcctDet As New DataSet
        Dim DsLocal As New DataSet
        Dim DsOrg As New DataSet
        Dim dttable As New DataTable
        Dim dtAcctDet As New DataTable
        Dim dttableItemAcctdet As New DataTable
        Dim dsmulti As New DataSet
        Dim dsact As New DataSet
        Dim drows As DataRow
        Dim drowsnew As DataRow
        Dim drowsorg As DataRow
        Dim index As Integer
        Dim accdetindex As Integer
        Dim k As Integer
        Dim i As Integer
        Dim retstr As String
        Dim retstract As String
        Dim StrMultiXml, stract, strorg As String
        Dim StrMultiVal As DataView
        Dim tmpds As New DataSet
        Dim tmpds1 As DataSet

        ' This check sits before the Try, so a PREAPPROVE on the grid skips parsing and opening a
        ' connection and returns FnPage's result directly.
        If ctrlname = "FXMULTIGRID" And Eventname = "PREAPPROVE" Then
            Return FnPage("Authorize")
        End If

        Try
            'Get the xml string into dataset
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, dsobj, StrErrMsg, _ScrXmlSchema)
            strUsrID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strMnuID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            strmode = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            ' The same concatenated key opens the connection here and closes it in the Finally
            ' block, so it must not change in between.
            strunqid = strUsrID + strMnuID + strCrtdDt
            strconn = objconfig.GetCnStr
            objDATxn.FuncCreateConnection(strunqid, strconn)
            ' When Multiselect is empty, the parsed screen is serialized back as it is (the Else
            ' branch at the end).
            StrMultiXml = dsobj.Tables("TBLCONTROL").Rows(0).Item("Multiselect")
            If StrMultiXml <> "" Then
                dsmulti = objthedll.FnXMLToDS(StrMultiXml, "")
                StrLclRet = objdal.FnBRS_sBillsRecevd_Sel(strunqid, StrMultiXml)
                ' A status of "1" means the selection returned three tables: bills, account
                ' details and item account details. Any other status builds the grid only from
                ' pending entries.
                If StrLclRet(0) = "1" Then
                    DsOrg = objthedll.FnXMLToDS(StrLclRet(1), "")
                    ' The tables are copied because an ADO.NET DataTable can belong to only one
                    ' DataSet. The copies can be added to dsAcctDet and the other set after Table1
                    ' and Table2 are dropped from DsOrg.
                    dttable = DsOrg.Tables(0).Copy
                    dtAcctDet = DsOrg.Tables(1).Copy
                    dttableItemAcctdet = DsOrg.Tables(2).Copy
                    DsOrg.Tables.Remove("Table1")
                    DsOrg.Tables.Remove("Table2")
                    ' hdnaccdet holds, for each bill row, the XML of its matching account-detail
                    ' rows.
                    DsOrg.Tables(0).Columns.Add("hdnaccdet")
                    DsOrg.Tables(0).TableName = "ITEMDET"
                    dsAcctDet.Tables.Add(dtAcctDet)
                    dsAcctDet.Tables(0).TableName = "ITEMDET"
                    stract = objthedll.FnXMLInAttrFrmt(dsAcctDet)
                    ds.Tables.Add(dttableItemAcctdet)
                    For index = 0 To DsOrg.Tables(0).Rows.Count - 1
                        For drowids As Integer = 0 To ds.Tables(0).Rows.Count - 1
                            StrMultiVal = New DataView(dsAcctDet.Tables(0))
                            ' The filter is set on the DefaultView of the underlying table, which
                            ' is what the loop below reads. The new DataView wrapper itself stays
                            ' unfiltered.
                            StrMultiVal.Table.DefaultView.RowFilter = "BRDID_BRS_tInstrAcctLink='" & ds.Tables(0).Rows(drowids)("BRDID") & "'"
                            If DsOrg.Tables(0).Rows(index)("BRDID") = ds.Tables(0).Rows(drowids)("BRDID") Then
                                tmpds1 = New DataSet
                                tmpds1.Tables.Add("ITEMDET")
                                For accdetindex = 0 To StrMultiVal.Table.DefaultView.Count - 1
                                    ' The row is added before FnAssignToDS1 runs because that
                                    ' helper writes by row index. Since tmpds1 starts empty,
                                    ' accdetindex is also the new row's index.
                                    drows = tmpds1.Tables("ITEMDET").NewRow
                                    tmpds1.Tables("ITEMDET").Rows.Add(drows)
                                    For k = 0 To StrMultiVal.Table.Columns.Count - 1
                                        ' Convert.ToString turns a DBNull cell into an empty string,
                                        ' so an account detail with a null column is still copied.
                                        FnAssignToDS1(tmpds1, StrMultiVal.Table.Columns(k).ColumnName, Convert.ToString(StrMultiVal.Table.DefaultView(accdetindex).Item(k)), accdetindex)
                                    Next
                                Next
                                retstract = objthedll.FnXMLInAttrFrmt(tmpds1)
                                ' Example: if bill BRDID 55 matches two account-detail rows,
                                ' tmpds1 holds two ITEMDET rows, and their attribute XML is stored
                                ' in that bill's hdnaccdet.
                                DsOrg.Tables(0).Rows(index)("hdnaccdet") = retstract
                            End If
                        Next
                    Next
                    For index = 0 To dsmulti.Tables(0).Rows.Count - 1
                        ' The pending-entry key is branch|Brdid|AccountID|BRSPrdId. For example,
                        ' branch "10", Brdid "55", account "3" and product "7" give "10|55|3|7".
                        strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + dsmulti.Tables(0).Rows(index).Item("Brdid") + "|" + dsmulti.Tables(0).Rows(index).Item("AccountID") + "|" + dsobj.Tables(0).Rows(0).Item("BRSPrdId")
                        StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                        ' Here "-1" in slot 0 means a pending entry was found for the key. Keys
                        ' that are not found are skipped.
                        If StrLclRet(0) = "-1" Then
                            dsact = objthedll.FnXMLToDS(StrLclRet(1), "")
                            ' The first cell of the fetched record holds a whole screen XML. Its
                            ' TBLCONTROL DataGrid1 cell holds the grid XML, and only that grid's
                            ' first row is appended to ITEMDET.
                            dsnew = objthedll.FnXMLToDS(dsact.Tables(0).Rows(0)(0), "")
                            strorg = dsnew.Tables("TBLCONTROL").Rows(0).Item("DataGrid1")
                            ds = objthedll.FnXMLToDS(strorg, "")

                            drowsorg = DsOrg.Tables("ITEMDET").NewRow
                            DsOrg.Tables("ITEMDET").Rows.Add(drowsorg)
                            For k = 0 To ds.Tables(0).Columns.Count - 1
                                ' CStr raises an exception for a DBNull cell, while
                                ' Convert.ToString, used in the account-detail copy above, returns
                                ' an empty string.
                                FnAssignToDS1(DsOrg, ds.Tables(0).Columns(k).ColumnName, CStr(ds.Tables(0).Rows(0).Item(k)), DsOrg.Tables("ITEMDET").Rows.Count - 1)
                            Next
                        End If
                    Next
                    StrMultiXml = objthedll.FnXMLInAttrFrmt(DsOrg)
                    dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = StrMultiXml
                    ' The merged grid replaces DataGrid1 in the incoming screen, and then the
                    ' whole screen is serialized back.
                    xmlstr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = xmlstr
                Else
                    For i = 0 To dsmulti.Tables(0).Rows.Count - 1
                        strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + dsmulti.Tables(0).Rows(i).Item("Brdid") + "|" + dsmulti.Tables(0).Rows(i).Item("AccountID") + "|" + dsobj.Tables(0).Rows(0).Item("BRSPrdId")
                        StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                        If StrLclRet(0) = "-1" Then
                            dsact = objthedll.FnXMLToDS(StrLclRet(1), "")

                            ' dsobj is replaced by the pending screen. From then on, the BRSPrdId
                            ' used to build later keys comes from that screen's first table, not
                            ' from the incoming one.
                            dsobj = objthedll.FnXMLToDS(dsact.Tables(0).Rows(0)(0), "")
                            ' The first pending entry's screen becomes the template. Later items
                            ' are added to it once tmpds holds a TBLCONTROL table.
                            If tmpds.Tables("TBLCONTROL") Is Nothing Then
                                ' Copy keeps tmpds separate from dsobj, which is replaced again on
                                ' the next matching item.
                                tmpds = dsobj.Copy
                            Else
                                retstr = dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1")
                                dsnew = objthedll.FnXMLToDS(retstr, "")

                                stract = tmpds.Tables("TBLCONTROL").Rows(0).Item("DataGrid1")
                                DsLocal = objthedll.FnXMLToDS(stract, "")
                                drowsnew = DsLocal.Tables("ITEMDET").NewRow
                                DsLocal.Tables("ITEMDET").Rows.Add(drowsnew)
                                For k = 0 To dsnew.Tables(0).Columns.Count - 1
                                    ' RowID points at the newly added row, the last one in ITEMDET.
                                    FnAssignToDS1(DsLocal, dsnew.Tables(0).Columns(k).ColumnName, CStr(dsnew.Tables(0).Rows(0).Item(k)), DsLocal.Tables("ITEMDET").Rows.Count - 1)
                                Next
                                stract = objthedll.FnDSToXML(DsLocal)
                                ' Each later pending item adds one row to the template's grid XML,
                                ' so the grid ends with one row per matched key.
                                tmpds.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = stract
                            End If
                        End If
                    Next
                    ' If no key matched, tmpds is still the empty DataSet it was declared as when
                    ' it is serialized.
                    xmlstr = objxmlmsg.FuncSetXMLString(colnEntVar, tmpds, StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = xmlstr
                End If
            Else
                xmlstr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                StrRet(0) = "-1"
                StrRet(1) = xmlstr
            End If

            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            ' The connection is closed on both success and failure, using the key built earlier in
            ' this call.
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    ''' <summary>
    ''' Uses the strunqid field left by an earlier call such as FnCallFrmUIEvent or FnAssgnEvToStr.
    ''' The list comes back as XML built from the DataSet that objsys returns.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim ds As New System.Data.DataSet

            objsys.FuncInitComp()

            ds = objsys.FnRtnListItem(strunqid, strPurpose, Nothing, Nothing)

            Return objthedll.FnDSToXML(ds)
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
    ''' Columns.Add raises an exception if ItmName already exists in the first table. An empty
    ''' ItmVal leaves the new column DBNull in every row, and any other value is written to all
    ''' rows.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            Dim index As Integer
            For index = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(index)(ItmName) = ItmVal.ToString
                End If
            Next
            Return Nothing
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds ItmName as a string column to the first table only if it is missing, then writes one
    ''' cell. RowID must point to an existing row, or an exception is raised. The function returns
    ''' Nothing.
    ''' </summary>
    Private Function FnAssignToDS1(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Integer)
        Dim Flg As Boolean = False
        Dim Datacolumn As System.Data.DataColumn = New System.Data.DataColumn
        Try
            Dim k As Integer
            For k = 0 To DSet.Tables(0).Columns.Count - 1
                If DSet.Tables(0).Columns(k).ColumnName = ItmName Then
                    Flg = True
                    Exit For
                End If
            Next
            If Not Flg Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If
            DSet.Tables(0).Rows(RowID)(ItmName) = ItmVal.ToString

            Return Nothing
        Catch ex As Exception
            Throw
        End Try
    End Function
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Microsoft.VisualBasic.Collection, ByRef DS As DataSet)
        Dim dsvalues As DataSet
        'Initialisation
        DS = New DataSet
        dsvalues = New DataSet
        ' The XML is parsed twice. The first pass fills colnEntVar using the schema, and the
        ' second pass fills dsvalues, whose first row supplies the ev* event fields read below.
        objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
        objxmlmsg.FuncGetXMLString(strXML, dsvalues, DS, StrErrMsg)
        strScrID = dsvalues.Tables(0).Rows(0).Item("evScrId")
        strUsrID = dsvalues.Tables(0).Rows(0).Item("evUsrId")
        strmode = dsvalues.Tables(0).Rows(0).Item("evOprtnTag")
        strMnuID = dsvalues.Tables(0).Rows(0).Item("evMnuId")
        strCrtdDt = dsvalues.Tables(0).Rows(0).Item("evDateTime")
        strBusnDt = objWELNONOGEN.FnRtnEntColValue(Coln, "EVBUSNSDT")
        strlang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
        StrOprBrId = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
        ' Data columns are read from whichever table parses first in DS. TBLCONTROL and
        ' TBLCONTROLDEF are looked up by name.
        strTblName = DS.Tables(0).TableName
        strunqid = strUsrID + strMnuID + strCrtdDt
        strconn = objconfig.GetCnStr

        ' This key is BrID|BRSPrdId|BRSAcctID|UptoDate, a different layout from the
        ' branch|Brdid|AccountID|BRSPrdId key built in FnCallFrmUIEvent.
        strScrMVal = DS.Tables(strTblName).Rows(0).Item("BrID") + "|" + DS.Tables(strTblName).Rows(0).Item("BRSPrdId") + "|" + DS.Tables(strTblName).Rows(0).Item("BRSAcctID") + "|" + DS.Tables("TBLCONTROL").Rows(0).Item("UptoDate")
        StrDispFldName = DS.Tables(strTblName).Rows(0).Item("BRSPrdId") + "|" + DS.Tables(strTblName).Rows(0).Item("BRSAcctID")
        strscreenxml = objthedll.FnDSToXML(DS)
        strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

    End Function

End Class
End Namespace
