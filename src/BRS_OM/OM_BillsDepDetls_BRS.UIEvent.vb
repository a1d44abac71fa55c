' Handles a screen event by parsing the incoming screen XML and building the DataGrid1 grid from a
' multi-select list of entries, then returns the screen XML with a "-1" status. The grid is filled
' either from stored rows returned by the data layer or from pending unauthorized screens fetched
' for each selected entry. The session values, the connection key strunqid and the datasets ds and
' dsobj are class fields shared between methods, so the XML must be parsed before they are read.
' FnAssignToDS1 adds missing string columns as it copies values cell by cell, and FnAssgnEvToStr
' fills the same fields from a screen XML.
#Region "Namespace"
Imports WELNONOFRW.FRW
Imports WELNONOFRW
Imports TTDataAccess.FRW
Imports System.Collections.ObjectModel
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN
Imports WELNONO.BRS_DAL
Imports WELNONO.BRS_OM
Imports System.Data.SqlClient
#End Region

Namespace BRS_OM
    Partial Public Class OM_BillsDepDetls_BRS

#Region " Instance Variable Declaration"


#End Region

#Region "Entry Point Function"

        ''' <summary>
        ''' Returns the two-element StrRet array typed as Object. ctrlname, Eventname and
        ''' Allowoverride are not read here.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, _
                                     ByVal Eventname As String, ByVal Allowoverride As Boolean) As Object

            Try

                Dim IntCnt As Integer
                Dim ddlBrch As New DataSet
                Dim dsBrch As New DataSet
                Dim dsReqd As New DataSet
                Dim dtITEMDET As New DataTable
                Dim dtACCTDET As New DataTable
                Dim dtTot As New DataTable
                Dim dsBRDID As New DataSet
                Dim i As Integer
                Dim j As Integer
                Dim dtFltrData As DataView
                Dim dtITEMDTTMP As DataSet
                Dim Strxml As String
                Dim DRTMP, DRITEMDET, DRBiilsDet As DataRow
                Dim dsFnlRet As New DataSet
                Dim dsTemp As New DataSet
                Dim StrGrdXml As String
                Dim StrFnlGrdXml As String
                Dim inti As Int32

                ' Fills colnEntVar with the event variables and dsobj with the screen tables,
                ' using _ScrXmlSchema. Everything below reads from these two.
                objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, dsobj, StrErrMsg, _ScrXmlSchema)

                strUsrID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
                strMnuID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
                strCrtdDt = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
                strlang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
                StrOprBrId = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
                strmode = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
                ' The connection key joins user, menu and timestamp, so "U1", "M5" and "T" give
                ' "U1M5T". The same key is passed to the data calls and to the close in Finally.
                strunqid = strUsrID & strMnuID & strCrtdDt
                strconn = objconfig.GetCnStr
                objDATxn.FuncCreateConnection(strunqid, strconn)

                ' An empty Multiselect skips all lookups, and the screen is sent back as parsed.
                strGrdXml = dsobj.Tables("TBLCONTROL").Rows(0)("Multiselect")

                If strGrdXml <> "" Then

                    ddlBrch = objthedll.FnXMLToDS(strGrdXml, "")

                    ' A "1" in element 0 means stored rows were found. Element 1 is XML with three
                    ' tables, used below as item rows (0), rows linked by BRDID_BRS_tInstrAcctLink
                    ' (1) and rows matched by BRDID (2).
                    StrLclRet = objdal.FnBRS_sBillsRecevd_Sel(strunqid, strGrdXml)
                    If StrLclRet(0) = "1" Then
                        dsReqd = objthedll.FnXMLToDS(StrLclRet(1), "")

                        ' Copies are needed because a DataTable can belong to only one DataSet,
                        ' and these tables are added to dsBrch and ds below.
                        dtITEMDET = dsReqd.Tables(0).Copy
                        dtACCTDET = dsReqd.Tables(1).Copy
                        dtTot = dsReqd.Tables(2).Copy

                        ' Removing the other two tables leaves only the item table, so Tables(0)
                        ' in FnAssignToDS1 and the serialization at the end refer to it. hdnaccdet
                        ' will hold nested XML for each item row.
                        dsReqd.Tables.Remove("Table1")
                        dsReqd.Tables.Remove("Table2")
                        dsReqd.Tables(0).Columns.Add("hdnaccdet")

                        dsReqd.Tables(0).TableName = "ITEMDET"
                        dsBrch.Tables.Add(dtACCTDET)
                        dsBrch.Tables(0).TableName = "ITEMDET"
                        strGrdXml = objthedll.FnXMLInAttrFrmt(dsBrch)
                        ds.Tables.Add(dtTot)

                        ' Each item row is paired with each row of ds's first table that has the
                        ' same BRDID. Linked rows from dsBrch are copied into a fresh ITEMDET
                        ' dataset and serialized into that item's hdnaccdet.
                        For i = 0 To dsReqd.Tables(0).Rows.Count - 1

                            For j = 0 To ds.Tables(0).Rows.Count - 1

                                dtFltrData = New DataView(dsBrch.Tables(0))

                                ' The filter is set on the table's DefaultView, not on dtFltrData,
                                ' so the count and items below are also read through DefaultView.
                                ' It is reset on every pass, so each pass sees only the current
                                ' BRDID.
                                dtFltrData.Table.DefaultView.RowFilter = "BRDID_BRS_tInstrAcctLink='" & ds.Tables(0).Rows(j)("BRDID") & "'"

                                If dsReqd.Tables(0).Rows(i)("BRDID") = ds.Tables(0).Rows(j)("BRDID") Then
                                    dtITEMDTTMP = New DataSet
                                    dtITEMDTTMP.Tables.Add("ITEMDET")
                                    ' With zero matching links, an ITEMDET table with no rows or
                                    ' columns is still serialized and stored.
                                    For IntCnt = 0 To dtFltrData.Table.DefaultView.Count - 1
                                        drTMP = dtITEMDTTMP.Tables("ITEMDET").NewRow()
                                        dtITEMDTTMP.Tables("ITEMDET").Rows.Add(drTMP)
                                        For inti = 0 To dtFltrData.Table.Columns.Count - 1
                                            ' Convert.ToString turns DBNull cells into empty
                                            ' strings. FnAssignToDS1 creates each column on first
                                            ' use, so the temporary table's columns follow the
                                            ' source column order.
                                            FnAssignToDS1(dtITEMDTTMP, dtFltrData.Table.Columns(inti).ColumnName, Convert.ToString(dtFltrData.Table.DefaultView.Item(IntCnt)(inti)), IntCnt)
                                        Next
                                    Next
                                    Strxml = objthedll.FnXMLInAttrFrmt(dtITEMDTTMP)

                                    dsReqd.Tables(0).Rows(i)("hdnaccdet") = Strxml

                                End If

                            Next

                        Next

                        ' Each selected entry is checked for a pending unauthorized screen, keyed
                        ' as evBrID, "|", Brdid. Branch "01" and Brdid "7" give "01|7".
                        For i = 0 To ddlBrch.Tables(0).Rows.Count - 1

                            strScrMVal = (objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") & "|") + ddlBrch.Tables(0).Rows(i)("Brdid")
                            StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)

                            ' "-1" means a pending screen was found. The first cell of the
                            ' returned table holds the saved screen XML, and the first row of its
                            ' DataGrid1 is appended to ITEMDET, with missing columns added.
                            If StrLclRet(0) = "-1" Then
                                dsBRDID = objthedll.FnXMLToDS(StrLclRet(1), "")
                                dsnew = objthedll.FnXMLToDS(dsBRDID.Tables(0).Rows(0)(0), "")


                                strGrdXml = dsnew.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                                ds = objthedll.FnXMLToDS(strGrdXml, "")
                                DRITEMDET = dsReqd.Tables("ITEMDET").NewRow()
                                dsReqd.Tables("ITEMDET").Rows.Add(DRITEMDET)
                                For IntCnt = 0 To ds.Tables(0).Columns.Count - 1
                                    FnAssignToDS1(dsReqd, ds.Tables(0).Columns(IntCnt).ColumnName, ds.Tables(0).Rows(0)(IntCnt), dsReqd.Tables("ITEMDET").Rows.Count - 1)
                                Next

                            End If

                        Next
                        ' ITEMDET now holds the stored rows followed by any pending rows, and it
                        ' replaces DataGrid1 in the request screen.
                        strGrdXml = objthedll.FnXMLInAttrFrmt(dsReqd)

                        dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = strGrdXml

                        xmlstr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        StrRet(0) = "-1"
                        StrRet(1) = xmlstr
                    Else
                        ' No stored rows were returned, so the result is built only from the
                        ' pending screens of the selected entries.
                        For inti = 0 To ddlBrch.Tables(0).Rows.Count - 1

                            strScrMVal = (objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") & "|") + ddlBrch.Tables(0).Rows(inti)("Brdid")
                            StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)

                            If StrLclRet(0) = "-1" Then
                                dsReqd = objthedll.FnXMLToDS(StrLclRet(1), "")
                                ' dsobj is replaced by each screen found. After the loop it holds
                                ' the last one found, or the request screen if none was found.
                                dsobj = objthedll.FnXMLToDS(dsReqd.Tables(0).Rows(0)(0), "")

                                ' The whole screen of the first selected branch with a pending
                                ' record becomes the base. Later branches only add grid rows to it.
                                If dsFnlRet.Tables.Count = 0 Then
                                    dsFnlRet = dsobj.Copy
                                Else
                                    ' Only the first row of each later screen's grid is merged
                                    ' into the base screen's grid.
                                    strGrdXml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                                    dsnew = objthedll.FnXMLToDS(strGrdXml, "")
                                    StrFnlGrdXml = dsFnlRet.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                                    dsTemp = objthedll.FnXMLToDS(StrFnlGrdXml, "")

                                    DRBiilsDet = dsTemp.Tables("ITEMDET").NewRow()
                                    dsTemp.Tables("ITEMDET").Rows.Add(DRBiilsDet)
                                    For IntCnt = 0 To dsnew.Tables(0).Columns.Count - 1
                                        ' The last row is the row just added.
                                        FnAssignToDS1(dsTemp, dsnew.Tables(0).Columns(IntCnt).ColumnName, dsnew.Tables(0).Rows(0)(IntCnt), dsTemp.Tables("ITEMDET").Rows.Count - 1)
                                    Next

                                    ' This path serializes with FnDSToXML, while the stored-row
                                    ' path uses FnXMLInAttrFrmt.
                                    StrFnlGrdXml = objthedll.FnDSToXML(dsTemp)
                                    dsFnlRet.Tables("TBLCONTROL").Rows(0)("DataGrid1") = StrFnlGrdXml

                                End If


                            End If

                        Next


                        ' If no entry had a pending screen, the request screen parsed at the start
                        ' is returned.
                        If dsFnlRet.Tables.Count = 0 Then
                            dsFnlRet = dsobj
                        End If
                        xmlstr = objxmlmsg.FuncSetXMLString(colnEntVar, dsFnlRet, StrErrMsg)
                        StrRet(0) = "-1"
                        StrRet(1) = xmlstr

                    End If

                Else
                    xmlstr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = xmlstr
                End If

                ' Every path sets StrRet(0) to "-1". Exceptions are rethrown after Finally runs.
                Return StrRet


            Catch ex As Exception
                Throw

            Finally
                ' Closes the connection opened under strunqid, both on success and on exception.
                objDATxn.FuncCloseConnection(strunqid)
            End Try
        End Function


#End Region

#Region "DropDown List Fiils"

        ''' <summary>
        ''' Fetches list items for strPurpose using the strunqid already held in class state and
        ''' returns them as XML. strxml is not read.
        ''' </summary>
        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String

            Try

                Dim ddlBrch As New DataSet
                objsys.FuncInitComp()
                ddlBrch = objsys.FnRtnListItem(strunqid, strPurpose, Nothing, Nothing)
                Return objthedll.FnDSToXML(ddlBrch)

            Catch ex As Exception

                Throw
            End Try

        End Function

#End Region

#Region "Load Scr. Xml values"

        Public Property ScrXmlCaption() As String
            Get
                Return _ScrXmlCaption
            End Get
            Set(ByVal Value As String)
                _ScrXmlCaption = Value
            End Set
        End Property

#End Region

#Region "Assign Value to Dataset(ItmDetRec)"

        ''' <summary>
        ''' Adds ItmName as a new string column to the first table and writes ItmVal into every row.
        ''' An empty ItmVal leaves DBNull. Adding a name that already exists throws
        ''' DuplicateNameException. There is no return type, so it returns Nothing.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, _
                                        ByVal ItmVal As String)

            Try
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
                For i As Integer = 0 To DSet.Tables(0).Rows.Count - 1
                    If Not ItmVal = "" Then
                        DSet.Tables(0).Rows(i).Item(ItmName) = ItmVal.ToString()
                    End If
                Next
            Catch
                Throw
            End Try

        End Function
        ''' <summary>
        ''' Sets one cell and adds the string column only if it is absent, so repeated calls with
        ''' the same name work, unlike FnAssignToDS. RowID must index an existing row of Tables(0),
        ''' so callers add the row first and pass Rows.Count - 1.
        ''' </summary>
        Private Function FnAssignToDS1(ByRef DSet As DataSet, ByVal ItmName As String, _
                                           ByVal ItmVal As String, ByVal RowID As Integer)

            Dim BBln_ColnFound As Boolean = False
            Dim DColn As New DataColumn
            Dim i As Integer
            Try
                For i = 0 To DSet.Tables(0).Columns.Count - 1
                    If DSet.Tables(0).Columns(i).ColumnName = ItmName Then
                        BBln_ColnFound = True
                        Exit For
                    End If
                Next
                If Not BBln_ColnFound Then
                    DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
                End If
                DSet.Tables(0).Rows(RowID).Item(ItmName) = ItmVal.ToString()
            Catch
                Throw
            End Try

        End Function

#End Region

#Region "Load Scr. Xml values"

        ''' <summary>
        ''' This schema is passed to FuncGetXMLString in FnCallFrmUIEvent and FnAssgnEvToStr, so it
        ''' must be set before those calls.
        ''' </summary>
        Public Property ScrXmlSchema() As String
            Get
                Return _ScrXmlSchema
            End Get
            Set(ByVal Value As String)
                _ScrXmlSchema = Value
            End Set
        End Property

#End Region

#Region "Get Common Variable Values"

        ''' <summary>
        ''' Parses a screen XML and fills the shared class fields. DS receives a new dataset through
        ''' ByRef, and the function returns Nothing.
        ''' </summary>
        Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln As Collection(), _
                                            ByRef DS As DataSet)

            Dim DSTemp As DataSet
            DS = New DataSet
            DSTemp = New DataSet
            objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
            ' The second parse puts the event variables into DSTemp as a table. Its first row
            ' supplies the screen, user, mode, menu and time values.
            objxmlmsg.FuncGetXMLString(strXML, DSTemp, DS, StrErrMsg)
            strScrID = DSTemp.Tables(0).Rows(0)("evScrId")
            strUsrID = DSTemp.Tables(0).Rows(0)("evUsrId")
            strmode = DSTemp.Tables(0).Rows(0)("evOprtnTag")
            strMnuID = DSTemp.Tables(0).Rows(0)("evMnuId")
            strCrtdDt = DSTemp.Tables(0).Rows(0)("evDateTime")
            ' The business date comes from the Coln argument, while the language and branch come
            ' from colnEntVar.
            strBusnDt = objWELNONOGEN.FnRtnEntColValue(Coln, "EVBUSNSDT")
            strlang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            strTblName = DS.Tables(0).TableName
            strunqid = strUsrID & strMnuID & strCrtdDt
            strconn = objconfig.GetCnStr
            ' The key joins BrID, BRSPrdId, BRSAcctID and UptoDate with "|". For example "01",
            ' "P2", "A3" and "D" give "01|P2|A3|D". It requires these columns in the first row of
            ' the screen table and TBLCONTROL.
            strScrMVal = DS.Tables(strTblName).Rows(0)("BrID") + "|" + DS.Tables(strTblName).Rows(0)("BRSPrdId") + "|" + _
                         DS.Tables(strTblName).Rows(0)("BRSAcctID") + "|" + _
                        DS.Tables("TBLCONTROL").Rows(0)("UptoDate")
            StrDispFldName = DS.Tables(strTblName).Rows(0)("BRSPrdId") + "|" + DS.Tables(strTblName).Rows(0)("BRSAcctID")

            strscreenxml = objthedll.FnDSToXML(DS)

            ' The primary key is read from the first row of TBLCONTROLDEF, so the screen XML must
            ' include that table.
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

            Return Nothing

        End Function

#End Region

    End Class

End Namespace
