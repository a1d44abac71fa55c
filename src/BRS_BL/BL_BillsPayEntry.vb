Namespace BRS_BL
    ''' <summary>Checks of the bills payable entry: "-1" lets the view go on; "0" answers the screen XML with the message.</summary>
    Public Class BL_BillsPayEntry
        Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private objGen As New WELNONOGEN.clsWELNONOGEN
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>
        ''' Branch, BRS product and BRS account (BRS_tBillsPayableDet) and the period (TBLCONTROL
        ''' FrmDt, ToDt) must be entered (V005). Where the screen has a group (strGroupID), the
        ''' product must be of that group (SAM_tProduct.GroupID), else V002.
        ''' </summary>
        Public Function FnKeyFiledValdtion(ByVal strUnqID As String, ByVal strXml As String, ByVal strGroupID As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim strErrMsg As String = ""
            Dim ds As New DataSet
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, ScrXmlSchema)
            Dim drPay As DataRow = ds.Tables("BRS_tBillsPayableDet").Rows(0)
            For Each strCol As String In New String() {"BrID", "BRSPrdID", "BRSAcctId"}
                If FnVal(drPay, strCol) = "" Then Return FnFail(ColnEntVar, ds, strErrMsg, "V005", "BRS_tBillsPayableDet", strCol)
            Next
            For Each strCol As String In New String() {"FrmDt", "ToDt"}
                If FnVal(ds.Tables("TBLCONTROL").Rows(0), strCol) = "" Then Return FnFail(ColnEntVar, ds, strErrMsg, "V005", "TBLCONTROL", strCol)
            Next
            If strGroupID <> "" AndAlso objDA.FuncExecScalar(strUnqID, "SELECT GroupID FROM SAM_tProduct WHERE PrdID = @p0", FnVal(drPay, "BRSPrdID")) <> strGroupID Then
                Return FnFail(ColnEntVar, ds, strErrMsg, "V002", "BRS_tBillsPayableDet", "BRSPrdID")
            End If
            Return New String() {"-1", ""}
        End Function

        Private Function FnVal(ByVal drRow As DataRow, ByVal strCol As String) As String
            If Not drRow.Table.Columns.Contains(strCol) OrElse IsDBNull(drRow(strCol)) Then Return ""
            Return Trim(drRow(strCol))
        End Function

        Private Function FnFail(ByVal ColnEntVar() As Collection, ByVal ds As DataSet, ByVal strErrMsg As String, ByVal strMsgID As String, ByVal strTable As String, ByVal strField As String) As String()
            Dim strMsg As String = objXMLMsg.FnGetMsg(strMsgID, objGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"), strField, strTable, ScrXmlCaption)
            Return New String() {"0", objXMLMsg.FuncSetXMLString(ColnEntVar, ds, objXMLMsg.FuncAppendMessage(strErrMsg, strMsgID, "VALIDATION", strMsg))}
        End Function
    End Class
End Namespace
