Namespace BRS_OM
Partial Public Class OM_BillsRecStat_EMP
    ''' <summary>
    ''' Fills the screen, user and branch fields from the event values, as the sibling screens do.
    ''' The XML is parsed twice: once with the schema into DS, and once for the ev* items. The key
    ''' format is BrID|BRSPrdId|BRSAcctID|UptoDate.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Microsoft.VisualBasic.Collection, ByRef DS As DataSet)
        Dim dsvalues As DataSet
        DS = New DataSet
        dsvalues = New DataSet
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
        strTblName = DS.Tables(0).TableName
        strunqid = strUsrID + strMnuID + strCrtdDt
        strconn = objconfig.GetCnStr
        strScrMVal = DS.Tables(strTblName).Rows(0).Item("BrID") + "|" + DS.Tables(strTblName).Rows(0).Item("BRSPrdId") + "|" + DS.Tables(strTblName).Rows(0).Item("BRSAcctID") + "|" + DS.Tables("TBLCONTROL").Rows(0).Item("UptoDate")
        StrDispFldName = DS.Tables(strTblName).Rows(0).Item("BRSPrdId") + "|" + DS.Tables(strTblName).Rows(0).Item("BRSAcctID")
        strscreenxml = objthedll.FnDSToXML(DS)
        strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
    End Function

    ''' <summary>
    ''' Adds the column ItmName to the first table and sets it on every row. A name already present
    ''' throws; an empty value leaves every row DBNull.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
        For index As Integer = 0 To DSet.Tables(0).Rows.Count - 1
            If ItmVal <> "" Then
                DSet.Tables(0).Rows(index)(ItmName) = ItmVal.ToString
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>Writes row RowID of the first table, adding the column as String where it is missing; the row must exist.</summary>
    Private Function FnAssignToDS1(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Integer)
        Dim Flg As Boolean = False
        For k As Integer = 0 To DSet.Tables(0).Columns.Count - 1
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
    End Function

    ''' <summary>The GL heads of an operation on a product under a settlement option, as objdal1.FnGetGLHeadDetl gives them.</summary>
    Private Function FnGetGLHeadDetl(ByVal strUnqID As String, ByVal strOprID As String, ByVal strSetlmntOptnID As String, ByVal strPrdID As String) As String()
        Return objdal1.FnGetGLHeadDetl(strUnqID, strOprID, strSetlmntOptnID, strPrdID)
    End Function
End Class
End Namespace
