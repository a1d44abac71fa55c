Namespace BRS.DAL
    ''' <summary>
    ''' Bills for collection (BRS_tBCBookEnt, keyed by BrID and BCID). AuthStat is "U" while an
    ''' entry waits for approval, "A" once approved, "R" once rejected. The entry arrives as the
    ''' screen XML wrapped in a MAINTAG element.
    ''' </summary>
    Public Class DAL_BillColnEntry
        Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objGen As New WELNONOGEN.clsWELNONOGEN

        Private Shared ReadOnly arrEntCols() As String = {"PrdID", "AcctID", "DraweeName", "DraweeBnk", "DraweeBr", "BnkAddr1", "BnkAddr2", "BnkPinCode", "Tenure", "InstrNo", "InstrDt", "InstrAmt", "LRNo", "LRDt", "TransOprName", "RealizedAmt", "CommissionAmt", "DueDt", "Condition", "Narration"}

        ''' <summary>
        ''' Whether the entry may be modified: "1" where it is not stored, "-1" where it is
        ''' approved (and no longer modified here), "0" where it waits for approval or was rejected.
        ''' The business date is not needed for it.
        ''' </summary>
        Public Function FnBRS_sChkOBCApproval(ByVal strUnqID As String, ByVal strBrID As String, ByVal strBCID As String, ByVal strBusnsDt As String) As String
            Dim dsStat As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT AuthStat FROM BRS_tBCBookEnt WHERE BrID = @p0 AND BCID = @p1", strBrID, strBCID)
            If dsStat.Tables(0).Rows.Count = 0 Then Return "1"
            Return If(dsStat.Tables(0).Rows(0)("AuthStat") = "A", "-1", "0")
        End Function

        ''' <summary>Inserts the request's entry, made by the request's user and waiting for approval; "0" with V003 where its BCID is taken.</summary>
        Public Function FnBRS_sInsOBCDetls(ByVal strUnqID As String, ByVal strXml As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim drEnt As DataRow = FnRequestRow(strXml, ColnEntVar)
            If objDA.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM BRS_tBCBookEnt WHERE BrID = @p0 AND BCID = @p1", drEnt("BrID"), drEnt("BCID")) <> "0" Then
                Return New String() {"0", objXMLMsg.FuncAppendMessage("", "V003", "VALIDATION", WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam("BCID", objTDll.FNReadResource("V003", "en-US", "MSG")))}
            End If
            Dim lstVals As New List(Of Object) From {drEnt("BrID"), drEnt("BCID"), objGen.FnRtnEntColValue(ColnEntVar, "evUsrId"), objGen.FnRtnEntColValue(ColnEntVar, "evLogDt")}
            Dim lstPrm As New List(Of String)
            For Each strCol As String In arrEntCols
                lstPrm.Add("@p" & lstVals.Count)
                lstVals.Add(FnCol(drEnt, strCol))
            Next
            objDA.FuncExecNonQuery(strUnqID, "INSERT INTO BRS_tBCBookEnt (BrID, BCID, CrtdBy, CrtdDt, AuthStat, `" & String.Join("`, `", arrEntCols) & "`) VALUES (@p0, @p1, @p2, @p3, 'U', " & String.Join(", ", lstPrm) & ")", lstVals.ToArray())
            Return New String() {"-1", ""}
        End Function

        ''' <summary>
        ''' Updates the request's entry: "MC" writes its fields as a change waiting for approval,
        ''' "A" writes them approved by the request's user, "R" marks the entry rejected. "-1"
        ''' where the entry is stored, else "0".
        ''' </summary>
        Public Function FnBRS_sUpdBCEnt(ByVal strUnqID As String, ByVal strXml As String, ByVal strOprtn As String) As String()
            Dim ColnEntVar() As Collection = Nothing
            Dim drEnt As DataRow = FnRequestRow(strXml, ColnEntVar)
            Dim lstVals As New List(Of Object) From {drEnt("BrID"), drEnt("BCID"), objGen.FnRtnEntColValue(ColnEntVar, "evUsrId"), objGen.FnRtnEntColValue(ColnEntVar, "evLogDt")}
            Dim strSet As String
            Select Case strOprtn
                Case "R"
                    strSet = "AuthStat = 'R'"
                Case "A"
                    strSet = "AuthStat = 'A', LstApprvdBy = @p2, LstApprvdDt = @p3"
                Case Else
                    strSet = "AuthStat = 'U', LstModBy = @p2, LstModDt = @p3"
            End Select
            If strOprtn <> "R" Then
                For Each strCol As String In arrEntCols
                    strSet &= ", `" & strCol & "` = @p" & lstVals.Count
                    lstVals.Add(FnCol(drEnt, strCol))
                Next
            End If
            Dim intRows As Integer = objDA.FuncExecNonQuery(strUnqID, "UPDATE BRS_tBCBookEnt SET " & strSet & " WHERE BrID = @p0 AND BCID = @p1", lstVals.ToArray())
            Return New String() {If(intRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>The entry as XML, or "" where it is not stored. The business date is not needed for it.</summary>
        Public Function FnBRS_sViewOBCDetls(ByVal strUnqID As String, ByVal strBrID As String, ByVal strBusnsDt As String, ByVal strBCID As String) As String
            Dim dsRtn As DataSet = objDA.FuncExecDataset(strUnqID, "SELECT BrID, BCID, `" & String.Join("`, `", arrEntCols) & "` FROM BRS_tBCBookEnt WHERE BrID = @p0 AND BCID = @p1", strBrID, strBCID)
            If dsRtn.Tables(0).Rows.Count = 0 Then Return ""
            Return objTDll.FnDSToXML(dsRtn)
        End Function

        ''' <summary>The entry row of the screen XML inside MAINTAG.</summary>
        Private Function FnRequestRow(ByVal strXml As String, ByRef ColnEntVar() As Collection) As DataRow
            Dim xmlDoc As New XmlDocument
            xmlDoc.LoadXml(strXml)
            Dim ds As New DataSet
            objXMLMsg.FuncGetXMLString(xmlDoc.DocumentElement.FirstChild.OuterXml, ColnEntVar, ds, "")
            Return ds.Tables("BRS_tBCBookEnt").Rows(0)
        End Function

        ''' <summary>The column's value, or Nothing where the row lacks it or it is empty.</summary>
        Private Function FnCol(ByVal drRow As DataRow, ByVal strCol As String) As Object
            If Not drRow.Table.Columns.Contains(strCol) OrElse IsDBNull(drRow(strCol)) OrElse CStr(drRow(strCol)) = "" Then Return Nothing
            Return drRow(strCol)
        End Function
    End Class
End Namespace
