Namespace BRS_BL
    ''' <summary>
    ''' Checks of the bills receivable entry: "-1" lets the action go on; "0" answers the screen XML
    ''' with the message.
    ''' </summary>
    Public Class BL_BillsReceivableEntry
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private objGen As New WELNONOGEN.clsWELNONOGEN
        Private objBRVal As New BRValidation.ClsBRValidation
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>The bill's branch must be entered, and for any action but a new entry (N) its BRDID.</summary>
        Public Function FnKeyFiledValdtion(ByVal strUnqID As String, ByVal strXml As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim strErrMsg As String = ""
            Dim ds As New DataSet
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, ScrXmlSchema)
            Dim drBill As DataRow = ds.Tables("BRS_tBillsReceivDet").Rows(0)
            If FnVal(drBill, "BrID") = "" Then Return FnFail(ColnEntVar, ds, strErrMsg, "V005", "BrID")
            If objGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag") <> "N" AndAlso FnVal(drBill, "BRDID") = "" Then Return FnFail(ColnEntVar, ds, strErrMsg, "V005", "BRDID")
            Return New String() {"-1", ""}
        End Function

        ''' <summary>
        ''' The instrument number must be entered and the amount be a number above zero; then the
        ''' menu's business rules (BR_tRule) must hold.
        ''' </summary>
        Public Function FnRecordValdtion(ByVal strUnqID As String, ByVal strXml As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim strErrMsg As String = ""
            Dim ds As New DataSet
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, ScrXmlSchema)
            Dim drBill As DataRow = ds.Tables("BRS_tBillsReceivDet").Rows(0)
            If FnVal(drBill, "InstrNo") = "" Then Return FnFail(ColnEntVar, ds, strErrMsg, "V005", "InstrNo")
            If Not IsNumeric(FnVal(drBill, "InstrAmt")) OrElse Val(FnVal(drBill, "InstrAmt")) <= 0 Then Return FnFail(ColnEntVar, ds, strErrMsg, "V002", "InstrAmt")
            Dim arrRtn() As String = objBRVal.FnBrValidation(objGen.FnRtnEntColValue(ColnEntVar, "evMnuId"), strXml, objGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag"), strUnqID, objGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"))
            If arrRtn(0) <> "-1" Then Return New String() {"0", objXMLMsg.FuncSetXMLString(ColnEntVar, ds, arrRtn(1))}
            Return New String() {"-1", ""}
        End Function

        Private Function FnVal(ByVal drRow As DataRow, ByVal strCol As String) As String
            If Not drRow.Table.Columns.Contains(strCol) OrElse IsDBNull(drRow(strCol)) Then Return ""
            Return Trim(drRow(strCol))
        End Function

        ''' <summary>"0" with the screen XML and the message strMsgID about the field's caption.</summary>
        Private Function FnFail(ByVal ColnEntVar() As Collection, ByVal ds As DataSet, ByVal strErrMsg As String, ByVal strMsgID As String, ByVal strField As String) As String()
            Dim strMsg As String = objXMLMsg.FnGetMsg(strMsgID, objGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang"), strField, "BRS_tBillsReceivDet", ScrXmlCaption)
            Return New String() {"0", objXMLMsg.FuncSetXMLString(ColnEntVar, ds, objXMLMsg.FuncAppendMessage(strErrMsg, strMsgID, "VALIDATION", strMsg))}
        End Function
    End Class
End Namespace
