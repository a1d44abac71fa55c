' Merges the rows picked in a screen's Multiselect field with bill rows read from the database and
' with rows still waiting in the unauthorised store, then writes the result back into the
' DataGrid1 field of the returned XML. The request XML is parsed into the class-level colnEntVar
' and dsobj, and a connection keyed by user, menu and timestamp is opened before any fetch and
' closed in Finally. FnAssignToDS1 adds a string column only when it is missing and writes one
' cell, so merged rows can come from grids with different columns. Shared fields such as strunqid,
' ds and dsobj are set here or by FnAssgnEvToStr and read by later calls, so FnRtnListItem depends
' on a connection identifier left by an earlier call.
Imports TTDataAccess.FRW.TTDataAccess

Namespace BRS_OM
Partial Public Class OM_BillsDepDetls
    ''' <summary>
    ''' Every path that does not throw returns StrRet with "-1" in slot 0 and the rebuilt screen XML
    ''' in slot 1.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal Allowoverride As Boolean)
        Try
            Dim dsnewset, ds1, dsItemdet, dsDBSet1, dsDepDet, dsBrd As New DataSet
            Dim dtbrddet, dtItmName, dtAccDet As New DataTable
            Dim i, j, k, l As Integer
            Dim strdatagrid, strIndAccDet, strmultislt As String
            Dim dvCtrlDet As DataView
            Dim dsAccdet As DataSet
            Dim drItmName, drmulti, drSelrow As DataRow
            ' Fills colnEntVar and dsobj from the request; every value read below comes from these
            ' two.
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, dsobj, StrErrMsg, _ScrXmlSchema)
            'retrieve common values from the colns
            strUsrID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strMnuID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            strmode = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            ' The connection key is a plain concatenation, e.g. user "U1", menu "M7" and time "T"
            ' give "U1M7T"; the same key must be used to close the connection.
            strunqid = strUsrID & strMnuID & strCrtdDt

            strconn = objconfig.GetCnStr()

            'to create the connection
            objDATxn.FuncCreateConnection(strunqid, strconn)

            ' An empty Multiselect skips all merging and echoes the parsed request back.
            strmultislt = CType(dsobj.Tables("TBLCONTROL").Rows(0)("Multiselect"), String)

            If strmultislt <> "" Then
                ds1 = objthedll.FnXMLToDS(strmultislt, "")
                StrLclRet = objdal.FnBRS_sBillsRecevd_Sel(strunqid, strmultislt)

                ' "1" means the database returned bill rows; the result is then expected to hold
                ' three tables: bill rows, account links and item names.
                If StrLclRet(0) = "1" Then
                    ''fill the grid in search
                    dsDBSet1 = objthedll.FnXMLToDS(StrLclRet(1), "")

                    dtbrddet = dsDBSet1.Tables(0).Copy()
                    dtAccDet = dsDBSet1.Tables(1).Copy()
                    dtItmName = dsDBSet1.Tables(2).Copy()

                    ' After this removal only the bill table remains, so FnAssignToDS1, which
                    ' always writes to Tables(0), writes into ITEMDET.
                    dsDBSet1.Tables.Remove("Table1")
                    dsDBSet1.Tables.Remove("Table2")
                    dsDBSet1.Tables(0).Columns.Add("hdnaccdet")

                    dsDBSet1.Tables(0).TableName = "ITEMDET"

                    dsBrd.Tables.Add(dtAccDet)
                    dsBrd.Tables(0).TableName = "ITEMDET"

                    strdatagrid = objthedll.FnXMLInAttrFrmt(dsBrd)
                    ' The loop below reads ds.Tables(0), which is this item-name table only when
                    ' ds held no tables before.
                    ds.Tables.Add(dtItmName)

                    For i = 0 To dsDBSet1.Tables(0).Rows.Count - 1
                        For j = 0 To ds.Tables(0).Rows.Count - 1
                            dvCtrlDet = New DataView(dsBrd.Tables(0))
                            ' The filter is set on the table's DefaultView, and the loop at k
                            ' reads that same DefaultView, so only account links for this BRDID
                            ' are copied.
                            dvCtrlDet.Table.DefaultView.RowFilter = "BRDID_BRS_tInstrAcctLink='" & ds.Tables(0).Rows(j)("BRDID") & "'"

                            If dsDBSet1.Tables(0).Rows(i)("BRDID") = ds.Tables(0).Rows(j)("BRDID") Then

                                dsAccdet = New DataSet
                                dsAccdet.Tables.Add("ITEMDET")
                                For k = 0 To dvCtrlDet.Table.DefaultView.Count - 1
                                    drmulti = dsAccdet.Tables("ITEMDET").NewRow
                                    dsAccdet.Tables("ITEMDET").Rows.Add(drmulti)
                                    For l = 0 To dvCtrlDet.Table.Columns.Count - 1
                                        FnAssignToDS1(dsAccdet, dvCtrlDet.Table.Columns(l).ColumnName, Convert.ToString(dvCtrlDet.Table.DefaultView.Item(k)(l)), k)
                                    Next
                                Next
                                strIndAccDet = objthedll.FnXMLInAttrFrmt(dsAccdet)
                                ' Each bill row carries its own account links as attribute-format
                                ' XML in the added hidden column.
                                dsDBSet1.Tables(0).Rows(i)("hdnaccdet") = strIndAccDet
                            End If
                        Next
                    Next

                    For l = 0 To ds1.Tables(0).Rows.Count - 1

                        ' The unauthorised-store key is branch and selected BRDID, e.g. branch
                        ' "10" and Brdid "3" give "10|3".
                        strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + ds1.Tables(0).Rows(l)("Brdid")
                        StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                        ' "-1" means a pending record exists; the first cell of its first row
                        ' holds that record's whole screen XML.
                        If StrLclRet(0) = "-1" Then
                            dsItemdet = objthedll.FnXMLToDS(StrLclRet(1), "")
                            dsnew = objthedll.FnXMLToDS(dsItemdet.Tables(0).Rows(0).Item(0), "")
                            strdatagrid = CType(dsnew.Tables("TBLCONTROL").Rows(0)("DataGrid1"), String)
                            ds = objthedll.FnXMLToDS(strdatagrid, "")
                            ' The row is added first because FnAssignToDS1 writes by row index,
                            ' and Count - 1 is the index of this new row.
                            drSelrow = dsDBSet1.Tables("ITEMDET").NewRow()
                            dsDBSet1.Tables("ITEMDET").Rows.Add(drSelrow)
                            For j = 0 To ds.Tables(0).Columns.Count - 1
                                ' Only row 0 of the pending record's grid is copied into the
                                ' merged grid.
                                FnAssignToDS1(dsDBSet1, ds.Tables(0).Columns(j).ColumnName, ds.Tables(0).Rows(0)(j), dsDBSet1.Tables("ITEMDET").Rows.Count - 1)
                            Next
                        End If
                    Next

                    strmultislt = objthedll.FnXMLInAttrFrmt(dsDBSet1)
                    dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strmultislt
                    ' The merged grid replaces DataGrid1 in the request dataset before it is
                    ' turned back into XML.
                    xmlstr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = xmlstr
                Else
                    ''No records fetched for previous day
                    For i = 0 To ds1.Tables(0).Rows.Count - 1

                        strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + ds1.Tables(0).Rows(i)("Brdid")
                        StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                        If StrLclRet(0) = "-1" Then
                            dsItemdet = objthedll.FnXMLToDS(StrLclRet(1), "")
                            ' dsobj is replaced by the pending record's screen, so the request
                            ' dataset is lost once any record is found.
                            dsobj = objthedll.FnXMLToDS(dsItemdet.Tables(0).Rows(0).Item(0), "")
                            ' The first pending record found becomes the base screen; each later
                            ' one appends row 0 of its grid to the base's DataGrid1.
                            If Not dsDepDet.Tables.Contains("TBLCONTROL") Then
                                dsDepDet = dsobj.Copy()
                            Else
                                strdatagrid = CType(dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1"), String)
                                dsnew = objthedll.FnXMLToDS(strdatagrid, "")

                                strmultislt = CType(dsDepDet.Tables("TBLCONTROL").Rows(0)("DataGrid1"), String)
                                dsnewset = objthedll.FnXMLToDS(strmultislt, "")
                                drSelrow = dsnewset.Tables("ITEMDET").NewRow()
                                dsnewset.Tables("ITEMDET").Rows.Add(drSelrow)

                                For j = 0 To dsnew.Tables(0).Columns.Count - 1
                                    FnAssignToDS1(dsnewset, dsnew.Tables(0).Columns(j).ColumnName, dsnew.Tables(0).Rows(0)(j), dsnewset.Tables("ITEMDET").Rows.Count - 1)
                                Next

                                ' Unlike the branch above, this grid is written back with
                                ' FnDSToXML rather than the attribute format.
                                strmultislt = objthedll.FnDSToXML(dsnewset)
                                dsDepDet.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strmultislt
                            End If
                        End If
                    Next
                    ' Reached with no TBLCONTROL only when no fetch returned "-1", in which case
                    ' dsobj is still the parsed request.
                    If Not dsDepDet.Tables.Contains("TBLCONTROL") Then
                        dsDepDet = dsobj
                    End If
                    xmlstr = objxmlmsg.FuncSetXMLString(colnEntVar, dsDepDet, StrErrMsg)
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
            ' Runs on success and on a rethrown error, so the connection opened under strunqid is
            ' released either way.
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function

    ' List Items loading
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim Ds As New DataSet
            objsys.FuncInitComp()
            ' Uses the class-level strunqid, so the list is fetched under whatever connection key
            ' an earlier call left there.
            Ds = objsys.FnRtnListItem(strunqid, strPurpose, Nothing, Nothing)
            Return objthedll.FnDSToXML(Ds)
        Catch ex As Exception
            Throw
        End Try


    End Function


    ''' <summary>
    ''' Adds ItmName as a new string column to the first table and, when ItmVal is not empty, writes
    ''' it into every row; adding a column name that already exists makes DataColumnCollection.Add
    ''' throw. Always returns Nothing.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Dim clsName As String = Nothing

        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            For j As Integer = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(j)(ItmName) = ItmVal.ToString
                End If
            Next
            Return clsName
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Writes ItmVal into row RowID of the first table, first adding ItmName as a string column
    ''' when no column has that name; addnew is True when the column already exists. Always returns
    ''' Nothing.
    ''' </summary>
    Private Function FnAssignToDS1(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Integer)
        Dim addnew As Boolean = False
        Dim clsName As String = Nothing
        Dim dc As New DataColumn
        Try
            For i As Integer = 0 To DSet.Tables(0).Columns.Count - 1
                If DSet.Tables(0).Columns(i).ColumnName = ItmName Then
                    addnew = True
                    Exit For
                End If
            Next
            If Not addnew Then

                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If
            ' RowID must refer to a row that already exists, which is why callers add the row
            ' before calling.
            DSet.Tables(0).Rows(RowID)(ItmName) = ItmVal.ToString
            Return clsName
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Passed as the schema argument when the request XML is parsed in FnCallFrmUIEvent and
    ''' FnAssgnEvToStr.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property

    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property


    ''' <summary>
    ''' Parses the request twice, once with the schema into colnEntVar and DS and once into dsevent
    ''' for the event header, then fills the shared fields later calls use: ids, connection key and
    ''' string, screen key, display key, serialized screen and primary key.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        DS = New DataSet
        Dim dsevent As New DataSet
        objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
        objxmlmsg.FuncGetXMLString(strXML, dsevent, DS, StrErrMsg)
        strScrID = CStr(dsevent.Tables(0).Rows(0)("evScrId"))
        strUsrID = CStr(dsevent.Tables(0).Rows(0)("evUsrId"))
        strmode = CStr(dsevent.Tables(0).Rows(0)("evOprtnTag"))
        strMnuID = CStr(dsevent.Tables(0).Rows(0)("evMnuId"))
        strCrtdDt = CStr(dsevent.Tables(0).Rows(0)("evDateTime"))
        ' retrieve common values from the colns
        strBusnDt = objWELNONOGEN.FnRtnEntColValue(Coln, "EVBUSNSDT")
        strlang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
        StrOprBrId = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
        strTblName = DS.Tables(0).TableName
        strunqid = strUsrID & strMnuID & strCrtdDt
        strconn = objconfig.GetCnStr()
        ' Joins branch, product, account and UptoDate with "|", e.g. "10", "SB", "55" and "X" give
        ' "10|SB|55|X"; the screen's own data is expected in the first table of DS.
        strScrMVal = DS.Tables(strTblName).Rows(0)("BrID") + "|" + DS.Tables(strTblName).Rows(0)("BRSPrdId") + "|" + DS.Tables(strTblName).Rows(0)("BRSAcctID") + "|" + DS.Tables("TBLCONTROL").Rows(0)("UptoDate")
        StrDispFldName = DS.Tables(strTblName).Rows(0)("BRSPrdId") + "|" + DS.Tables(strTblName).Rows(0)("BRSAcctID")
        strscreenxml = objthedll.FnDSToXML(DS)
        ' The primary key comes from TBLCONTROLDEF rather than from the data table.
        strPKID = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
    End Function

End Class
End Namespace
