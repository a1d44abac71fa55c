''' <summary>Charge calculation for the charges that Fn_SAM_sGetChrgs lists (SAM_tPrdChrg).</summary>
Public Class clsDmdChrgCalc
    Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon

    ''' <summary>
    ''' The amount of charge strPrdChrgID of the product, as one row with ChrgAmt and the charge's
    ''' OptnTypeID (the appropriation head it is collected under). Amt is charged once where
    ''' CalcDays is 0; otherwise Amt is charged for every CalcDays days of the period
    ''' Yrs/Mnths/Days, a year counted as 365 days and a month as 30. Example: Amt 100, CalcDays 30,
    ''' a period of 1 month and 15 days gives 150.
    ''' </summary>
    Public Function FnChrgRoutine(ByVal strUnqID As String, ByVal strPrdID As String, ByVal strPrdChrgID As String, ByVal dblAmt As Double, ByVal intYrs As Integer, ByVal intMnths As Integer, ByVal intDays As Integer, ByVal intCalcDays As Integer) As DataSet
        Try
            Dim dblChrgAmt As Double = dblAmt
            If intCalcDays > 0 Then dblChrgAmt = dblAmt * (intYrs * 365 + intMnths * 30 + intDays) / intCalcDays
            Return objDA.FuncExecDataset(strUnqID, "SELECT CAST(ROUND(@p2, 2) AS DECIMAL(18,2)) AS ChrgAmt, COALESCE(MAX(OptnTypeID), '') AS OptnTypeID FROM SAM_tPrdChrg WHERE PrdChrgID = @p0 AND PrdID = @p1", strPrdChrgID, strPrdID, dblChrgAmt)
        Catch
            Throw
        End Try
    End Function
End Class
