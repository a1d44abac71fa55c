Namespace DAL_WELNONO
    ''' <summary>
    ''' Transaction IDs, operation options and charges for the ledger posting screens.
    ''' </summary>
    Partial Public Class clsWELNONO
        Private objSeq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
        Private objStrManip As New WELNONOFRW.FRW.TTDeveloper.StrManip

        ''' <summary>The next transaction ID of a purpose (e.g. "SBTXN") in a branch: "-1" and the ID (1 where none was taken yet).</summary>
        Public Function FuncGetTxnID(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String, ByVal strBusnDt As String) As String()
            Dim strNext As String = objDA.FuncExecScalar(strUnqID, "SELECT NextVal FROM TT_tSequence WHERE Purpose = @p0 AND BrID = @p1", strPurpose, strBrID)
            Return New String() {"-1", If(strNext = "", "1", strNext)}
        End Function

        ''' <summary>
        ''' Takes the transaction ID strTxnID of the purpose in the branch: "-1" and the ID taken,
        ''' which is the one now next where another user took strTxnID first.
        ''' </summary>
        Public Function FuncSetTxnID(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String, ByVal strTxnID As String, ByVal strBusnDt As String) As String()
            Dim dsSet As DataSet = objStrManip.FnXMLToDS(objSeq.SetNextValue(strUnqID, strTxnID, strPurpose, "", strBrID))
            Return New String() {"-1", dsSet.Tables(0).Rows(0)("Value")}
        End Function

        ''' <summary>
        ''' The GL heads of an operation under a settlement option (SAM_tOprsOptions), main head
        ''' first: "-1" with the rows, "0" where there are none.
        ''' </summary>
        Public Function Fn_SAM_sSelOprsOptions(ByVal strUnqID As String, ByVal strOprID As String, ByVal strSetlmntOptnID As String) As String()
            Dim dsRtn As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT OprID, PrdID, SetlmntOptnID, SetlmntOptnName, OptnTypeID, OptnType, GLHeadID, GLHeadName, GLHeadIDCD, MainHead FROM SAM_tOprsOptions WHERE OprID = @p0 AND SetlmntOptnID = @p1 ORDER BY MainHead DESC, SeqOrder", strOprID, strSetlmntOptnID)
            If dsRtn.Tables(0).Rows.Count = 0 Then Return New String() {"0", ""}
            Return New String() {"-1", objStrManip.FnDSToXML(dsRtn)}
        End Function

        ''' <summary>
        ''' The charges (SAM_tPrdChrg) of the operation on the product under the settlement option
        ''' that are in force on the business date, as XML with PrdChrgID, Amt, Yrs, Mnths, Days and
        ''' CalcDays; "" where there are none.
        ''' </summary>
        Public Function Fn_SAM_sGetChrgs(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strOprID As String, ByVal strSetlmntOptnID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strBusnDt As String) As String
            Dim dsRtn As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT PrdChrgID, Amt, Yrs, Mnths, Days, CalcDays FROM SAM_tPrdChrg WHERE OprID = @p0 AND SetlmntOptnID = @p1 AND PrdID = @p2 AND EffDt <= @p3 ORDER BY PrdChrgID", strOprID, strSetlmntOptnID, strPrdID, strBusnDt)
            If dsRtn.Tables(0).Rows.Count = 0 Then Return ""
            Return objStrManip.FnDSToXML(dsRtn)
        End Function
    End Class
End Namespace
