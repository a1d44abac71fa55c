''' <summary>
''' The instrument ledger. An entry is a header (INT_tInstLdgrHdr) with its detail rows
''' (INT_tInstLdgrDet, tied to the header by HdrPKID), all under one instrument group ID
''' (InsGrpID) taken from the branch's IGRP sequence where the caller gives none. A posting's GL
''' voucher lines go to FAS_tTxnDetails and the screen rows that record who posted the group to
''' INT_tLdgrScrTxn. Rows are written with the columns of the XML that the table has; the others
''' are dropped. Every member runs on the connection and open transaction of strUnqID, and the
''' callers commit or roll back. The answers are five strings: the status ("-1" posted, "0" not),
''' the group ID (the message XML where a posting failed), the voucher number made ("0" where
''' none), "" and the message XML.
''' </summary>
Public Class clsInstLdgrPosting
    Private objDA As New Global.TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Private objStrManip As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objGen As New WELNONOGEN.clsWELNONOGEN
    Private objBnkSys As New DAL_WELNONO.clsWELNONO
    Private Shared ColnTblCols As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
    Private _ScrXmlCaption As String

    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property

    ''' <summary>
    ''' Posts what a posting screen built: strLdgrXml holds Ledger elements, each with a HeaderLdgr
    ''' row and its DetailLdgr rows (attribute form; an Apprptn part beside them is not posted),
    ''' strFASXml the voucher lines (TransactionDetails rows), strScrTxnXml the screen rows (ITEMDET
    ''' with BrID, BusnDt, CrtdBy, CrtdDt, FASTxnID), recorded with the menu, strTxnSrc and the
    ''' amount strTxnAmt. The voucher lines must balance (debits equal credits) and get one voucher
    ''' number where they carry none. A failure answers "0" with strErrMsg plus the reason in
    ''' element 1. No ledger at all posts nothing and answers "-1" with no group (the screens call
    ''' it so for account rows of other instruments). strApprXml and blnAuth are kept for the
    ''' callers' form.
    ''' </summary>
    Public Function FnInsertInstLdgrEntry(ByVal strUnqID As String, ByVal strLdgrXml As String, ByVal strApprXml As String, ByVal strFASXml As String, ByVal strScrTxnXml As String, ByVal strTxnSrc As String, ByVal strLang As String, ByVal strErrMsg As String, ByVal blnAuth As Boolean, ByVal strMnuID As String, ByVal strTxnAmt As String) As String()
        Try
            Dim xmlLdgr As XmlDocument = FnLoad("<BRLedger>" & strLdgrXml & "</BRLedger>")
            Dim lstHdr As XmlNodeList = xmlLdgr.SelectNodes("//HeaderLdgr")
            If lstHdr.Count = 0 Then Return New String() {"-1", "", "0", "", strErrMsg}

            Dim lstFAS As XmlNodeList = FnLoad("<FAS>" & FnNoDecl(strFASXml) & "</FAS>").SelectNodes("//TransactionDetails")
            Dim dblDr As Double, dblCr As Double
            For Each xmlFAS As XmlNode In lstFAS
                dblDr += Val(FnAttr(xmlFAS, "DrAmt"))
                dblCr += Val(FnAttr(xmlFAS, "CrAmt"))
            Next
            If Math.Round(dblDr, 2) <> Math.Round(dblCr, 2) Then Return FnFail(strErrMsg, "V702", strLang, dblDr & "|" & dblCr)

            Dim strGrpID As String = FnAttr(lstHdr(0), "InsGrpID")
            If strGrpID = "" OrElse strGrpID = "0" Then strGrpID = FnNewSeq(strUnqID, "IGRP", FnAttr(lstHdr(0), "OprBrID"))

            For Each xmlHdr As XmlNode In lstHdr
                Dim colnHdr As LdgrRow = FnToColn(xmlHdr)
                If colnHdr("InsGrpID") = "" OrElse colnHdr("InsGrpID") = "0" Then colnHdr("InsGrpID") = strGrpID
                Dim strHdrPKID As String = FnInsertRow(strUnqID, "INT_tInstLdgrHdr", colnHdr)
                For Each xmlDet As XmlNode In xmlHdr.ParentNode.SelectNodes("DetailLdgr")
                    Dim colnDet As LdgrRow = FnToColn(xmlDet)
                    colnDet("HdrPKID") = strHdrPKID
                    colnDet("InsGrpID") = colnHdr("InsGrpID")
                    FnInsertRow(strUnqID, "INT_tInstLdgrDet", colnDet)
                Next
            Next

            Dim strVchNo As String = "0"
            For Each xmlFAS As XmlNode In lstFAS
                Dim colnFAS As LdgrRow = FnToColn(xmlFAS)
                If colnFAS("VchNo") = "" Then
                    If strVchNo = "0" Then strVchNo = FnNewSeq(strUnqID, "VCHNO", colnFAS("OprtngBrID"))
                    colnFAS("VchNo") = strVchNo
                End If
                colnFAS("InsGrpID") = strGrpID
                FnInsertRow(strUnqID, "FAS_tTxnDetails", colnFAS)
            Next

            For Each xmlScr As XmlNode In FnLoad("<SCR>" & FnNoDecl(strScrTxnXml) & "</SCR>").SelectNodes("//ITEMDET")
                Dim colnScr As LdgrRow = FnToColn(xmlScr)
                colnScr("MnuID") = strMnuID
                colnScr("TxnSrc") = strTxnSrc
                colnScr("TxnAmt") = strTxnAmt
                FnInsertRow(strUnqID, "INT_tLdgrScrTxn", colnScr)
            Next
            Return New String() {"-1", strGrpID, strVchNo, "", strErrMsg}
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Posts the ledger entry of a screen whose XML holds the header as table
    ''' &lt;strLdgr&gt;_tInstLdgrHdr (e.g. INT_tInstLdgrHdr) and its back-office rows as BOXML in
    ''' TBLCONTROL, which become the detail rows. A header InsGrpID of 0 or "" takes a new group.
    ''' "0" and "0" where the XML holds no header.
    ''' </summary>
    Public Function FnInsertInstLdgrEntry(ByVal strUnqID As String, ByVal strXml As String, ByVal strLdgr As String, Optional ByVal strPurpose As String = "", Optional ByVal blnAllowOverride As Boolean = False) As String()
        Return FnPostScrLdgr(strUnqID, strXml, strLdgr, False)
    End Function

    ''' <summary>Replaces the entry of the header's group with the one in the screen XML, as FnInsertInstLdgrEntry writes it; "0" and "0" where the group is not stored.</summary>
    Public Function FnUpdateInstLdgrEntry(ByVal strUnqID As String, ByVal strXml As String, ByVal strLdgr As String, Optional ByVal strPurpose As String = "", Optional ByVal blnAllowOverride As Boolean = False) As String()
        Return FnPostScrLdgr(strUnqID, strXml, strLdgr, True)
    End Function

    ''' <summary>
    ''' Approves the entry of the header's group and branch in the screen XML (Approve "Y", with the
    ''' event user and time as approver); "0" and "0" where no such entry is kept.
    ''' </summary>
    Public Function FnApproveInstLdgrEntry(ByVal strUnqID As String, ByVal strXml As String, ByVal strLdgr As String, Optional ByVal strPurpose As String = "", Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, strErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg)
            If Not ds.Tables.Contains(strLdgr & "_tInstLdgrHdr") OrElse ds.Tables(strLdgr & "_tInstLdgrHdr").Rows.Count = 0 Then Return New String() {"0", "0", "0", "", strErrMsg}
            Dim drHdr As DataRow = ds.Tables(strLdgr & "_tInstLdgrHdr").Rows(0)
            Dim intRows As Integer = objDA.FuncExecNonQuery(strUnqID, "UPDATE INT_tInstLdgrHdr SET Approve = 'Y', LstApprvdBy = @p3, LstApprvdDt = @p4 WHERE InsGrpID = @p0 AND BrID = @p1 AND Ldgr = @p2", CStr(drHdr("InsGrpID")), CStr(drHdr("BrID")), strLdgr, objGen.FnRtnEntColValue(ColnEntVar, "evUsrId"), objGen.FnRtnEntColValue(ColnEntVar, "evDateTime"))
            If intRows = 0 Then Return New String() {"0", "0", "0", "", strErrMsg}
            Return New String() {"-1", CStr(drHdr("InsGrpID")), "0", "", strErrMsg}
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Deletes the entry of a group in a branch on a business date, and with strWithDet "Y" its
    ''' detail rows too: "-1", or "0" with the message code V017 where there is none.
    ''' </summary>
    Public Function FnDeleteInstLdgrEntry(ByVal strUnqID As String, ByVal strBrID As String, ByVal strBusnDt As String, ByVal strInsGrpID As String, ByVal strLdgr As String, Optional ByVal strWithDet As String = "Y") As String()
        Try
            If strWithDet = "Y" Then
                objDA.FuncExecNonQuery(strUnqID, "DELETE FROM INT_tInstLdgrDet WHERE HdrPKID IN (SELECT PKID FROM INT_tInstLdgrHdr WHERE BrID = @p0 AND BusnsDt = @p1 AND InsGrpID = @p2 AND Ldgr = @p3)", strBrID, strBusnDt, strInsGrpID, strLdgr)
            End If
            Dim intRows As Integer = objDA.FuncExecNonQuery(strUnqID, "DELETE FROM INT_tInstLdgrHdr WHERE BrID = @p0 AND BusnsDt = @p1 AND InsGrpID = @p2 AND Ldgr = @p3", strBrID, strBusnDt, strInsGrpID, strLdgr)
            If intRows = 0 Then Return New String() {"0", "V017"}
            Return New String() {"-1", ""}
        Catch
            Throw
        End Try
    End Function

    Private Function FnPostScrLdgr(ByVal strUnqID As String, ByVal strXml As String, ByVal strLdgr As String, ByVal blnReplace As Boolean) As String()
        Try
            Dim ColnEntVar() As Collection = Nothing, ds As DataSet = Nothing, strErrMsg As String = ""
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg)
            Dim strTbl As String = strLdgr & "_tInstLdgrHdr"
            If Not ds.Tables.Contains(strTbl) OrElse ds.Tables(strTbl).Rows.Count = 0 Then Return New String() {"0", "0", "0", "", strErrMsg}
            Dim colnHdr As LdgrRow = FnToColn(ds.Tables(strTbl).Rows(0))
            If colnHdr("Ldgr") = "" Then colnHdr("Ldgr") = strLdgr
            If colnHdr("BusnsDt") = "" Then colnHdr("BusnsDt") = colnHdr("BusnDt")
            If colnHdr("CrtdBy") = "" Then colnHdr("CrtdBy") = objGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            If colnHdr("CrtdDt") = "" Then colnHdr("CrtdDt") = objGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            If blnReplace AndAlso FnDeleteInstLdgrEntry(strUnqID, colnHdr("BrID"), colnHdr("BusnsDt"), colnHdr("InsGrpID"), colnHdr("Ldgr"), "Y")(0) <> "-1" Then Return New String() {"0", "0", "0", "", strErrMsg}
            If colnHdr("InsGrpID") = "" OrElse colnHdr("InsGrpID") = "0" Then colnHdr("InsGrpID") = FnNewSeq(strUnqID, "IGRP", colnHdr("BrID"))
            Dim strHdrPKID As String = FnInsertRow(strUnqID, "INT_tInstLdgrHdr", colnHdr)
            If ds.Tables.Contains("TBLCONTROL") AndAlso ds.Tables("TBLCONTROL").Columns.Contains("BOXML") AndAlso ds.Tables("TBLCONTROL").Rows.Count > 0 Then
                Dim dsBO As DataSet = objStrManip.FnXMLToDS(CStr(ds.Tables("TBLCONTROL").Rows(0)("BOXML")))
                If dsBO.Tables.Count > 0 Then
                    For Each drBO As DataRow In dsBO.Tables(0).Rows
                        Dim colnDet As LdgrRow = FnToColn(drBO)
                        colnDet("HdrPKID") = strHdrPKID
                        colnDet("InsGrpID") = colnHdr("InsGrpID")
                        colnDet("Ldgr") = colnHdr("Ldgr")
                        FnInsertRow(strUnqID, "INT_tInstLdgrDet", colnDet)
                    Next
                End If
            End If
            Return New String() {"-1", colnHdr("InsGrpID"), "0", "", strErrMsg}
        Catch
            Throw
        End Try
    End Function

    ''' <summary>Takes the next value of a sequence in a branch (the first is 1).</summary>
    Private Function FnNewSeq(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String) As String
        Return objBnkSys.FuncSetTxnID(strUnqID, strPurpose, strBrID, objBnkSys.FuncGetTxnID(strUnqID, strPurpose, strBrID, "")(1), "")(1)
    End Function

    ''' <summary>Writes the values whose names are columns of the table ("" as NULL); answers the new row's PKID.</summary>
    Private Function FnInsertRow(ByVal strUnqID As String, ByVal strTable As String, ByVal colnVal As Dictionary(Of String, String)) As String
        Dim lstCols As List(Of String)
        SyncLock ColnTblCols
            If Not ColnTblCols.TryGetValue(strTable, lstCols) Then
                lstCols = New List(Of String)
                For Each drCol As DataRow In objDA.FuncExecDataset(strUnqID, "SHOW COLUMNS FROM " & strTable).Tables(0).Rows
                    If drCol("Extra") <> "auto_increment" Then lstCols.Add(drCol("Field"))
                Next
                ColnTblCols(strTable) = lstCols
            End If
        End SyncLock
        Dim lstNames As New List(Of String), lstVals As New List(Of Object)
        For Each strCol As String In lstCols
            If colnVal.ContainsKey(strCol) Then
                lstNames.Add(strCol)
                lstVals.Add(If(colnVal(strCol) = "", Nothing, colnVal(strCol)))
            End If
        Next
        Dim arrParams(lstNames.Count - 1) As String
        For IT As Integer = 0 To lstNames.Count - 1
            arrParams(IT) = "@p" & IT
        Next
        Return objDA.FuncExecScalar(strUnqID, "INSERT INTO " & strTable & " (`" & String.Join("`, `", lstNames) & "`) VALUES (" & String.Join(", ", arrParams) & "); SELECT LAST_INSERT_ID()", lstVals.ToArray())
    End Function

    ''' <summary>A message in the ERRMSG part and the "0" answer.</summary>
    Private Function FnFail(ByVal strErrMsg As String, ByVal strMsgID As String, ByVal strLang As String, ByVal strParam As String) As String()
        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, strMsgID, "VALIDATION", WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strParam, objStrManip.FNReadResource(strMsgID, strLang, "MSG")))
        Return New String() {"0", strErrMsg, "0", "", strErrMsg}
    End Function

    ''' <summary>The values of a row by name, whatever their case; a missing name reads as "".</summary>
    Private Function FnToColn(ByVal xmlRow As XmlNode) As LdgrRow
        Dim colnVal As New LdgrRow
        For Each xmlAttr As XmlAttribute In xmlRow.Attributes
            colnVal(xmlAttr.Name) = xmlAttr.Value
        Next
        Return colnVal
    End Function

    Private Function FnToColn(ByVal drRow As DataRow) As LdgrRow
        Dim colnVal As New LdgrRow
        For Each dcCol As DataColumn In drRow.Table.Columns
            colnVal(dcCol.ColumnName) = If(IsDBNull(drRow(dcCol)), "", CStr(drRow(dcCol)))
        Next
        Return colnVal
    End Function

    Private Class LdgrRow
        Inherits Dictionary(Of String, String)
        Public Sub New()
            MyBase.New(StringComparer.OrdinalIgnoreCase)
        End Sub
        Default Public Shadows Property Item(ByVal strName As String) As String
            Get
                Dim strVal As String = Nothing
                Return If(TryGetValue(strName, strVal), strVal, "")
            End Get
            Set(ByVal value As String)
                MyBase.Item(strName) = value
            End Set
        End Property
    End Class

    Private Function FnAttr(ByVal xmlRow As XmlNode, ByVal strName As String) As String
        Dim xmlAttr As XmlAttribute = xmlRow.Attributes(strName)
        Return If(xmlAttr Is Nothing, "", xmlAttr.Value)
    End Function

    Private Function FnNoDecl(ByVal strXml As String) As String
        Return Text.RegularExpressions.Regex.Replace(If(strXml, ""), "<\?xml[^>]*\?>", "")
    End Function

    Private Function FnLoad(ByVal strXml As String) As XmlDocument
        Dim xmlDoc As New XmlDocument
        xmlDoc.LoadXml(FnNoDecl(strXml))
        Return xmlDoc
    End Function
End Class
