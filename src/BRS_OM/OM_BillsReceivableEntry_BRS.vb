' Server-side handler for a bills-receivable entry screen. Each public entry point parses the
' request XML into the shared dataset dsOM and the entity collection ColnEntVar, reads the event
' values (screen, user, menu, timestamp, language, branch) and dispatches on the operation tag.
' FnFetchFrmDB prepares new records and routes the fetch tags through FnView. FnSetToDB sends
' confirm, approve and reject tags to FnConfirm and draft tags to FnSetDraft, and FnDeleteFrmDB
' asks for confirmation before it deletes. Writes run in a transaction on a connection named from
' menu, user and timestamp, and commit only when the status code is "-1". Results are string
' arrays whose element 0 is that status and element 1 the screen XML with messages appended.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN
Imports WELNONO.BRS_BL
Imports WELNONO.BRS_DAL
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTCompScreens
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft
Imports System.DateTime
Imports WELNONO.BRValidation


Namespace BRS_OM
Public Class OM_BillsReceivableEntry_BRS
    ''' <summary>
    ''' Working copy of the screen data. Every entry point re-parses it from the request, and the
    ''' fetch paths replace it with stored data. Whatever it holds when FuncSetXMLString runs is
    ''' what the screen receives back.
    ''' </summary>
    Dim dsOM As DataSet
    ''' <summary>
    ''' Entity collections filled by each FuncGetXMLString parse. The ev* request values are read
    ''' from them with FnRtnEntColValue, and the fetch paths write record status back into them with
    ''' FnChngEntColValues.
    ''' </summary>
    Dim ColnEntVar() As Collection ' Entity model Collections
    Dim strLang As String
    ''' <summary>
    ''' Holds "Y" once a transaction has been begun. The Catch blocks of FnSetDetl, FnApprove,
    ''' FnReject and FnSetDraft issue a rollback only while it reads "Y". Those methods reset it to
    ''' "N" after their own commit or rollback.
    ''' </summary>
    Dim strTxnFlg As String = "N"
    ''' <summary>
    ''' The HDU_PK_ID value from TBLCONTROLDEF. FnSetDetl uses it to name the draft to delete after
    ''' a "GC" confirm. FnFetchHDU uses it to name the draft, queue entry or stored record to load.
    ''' </summary>
    Dim strKeyID As String
    ''' <summary>
    ''' Record key joined as "BrID|BRDID"; for example, branch "001" and bill "25" give "001|25".
    ''' The unauthorized-queue calls use it to find the entry for this bill.
    ''' </summary>
    Dim strScrMVal As String
    ''' <summary>
    ''' Display text joined as "InstrNo|InstrAmt|InstrDt|DrawnBnk|DrawnBr". It is stored alongside
    ''' queue and draft entries.
    ''' </summary>
    Dim strScrDispVal As String
    Dim strConn As String
    Dim StrErrMsg As String
    Dim XMLSchema As String
    Dim ScrCaptnSchema As String
    Dim strScrID As String
    Dim strUsrID As String
    Dim OprBrID As String
    Dim strOPRTN As String
    Dim strMnuID As String
    Dim strLogDt As String
    ''' <summary>
    ''' Name that ties together the connection and transaction calls on objTxn. Create, begin,
    ''' commit, rollback and close must all receive the same string for one request.
    ''' </summary>
    Dim strUnqID As String
    ''' <summary>
    ''' Bill number (BRDID), as drawn by FnGenID for a new record or as confirmed by FnSetID at
    ''' insert time.
    ''' </summary>
    Dim strBRSID As String
    Dim strLyears As String
    Dim strLMon As String
    Dim strLDay As String
    Dim strUYears As String
    Dim strUmon As String
    Dim strUday As String
    Dim strLAmt As String
    Dim strUAmt As String
    ''' <summary>
    ''' Snapshot of the dataset being saved, including the status and audit columns. FnSetDetl
    ''' serializes it into the unauthorized queue when approval is needed.
    ''' </summary>
    Dim dsUna As New DataSet
    Dim strLper As String
    Dim strUper As String
    Dim strslabdet As String
    Dim _ParentMnuId As String
    Dim _ParentScrId As String
    Dim _ParentXML As String
    Dim strOprBrID As String
    ''' <summary>
    ''' Name of the bill table. Each entry point sets it before the private helpers index
    ''' dsOM.Tables(strTName).
    ''' </summary>
    Dim strTName As String

    ''' <summary>
    ''' Collaborators created once per instance and shared by every call on it, so the
    ''' request-specific fields above are overwritten call by call.
    ''' </summary>
    Dim objBSyGen As New WELNONOGEN.clsWELNONOGEN
    Dim objDALBSy As New DAL_WELNONO.clsWELNONO
    Dim objBL As New BRS_BL.BL_BillsReceivableEntry_BRS
    Dim objDAL As New BRS_DAL.DAL_BillsReceivableEntry_BRS
    Dim objTxn As New DAComCon
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim ObjBRVal As New WELNONO.BRValidation.ClsBRValidation


    ''' <summary>
    ''' Property to set Screen Schema path
    ''' </summary>
    ''' <value>String with Screen Schema Path</value>
    ''' <returns>String with Screen Schema Path</returns>
    ''' <remarks>This Property is mandatory for calling Screen</remarks>
    Public Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal value As String)
            ' The schema path is passed to every FuncGetXMLString parse and copied onto the BL and
            ' DAL objects before validation or save. It must therefore be set before any entry
            ' point runs.
            XMLSchema = value
        End Set
    End Property

    ''' <summary>
    ''' Property to set Screen Caption Schema ( .cap) Path
    ''' </summary>
    ''' <value>String with .cap Schema Path</value>
    ''' <returns>String with .cap Schema Path</returns>
    ''' <remarks>This Property is mandatory for calling Screen</remarks>
    Public Property ScrXmlCaption() As String
        Get
            Return ScrCaptnSchema
        End Get
        Set(ByVal value As String)
            ' Besides being handed to the BL and DAL objects, FnSetDetl reads the BRDID caption
            ' from this schema to build the P010 message when the bill number changes.
            ScrCaptnSchema = value
        End Set
    End Property

    ''' <summary>
    ''' Property to set Parent Screen(If Any ) for Current Screen 
    ''' </summary>
    ''' <value>String with Parent Screen Id</value>
    ''' <returns>String with Parent Screen Id</returns>
    ''' <remarks>This Property is Used when transaction Have Sub Screen</remarks>
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property

    ''' <summary>
    ''' Property to set MenuID Of Parent Screen of Current Screen
    ''' </summary>
    ''' <value>String with Parent ScreenID menu Id</value>
    ''' <returns>String with  ParentScreenID menu Id</returns>
    ''' <remarks>This Property is Used when transaction Have Sub Screen</remarks>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            ' When this is non-empty, FnSetUnAuthorize queues an entry under this menu ahead of
            ' the screen's own entry, unless one already exists for the same record key.
            _ParentMnuId = value
        End Set
    End Property

    ''' <summary>
    ''' Property to Set Parent Screens Data
    ''' </summary>
    ''' <value>String With Parent Screen XML Data</value>
    ''' <returns>String With Parent Screen XML Data</returns>
    ''' <remarks>This Property is Used when transaction Have Sub Screen</remarks>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            ' XML stored in the parent's queue entry when FnSetUnAuthorize has to create that
            ' entry.
            _ParentXML = value
        End Set
    End Property
    ''' <summary>
    ''' Parses the request, records the event values and key strings, and opens the connection named
    ''' strUnqID, then branches on the tag. "N" validates the key fields and, on "-1", fills in a
    ''' new bill number, the deposit date and a task row. "G", "U", "V", "M" and "H" are handled by
    ''' FnView on the same connection. The Finally block closes the connection on every exit,
    ''' including an exception. Any other tag returns an array whose elements are Nothing.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try

            Dim StrMRefVal As String
            ' Three slots, 0 to 2. Only slot 0 (status) and slot 1 (screen XML) are filled by this
            ' class.
            Dim RtnValues(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strTName = "BRS_tBillsReceivDet"
            ' Row 0 of the bill table must be present; a request without it throws here, before
            ' any connection is opened.
            StrMRefVal = dsOM.Tables(strTName).Rows(0)("BrID") & "|" & dsOM.Tables(strTName).Rows(0)("BRDID")

            strScrMVal = StrMRefVal
            strScrDispVal = dsOM.Tables(strTName).Rows(0)("InstrNo") & "|" & dsOM.Tables(strTName).Rows(0)("InstrAmt") & "|" & dsOM.Tables(strTName).Rows(0)("InstrDt") & "|" & dsOM.Tables(strTName).Rows(0)("DrawnBnk") & "|" & dsOM.Tables(strTName).Rows(0)("DrawnBr")
            ' Menu, user and timestamp concatenated; for example, "M1", "U1" and "T" give "M1U1T".
            ' FnConfirm and FnSetDraft build the name in the same order, so their connections
            ' match this one.
            strUnqID = strMnuID & strUsrID & strLogDt
            strConn = objBConfg.GetCnStr

            objTxn.FuncCreateConnection(strUnqID, strConn)
            Select Case strOPRTN
                Case "N"
                    objBL.ScrXmlSchema = XMLSchema
                    objBL.ScrXmlCaption = ScrCaptnSchema
                    ' The validator's array is returned unchanged when its status is not "-1", so
                    ' its messages reach the screen without a new bill number being drawn.
                    RtnValues = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If RtnValues(0) = "-1" Then
                        ' Draws the next bill number for the row's branch. It is written through
                        ' Tables(0), while the other lines use the table name, so the bill table
                        ' must be the first table in the parsed dataset.
                        strBRSID = FnGenID(strUnqID, "BRDID", dsOM.Tables(strTName).Rows(0)("BrID"))
                        dsOM.Tables(0).Rows(0)("BRDID") = strBRSID
                        ' The deposit date defaults to the business date carried in the request's
                        ' event values.
                        dsOM.Tables("BRS_tBillsReceivDet").Rows(0)("InstrDepDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                        ' Appends a task row for the deposit-date control with enable "n", visible
                        ' "y", read-only "y", row-hide "n", clear "n" and no focus target.
                        FnTaskGroup(dsOM, "TTDInstrDepDt_TEXT", "n", "y", "y", "n", "n", "", True)
                        RtnValues(1) = ""
                        RtnValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                    End If
                Case "G", "U", "V", "M", "H"
                    ' FnView parses XMLStr again and uses the tag already stored in strOPRTN.
                    RtnValues = FnView(strUnqID, XMLStr)
            End Select
            Return RtnValues
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try


    End Function

    ''' <summary>
    ''' Records the event values that FnConfirm and FnSetDetl read from the fields, then dispatches
    ''' on the tag. No connection is opened here; FnConfirm and FnSetDraft open their own. A tag
    ''' outside both lists returns an array of Nothing elements.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim RtnValues(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strTName = "BRS_tBillsReceivDet"
            Select Case strOPRTN
                Case "NC", "MC", "A", "GC", "R"
                    RtnValues = FnConfirm(XMLStr, AllowOverride)
                Case "NF", "GF"
                    RtnValues = FnSetDraft(XMLStr)
            End Select
            Return RtnValues

        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Deletes the bill in two rounds. A call with AllowOverride False returns status "0" together
    ''' with a yes/no prompt. Only a call with AllowOverride True reaches the delete, which runs for
    ''' the tag "D" inside a transaction begun below.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal Xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim RtnValues(2) As String
            Dim StrMRefVal As String
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strTName = "BRS_tBillsReceivDet"
            ' User comes before menu here, the reverse of the other entry points. The name is
            ' still used consistently across every objTxn call in this method.
            strUnqID = strUsrID & strMnuID & strLogDt
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            ' The transaction is begun before the prompt check. The prompt return issues no commit
            ' or rollback; the Finally block still closes the connection.
            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadUncommitted)

            StrMRefVal = dsOM.Tables(strTName).Rows(0)("BrID") & "|" & dsOM.Tables(strTName).Rows(0)("BRDID")
            strScrMVal = StrMRefVal
            strScrDispVal = dsOM.Tables(strTName).Rows(0)("InstrNo") & "|" & dsOM.Tables(strTName).Rows(0)("InstrAmt") & "|" & dsOM.Tables(strTName).Rows(0)("InstrDt") & "|" & dsOM.Tables(strTName).Rows(0)("DrawnBnk") & "|" & dsOM.Tables(strTName).Rows(0)("DrawnBr")
            strTxnFlg = "Y"
            If AllowOverride = False Then
                ' Appends the P002 text, strips every closing ERRMSG tag, then adds MSGBOXSET with
                ' yes/no buttons, focus on "no" and default event "no", and closes ERRMSG again.
                ' The box settings therefore sit inside the message element.
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "Process", "Do You Want to delete", "")
                StrErrMsg = Replace(StrErrMsg, "</ERRMSG>", "")
                StrErrMsg = StrErrMsg & "<MSGBOXSET><BTNTYPE>yesno</BTNTYPE><DEFFOCUS>no</DEFFOCUS><DEFEVENT>no</DEFEVENT></MSGBOXSET></ERRMSG>"
                RtnValues(0) = "0"
                RtnValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Return RtnValues
            End If
            Select Case strOPRTN
                Case "D"
                    ' If the approved-entry check returns "-1", queued entries are removed and the
                    ' bill updated. Otherwise the send-to-edit check must return "-1" for the same
                    ' steps to run. If neither passes, V099 is appended and the non-"-1" status
                    ' causes a rollback.
                    RtnValues(0) = objDAL.FnAcctEntApprvdChk(strUnqID, dsOM.Tables(strTName).Rows(0)("BrID"), dsOM.Tables(strTName).Rows(0)("BRDID"))
                    'UnAuthorization
                    If RtnValues(0) = "-1" Then
                        ' The whole array is replaced, so its message slot comes from the queue
                        ' call.
                        RtnValues = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If RtnValues(0) = "-1" Then
                            ' The removal goes through the update procedure, passing the full
                            ' screen XML. AllowOverride can only be True at this point, and it
                            ' converts to the string "True".
                            RtnValues = objDAL.FnBRS_sBillsEntry_UPD(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg), CType(AllowOverride, String))
                            If RtnValues(0) = "-1" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                RtnValues(1) = StrErrMsg
                            Else
                                ' The DAL message becomes the error text, and the status is forced
                                ' to "0" so the block below rolls back.
                                StrErrMsg = RtnValues(1)
                                RtnValues(0) = "0"
                            End If

                        End If
                    Else
                        RtnValues(0) = objDAL.FnAcctEntSendToEditChk(strUnqID, dsOM.Tables(strTName).Rows(0)("BrID"), dsOM.Tables(strTName).Rows(0)("BRDID"))

                        If RtnValues(0) = "-1" Then
                            RtnValues = objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If RtnValues(0) = "-1" Then
                                RtnValues = objDAL.FnBRS_sBillsEntry_UPD(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg), CType(AllowOverride, String))
                                If RtnValues(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTTDepr.FNReadResource("P002", strLang, "MSG"), "")
                                Else
                                    StrErrMsg = RtnValues(1)
                                    RtnValues(0) = "0"
                                End If
                            End If
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTTDepr.FNReadResource("V099", strLang, "MSG"), "")
                        End If
                    End If

                    ' Commits only on "-1". Every other status, including the V099 path, rolls
                    ' back.
                    If RtnValues(0) = "-1" Then
                        objTxn.FuncCommitTransaction(strUnqID)
                    Else
                        objTxn.FuncRollbackTransaction(strUnqID)
                    End If

            End Select
            ' Rebuilds the screen XML from dsOM with all messages appended. Slot 0 keeps whatever
            ' status the branch above left.
            RtnValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return RtnValues
        Catch ex As Exception
            ' Any exception rolls back before being rethrown; the Finally block then closes the
            ' connection.
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw

        Finally
            objTxn.FuncCloseConnection(strUnqID)

        End Try
    End Function

    ''' <summary>
    ''' The connection for the lookups is named from this request, as in the other calls.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Dim RtnValues(2) As String, StrError1(2) As String, dtBusinessDate As DateTime, dtChqDepdt As DateTime
        Dim dr As DataRow
        Dim dsgetnames As DataSet
        Dim dsgetvalue As DataSet

        Try

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            ' For the TXTAcctID control, on any event, the display-name columns are filled from
            ' two lookups. The connection opened here is closed by the inner Finally block.
            If Ctrl = "TXTAcctID" Then
                strUnqID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId") & objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId") & objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUnqID, strConn)
                Try

                    Dim BrId, OprtnID, AcctID As String

                    ' Branch, operation and account come from row 0 of the link table. The lookup
                    ' returns BrName, OprtnName and CusName, which fill the D-prefixed columns. An
                    ' empty lookup result throws at Rows(0).
                    dr = dsOM.Tables("BRS_tInstrAcctLink").Rows(0)
                    BrId = dr("BRID_BRS_tInstrAcctLink")

                    OprtnID = dr("OprtnID")
                    AcctID = dr("AcctID")

                    dsgetnames = objDAL.FnBRS_sGetOprCusName(strUnqID, BrId, OprtnID, AcctID)

                    dr("DBRID_BRS_tInstrAcctLink") = dsgetnames.Tables(0).Rows(0)("BrName")
                    dr("DOprtnID") = dsgetnames.Tables(0).Rows(0)("OprtnName")
                    dr("DAcctID") = dsgetnames.Tables(0).Rows(0)("CusName")
                    dr = dsOM.Tables("BRS_tBillsReceivDet").Rows(0)

                    Dim DBRSAcctID, DDrawnBnk, BRSPrdId As String

                    ' The second lookup is keyed on the bill row's branch, product, account and
                    ' drawn bank. It supplies the branch name, product description, account name
                    ' and bank name.
                    BrId = dr("BrID")
                    BRSPrdId = dr("BRSPrdId")
                    DBRSAcctID = dr("BRSAcctID")
                    DDrawnBnk = dr("DrawnBnk")

                    dsgetvalue = objDAL.FnBRS_sRecEntryDetls(strUnqID, BrId, BRSPrdId, DBRSAcctID, DDrawnBnk)

                    dr("DBrID") = dsgetvalue.Tables(0).Rows(0)("BrName")
                    dr("DBRSPrdId") = dsgetvalue.Tables(0).Rows(0)("BRSPrdDesc")
                    dr("DBRSAcctID") = dsgetvalue.Tables(0).Rows(0)("BRSAcctName")
                    dr("DDrawnBnk") = dsgetvalue.Tables(0).Rows(0)("BankName")

                Catch ex As Exception
                    Throw
                Finally
                    ' Closes the lookup connection. The outer Finally block closes the same name
                    ' again, and it also runs for controls where no connection was opened.
                    objTxn.FuncCloseConnection(strUnqID)
                    dr = Nothing
                    dsgetnames = Nothing
                    dsgetvalue = Nothing

                End Try

            End If

            ' On TextChanged only, the deposit date is checked against the business date. DateDiff
            ' with Month counts month boundaries crossed, not whole months. A deposit on 31 Jan
            ' with business date 1 Aug gives 7, which is greater than 6, so V661 is raised. 1 Jan
            ' against 31 Jul gives 6 and passes.
            If Ctrl = "TXTAcctID" And EventName = "TextChanged" Then

                ' The event value is a string converted implicitly to DateTime, so it must parse
                ' in the server's current culture or the call throws.
                dtBusinessDate = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                dtChqDepdt = dsOM.Tables("BRS_tBillsReceivDet").Rows(0)("InstrDepDt")

                If DateDiff(DateInterval.Month, dtChqDepdt, dtBusinessDate) > 6 Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V661", "Process", objTTDepr.FNReadResource("V661", strLang, "MSG"), "")
                    ' Status "0" blocks the event. Slot 1 is filled with the XML that carries
                    ' V661.
                    StrError1(0) = "0"
                    StrError1(1) = StrErrMsg
                    StrError1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    objTxn.FuncCloseConnection(strUnqID)
                    Return StrError1

                End If


            End If
            ' Status "-1" lets the event through, with the refreshed display names in the XML.
            StrError1(0) = "-1"
            StrError1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Return StrError1

        Catch
            Throw

        Finally
            objTxn.FuncCloseConnection(strUnqID)

        End Try
    End Function

    ''' <summary>
    ''' Seeds a blank screen. The login branch goes into the control table, the bill row and the
    ''' link row, and the business date becomes both BusDt and the default deposit date. A read-only
    ''' task row is added for the deposit-date control. No connection is opened, and every call that
    ''' does not throw returns "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try

            Dim RtnValues(2) As String
            ' dsOM is reset before the parse, so data held from an earlier request on this
            ' instance is not the starting point.
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsOM.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            dsOM.Tables("TBLCONTROL").Rows(0)("BusDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsOM.Tables("BRS_tBillsReceivDet").Rows(0)("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            dsOM.Tables("BRS_tInstrAcctLink").Rows(0)("BRID_BRS_tInstrAcctLink") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            dsOM.Tables("BRS_tBillsReceivDet").Rows(0)("InstrDepDt") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            FnTaskGroup(dsOM, "TTDInstrDepDt_TEXT", "n", "y", "y", "n", "n", "", True)
            RtnValues(0) = "-1"
            RtnValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Return RtnValues

        Catch
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Returns list items for the given purpose as dataset XML from objDALBSy, passing empty filter
    ''' and mapping collections. strUnqID is built from the request in the usual order, but this
    ''' method opens no connection itself.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String


        Try
            dsOM = New DataSet
            Dim ColFltr As New Collection
            Dim ColDSMap As New Collection
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")

            strUnqID = strMnuID & strUsrID & strLogDt


            objDALBSy.FuncInitComp()
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, ColFltr, ColDSMap)
            FnRtnListItem = objTTDepr.FnDSToXML(dsOM)
        Catch
            Throw
        End Try


    End Function

    ''' <summary>
    ''' Writes one row of TBLOMTASK for the control CtlID. Without IsNewDataRow, the last row is
    ''' overwritten; with zero rows, the index is -1 and the call throws. With IsNewDataRow and two
    ''' rows, iCurrRow becomes 2 and a third row is added and filled. The function declares no
    ''' return type and returns Nothing.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim iCurrRow As Integer
            iCurrRow = dsTask.Tables("TBLOMTASK").Rows.Count - 1

            If IsNewDataRow = True Then
                iCurrRow = iCurrRow + 1 'LEAVE THIS CHANGES, THESE ARE HERE BECOZ OF 4.O SERVER SIDE CODING
                If dsTask.Tables("TBLOMTASK").Rows.Count <= iCurrRow Then
                    Dim drNew As DataRow = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(drNew)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(iCurrRow)("CTLID") = CtlID

            ' A Char left at its default is Chr(0), which writes "". Any other character is stored
            ' as passed, so "n" and "y" stay lowercase.
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iCurrRow)("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(iCurrRow)("ENABLE") = ""
            End If
            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iCurrRow)("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(iCurrRow)("VISIBLE") = ""
            End If
            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iCurrRow)("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(iCurrRow)("READONLY") = ""
            End If
            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iCurrRow)("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(iCurrRow)("ROWHIDE") = ""
            End If
            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iCurrRow)("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(iCurrRow)("CLEARCTL") = ""
            End If

            ' In Visual Basic string comparison, Nothing equals "", so both Nothing and "" write
            ' an empty focus target.
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iCurrRow)("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(iCurrRow)("FOCUSTOCTRL") = ""
            End If
        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Opens the connection for the confirm tags. "NC", "MC" and "GC" run record validation, and
    ''' any status other than "0" passes on to FnSetDetl. "A" goes to FnApprove and "R" to FnReject.
    ''' strOPRTN, strMnuID, strUsrID and strLogDt must already be set by FnSetToDB. The Finally
    ''' block closes the connection.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()

        Try
            Dim RtnValues(2) As String
            strConn = objBConfg.GetCnStr
            strUnqID = strMnuID & strUsrID & strLogDt
            objTxn.FuncCreateConnection(strUnqID, strConn)
            If strOPRTN = "NC" Or strOPRTN = "MC" Or strOPRTN = "GC" Then
                objBL.ScrXmlSchema = XMLSchema
                objBL.ScrXmlCaption = ScrXmlCaption
                RtnValues = objBL.FnRecordValdtion(strUnqID, XMLStr)
                ' Any status other than "0" counts as passing, not only "-1".
                If RtnValues(0) <> "0" Then
                    RtnValues = FnSetDetl(strUnqID, XMLStr, AllowOverride)
                End If
            ElseIf strOPRTN = "A" Then

                RtnValues = FnApprove(strUnqID, XMLStr, AllowOverride)
            ElseIf strOPRTN = "R" Then
                RtnValues = FnReject(strUnqID, XMLStr, AllowOverride)
            End If
            Return RtnValues
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' Saves the bill. The request is parsed again and copied into dsTxnPbPrc, which receives the
    ''' status and audit columns and is what gets written, so dsOM returns to the screen without
    ''' them. "NC"/"GC" insert and "MC" updates, inside one transaction. When approval is required,
    ''' the copy is then queued through FnSetUnAuthorize. The transaction commits on "-1" and rolls
    ''' back otherwise.
    ''' </summary>
    Private Function FnSetDetl(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()

        Dim strMRefVal As String
        Dim dsTxnPbPrc As New DataSet
        Dim RtnValues(2) As String
        Dim FetchArray(2) As String
        Dim ConfirmArray(2) As String
        Dim strMsgID As String

        Try
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' HDU_PK_ID is converted implicitly to String, so a DBNull value there throws.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

            dsTxnPbPrc = dsOM.Copy()
            objDAL.ScrXmlSchema = XMLSchema
            objDAL.ScrXmlCaption = ScrXmlCaption
            objBL.ScrXmlSchema = XMLSchema
            objBL.ScrXmlCaption = ScrXmlCaption

            If strOPRTN = "NC" Or strOPRTN = "GC" Then


                ' A "0" from the approval check auto-approves: approver "Auto", approval time,
                ' approve "Y". Any other value leaves the record pending, with approve "N" and
                ' send-to-edit "Y". The pending branch passes "" for REJECT, which adds the column
                ' but leaves it DBNull.
                ConfirmArray = objUnAuth.FnChkApprv(strUnqID, strMnuID)

                If ConfirmArray(0) = "0" Then
                    Call FnAssignToDS(dsTxnPbPrc, "LSTAPPRVDBY", "Auto")
                    Call FnAssignToDS(dsTxnPbPrc, "LSTAPPRVDDT", strLogDt)
                    Call FnAssignToDS(dsTxnPbPrc, "APPROVE", "Y")
                    Call FnAssignToDS(dsTxnPbPrc, "REJECT", "N")
                    Call FnAssignToDS(dsTxnPbPrc, "SENDTOEDIT", "N")
                    dsUna = dsTxnPbPrc.Copy
                Else
                    Call FnAssignToDS(dsTxnPbPrc, "LSTAPPRVDBY", "")
                    Call FnAssignToDS(dsTxnPbPrc, "LSTAPPRVDDT", "")
                    Call FnAssignToDS(dsTxnPbPrc, "APPROVE", "N")
                    Call FnAssignToDS(dsTxnPbPrc, "REJECT", "")
                    Call FnAssignToDS(dsTxnPbPrc, "SENDTOEDIT", "Y")
                    dsUna = dsTxnPbPrc.Copy
                End If
                Call FnAssignToDS(dsTxnPbPrc, "CRTDBY", strUsrID)
                Call FnAssignToDS(dsTxnPbPrc, "CRTDDT", strLogDt)
                ' The transaction starts only after the status columns are set. The sequence check
                ' and the insert below both run under the same connection name.
                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadUncommitted)
                strTxnFlg = "Y"


                strBRSID = dsOM.Tables(strTName).Rows(0)("BRDID")
                ' FnSetID checks the screen's bill number against the sequence. If the screen held
                ' "25" and the sequence reports a change with value "26", dsOM takes "26" and a
                ' P010 message names the BRDID caption and the new number.
                strBRSID = FnSetID(strUnqID, strBRSID, "BRDID", dsOM.Tables(strTName).Rows(0)("BrID"))
                If dsOM.Tables(strTName).Rows(0)("BRDID") <> strBRSID Then
                    dsOM.Tables(strTName).Rows(0)("BRDID") = strBRSID
                    strMsgID = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrCaptnSchema, strTName, "BRDID")
                    ' The caption is joined with itself as "caption|caption" and then applied as
                    ' parameters to the P010 resource text.
                    strMsgID &= "|" & strMsgID
                    strMsgID = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strMsgID, objTTDepr.FNReadResource("P010", strLang, "MSG"))
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", strMsgID & " : " & strBRSID, "")
                End If
                ' The copy was taken before the number was settled, so the final number must be
                ' written into it separately.
                dsTxnPbPrc.Tables(strTName).Rows(0)("BRDID") = strBRSID
                strMRefVal = dsOM.Tables(strTName).Rows(0)("BrID") & "|" & dsOM.Tables(strTName).Rows(0)("BRDID")
                strScrMVal = strMRefVal
                strScrDispVal = dsOM.Tables(strTName).Rows(0)("InstrNo") & "|" & dsOM.Tables(strTName).Rows(0)("InstrAmt") & "|" & dsOM.Tables(strTName).Rows(0)("InstrDt") & "|" & dsOM.Tables(strTName).Rows(0)("DrawnBnk") & "|" & dsOM.Tables(strTName).Rows(0)("DrawnBr")
                ' The insert receives the copy with its status and audit columns. The DAL's
                ' message slot then replaces the error text.
                FetchArray = objDAL.FnBRS_sBillsEntry_Ins(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsTxnPbPrc, StrErrMsg), CType(AllowOverride, String))
                StrErrMsg = FetchArray(1)
                dsUna = dsTxnPbPrc.Copy
                ' After a successful "GC" confirm, the draft named by HDU_PK_ID is deleted. If
                ' that delete returns "0", P027 is appended and the status stays "0", so the
                ' insert is rolled back as well.
                If strOPRTN = "GC" And FetchArray(0) = "-1" Then
                    FetchArray = objDrafts.FnDeleteDraft(strUnqID, strKeyID)
                    If FetchArray(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Error", objTTDepr.FNReadResource("P027", strLang, "MSG"), "")
                    Else
                        FetchArray(1) = StrErrMsg
                    End If
                End If

            ElseIf strOPRTN = "MC" Then

                ' For "MC" the bill number is taken from the screen and not checked against the
                ' sequence.
                strMRefVal = dsOM.Tables(strTName).Rows(0)("BrID") & "|" & dsOM.Tables(strTName).Rows(0)("BRDID")
                strScrMVal = strMRefVal
                strScrDispVal = dsOM.Tables(strTName).Rows(0)("InstrNo") & "|" & dsOM.Tables(strTName).Rows(0)("InstrAmt") & "|" & dsOM.Tables(strTName).Rows(0)("InstrDt") & "|" & dsOM.Tables(strTName).Rows(0)("DrawnBnk") & "|" & dsOM.Tables(strTName).Rows(0)("DrawnBr")
                ' This snapshot is taken before the status columns are added. For "MC", then, the
                ' queued XML carries the screen data as parsed.
                dsUna = dsTxnPbPrc.Copy

                ' Auto-approval sets approve "Y", send-to-edit "N" and reject "N". The pending
                ' branch sets send-to-edit "Y" and reject "N" but adds no APPROVE column. Both
                ' branches stamp the modifier and the time.
                ConfirmArray = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If ConfirmArray(0) = "0" Then
                    Call FnAssignToDS(dsTxnPbPrc, "APPROVE", "Y")
                    Call FnAssignToDS(dsTxnPbPrc, "SENDTOEDIT", "N")
                    Call FnAssignToDS(dsTxnPbPrc, "REJECT", "N")
                    Call FnAssignToDS(dsTxnPbPrc, "LSTMODDT", strLogDt)
                    Call FnAssignToDS(dsTxnPbPrc, "LSTMODBY", strUsrID)
                Else
                    Call FnAssignToDS(dsTxnPbPrc, "SENDTOEDIT", "Y")
                    Call FnAssignToDS(dsTxnPbPrc, "REJECT", "N")
                    Call FnAssignToDS(dsTxnPbPrc, "LSTMODDT", strLogDt)
                    Call FnAssignToDS(dsTxnPbPrc, "LSTMODBY", strUsrID)
                End If

                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadUncommitted)
                strTxnFlg = "Y"
                FetchArray = objDAL.FnBRS_sBillsEntry_UPD(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsTxnPbPrc, StrErrMsg), CType(AllowOverride, String))
                If FetchArray(0) = "-1" Then
                    StrErrMsg = FetchArray(1)

                Else
                    StrErrMsg = FetchArray(1)

                End If

            End If

            ' After a successful write, the approval check runs again. "-1" means the record must
            ' be queued; any other answer is treated as success without queueing.
            If FetchArray(0) = "-1" Then
                FetchArray = objUnAuth.FnChkApprv(strUnqID, strMnuID)
                If FetchArray(0) = "-1" Then

                    ' The queue receives the snapshot serialized as XML, together with the branch
                    ' from evBrID.
                    FetchArray = FnSetUnAuthorize(objTTDepr.FnDSToXML(dsUna), strUnqID, strOPRTN, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID"), strLogDt, strUsrID)

                    ' A failed queue write adds E002 and leaves "0", so the bill write is rolled
                    ' back with it.
                    If FetchArray(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E002", "Error", objTTDepr.FNReadResource("E002", strLang, "MSG"), "")
                    End If
                Else
                    FetchArray(0) = "-1"
                End If
            End If

            ' Both outcomes return the dsOM XML, which carries the possibly renumbered bill and
            ' the messages.
            If FetchArray(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                strTxnFlg = "N"
                RtnValues(0) = "-1"
                RtnValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                strTxnFlg = "N"
                RtnValues(0) = "0"
                RtnValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return RtnValues

        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Approves a queued change inside a transaction. On code "1" from the queue, the queued data
    ''' is merged with the queue row's other columns and marked approved. The bill is updated, and
    ''' the queue entry is then deleted, which yields P003. Other codes map to fixed messages. The
    ''' transaction commits only when the final code is "-1".
    ''' </summary>
    Private Function FnApprove(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()

        Dim ApprvRefVal As String
        Dim dstemp, dsTD As New Data.DataSet
        Dim dsTd1 As New Data.DataSet
        Dim count As Integer
        Dim RtnValues(2) As String
        Dim UnAuthArrays(2) As String
        Dim strMsgId As String

        Try
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The parameter is rebuilt in the same menu, user, timestamp order that FnConfirm
            ' used, so the name still matches the open connection.
            strUnqID = strMnuID & strUsrID & strLogDt
            ApprvRefVal = dsOM.Tables(strTName).Rows(0)("BrID") & "|" & dsOM.Tables(strTName).Rows(0)("BRDID")
            strScrMVal = ApprvRefVal
            strScrDispVal = dsOM.Tables(strTName).Rows(0)("InstrNo") & "|" & dsOM.Tables(strTName).Rows(0)("InstrAmt") & "|" & dsOM.Tables(strTName).Rows(0)("InstrDt") & "|" & dsOM.Tables(strTName).Rows(0)("DrawnBnk") & "|" & dsOM.Tables(strTName).Rows(0)("DrawnBr")
            With objUnAuth

                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadUncommitted)
                strTxnFlg = "Y"

                ' The queue returns "1" with the queued row as XML, or one of the codes 2 to 5
                ' handled below.
                UnAuthArrays = .FnApprove(strUnqID, strMnuID, strScrMVal, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"), strUsrID, strLogDt)
                If UnAuthArrays(0) = "1" Then

                    dstemp = objTTDepr.FnXMLToDS(UnAuthArrays(1))

                    ' Cell 0 of the queue row holds the saved screen dataset XML. dsOM is replaced
                    ' with it, so the returned screen shows the approved data.
                    dsTd1 = objTTDepr.FnXMLToDS(dstemp.Tables(0).Rows(0).Item(0))
                    dsOM = dsTd1.Copy
                    dsTD = dsTd1.Copy

                    ' Starts at column 1 because column 0 is the dataset XML. For a row with
                    ' columns [data, A, B], A and B are added to every row of dsTD. A DBNull cell
                    ' throws at the String conversion.
                    For count = 1 To dstemp.Tables(0).Columns.Count - 1

                        Call FnAssignToDS(dsTD, dstemp.Tables(0).Columns(count).ToString, CType(dstemp.Tables(0).Rows(0).Item(count), String))

                    Next
                    ' Columns.Contains ignores case, so this also finds an APPROVE column carried
                    ' over from the queue row. SENDTOEDIT is taken to exist whenever Approve does.
                    If dsTD.Tables(0).Columns.Contains("Approve") = False Then
                        Call FnAssignToDS(dsTD, "APPROVE", "Y")
                        Call FnAssignToDS(dsTD, "SENDTOEDIT", "N")

                    Else
                        dsTD.Tables(0).Rows(0).Item("Approve") = "Y"
                        dsTD.Tables(0).Rows(0).Item("SENDTOEDIT") = "N"
                    End If
                    Call FnAssignToDS(dsTD, "REJECT", "N")

                    ' The approved data is written through the update procedure. Any failure here
                    ' or in the queue deletion selects Err014, and the transaction rolls back.
                    UnAuthArrays = objDAL.FnBRS_sBillsEntry_UPD(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsTD, StrErrMsg), CType(AllowOverride, String))
                    If UnAuthArrays(0) = "-1" Then
                        If UnAuthArrays(0) = "-1" Then
                            UnAuthArrays = objUnAuth.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"))
                            If UnAuthArrays(0) = "-1" Then
                                strMsgId = "P003"
                            Else
                                strMsgId = "Err014"
                            End If
                        Else
                            strMsgId = "Err014"
                        End If
                    Else
                        strMsgId = "Err014"
                    End If
                ElseIf UnAuthArrays(0) = "2" Then
                    strMsgId = "P014" 'Transaction already authorized, cannot approve 
                    ' The code is turned into "-1", so the transaction commits with the P014
                    ' message even though nothing was updated.
                    UnAuthArrays(0) = "-1"
                ElseIf UnAuthArrays(0) = "3" Then
                    ' Codes "3", "4" and "5" keep their value, so the transaction rolls back with
                    ' the chosen message.
                    strMsgId = "P007"
                    'Sendtoedit needs to be canceled
                ElseIf UnAuthArrays(0) = "4" Then
                    strMsgId = "V040"
                    ' rejected needs to be canceled
                ElseIf UnAuthArrays(0) = "5" Then
                    strMsgId = "P008"
                    ' No changes to be approved
                End If

            End With
            ' Exactly one message is appended, chosen by the branch above.
            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgId, "PROCESS", objTTDepr.FNReadResource(strMsgId, strLang, "MSG"), "")

            If UnAuthArrays(0) = "-1" Then
                RtnValues(0) = "-1"
                objTxn.FuncCommitTransaction(strUnqID)
                strTxnFlg = "N"
            Else
                RtnValues(0) = "0"
                objTxn.FuncRollbackTransaction(strUnqID)
                strTxnFlg = "N"
            End If
            RtnValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Return RtnValues
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Rejects a queued change inside a transaction. If the queue's reject returns anything but
    ''' "0", the bill is updated from a copy marked REJECT "Y" with the modifier and time. "-1" then
    ''' commits with P004, and any other result rolls back with Err006. The returned XML comes from
    ''' dsOM without the reject columns.
    ''' </summary>
    Private Function FnReject(ByVal strUnqID As String, ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()

        Dim ApprvRefVal As String
        Dim dsTemp1 As New DataSet
        Dim RtnValues(2) As String

        Try
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strUnqID = strMnuID & strUsrID & strLogDt
            ApprvRefVal = dsOM.Tables(strTName).Rows(0)("BrID") & "|" & dsOM.Tables(strTName).Rows(0)("BRDID")
            strScrMVal = ApprvRefVal
            strScrDispVal = dsOM.Tables(strTName).Rows(0)("InstrNo") & "|" & dsOM.Tables(strTName).Rows(0)("InstrAmt") & "|" & dsOM.Tables(strTName).Rows(0)("InstrDt") & "|" & dsOM.Tables(strTName).Rows(0)("DrawnBnk") & "|" & dsOM.Tables(strTName).Rows(0)("DrawnBr")

            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadUncommitted)
            strTxnFlg = "Y"
            ' A "0" here skips the update, so the status stays "0" and the path ends in rollback.
            RtnValues = objUnAuth.FnReject(strUnqID, strMnuID, strScrMVal, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"))
            If RtnValues(0) <> "0" Then
                dsTemp1 = dsOM.Copy
                Call FnAssignToDS(dsTemp1, "REJECT", "Y")
                Call FnAssignToDS(dsTemp1, "LSTMODDT", strLogDt)
                Call FnAssignToDS(dsTemp1, "LSTMODBY", strUsrID)
                RtnValues = objDAL.FnBRS_sBillsEntry_UPD(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsTemp1, StrErrMsg), CType(AllowOverride, String))
            End If
            If RtnValues(0) = "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTTDepr.FNReadResource("P004", strLang, "MSG"), "")
                objTxn.FuncCommitTransaction(strUnqID)
                strTxnFlg = "N"
            Else
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err006", "Error", objTTDepr.FNReadResource("Err006", strLang, "MSG"), "")
                objTxn.FuncRollbackTransaction(strUnqID)
                strTxnFlg = "N"
            End If
            RtnValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return RtnValues
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Saves the whole screen dataset as draft XML with no record validation. An empty HDU_PK_ID
    ''' inserts a new draft; any other value updates the draft with that key. P005 follows a commit,
    ''' P026 a rollback. The request's event values are read as in FnSetToDB, so it also runs on
    ''' its own.
    ''' </summary>
    Public Function FnSetDraft(ByVal Xmlstr As String) As String()

        Dim DraftKeyID As String
        Dim strMRefVal As String
        Dim DataSetContent As String
        Dim RtnValues(2) As String

        Try
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strTName = "BRS_tBillsReceivDet"
            strConn = objBConfg.GetCnStr
            strUnqID = strMnuID & strUsrID & strLogDt
            objTxn.FuncCreateConnection(strUnqID, strConn)

            ' The draft content is the dataset exactly as parsed from the request, serialized
            ' before anything else changes.
            DataSetContent = objTTDepr.FnDSToXML(dsOM)
            strMRefVal = dsOM.Tables(strTName).Rows(0)("BrID") & "|" & dsOM.Tables(strTName).Rows(0)("BRDID")
            strScrMVal = strMRefVal
            strScrDispVal = dsOM.Tables(strTName).Rows(0)("InstrNo") & "|" & dsOM.Tables(strTName).Rows(0)("InstrAmt") & "|" & dsOM.Tables(strTName).Rows(0)("InstrDt") & "|" & dsOM.Tables(strTName).Rows(0)("DrawnBnk") & "|" & dsOM.Tables(strTName).Rows(0)("DrawnBr")

            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadUncommitted)
            strTxnFlg = "Y"
            DraftKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

            With objDrafts
                If DraftKeyID = "" Then
                    ' A new draft is stored under the menu, record key, branch and display text.
                    ' An update needs only the draft key, display text, content, user and time.
                    RtnValues = .FnInsertDraft(strUnqID, strMnuID, strScrMVal, strOprBrID, strScrDispVal, DataSetContent, strUsrID, strLogDt)
                Else
                    RtnValues = .FnUpdateDraft(strUnqID, DraftKeyID, strScrDispVal, DataSetContent, strUsrID, strLogDt)
                End If
            End With

            If RtnValues(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTTDepr.FNReadResource("P005", strLang, "MSG"), "")

                RtnValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                objTxn.FuncRollbackTransaction(strUnqID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Error", objTTDepr.FNReadResource("P026", strLang, "MSG"), "")
                RtnValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If
            Return RtnValues
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' Adds ItmName as a string column on Tables(0), where it has none of that name (ignoring
    ''' case), and fills it in every row; the queued copy of a new bill already carries the status
    ''' columns. An empty ItmVal still adds the column but leaves every row DBNull, so "" and "not
    ''' set" end up stored the same way.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)

        Try
            Dim intCount As Integer
            If Not DSet.Tables(0).Columns.Contains(ItmName) Then DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))

            For intCount = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(intCount).Item(ItmName) = ItmVal.ToString
                End If
            Next
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Asks the sequence generator for the next value for the purpose and branch, and returns the
    ''' Value cell of the first row. If the reply has no table or no row, the function ends without
    ''' a Return and gives Nothing.
    ''' </summary>
    Private Function FnGenID(ByVal strUniqueID As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String

        Try
            Dim dsRtn As New DataSet
            Dim strLastID As String

            With objSeqGen
                dsRtn = objTTDepr.FnXMLToDS(.GetNextValue(strUniqueID, strPurpose, strBrID))

                If dsRtn.Tables.Count > 0 Then
                    If dsRtn.Tables(0).Rows.Count > 0 Then
                        strLastID = dsRtn.Tables(0).Rows(0)("Value")
                        Return strLastID
                    End If
                End If
            End With

        Catch
            Throw
        End Try


    End Function

    ''' <summary>
    ''' Hands the current value to the sequence generator. A Changed cell other than "0" returns the
    ''' generator's Value; otherwise the current value is kept. For example, current "25" with
    ''' Changed "1" and Value "26" returns "26". A reply without a row throws at Rows(0).
    ''' </summary>
    Private Function FnSetID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String

        Try

            Dim dsRtn As New DataSet
            Dim strRtnID As String
            dsRtn = objTTDepr.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, , strBrID))

            If dsRtn.Tables(0).Rows(0).Item("Changed") <> "0" Then
                strRtnID = dsRtn.Tables(0).Rows(0).Item("Value")
            Else
                strRtnID = strCurVal
            End If

            Return strRtnID
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Parses the request again on the connection FnFetchFrmDB opened. "V" and "M" must pass
    ''' key-field validation before FnFetchDetls runs; "G", "U" and "H" go to FnFetchHDU. Other tags
    ''' return an array of Nothing elements.
    ''' </summary>
    Private Function FnView(ByVal strUnqID As String, ByVal XMLStr As String) As String()

        Try
            Dim RtnValues(2) As String

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            Select Case strOPRTN

                Case "V", "M"
                    objBL.ScrXmlSchema = XMLSchema
                    objBL.ScrXmlCaption = ScrCaptnSchema
                    RtnValues = objBL.FnKeyFiledValdtion(strUnqID, XMLStr)
                    If RtnValues(0) = "-1" Then
                        RtnValues = FnFetchDetls(strUnqID, XMLStr)
                    End If
                Case "G", "U", "H"
                    RtnValues = FnFetchHDU(strUnqID, XMLStr)
            End Select
            Return RtnValues
        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Loads an existing bill for "V" and "M". For "M", a pending queue entry is used first if one
    ''' exists. Otherwise the stored record is read: its first table becomes the bill table, the
    ''' request's control and task tables are carried over, and the remaining rows become grid XML.
    ''' Record status is then copied into the entity values, and the final status is mapped to
    ''' messages.
    ''' </summary>
    Private Function FnFetchDetls(ByVal strUnqID As String, ByVal XMLstr As String) As String()

        Dim dtItmHdu As DataTable
        Dim dtTblHdu As DataTable
        Dim dtlist As DataTable
        Dim dsBRSMV As DataSet
        Dim strMRefVal As String
        Dim ConfirmArray(2) As String
        Dim StrArray(2) As String
        Dim RtnValues(2) As String
        Dim strAppFlg As String
        Dim strSubTxnFlg As String
        Dim dtTDU As DataTable

        Try
            Dim ds0 As New DataSet

            dtlist = New DataTable(strTName)
            dtItmHdu = New DataTable("TBLCONTROLDEF")
            dtTdu = New DataTable("TBLOMTASK")
            dtTblHdu = New DataTable("TBLCONTROL")
            Dim dsDrfData As DataSet


            With objDAL
                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strMRefVal = dsOM.Tables(strTName).Rows(0)("BrID") & "|" & dsOM.Tables(strTName).Rows(0)("BRDID")
                strScrMVal = strMRefVal
                strScrDispVal = dsOM.Tables(strTName).Rows(0)("InstrNo") & "|" & dsOM.Tables(strTName).Rows(0)("InstrAmt") & "|" & dsOM.Tables(strTName).Rows(0)("InstrDt") & "|" & dsOM.Tables(strTName).Rows(0)("DrawnBnk") & "|" & dsOM.Tables(strTName).Rows(0)("DrawnBr")
                dsDrfData = New DataSet()

                ' Copies are taken before dsOM is replaced, so the request's control and task
                ' tables survive into the rebuilt dataset.
                dtItmHdu = dsOM.Tables("TBLCONTROLDEF").Copy
                dtTdu = dsOM.Tables("TBLOMTASK").Copy
                dtTblHdu = dsOM.Tables("TBLCONTROL").Copy


                If strOPRTN = "M" Then

                    ' A queued change found for "M" is shown in place of the stored record.
                    ' FnChkRtnDS rebuilds dsOM from it and returns "-1", which skips the database
                    ' read below.
                    RtnValues = objUnAuth.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"))

                    If RtnValues(0) = "-1" Then
                        RtnValues = FnChkRtnDS(objTTDepr.FnXMLToDS(RtnValues(1), ""), XMLstr, strOPRTN)
                    End If
                End If
                ' The database read runs for "M" only when the queue lookup returned "0", and for
                ' every other tag.
                If (strOPRTN = "M" And RtnValues(0) = "0") Or strOPRTN <> "M" Then

                    If strOPRTN = "M" Then
                        ' A "0" from this check stops "M" with V038 and returns at once. The
                        ' connection is closed here, and again by FnFetchFrmDB's Finally block.
                        RtnValues = .FnchkBRSDetl(strUnqID, strOPRTN, strMnuID, dsOM.Tables(strTName).Rows(0)("BrID"), dsOM.Tables(strTName).Rows(0)("BRDID"), "")
                        If RtnValues(0) = "0" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "Process", objTTDepr.FNReadResource("V038", strLang, "MSG"), "")
                            ''IF Confirm Already Done
                            RtnValues(0) = "0"
                            RtnValues(1) = StrErrMsg
                            RtnValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                            objTxn.FuncCloseConnection(strUnqID)
                            Return RtnValues

                        End If
                    End If

                    RtnValues = .FnSELBRSDetl(strUnqID, strOPRTN, strMnuID, dsOM.Tables(strTName).Rows(0)("BrID"), dsOM.Tables(strTName).Rows(0)("BRDID"), "")
                    ' "0" means no record was found. Any other value is treated as found, and the
                    ' status is then set to "-1".
                    If RtnValues(0) <> "0" Then

                        dsBRSMV = objTTDepr.FnXMLToDS(RtnValues(1))
                        dtlist = dsBRSMV.Tables(0).Copy
                        dtlist.TableName = strTName
                        dsOM = New DataSet
                        dsOM.Tables.Add(dtlist)
                        dsOM.Tables.Add(dtItmHdu)
                        dsOM.Tables.Add(dtTdu)
                        dsOM.Tables.Add(dtTblHdu)
                        dsOM.DataSetName = "DETAIL"
                        ' The result must contain a table named "table", or Remove throws. After
                        ' removal, the first remaining table is renamed ITEMDET and written in
                        ' attribute format into the grid column.
                        dsBRSMV.Tables.Remove("table")
                        dsBRSMV.Tables(0).TableName = "ITEMDET"
                        dsOM.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsBRSMV)
                        dsOM.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID")
                        RtnValues(0) = "-1"
                        ' Status Fetch
                        strAppFlg = "Y"
                        ' These flags go to FnReturnRecStatusEnt. On paths that skip this block
                        ' they are still Nothing when that call runs.
                        strSubTxnFlg = "N"
                        Dim StatusValues As DataSet
                        StatusValues = New DataSet
                        ' SendToEdit, LstModBy and LstModDt from the status query overwrite the
                        ' record-status entity values, but only when the query returns at least
                        ' one row.
                        StrArray = objDAL.Func_BRS_sBRSRecdStat(strUnqID, dsOM.Tables("BRS_tBillsReceivDet").Rows(0)("BrID"), dsOM.Tables("BRS_tBillsReceivDet").Rows(0)("BRDID"))
                        If StrArray(0) <> "0" Then
                            StatusValues = objTTDepr.FnXMLToDS(StrArray(1))
                            If StatusValues.Tables.Count > 0 Then

                                If StatusValues.Tables(0).Rows.Count > 0 Then
                                    objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", StatusValues.Tables(0).Rows(0)("SendToEdit"))
                                    objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", StatusValues.Tables(0).Rows(0)("LstModBy"))
                                    objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", StatusValues.Tables(0).Rows(0)("LstModDt"))
                                End If
                            End If
                        End If

                    End If
                End If
                ' Runs on every path that reaches this point, whether or not a record was found.
                Call objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID"), strAppFlg, strSubTxnFlg)
                ' "V" leaves the task table as received. Other tags add the read-only deposit-date
                ' row.
                If strOPRTN <> "V" Then
                    FnTaskGroup(dsOM, "TTDInstrDepDt_TEXT", "n", "y", "y", "n", "n", "", True)
                End If
                RtnValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            End With

            ' "-1" passes the XML through. A "6" becomes "0" with P009. Any other status becomes
            ' "0" with V017 for "M" or P019 for the rest.
            If RtnValues(0) = "-1" Then
                StrArray(0) = "-1"
                StrArray(1) = RtnValues(1)

            ElseIf RtnValues(0) = "6" Then
                StrArray(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "VALIDATION", objTTDepr.FNReadResource("P009", strLang, "MSG"), "")
                StrArray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Else
                If strOPRTN = "M" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "VALIDATION", objTTDepr.FNReadResource("P019", strLang, "MSG"), "")
                End If
                StrArray(0) = "0"
                StrArray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End If


            Return StrArray
        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Writes the screen's entry into the unauthorized queue. For "MC", an entry already queued
    ''' under this menu and key is updated with the new XML and the modifier. Otherwise, or for
    ''' other tags, an entry is inserted. When _ParentMnuId is set and the parent has no entry, the
    ''' parent entry is inserted first with _ParentXML. The key and display text come from the
    ''' strScrMVal and strScrDispVal fields, so the caller must set them beforehand.
    ''' </summary>
    Private Function FnSetUnAuthorize(ByVal Xmlstr As String, ByVal UnqID As String, ByVal Oprtn As String, ByVal OprBrID As String, Optional ByVal ModDt As String = "", Optional ByVal ModBy As String = "") As String()

        Dim RtnValues(2) As String
        Dim FetchValues(2) As String

        Try
            With objUnAuth

                .FuncInitComp()
                If (Oprtn = "MC") Then
                    FetchValues = .FnFetchFrmUnAuth(UnqID, strMnuID, strScrMVal, OprBrID)
                    ' "0" means nothing is queued yet, so an insert follows. Any other value takes
                    ' the update branch at the end.
                    If FetchValues(0) = "0" Then
                        ''''ParentScreen
                        If _ParentMnuId <> "" Then
                            FetchValues = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                            ' If the parent is already queued, only the child entry is inserted.
                            ' If the parent insert fails, the child is not inserted at all.
                            If FetchValues(0) = "0" Then
                                FetchValues = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, _ParentXML)
                                If FetchValues(0) = "-1" Then
                                    FetchValues = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, Xmlstr)
                                    ' Every insert result other than "-1" is reduced to "0", so
                                    ' callers see only success or failure.
                                    If FetchValues(0) <> "-1" Then
                                        FetchValues(0) = "0"
                                    End If
                                Else
                                    FetchValues(0) = "0"
                                End If
                            Else
                                FetchValues = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, Xmlstr)
                                If FetchValues(0) <> "-1" Then
                                    FetchValues(0) = "0"
                                End If
                            End If
                        Else

                            FetchValues = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, Xmlstr)
                            If FetchValues(0) <> "-1" Then
                                FetchValues(0) = "0"
                            End If
                        End If


                    Else
                        FetchValues = objUnAuth.FnUpdateUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strScrDispVal, Xmlstr, ModBy, ModDt)
                    End If
                Else
                    If _ParentMnuId <> "" Then
                        FetchValues = objUnAuth.FnFetchFrmUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID)
                        If FetchValues(0) = "0" Then
                            FetchValues = objUnAuth.FnInsertUnAuth(UnqID, _ParentMnuId, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, _ParentXML)
                            If FetchValues(0) = "-1" Then
                                FetchValues = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, Xmlstr)
                                If FetchValues(0) <> "-1" Then
                                    FetchValues(0) = "0"
                                End If
                            Else
                                FetchValues(0) = "0"
                            End If
                        Else
                            FetchValues = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, Xmlstr)
                            If FetchValues(0) <> "-1" Then
                                FetchValues(0) = "0"
                            End If
                        End If
                    Else

                        FetchValues = objUnAuth.FnInsertUnAuth(UnqID, strMnuID, strScrMVal, OprBrID, strScrDispVal, strUsrID, strLogDt, Xmlstr)
                        If FetchValues(0) <> "-1" Then
                            FetchValues(0) = "0"
                        End If
                    End If


                End If


            End With

            Return FetchValues
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads a draft ("G"), a queued entry ("U") or a stored record by key ("H"), each found
    ''' through HDU_PK_ID. Drafts and queue entries are rebuilt by FnChkRtnDS. "H" rebuilds dsOM
    ''' from the query the same way FnFetchDetls does and copies in the record status. An empty key
    ''' gives status "0". Any status other than "-1" appends V017.
    ''' </summary>
    Private Function FnFetchHDU(ByVal strUnqID As String, ByVal XMLstr As String) As String()

        Dim dtItmHdu As DataTable
        Dim dtTblHdu As DataTable
        Dim dtTblTdu As DataTable
        Dim dtlist As DataTable
        Dim dsIsrAf As DataSet

        Dim tempDs As DataSet
        Dim RtnValues(2) As String
        Dim FetchValues(2) As String

        Try
            tempDs = New DataSet
            dtlist = New DataTable(strTName)
            dtItmHdu = New DataTable("TBLCONTROLDEF")
            dtTblTdu = New DataTable("TBLOMTASK")
            dtTblHdu = New DataTable("TBLCONTROL")

            With objDAL
                objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")

                strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                If strKeyID <> "" Then
                    If strOPRTN = "G" Then
                        RtnValues = objDrafts.FnGetDraft(strUnqID, strKeyID)
                        If RtnValues(0) = "-1" Then
                            RtnValues = FnChkRtnDS(objTTDepr.FnXMLToDS(RtnValues(1), ""), XMLstr, strOPRTN)
                        End If
                    ElseIf strOPRTN = "U" Then
                        RtnValues = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                        If RtnValues(0) = "-1" Then
                            RtnValues = FnChkRtnDS(objTTDepr.FnXMLToDS(RtnValues(1), ""), XMLstr, strOPRTN)

                        End If
                    ElseIf strOPRTN = "H" Then
                        dtItmHdu = dsOM.Tables("TBLCONTROLDEF").Copy
                        dtTblTdu = dsOM.Tables("TBLOMTASK").Copy
                        dtTblHdu = dsOM.Tables("TBLCONTROL").Copy

                        ' For "H" the branch and bill number are passed empty, and the record is
                        ' located by the key alone.
                        RtnValues = objDAL.FnSELBRSDetl(strUnqID, strOPRTN, strMnuID, "", "", strKeyID)

                        ''HDU DESC
                        If RtnValues(0) = "-1" Then

                            dsIsrAf = objTTDepr.FnXMLToDS(RtnValues(1))
                            dtlist = dsIsrAf.Tables(0).Copy
                            dtlist.TableName = strTName
                            dsOM = New DataSet
                            dsOM.Tables.Add(dtlist)
                            dsOM.Tables.Add(dtItmHdu)
                            dsOM.Tables.Add(dtTblTdu)
                            dsOM.Tables.Add(dtTblHdu)
                            dsOM.DataSetName = "DETAIL"
                            dsIsrAf.Tables.Remove("table")
                            dsIsrAf.Tables(0).TableName = "ITEMDET"
                            dsOM.Tables("TBLCONTROL").Rows(0)("GrdActDet_GrdXml") = objTTDepr.FnXMLInAttrFrmt(dsIsrAf)
                            dsOM.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBRID")

                            If RtnValues(0) = "-1" Then
                                ' Status Fetch
                                Dim StatusValues As DataSet
                                StatusValues = New DataSet
                                FetchValues = objDAL.Func_BRS_sBRSRecdStat(strUnqID, dsOM.Tables("BRS_tBillsReceivDet").Rows(0)("BrID"), dsOM.Tables("BRS_tBillsReceivDet").Rows(0)("BRDID"))
                                If FetchValues(0) <> "0" Then
                                    StatusValues = objTTDepr.FnXMLToDS(FetchValues(1))
                                    If StatusValues.Tables.Count > 0 Then

                                        If StatusValues.Tables(0).Rows.Count > 0 Then
                                            objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", StatusValues.Tables(0).Rows(0)("SendToEdit"))
                                            objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", StatusValues.Tables(0).Rows(0)("LstModBy"))
                                            objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", StatusValues.Tables(0).Rows(0)("LstModDt"))
                                        End If
                                    End If
                                End If


                                ' The status flags for "H" are fixed at "N" and "N".
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, OprBrID, "N", "N")

                                RtnValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            End If
                        End If
                    End If
                Else
                    RtnValues(0) = "0"
                    ' This XML is replaced by the rebuild below, which also appends V017.
                    RtnValues(1) = XMLstr
                End If

                If RtnValues(0) <> "-1" Then

                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTTDepr.FNReadResource("V017", strLang, "MSG"), "")
                    RtnValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                End If
                ' Set on every path before the final rebuild. The screen XML in slot 1 is
                ' regenerated here and overrides any earlier value.
                dsOM.Tables("TBLCONTROLDEF").Rows(0)("DynTlBrChange") = "D|Y"
                RtnValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            End With
            Return RtnValues
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' DS is a stored row whose first cell holds a saved screen dataset as XML. dsOM is rebuilt
    ''' from it, keeping the current request's HDU_PK_ID and branch. For "U" and "M", the record
    ''' status is copied into the entity values. The status is "-1" when the saved dataset has rows
    ''' and "0" when it is empty. If DS itself has no table or no row, slot 0 stays Nothing.
    ''' </summary>
    Private Function FnChkRtnDS(ByVal DS As DataSet, ByVal XMLstr As String, Optional ByVal Oprtn As String = "") As String()


        Dim strKeyID As String
        Dim dsTemp As New DataSet
        Dim RtnValues(2) As String

        Try
            objXMLMsg.FuncGetXMLString(XMLstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            OprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            ' Read from the request before dsOM is replaced, so the key shown on the screen
            ' survives the swap.
            strKeyID = dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            If DS.Tables.Count > 0 Then
                If DS.Tables(0).Rows.Count > 0 Then
                    Dim strDSXml As String = CType(DS.Tables(0).Rows(0).Item(0), String)
                    DS = New DataSet
                    DS = objTTDepr.FnXMLToDS(strDSXml)
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            dsOM = New DataSet
                            dsOM = DS.Copy
                            dsOM.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strKeyID
                            dsOM.Tables("TBLCONTROL").Rows(0)("OprBrID") = OprBrID
                            RtnValues(0) = "-1"
                            If Oprtn = "U" Or Oprtn = "M" Then
                                ' Status Fetch
                                Dim StatusValues As DataSet

                                StatusValues = New DataSet
                                Dim StatArray(2) As String
                                StatArray = objDAL.Func_BRS_sBRSRecdStat(strUnqID, dsOM.Tables("BRS_tBillsReceivDet").Rows(0)("BrID"), dsOM.Tables("BRS_tBillsReceivDet").Rows(0)("BRDID"))
                                If StatArray(0) <> "0" Then
                                    StatusValues = objTTDepr.FnXMLToDS(StatArray(1))
                                    If StatusValues.Tables.Count > 0 Then

                                        If StatusValues.Tables(0).Rows.Count > 0 Then
                                            objBSyGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", StatusValues.Tables(0).Rows(0)("SendToEdit"))
                                            objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", StatusValues.Tables(0).Rows(0)("LstModBy"))
                                            objBSyGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", StatusValues.Tables(0).Rows(0)("LstModDt"))
                                        End If
                                    End If
                                End If
                                ' Passes the strOPRTN field rather than the Oprtn parameter. The
                                ' two agree for the callers in this class.
                                objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, OprBrID, "N", "N")
                            End If
                        Else
                            RtnValues(0) = "0"
                        End If
                    Else
                        RtnValues(0) = "0"
                    End If
                End If
            End If
            RtnValues(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return RtnValues
        Catch
            Throw
        End Try
    End Function

End Class
End Namespace
