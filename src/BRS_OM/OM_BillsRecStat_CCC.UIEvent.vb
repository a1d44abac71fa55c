' Handles the events of a bills-receivable status screen, turning the screen's XML into DataSets,
' filling or merging grid data, and returning the XML. FnInitPage seeds the branch and business
' date into a fresh screen. FnCallFrmUIEvent reads the rows chosen in the Multiselect field,
' fetches saved details and unauthorised records for them, and writes the combined grid into
' TBLCONTROL.DataGrid1. It also sets the shared user, menu, branch and strunqid fields;
' FnRtnListItem uses whichever strunqid was last set by that method or FnAssgnEvToStr.
' FnAssignToDS1 adds each incoming value, creating the column when it is missing.
Imports BL_BRS.BRS_BL
Imports DAL_LOANS.DAL_LOANS
Imports System.Data
Imports System.Data.SqlClient
Imports OM_Reports
Imports System.Data.OleDb
Namespace BRS_OM
Partial Public Class OM_BillsRecStat_CCC

#Region "Declarations"


#End Region


#Region "Global Declarations"
    'Error Message                                    

    'Variable For Function Parameters Declaration

#Region "Variables to be Used in Form"

#End Region

#End Region

#Region "Initialization Function"
    Public Function FnInitPage(ByVal strxml As String, ByVal allowoverride As Boolean) As String()

        Try
            Dim _initds As New DataSet
            Dim StrRet(2) As String

            _initds.DataSetName = "DETAIL"

            ' The incoming XML is parsed into _initds against _ScrXmlSchema, and the entity values
            ' go into colnEntVar; both are read below.
            objxmlmsg.FuncGetXMLString(strxml, colnEntVar, _initds, StrErrMsg, _ScrXmlSchema)

            _initds.Tables("TBLCONTROL").Rows(0).Item("OpBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            _initds.Tables("BRS_tBillsReceivDet").Rows(0).Item("BrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID")
            ' TransDate and UptoDate both start at the business date, so a new screen's date range
            ' ends on the current business day.
            _initds.Tables("TBLCONTROL").Rows(0).Item("TransDate") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")
            _initds.Tables("TBLCONTROL").Rows(0).Item("UptoDate") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBusnsDt")

            ' Slot 0 holds "-1" and slot 1 holds the screen XML, the same pair every path of
            ' FnCallFrmUIEvent returns.
            StrRet(0) = "-1"
            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, _initds, StrErrMsg)

            Return StrRet
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region"UI Events"

    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, _
     ByVal Eventname As String, ByVal Allowoverride As Boolean) As Object

        Try
            Dim dsOWGrid As New DataSet
            Dim dsIncomStmt As New DataSet
            Dim dsGrid As New DataSet
            Dim dtItemDet As New DataTable
            Dim dtTbcont As New DataTable
            Dim dtAmortDet As New DataTable
            Dim dsLoanDet As New DataSet
            Dim dtLoanPrdTyp As New DataSet
            Dim dsData As New DataSet
            Dim i, j, k, m As Integer
            Dim DgXml As String
            Dim strdata As String
            Dim dvItem As DataView
            Dim finaldgxml As String
            Dim dsobj1 As DataSet
            Dim dRow1, dRow2, dRow3 As DataRow
            Dim dgval As String


            ' Parses the event XML into the shared dsobj and colnEntVar; every later step reads
            ' from these two.
            objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, dsobj, StrErrMsg, _ScrXmlSchema)
            strUsrID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrId")
            strMnuID = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evMnuId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
            strmode = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evOprtnTag")
            ' The connection key joins user, menu and timestamp, e.g. "U1" & "M5" & "T9" gives
            ' "U1M5T9". The same key opens the connection, goes to the data-access calls, and
            ' closes the connection in Finally.
            strunqid = strUsrID & strMnuID & strCrtdDt
            strconn = objconfig.GetCnStr
            objDATxn.FuncCreateConnection(strunqid, strconn)
            ' Multiselect carries the chosen grid rows as XML. An empty value skips all fetching
            ' and echoes the screen back.
            strdata = dsobj.Tables("TBLCONTROL").Rows(0)("Multiselect")
            If strdata <> "" Then
                dsGrid = objthedll.FnXMLToDS(strdata, "")
                ' The selection XML is sent to the select call whole. Result code "1" means stored
                ' rows came back as three tables.
                StrLclRet = objdal.FnBRS_sBillsRecevd_Sel(strunqid, strdata)
                If StrLclRet(0) = "1" Then
                    dsOWGrid = objthedll.FnXMLToDS(StrLclRet(1), "")
                    ' The tables are copied because a DataTable can belong to only one DataSet.
                    ' Only the copies can later be added to dsIncomStmt and ds.
                    dtItemDet = dsOWGrid.Tables(0).Copy
                    dtAmortDet = dsOWGrid.Tables(1).Copy
                    dtTbcont = dsOWGrid.Tables(2).Copy
                    dsOWGrid.Tables.Remove("Table1")
                    dsOWGrid.Tables.Remove("Table2")
                    ' hdnaccdet holds, for each item row, the XML of its matching second-table
                    ' rows, built in the loop below.
                    dsOWGrid.Tables(0).Columns.Add("hdnaccdet")
                    dsOWGrid.Tables(0).TableName = "ITEMDET"

                    dsIncomStmt.Tables.Add(dtAmortDet)
                    dsIncomStmt.Tables(0).TableName = "ITEMDET"

                    DgXml = objthedll.FnXMLInAttrFrmt(dsIncomStmt)

                    ' The third returned table is appended to ds. Its BRDID values decide which
                    ' item rows get linked detail.
                    ds.Tables.Add(dtTbcont)

                    For i = 0 To dsOWGrid.Tables(0).Rows.Count - 1

                        For j = 0 To ds.Tables(0).Rows.Count - 1
                            dvItem = New DataView(dsIncomStmt.Tables(0))
                            ' The filter is set on the table's DefaultView, and the loop below
                            ' reads from that same view. For BRDID 7, only rows whose
                            ' BRDID_BRS_tInstrAcctLink is '7' are copied.
                            dvItem.Table.DefaultView.RowFilter = "BRDID_BRS_tInstrAcctLink='" & ds.Tables(0).Rows(j)("BRDID") & "'"
                            If dsOWGrid.Tables(0).Rows(i)("BRDID") = ds.Tables(0).Rows(j)("BRDID") Then

                                ' A new DataSet is built for each matching pair, so an item row's
                                ' hdnaccdet holds only its own linked rows.
                                dsobj1 = New DataSet
                                dsobj1.Tables.Add("ITEMDET")

                                For k = 0 To dvItem.Table.DefaultView.Count - 1
                                    dRow1 = dsobj1.Tables("ITEMDET").NewRow()
                                    dsobj1.Tables("ITEMDET").Rows.Add(dRow1)
                                    For m = 0 To dvItem.Table.Columns.Count - 1
                                        ' Row k already exists, so FnAssignToDS1 can write to it
                                        ' and adds each column the first time it is seen.
                                        FnAssignToDS1(dsobj1, dvItem.Table.Columns(m).ColumnName, dvItem.Table.DefaultView(k)(m), k)
                                    Next
                                Next
                                dgval = objthedll.FnXMLInAttrFrmt(dsobj1)
                                dsOWGrid.Tables(0).Rows(i)("hdnaccdet") = dgval

                            End If

                        Next
                    Next

                    For k = 0 To dsGrid.Tables(0).Rows.Count - 1

                        ' The unauthorised-record key is branch|Brdid|AccountID|BRSPrdId, e.g.
                        ' "01|12|A9|P3". The product comes from the first row of the screen's
                        ' first table.
                        strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + dsGrid.Tables(0).Rows(k)("Brdid") + "|" + dsGrid.Tables(0).Rows(k)("AccountID") + "|" + dsobj.Tables(0).Rows(0)("BRSPrdId")
                        StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)
                        ' Only result code "-1" is treated as a hit. Any other result leaves the
                        ' grid unchanged for this selection.
                        If StrLclRet(0) = "-1" Then
                            dsData = objthedll.FnXMLToDS(StrLclRet(1), "")
                            ' The unauthorised record's full screen XML sits in the first cell of
                            ' the first table, so it is parsed a second time.
                            dsnew = objthedll.FnXMLToDS(dsData.Tables(0).Rows(0)(0), "")
                            dgxml = dsnew.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                            ds = objthedll.FnXMLToDS(dgxml, "")
                            dRow1 = dsOWGrid.Tables("ITEMDET").NewRow()
                            dsOWGrid.Tables("ITEMDET").Rows.Add(dRow1)
                            For j = 0 To ds.Tables(0).Columns.Count - 1
                                ' Only the first row of the pending record's grid is appended, as
                                ' a new ITEMDET row. Columns it brings that the grid lacks are
                                ' added on the fly.
                                FnAssignToDS1(dsOWGrid, ds.Tables(0).Columns(j).ColumnName, ds.Tables(0).Rows(0)(j), dsOWGrid.Tables("ITEMDET").Rows.Count - 1)
                            Next
                        End If
                    Next
                    ' The merged grid, saved rows plus pending rows, replaces DataGrid1 in the
                    ' screen that is returned.
                    DgXml = objthedll.FnXMLInAttrFrmt(dsOWGrid)
                    dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = DgXml
                    xmlstr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = xmlstr
                    Return StrRet

                Else
                    ' Only the first record found is copied whole. Each later hit appends the
                    ' first row of its grid to that copy's DataGrid1.
                    For k = 0 To dsGrid.Tables(0).Rows.Count - 1
                        strScrMVal = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrID") + "|" + dsGrid.Tables(0).Rows(k)("Brdid") + "|" + dsGrid.Tables(0).Rows(k)("AccountID") + "|" + dsobj.Tables(0).Rows(0)("BRSPrdId")
                        StrLclRet = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, StrOprBrId)

                        If StrLclRet(0) = "-1" Then
                            dsData = objthedll.FnXMLToDS(StrLclRet(1), "")
                            dsobj = objthedll.FnXMLToDS(dsData.Tables(0).Rows(0)(0), "")
                            ' dsLoanDet starts with no tables, so an empty table count marks the
                            ' first hit. If nothing is found, an empty DataSet is serialised at
                            ' the end.
                            If dsLoanDet.Tables.Count = 0 Then
                                dsLoanDet = dsobj.Copy
                            Else
                                dgxml = dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                                dsnew = objthedll.FnXMLToDS(dgxml, "")
                                finaldgxml = dsLoanDet.Tables("TBLCONTROL").Rows(0)("DataGrid1")
                                dsIncomStmt = objthedll.FnXMLToDS(finaldgxml, "")
                                dRow1 = dsIncomStmt.Tables("ITEMDET").NewRow()
                                dsIncomStmt.Tables("ITEMDET").Rows.Add(dRow1)
                                For j = 0 To dsnew.Tables(0).Columns.Count - 1
                                    ' The last row index is used, so the value lands on the new
                                    ' row.
                                    FnAssignToDS1(dsIncomStmt, dsnew.Tables(0).Columns(j).ColumnName, dsnew.Tables(0).Rows(0)(j), dsIncomStmt.Tables("ITEMDET").Rows.Count - 1)
                                Next
                                ' This path writes the merged grid back with FnDSToXML, while the
                                ' saved-data path above uses FnXMLInAttrFrmt.
                                finaldgxml = objthedll.FnDSToXML(dsIncomStmt)
                                dsLoanDet.Tables("TBLCONTROL").Rows(0)("DataGrid1") = finaldgxml
                            End If
                        End If

                    Next
                    xmlstr = objxmlmsg.FuncSetXMLString(colnEntVar, dsLoanDet, StrErrMsg)
                    StrRet(0) = "-1"
                    StrRet(1) = xmlstr
                    Return StrRet

                End If
            Else
                ' Nothing was selected, so the parsed screen is returned unchanged.
                xmlstr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                StrRet(0) = "-1"
                StrRet(1) = xmlstr
                Return StrRet
            End If

        Catch ex As Exception
            Throw
        Finally
            ' Runs on every return and on exceptions, closing the connection opened under
            ' strunqid.
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
#End Region

#Region "Fetch List Items"
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim dsItem As New DataSet

            ' The list component is initialised before each fetch. Items for strPurpose are read
            ' under the current strunqid and returned as XML.
            objsys.FuncInitComp()
            dsItem = objsys.FnRtnListItem(strunqid, strPurpose, Nothing, Nothing)

            Return objthedll.FnDSToXML(dsItem)
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Assign Dataset Functions"
    Public Property ScrXmlCaption() As String
        Get
            Return Me._ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            Me._ScrXmlCaption = Value
        End Set
    End Property
    ''' <summary>
    ''' Adds ItmName as a string column to the first table and puts the same value in every row. An
    ''' empty ItmVal leaves the new cells DBNull. An existing column name makes Columns.Add throw,
    ''' and that is rethrown.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            Dim i As Integer

            For i = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(i).Item(ItmName) = ItmVal.ToString
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Writes one value into row RowID of the first table, first adding ItmName as a string column
    ''' if no column has that exact name. RowID must already exist, which is why callers add the row
    ''' before calling.
    ''' </summary>
    Private Function FnAssignToDS1(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Integer)
        Dim blnvalue As Boolean = False
        Dim col As New DataColumn
        Dim i As Integer

        Try

            For i = 0 To DSet.Tables(0).Columns.Count - 1
                If DSet.Tables(0).Columns(i).ColumnName = ItmName Then
                    blnvalue = True
                    Exit For
                End If
            Next
            If blnvalue = False Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If
            DSet.Tables(0).Rows(RowID).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Property Procedures"
    Public Property ScrXmlSchema() As String
        Get
            Return Me._ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            Me._ScrXmlSchema = Value
        End Set
    End Property
    Private Function FnAssgnEvToStr(ByVal strEvXML As String, ByRef Coln() As Collection, ByRef dsScreen As DataSet)
        dsScreen = New DataSet
        Dim dsXMLMSG As New DataSet
        ' The same event XML is parsed twice. This pass fills dsScreen and colnEntVar; the next
        ' fills dsXMLMSG, whose first row supplies the event header fields read below.
        objxmlmsg.FuncGetXMLString(strEvXML, colnEntVar, dsScreen, StrErrMsg, _ScrXmlSchema)
        objxmlmsg.FuncGetXMLString(strEvXML, dsXMLMSG, dsScreen, StrErrMsg)
        strScrID = dsXMLMSG.Tables(0).Rows(0)("evScrId")
        strUsrID = dsXMLMSG.Tables(0).Rows(0)("evUsrId")
        strmode = dsXMLMSG.Tables(0).Rows(0)("evOprtnTag")
        strMnuID = dsXMLMSG.Tables(0).Rows(0)("evMnuId")
        strCrtdDt = dsXMLMSG.Tables(0).Rows(0)("evDateTime")
        ' The business date is read from the Coln argument, while language and branch come from
        ' colnEntVar.
        strBusnDt = objWELNONOGEN.FnRtnEntColValue(Coln, "EVBUSNSDT")
        strlang = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evUsrBrwLang")
        StrOprBrId = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")
        ' The first table of the screen is taken as the main data table. Its first row supplies
        ' the key and display fields.
        strTblName = dsScreen.Tables(0).TableName
        strunqid = strUsrID & strMnuID & strCrtdDt
        strconn = objconfig.GetCnStr
        ' Key format is BrID|BRSPrdId|BRSAcctID|UptoDate, e.g. "01|P3|A9|D1", with the date taken
        ' from TBLCONTROL.
        strScrMVal = dsScreen.Tables(strTblName).Rows(0)("BrID") + "|" + dsScreen.Tables(strTblName).Rows(0)("BRSPrdId") + "|" + dsScreen.Tables(strTblName).Rows(0)("BRSAcctID") + "|" + dsScreen.Tables("TBLCONTROL").Rows(0)("UptoDate")
        StrDispFldName = dsScreen.Tables(strTblName).Rows(0)("BRSPrdId") + "|" + dsScreen.Tables(strTblName).Rows(0)("BRSAcctID")
        strscreenxml = objthedll.FnDSToXML(dsScreen)
        ' The primary key id comes from the first row of TBLCONTROLDEF, so the screen XML must
        ' include that table.
        strPKID = dsScreen.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
    End Function
#End Region

End Class
End Namespace
