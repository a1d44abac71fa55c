Namespace BRS.DAL
    ''' <summary>
    ''' The batch opening screen's data: country codes (SAM_tCountryMaster), other-bank accounts of
    ''' customers (CUS_tOthBnkAcct) and the status of each clearing run (BRS_tClrProcessStatus).
    ''' The insert and update take the screen's DataSet XML (no events), its audit columns added.
    ''' </summary>
    Public Class DAL_BatchOpening
        Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objBOC As New DAL_BRS.DAL_Batch_Open_Close

        ''' <summary>"-1" with the country's code and name, or "0" where it is not stored.</summary>
        Public Function FuncCUS_sSelEnt(ByVal strUnqID As String, ByVal strCouCode As String) As String()
            Return objBOC.FuncCUS_sSelEnt(strUnqID, strCouCode)
        End Function

        ''' <summary>"-1" with the country and who made, changed and approved it, or "0" where it is not stored.</summary>
        Public Function FuncCUS_sView(ByVal strUnqID As String, ByVal strCouCode As String) As String()
            Return FnRtn(objDA.FuncExecDataset(strUnqID, "SELECT CouCode, CouName, CrtdBy, CrtdDt, ApprvdBy, ApprvdDt, LstModBy, LstModDt FROM SAM_tCountryMaster WHERE CouCode = @p0", strCouCode))
        End Function

        ''' <summary>Inserts the country of the DataSet XML with its approval and creation columns; "0" with V003 where its code is stored.</summary>
        Public Function FuncCUS_sInsNGO(ByVal strUnqID As String, ByVal strXml As String, ByVal AllowOverride As String) As String()
            Dim drCou As DataRow = objTDll.FnXMLToDS(strXml, "").Tables("SAM_tCountryMaster").Rows(0)
            If objDA.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM SAM_tCountryMaster WHERE CouCode = @p0", drCou("CouCode")) <> "0" Then
                Return New String() {"0", objXMLMsg.FuncAppendMessage("", "V003", "VALIDATION", WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(drCou("CouCode"), objTDll.FNReadResource("V003", "en-US", "MSG")))}
            End If
            objDA.FuncExecNonQuery(strUnqID, "INSERT INTO SAM_tCountryMaster (CouCode, CouName, Approve, Reject, SendToEdit, CrtdDt, CrtdBy, ApprvdDt, ApprvdBy) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)", drCou("CouCode"), drCou("CouName"), drCou("Approve"), drCou("Reject"), drCou("SendToEdit"), drCou("CrtdDt"), drCou("CrtdBy"), drCou("ApprvdDt"), drCou("ApprvdBy"))
            Return New String() {"-1", ""}
        End Function

        ''' <summary>Updates the country of the DataSet XML with its approval and change columns; "0" where it is not stored.</summary>
        Public Function FuncCUS_sUpdEnt(ByVal strUnqID As String, ByVal strXml As String, ByVal AllowOverride As String) As String()
            Return objBOC.FuncCUS_sUpdEnt(strUnqID, strXml, AllowOverride)
        End Function

        ''' <summary>Records that the clearing of the screen's TBLCONTROL (business date, option, type) ran for the branch and purpose.</summary>
        Public Function FnBRS_sInsClrProcessStatus(ByVal strUnqID As String, ByVal strBrID As String, ByVal strXml As String, ByVal strPurpose As String) As String()
            Dim drCtl As DataRow = objTDll.FnXMLToDS(strXml, "").Tables("TBLCONTROL").Rows(0)
            objDA.FuncExecNonQuery(strUnqID, "INSERT INTO BRS_tClrProcessStatus (BrID, Purpose, BusnsDt, ClrOptn, ClrType, Status) VALUES (@p0, @p1, @p2, @p3, @p4, 'P')", strBrID, strPurpose, drCtl("BusnsDt"), drCtl("ClrOptn"), drCtl("ClrType"))
            Return New String() {"-1", ""}
        End Function

        ''' <summary>Deletes the customer's other-bank account; "0" with V017 where it is not stored.</summary>
        Public Function FnDelOthBnkAcct(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strXml As String, ByVal strOprtn As String, ByVal strBrID As String, ByVal strCusID As String, ByVal strLang As String) As String()
            Return objBOC.FnDelOthBnkAcct(strUnqID, strMnuID, strXml, strOprtn, strBrID, strCusID, strLang)
        End Function

        ''' <summary>"-1" where the customer's other-bank account is stored, approved or not; else "0".</summary>
        Public Function FnOthBnkseditChk(ByVal strUnqID As String, ByVal strBrID As String, ByVal strCusID As String) As String
            Return If(objDA.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM CUS_tOthBnkAcct WHERE BrID = @p0 AND CusId = @p1", strBrID, strCusID) = "0", "0", "-1")
        End Function

        Private Function FnRtn(ByVal ds As DataSet) As String()
            If ds.Tables(0).Rows.Count = 0 Then Return New String() {"0", ""}
            Return New String() {"-1", objTDll.FnDSToXML(ds)}
        End Function
    End Class
End Namespace
