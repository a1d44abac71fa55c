Namespace BRValidation
    ''' <summary>
    ''' The business-rule engine. The rules of a menu (BR_tRule) name a table and field of the
    ''' screen XML, an operator and a value: REQ (the field is not empty), =, &lt;&gt;, &lt;, &gt;, &lt;=,
    ''' &gt;= (compared as numbers where both sides are numbers, else as text). A rule whose Mode is
    ''' empty applies to every action. Every row of the named table is checked.
    ''' </summary>
    Public Class ClsBRValidation
        Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip

        ''' <summary>"-1" where every rule holds; else "0" with a message for each rule broken.</summary>
        Public Function FnBrValidation(ByVal strMnuID As String, ByVal strXml As String, ByVal strMode As String, ByVal strUnqID As String, ByVal strLang As String, Optional ByVal blnAllowOverride As Boolean = False, Optional ByVal strParam1 As String = "", Optional ByVal strParam2 As String = "", Optional ByVal strParam3 As String = "", Optional ByVal strParam4 As String = "", Optional ByVal strParam5 As String = "") As String()
            Dim strErrMsg As String = ""
            Dim dsRule As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT TblName, FldName, Oprtr, Val, MsgID FROM BR_tRule WHERE MnuID = @p0 AND (Mode = '' OR Mode = @p1)", strMnuID, strMode)
            If dsRule.Tables(0).Rows.Count = 0 Then Return New String() {"-1", ""}
            Dim xmlDoc As New XmlDocument
            xmlDoc.LoadXml(Text.RegularExpressions.Regex.Replace(strXml, "<\?xml[^>]*\?>", ""))
            For Each drRule As DataRow In dsRule.Tables(0).Rows
                For Each xmlRow As XmlNode In xmlDoc.SelectNodes("//" & drRule("TblName"))
                    Dim xmlFld As XmlNode = xmlRow.SelectSingleNode(drRule("FldName"))
                    If xmlFld Is Nothing AndAlso xmlRow.Attributes IsNot Nothing Then xmlFld = xmlRow.Attributes(drRule("FldName"))
                    If Not FnRuleHolds(If(xmlFld Is Nothing, "", xmlFld.InnerText.Trim()), drRule("Oprtr"), drRule("Val")) Then
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, drRule("MsgID"), "VALIDATION", WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(drRule("FldName") & "|" & drRule("Val"), objTDll.FNReadResource(drRule("MsgID"), strLang, "MSG")), "")
                    End If
                Next
            Next
            Return New String() {If(strErrMsg = "", "-1", "0"), strErrMsg}
        End Function

        Private Function FnRuleHolds(ByVal strFld As String, ByVal strOprtr As String, ByVal strVal As String) As Boolean
            If strOprtr = "REQ" Then Return strFld <> ""
            Dim intCmp As Integer
            If IsNumeric(strFld) AndAlso IsNumeric(strVal) Then
                intCmp = Decimal.Compare(CDec(strFld), CDec(strVal))
            Else
                intCmp = String.CompareOrdinal(strFld, strVal)
            End If
            Select Case strOprtr
                Case "=" : Return intCmp = 0
                Case "<>" : Return intCmp <> 0
                Case "<" : Return intCmp < 0
                Case ">" : Return intCmp > 0
                Case "<=" : Return intCmp <= 0
                Case ">=" : Return intCmp >= 0
            End Select
            Return True
        End Function
    End Class
End Namespace
