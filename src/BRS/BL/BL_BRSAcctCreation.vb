Namespace BRS.BL
    ''' <summary>Checks of the account creation screen: "-1" lets the action go on, "0" answers its message.</summary>
    Public Class BL_BRSAcctCreation
        Protected objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Protected objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Protected objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Protected objGen As New WELNONOGEN.clsWELNONOGEN
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String
        ''' <summary>The table of the key and its columns, for a stored record and for a new one.</summary>
        Protected strKeyTable As String = "BRS_tInstEnt"
        Protected arrKeyCols() As String = {"BrID", "PrdID", "AcctID"}
        Protected arrNewKeyCols() As String = {"BrID", "PrdID"}

        Public Function FuncInitComp() As Boolean
            Return True
        End Function

        ''' <summary>A new account needs its key and name (V005), and a key that is not stored yet (V003).</summary>
        Public Function FnRecordValidation(ByVal strUnqID As String, ByVal strXml As String) As String()
            Dim drAcct As DataRow = FnRow(strXml, Nothing, Nothing, "BRS_tInstEnt")
            For Each strCol As String In New String() {"BrID", "PrdID", "AcctID", "AcctName"}
                If FnStr(drAcct, strCol) = "" Then Return FnFail("V005", strCol)
            Next
            If objDA.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM BRS_tInstEnt WHERE BrID = @p0 AND PrdID = @p1 AND AcctID = @p2", FnStr(drAcct, "BrID"), FnStr(drAcct, "PrdID"), FnStr(drAcct, "AcctID")) <> "0" Then Return FnFail("V003", FnStr(drAcct, "AcctID"))
            Return New String() {"-1", ""}
        End Function

        ''' <summary>
        ''' The key must be entered (V005): every key column of a stored record, and for a new one
        ''' (evOprtnTag "N") those of arrNewKeyCols, the account's ID being generated. Answers the
        ''' request's screen XML, with the message on "0".
        ''' </summary>
        Public Function FnKeyFieldValdtion(ByVal strUnqID As String, ByVal strXml As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As DataSet = Nothing
            Dim drRow As DataRow = FnRow(strXml, ColnEntVar, ds, strKeyTable)
            For Each strCol As String In If(objGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag") = "N", arrNewKeyCols, arrKeyCols)
                If FnStr(drRow, strCol) = "" Then Return FnFail("V005", strCol, ColnEntVar, ds)
            Next
            Return New String() {"-1", objXMLMsg.FuncSetXMLString(ColnEntVar, ds, "")}
        End Function

        ''' <summary>A delete needs a stored account that is not sent back for editing.</summary>
        Public Function FnChkDelBRSAcctCreation(ByVal strUnqID As String, ByVal strXml As String) As String()
            Dim drAcct As DataRow = FnRow(strXml, Nothing, Nothing, "BRS_tInstEnt")
            If objDA.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM BRS_tInstEnt WHERE BrID = @p0 AND PrdID = @p1 AND AcctID = @p2 AND SendToEdit <> 'Y'", FnStr(drAcct, "BrID"), FnStr(drAcct, "PrdID"), FnStr(drAcct, "AcctID")) = "0" Then Return FnFail("V017", "")
            Return New String() {"-1", ""}
        End Function

        Protected Function FnRow(ByVal strXml As String, ByRef ColnEntVar() As Collection, ByRef ds As DataSet, ByVal strTable As String) As DataRow
            ds = New DataSet
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, "", ScrXmlSchema)
            Return ds.Tables(strTable).Rows(0)
        End Function

        Protected Function FnStr(ByVal drRow As DataRow, ByVal strCol As String) As String
            If Not drRow.Table.Columns.Contains(strCol) OrElse IsDBNull(drRow(strCol)) Then Return ""
            Return Trim(drRow(strCol))
        End Function

        ''' <summary>"0" with the message; inside the whole screen XML where the request's events and DataSet are given.</summary>
        Protected Function FnFail(ByVal strMsgID As String, ByVal strParam As String, Optional ByVal ColnEntVar() As Collection = Nothing, Optional ByVal ds As DataSet = Nothing) As String()
            Dim strMsg As String = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strParam, objTDll.FNReadResource(strMsgID, "en-US", "MSG"))
            Dim strErrMsg As String = objXMLMsg.FuncAppendMessage("", strMsgID, "VALIDATION", strMsg)
            If ds IsNot Nothing Then strErrMsg = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
            Return New String() {"0", strErrMsg}
        End Function
    End Class
End Namespace
