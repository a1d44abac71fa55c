Namespace BL_BRS
    ''' <summary>Checks of the outward clearing entry, on its batch (BRS_tOWClrEntryHdr) and the instruments of its grid (TBLCONTROL.DataGrid1).</summary>
    Public Class BL_OWClrEntry
        Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objClr As New DAL_BRS.DAL_ClrCommon
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>"1" where the screen's batch (BrID, BatchID) is already stored, else "-1".</summary>
        Public Function FnRecValdtn(ByVal strUnqID As String, ByVal strXml As String) As String()
            Dim drHdr As DataRow = FnScreen(strXml).Tables("BRS_tOWClrEntryHdr").Rows(0)
            Return New String() {If(objDA.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM BRS_tOWClrEntryHdr WHERE BrID = @p0 AND BatchID = @p1", drHdr("BrID"), drHdr("BatchID")) = "0", "-1", "1"), ""}
        End Function

        ''' <summary>
        ''' Checks the instruments of a new batch: "0" with V005 where the grid is empty, "0" with
        ''' V007 where an instrument's IssueDate is more than six months before the lodgement date,
        ''' "1" where an instrument (InstrNo on DrawBankCode) is already lodged at the branch, else "-1".
        ''' </summary>
        Public Function FnRecValdtn_NC(ByVal strUnqID As String, ByVal strXml As String) As String()
            Dim ds As DataSet = FnScreen(strXml)
            Dim drHdr As DataRow = ds.Tables("BRS_tOWClrEntryHdr").Rows(0)
            Dim dtGrd As DataTable = objTDll.FnXMLToDS(CStr(ds.Tables("TBLCONTROL").Rows(0)("DataGrid1"))).Tables.Cast(Of DataTable).FirstOrDefault()
            If dtGrd Is Nothing OrElse dtGrd.Rows.Count = 0 Then
                Return New String() {"0", objXMLMsg.FuncAppendMessage("", "V005", "VALIDATION", objXMLMsg.FnGetMsg("V005", "en-US", "DataGrid1", "TBLCONTROL", ScrXmlCaption))}
            End If
            For Each drGrd As DataRow In dtGrd.Rows
                If objClr.FnStale(strUnqID, objClr.FnCol(drGrd, "IssueDate"), CStr(drHdr("Lodgementdate"))) Then
                    Dim strMsg As String = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, "BRS_tOWClrEntrydtl", "IssueDate") & "|six months of the lodgement date.", objTDll.FNReadResource("V007", "en-US", "MSG"))
                    Return New String() {"0", objXMLMsg.FuncAppendMessage("", "V007", "VALIDATION", strMsg)}
                End If
            Next
            For Each drGrd As DataRow In dtGrd.Rows
                If objDA.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM BRS_tOWClrEntrydtl WHERE BrID = @p0 AND InstrNo = @p1 AND DrawBankCode = @p2", drHdr("BrID"), objClr.FnCol(drGrd, "InstrNo"), objClr.FnCol(drGrd, "DrawBankCode")) <> "0" Then Return New String() {"1", ""}
            Next
            Return New String() {"-1", ""}
        End Function

        Private Function FnScreen(ByVal strXml As String) As DataSet
            Dim ColnEntVar() As Collection = Nothing
            Dim ds As New DataSet
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, "", ScrXmlSchema)
            Return ds
        End Function
    End Class
End Namespace
