Namespace DAL_WELNONO
    ''' <summary>Shared data access of the screens: connection string, record status, lists.</summary>
    Public Class clsWELNONO
        Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objGen As New WELNONOGEN.clsWELNONOGEN

        Public Function FuncInitComp() As Boolean
            Return True
        End Function

        Public Function GetCnStr() As String
            Return New WELNONOFRW.FRW.CBS_Config.CBS_Config().GetCnStr()
        End Function

        ''' <summary>
        ''' Puts the record's queue status into the event collection: evRecStatus is "U" while a
        ''' change of the key waits for approval, "R" while it was rejected back to its maker, and
        ''' "A" otherwise.
        ''' </summary>
        Public Function FnReturnRecStatusEnt(ByVal strUnqID As String, ByVal strLang As String, ByVal strMnuID As String, ByVal strKey As String, ByRef ColnEntVar() As Collection, ByVal strMode As String, ByVal strBrID As String, Optional ByVal strFlag1 As String = "", Optional ByVal strFlag2 As String = "") As String()
            Dim strStatus As String = objDA.FuncExecScalar(strUnqID, "SELECT Status FROM TT_tUnAuth WHERE MnuID = @p0 AND KeyVal = @p1", strMnuID, strKey)
            objGen.FnChngEntColValues(ColnEntVar, "evRecStatus", If(strStatus = "", "A", If(strStatus = "R", "R", "U")))
            Return New String() {"-1", ""}
        End Function

        ''' <summary>
        ''' Puts a transaction's status into the event collection from its ledger flags: evRecStatus
        ''' is "A" where it is approved (strApprove "Y"), "R" where it was rejected (strReject "Y"),
        ''' and "U" while it waits. strTxnXml is kept for the callers' form.
        ''' </summary>
        Public Function FnReturnRecStatusTxn(ByVal strUnqID As String, ByVal strLang As String, ByVal strTxnXml As String, ByRef ColnEntVar() As Collection, ByVal strApprove As String, ByVal strReject As String) As String()
            objGen.FnChngEntColValues(ColnEntVar, "evRecStatus", If(strApprove = "Y", "A", If(strReject = "Y", "R", "U")))
            Return New String() {"-1", ""}
        End Function

        ''' <summary>
        ''' The items of a list (TT_tListItem) as a table with the columns ItemID and ItemDesc, in
        ''' their order. Where collections are given, the IDs and the descriptions are added to them.
        ''' The list runs on a connection of its own, since screens ask for it after their action's
        ''' connection is closed.
        ''' </summary>
        Public Function FnRtnListItem(ByVal strUnqID As String, ByVal strPurpose As String, Optional ByVal ColnIDs As Collection = Nothing, Optional ByVal ColnDescs As Collection = Nothing) As DataSet
            Dim strListID As String = "LIST" & Guid.NewGuid().ToString("N")
            objDA.FuncCreateConnection(strListID, GetCnStr())
            Try
                Dim dsList As DataSet = objDA.FuncExecDataset(strListID, "SELECT ItemID, ItemDesc FROM TT_tListItem WHERE Purpose = @p0 ORDER BY SeqOrder, ItemID", strPurpose)
                For Each drItem As DataRow In dsList.Tables(0).Rows
                    If ColnIDs IsNot Nothing Then ColnIDs.Add(drItem("ItemID"))
                    If ColnDescs IsNot Nothing Then ColnDescs.Add(drItem("ItemDesc"))
                Next
                Return dsList
            Finally
                objDA.FuncCloseConnection(strListID)
            End Try
        End Function
    End Class
End Namespace
