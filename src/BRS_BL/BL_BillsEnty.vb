Namespace BRS_BL
    ''' <summary>
    ''' Checks of the bills status screens (receivable and payable): "-1" lets the action go on; "0"
    ''' answers the screen XML with the message.
    ''' </summary>
    Public Class BL_BillsEnty
        Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objGen As New WELNONOGEN.clsWELNONOGEN
        Private objBRVal As New BRValidation.ClsBRValidation
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>
        ''' Before a fetch: for the history (strMode "H") the history row (TBLCONTROLDEF HDU_PK_ID)
        ''' must be given; otherwise the branch, BRS product and BRS account of the screen's first
        ''' table must be (V005), and where the screen has a group (strGroupID) the product must be of
        ''' that group (SAM_tProduct.GroupID), else V002.
        ''' </summary>
        Public Function FnchkStat(ByVal strUnqID As String, ByVal strXml As String, ByVal strGroupID As String, Optional ByVal strMode As String = "") As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim strErrMsg As String = ""
            Dim ds As New DataSet
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, ScrXmlSchema)
            If strMode = "H" Then
                If FnVal(ds.Tables("TBLCONTROLDEF"), "HDU_PK_ID") = "" Then Return FnFail(ColnEntVar, ds, strErrMsg, "V005", "TBLCONTROLDEF", "HDU_PK_ID")
                Return New String() {"-1", ""}
            End If
            Dim dtBill As DataTable = ds.Tables(0)
            For Each strCol As String In New String() {"BrID", "BRSPrdId", "BRSAcctID"}
                If FnVal(dtBill, strCol) = "" Then Return FnFail(ColnEntVar, ds, strErrMsg, "V005", dtBill.TableName, strCol)
            Next
            If strGroupID <> "" AndAlso objDA.FuncExecScalar(strUnqID, "SELECT GroupID FROM SAM_tProduct WHERE PrdID = @p0", FnVal(dtBill, "BRSPrdId")) <> strGroupID Then
                Return FnFail(ColnEntVar, ds, strErrMsg, "V002", dtBill.TableName, "BRSPrdId")
            End If
            Return New String() {"-1", ""}
        End Function

        ''' <summary>
        ''' Before a save: the grid (TBLCONTROL DataGrid1) must hold bills, each with its status
        ''' (InstrStat, V005); then the menu's business rules (BR_tRule) must hold.
        ''' </summary>
        Public Function FnRecordValdtion(ByVal strUnqID As String, ByVal strXml As String, ByVal strGroupID As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim strErrMsg As String = ""
            Dim ds As New DataSet
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, ScrXmlSchema)
            Dim dsGrid As DataSet = objTDll.FnXMLToDS(FnVal(ds.Tables("TBLCONTROL"), "DataGrid1"), "")
            If dsGrid.Tables.Count = 0 OrElse dsGrid.Tables(0).Rows.Count = 0 Then Return FnFail(ColnEntVar, ds, strErrMsg, "V005", "TBLCONTROL", "DataGrid1")
            For Each drRow As DataRow In dsGrid.Tables(0).Rows
                If Not dsGrid.Tables(0).Columns.Contains("InstrStat") OrElse IsDBNull(drRow("InstrStat")) OrElse Trim(drRow("InstrStat")) = "" Then Return FnFail(ColnEntVar, ds, strErrMsg, "V005", "ITEMDET", "InstrStat")
            Next
            Dim arrRtn() As String = objBRVal.FnBrValidation(objGen.FnRtnEntColValue(ColnEntVar, "evMnuId"), strXml, objGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag"), strUnqID, objGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"))
            If arrRtn(0) <> "-1" Then Return New String() {"0", objXMLMsg.FuncSetXMLString(ColnEntVar, ds, arrRtn(1))}
            Return New String() {"-1", ""}
        End Function

        ''' <summary>The value of a column (any case) of the table's first row, or "".</summary>
        Private Function FnVal(ByVal dtTbl As DataTable, ByVal strCol As String) As String
            If dtTbl Is Nothing OrElse dtTbl.Rows.Count = 0 OrElse Not dtTbl.Columns.Contains(strCol) OrElse IsDBNull(dtTbl.Rows(0)(strCol)) Then Return ""
            Return Trim(dtTbl.Rows(0)(strCol))
        End Function

        ''' <summary>"0" with the screen XML and the message strMsgID about the field's caption.</summary>
        Private Function FnFail(ByVal ColnEntVar() As Collection, ByVal ds As DataSet, ByVal strErrMsg As String, ByVal strMsgID As String, ByVal strTable As String, ByVal strField As String) As String()
            Dim strMsg As String = objXMLMsg.FnGetMsg(strMsgID, objGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"), strField, strTable, ScrXmlCaption)
            Return New String() {"0", objXMLMsg.FuncSetXMLString(ColnEntVar, ds, objXMLMsg.FuncAppendMessage(strErrMsg, strMsgID, "VALIDATION", strMsg))}
        End Function
    End Class

    ''' <summary>The checks of the CCC status screen: the same.</summary>
    Public Class BL_BillsEnty_CCC
        Inherits BL_BillsEnty
    End Class

    ''' <summary>The checks of the EMP status screen: the same.</summary>
    Public Class BL_BillsEnty_EMP
        Inherits BL_BillsEnty
    End Class
End Namespace
