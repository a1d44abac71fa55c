Namespace IBT.OM
Partial Public Class OM_IBTRegister
    ''' <summary>
    ''' The BO details (AOprtnID, SetlmntID, HeadName, GLHeadGrp, VchType, GLType, GLHead, AutoCr,
    ''' IDHID) of the row that gives back the excess interest of a head (option type) on a
    ''' preclosure, by menu, operation, option type and product (SAM_tXsIntRevBO): "-1" with the
    ''' XML, "0" where none is set.
    ''' </summary>
    Private Function Fn_SAM_sGetXsIntRev(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strOprID As String, ByVal strOptnTypeID As String, ByVal strPrdID As String) As String()
        Try
            Dim dsRtn As DataSet = objTxn.FuncExecDataset(strUnqID, "SELECT AOprtnID, SetlmntID, HeadName, GLHeadGrp, VchType, GLType, GLHead, AutoCr, IDHID FROM SAM_tXsIntRevBO WHERE MnuID = @p0 AND OprID = @p1 AND OptnTypeID = @p2 AND PrdID = @p3", strMnuID, strOprID, strOptnTypeID, strPrdID)
            If dsRtn.Tables(0).Rows.Count = 0 Then Return New String() {"0", ""}
            Return New String() {"-1", objTdll.FnDSToXML(dsRtn)}
        Catch
            Throw
        End Try
    End Function
End Class
End Namespace
