Namespace DAL_BRS
    ''' <summary>
    ''' Clearing batches (BRS_tClearing: one row per branch, date, clearing type and option, open or
    ''' closed), countries (SAM_tCountryMaster) and other banks' accounts (CUS_tOthBnkAcct).
    ''' </summary>
    Public Class DAL_Batch_Open_Close
        Protected objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Protected objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Protected objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip

        ''' <summary>The country for change: "-1" with CouCode and CouName, or "0" where it is not stored.</summary>
        Public Function FuncCUS_sSelEnt(ByVal strUnqID As String, ByVal strCouCode As String) As String()
            Return FnRows(objDA.FuncExecDataset(strUnqID, "SELECT CouCode, CouName FROM SAM_tCountryMaster WHERE CouCode = @p0", strCouCode))
        End Function

        ''' <summary>The country for viewing, with who changed and approved it last; "0" where it is not stored.</summary>
        Public Function FuncCUS_sView(ByVal strUnqID As String, ByVal strCouCode As String) As String()
            Return FnRows(objDA.FuncExecDataset(strUnqID, "SELECT CouCode, CouName, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt FROM SAM_tCountryMaster WHERE CouCode = @p0", strCouCode))
        End Function

        ''' <summary>Writes the posted country's name and its change and approval stamps; "0" where it is not stored.</summary>
        Public Function FuncCUS_sUpdEnt(ByVal strUnqID As String, ByVal strXml As String, ByVal AllowOverride As String) As String()
            Dim drCou As DataRow = objTDll.FnXMLToDS(strXml).Tables("SAM_tCountryMaster").Rows(0)
            Dim intRows As Integer = objDA.FuncExecNonQuery(strUnqID, "UPDATE SAM_tCountryMaster SET CouName = @p1, LstModBy = @p2, LstModDt = @p3, LstApprvdBy = @p4, LstApprvdDt = @p5 WHERE CouCode = @p0", drCou("CouCode"), drCou("CouName"), drCou("LstModBy"), drCou("LstModDt"), drCou("LstApprvdBy"), drCou("LstApprvdDt"))
            Return New String() {If(intRows > 0, "-1", "0"), ""}
        End Function

        ''' <summary>
        ''' Opens or closes the posted batch (first table: BrID, ClrDate, ClrType, ClrOptn, clrstatus).
        ''' Status "O" opens it: "3". Status "C" closes the open batch: "4". The caller checks the
        ''' batch's status first (BL_Batch_Open_CLose.FnchkStat).
        ''' </summary>
        Public Function FuncBRS_sInsClearing(ByVal strUnqID As String, ByVal strXml As String, ByVal AllowOverride As String) As String()
            Dim drClr As DataRow = objTDll.FnXMLToDS(strXml).Tables(0).Rows(0)
            If drClr("clrstatus") = "O" Then
                objDA.FuncExecNonQuery(strUnqID, "INSERT INTO BRS_tClearing (BrID, ClrDate, ClrType, ClrOptn, ClrStatus) VALUES (@p0, @p1, @p2, @p3, 'O')", drClr("BrID"), drClr("ClrDate"), drClr("ClrType"), drClr("ClrOptn"))
                Return New String() {"3", ""}
            End If
            objDA.FuncExecNonQuery(strUnqID, "UPDATE BRS_tClearing SET ClrStatus = 'C' WHERE BrID = @p0 AND ClrDate = @p1 AND ClrType = @p2 AND ClrOptn = @p3", drClr("BrID"), drClr("ClrDate"), drClr("ClrType"), drClr("ClrOptn"))
            Return New String() {"4", ""}
        End Function

        ''' <summary>"-1" where the other bank's account was sent back for editing (so its maker may delete it), else "0".</summary>
        Public Function FnOthBnkseditChk(ByVal strUnqID As String, ByVal strBrID As String, ByVal strCusID As String) As String
            Return If(objDA.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM CUS_tOthBnkAcct WHERE BrID = @p0 AND CusId = @p1 AND SendToEdit = 'Y'", strBrID, strCusID) = "0", "0", "-1")
        End Function

        ''' <summary>Deletes the other bank's account of the branch and customer; "0" with V017 where there is none.</summary>
        Public Function FnDelOthBnkAcct(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strXml As String, ByVal strMode As String, ByVal strBrID As String, ByVal strCusID As String, ByVal strLang As String) As String()
            If objDA.FuncExecNonQuery(strUnqID, "DELETE FROM CUS_tOthBnkAcct WHERE BrID = @p0 AND CusId = @p1", strBrID, strCusID) > 0 Then Return New String() {"-1", ""}
            Return New String() {"0", objXMLMsg.FuncAppendMessage("", "V017", "VALIDATION", objTDll.FNReadResource("V017", strLang, "MSG"))}
        End Function

        ''' <summary>"-1" with the rows as XML, or "0" where the first table has none.</summary>
        Protected Function FnRows(ByVal ds As DataSet) As String()
            If ds.Tables(0).Rows.Count = 0 Then Return New String() {"0", ""}
            Return New String() {"-1", objTDll.FnDSToXML(ds)}
        End Function
    End Class
End Namespace
