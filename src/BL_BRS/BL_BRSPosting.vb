Namespace BL_BRS
    ''' <summary>The checks of the BRS posting screens.</summary>
    Public Class BL_BRSPosting
        Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private _ScrXmlSchema As String

        Public Property ScrXmlSchema() As String
            Get
                Return _ScrXmlSchema
            End Get
            Set(ByVal value As String)
                _ScrXmlSchema = value
            End Set
        End Property

        ''' <summary>
        ''' "1" where the BRS account of the screen's first row (BrID, BRSPrdId, BRSAcctID) holds
        ''' instruments deposited on InstrDepDt that are realised (InstrStat set) and not yet posted;
        ''' else "0" with the code "0".
        ''' </summary>
        Public Function FnchkStat(ByVal strUnqID As String, ByVal strXml As String) As String()
            Try
                Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, strErrMsg As String = ""
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, _ScrXmlSchema)
                Dim drKey As DataRow = ds.Tables(0).Rows(0)
                Dim strCount As String = objDA.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM BRS_tBillsReceivDet WHERE BrID = @p0 AND BRSPrdId = @p1 AND BRSAcctID = @p2 AND InstrDepDt = @p3 AND COALESCE(InstrStat, '') <> '' AND COALESCE(PostStat, 'N') <> 'Y'", CStr(drKey("BrID")), CStr(drKey("BRSPrdId")), CStr(drKey("BRSAcctID")), CStr(drKey("InstrDepDt")))
                Return New String() {If(CInt(strCount) > 0, "1", "0"), If(CInt(strCount) > 0, "", "0")}
            Catch
                Throw
            End Try
        End Function
    End Class

    ''' <summary>The checks of the BRS variant of the posting screen: the same.</summary>
    Public Class BL_BRSPosting_BRS
        Inherits BL_BRSPosting
    End Class

    ''' <summary>The checks of the CCC variant of the posting screen: the same.</summary>
    Public Class BL_BRSPosting_CCC
        Inherits BL_BRSPosting
    End Class
End Namespace
