Namespace Global.WELNONOFRW.FRW.TTSeqCreator
    ''' <summary>Sequence numbers (TT_tSequence): the next value of a purpose in a branch.</summary>
    Public Class DAComCon_SeqCreator
        Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objStrManip As New WELNONOFRW.FRW.TTDeveloper.StrManip

        ''' <summary>The next value as a table with the column Value; no row where the purpose has no sequence. Nothing is advanced.</summary>
        Public Function GetNextValue(ByVal strUnqID As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
            Return objStrManip.FnDSToXML(objDA.FuncExecDataset(strUnqID, "SELECT NextVal AS Value FROM TT_tSequence WHERE Purpose = @p0 AND BrID = @p1", strPurpose, strBrID))
        End Function

        ''' <summary>
        ''' Takes strCurVal and advances the sequence past it. Where another user took that value
        ''' first, the value now next is taken instead, and Changed is "1" with that Value; else
        ''' Changed is "0".
        ''' </summary>
        Public Function SetNextValue(ByVal strUnqID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strFormat As String = "", Optional ByVal strBrID As String = "") As String
            Dim strNext As String = objDA.FuncExecScalar(strUnqID, "SELECT NextVal FROM TT_tSequence WHERE Purpose = @p0 AND BrID = @p1 FOR UPDATE", strPurpose, strBrID)
            Dim lngCur As Long = Val(strCurVal)
            Dim strChanged As String = "0"
            If strNext = "" Then
                objDA.FuncExecNonQuery(strUnqID, "INSERT INTO TT_tSequence (Purpose, BrID, NextVal) VALUES (@p0, @p1, @p2)", strPurpose, strBrID, lngCur + 1)
            Else
                If CLng(strNext) > lngCur Then
                    lngCur = CLng(strNext)
                    strChanged = "1"
                End If
                objDA.FuncExecNonQuery(strUnqID, "UPDATE TT_tSequence SET NextVal = @p2 WHERE Purpose = @p0 AND BrID = @p1", strPurpose, strBrID, lngCur + 1)
            End If
            Return objStrManip.FnDSToXML(objDA.FuncExecDataset(strUnqID, "SELECT @p0 AS Changed, @p1 AS Value", strChanged, If(strChanged = "1", lngCur.ToString(), strCurVal)))
        End Function
    End Class
End Namespace
