Namespace BRS.BL
    ''' <summary>
    ''' Checks of the custodian registration screen (DEP_tInstruInvStatus). It shares the key check
    ''' and the message helpers of account creation; its key is the account, all of it entered for a
    ''' new registration too.
    ''' </summary>
    Public Class BL_BRSCudnReg
        Inherits BL_BRSAcctCreation

        Public Sub New()
            strKeyTable = "DEP_tInstruInvStatus"
            arrNewKeyCols = arrKeyCols
        End Sub

        ''' <summary>A delete needs registrations of the account, none of them sent back for editing.</summary>
        Public Function FnChkDelBRSCudnReg(ByVal strUnqID As String, ByVal strXml As String) As String()
            Dim drReg As DataRow = FnRow(strXml, Nothing, Nothing, strKeyTable)
            Dim dsStat As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT COUNT(*) AS Regs, SUM(SendToEdit = 'Y') AS Edits FROM DEP_tInstruInvStatus WHERE BrID = @p0 AND PrdID = @p1 AND AcctID = @p2", FnStr(drReg, "BrID"), FnStr(drReg, "PrdID"), FnStr(drReg, "AcctID"))
            If dsStat.Tables(0).Rows(0)("Regs") = "0" OrElse Val(dsStat.Tables(0).Rows(0)("Edits")) > 0 Then Return FnFail("V017", "")
            Return New String() {"-1", ""}
        End Function
    End Class
End Namespace
