Namespace BRS_BL
    ''' <summary>The checks of the bills deposit details screen.</summary>
    Public Class BL_BillsDepDetls
        Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Public Property ScrXmlSchema As String
        Public Property ScrXmlCaption As String

        ''' <summary>
        ''' The BRS account of the screen (BRS_tBillsReceivDet: BrID, BRSAcctID and, where given,
        ''' BRSPrdId) must be stored (BRS_tInstEnt) and not sent back for editing: "-1", else "0"
        ''' with V017. strGroupID and strMode do not change the check.
        ''' </summary>
        Public Function FnchkStat(ByVal strUnqID As String, ByVal strXml As String, ByVal strGroupID As String, ByVal strMode As String) As String()
            Try
                Dim ColnEntVar() As Collection = Nothing, ds As New DataSet
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, "", ScrXmlSchema)
                Dim drAcct As DataRow = ds.Tables("BRS_tBillsReceivDet").Rows(0)
                Dim strCount As String = objDA.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM BRS_tInstEnt WHERE BrID = @p0 AND AcctID = @p1 AND (@p2 = '' OR PrdID = @p2) AND COALESCE(SendToEdit, 'N') <> 'Y'", CStr(drAcct("BrID")), CStr(drAcct("BRSAcctID")), CStr(drAcct("BRSPrdId")))
                If strCount <> "0" Then Return New String() {"-1", ""}
                Return New String() {"0", objXMLMsg.FuncAppendMessage("", "V017", "VALIDATION", objTDll.FNReadResource("V017", "en-US", "MSG"))}
            Catch
                Throw
            End Try
        End Function
    End Class

    ''' <summary>The checks of the BRS variant screen: the same.</summary>
    Public Class BL_BillsDepDetls_BRS
        Inherits BL_BillsDepDetls
    End Class
End Namespace
