' Handles the server side of a register screen: each entry point parses the screen XML into dsDep
' and the environment collection ColnEntVar, calls data-access, posting, approval, draft or report
' helpers, and returns a string array whose element 0 is "-1" or "0" and whose element 1 is the
' rebuilt screen XML with messages. The operation tag picks the path: FnFetchFrmDB fetches,
' FnSetToDB saves, confirms, drafts, rejects or prints, and FnDeleteFrmDB deletes. Methods share
' class fields that FnAsgnXMLToStrVar fills, so it must run first. objTxn keys each connection and
' transaction by strUniqueID.
Imports WELNONO.IBT.BL
Imports WELNONO.IBT.DAL
Imports WELNONOFRW.FRW
Imports TTDataAccess.FRW.TTDataAccess
Imports System.Xml
Imports System.Globalization
Imports WELNONO.DALAppropriation
Imports WELNONO.BL_BRS
Imports WELNONO.DAL_LOANS
Imports WELNONO.DAL_WELNONO
Imports WELNONO.OM_Reports
Imports WELNONO.FAS
Imports WELNONO.DAL_BRS
Imports WELNONO.BRValidation
Imports WELNONO.WELNONOGEN
Imports TTDataAccess.FRW
Imports WELNONO.DAL_Reports

Namespace IBT.OM
Partial Public Class OM_IBTRegister
#Region "Class level Variables...."

    ''' <summary>
    ''' Receives the customer lookup result in FnCallFrmUIEvent; the CusID in the first row of its
    ''' first table is copied into TBLCONTROL when that column exists.
    ''' </summary>
    Private dsCus As New DataSet

    ''' <summary>
    ''' Holds the operation's option rows loaded by FnInitBODS. FnFrameBO walks their GLHeadName
    ''' values to zero each head column, so FnInitBODS must run first on the same instance.
    ''' </summary>
    Private DsOprDet As New DataSet

    ''' <summary>
    ''' Culture used by FnGetTxnDetForEdit to turn InstrDt, ValueDt and AvailDt values into strings
    ''' for the grid.
    ''' </summary>
    Dim cul As New CultureInfo("hi-IN", True)

    ''' <summary>
    ''' Set by FnGetTxnDetForEdit from the fetched detail rows, or forced to "Y" or "N" in its
    ''' special cases, and passed by FnFetchForEdit to FnReturnRecStatusTxn.
    ''' </summary>
    Private strApprove, strReject As String

    ''' <summary>
    ''' Validation rows (ERRORNO, CTRL, VALUE) returned by the account and business validations;
    ''' each row becomes one screen message.
    ''' </summary>
    Private DsVald As DataSet

    Dim dsGLHd As DataSet
    ''' <summary>
    ''' dsDum is scratch space for each parsed DAL result. dsDep is the screen DataSet that each
    ''' entry point rebuilds from the incoming XML and serializes back. dsApproval is rebuilt by
    ''' FnRtnXMLForApprvl and by the fetch methods, so its contents depend on the last call.
    ''' </summary>
    Dim dsDum, dsDep, dsApproval, dsHdrUnqDet As DataSet
    ''' <summary>
    ''' dsResult is the grid DataSet that FnInitResultDS shapes and FnGetTxnDetForEdit fills;
    ''' dsHdrDet holds the GL head option list used to add one column per head.
    ''' </summary>
    Dim dsResult, dsHdrDet As DataSet
    ''' <summary>
    ''' Environment values read from the incoming XML. FnRtnEntColValue looks them up by keys such
    ''' as evUsrId and evBusnsDt, and FuncSetXMLString writes them back into the reply.
    ''' </summary>
    Dim ColnEntVar() As Collection
    ''' <summary>
    ''' Operation tag from evOprtnTag; it chooses the branch in FnFetchFrmDB, FnSetToDB, FnSelect,
    ''' FnConfirm and the fetch helpers.
    ''' </summary>
    Dim strOperation As String
    Dim colParam As Collection
    Dim strMnuId As String
    ''' <summary>
    ''' Key from TBLCONTROLDEF HDU_PK_ID. It is the draft key in FnInsertTransDet and the draft
    ''' fetch, and the record key for the U fetch.
    ''' </summary>
    Dim strPKID As String
    ''' <summary>
    ''' Key values joined with "|" in the order named by strScrKeyVal; FnSetDraft stores them with a
    ''' new draft.
    ''' </summary>
    Dim strScrMnVal As String
    Dim strScrKeyVal As String
    ''' <summary>
    ''' Operating branch of the session, taken from evBrID.
    ''' </summary>
    Dim strOprBrID As String
    Dim strScrChangXML As String
    Dim strMode As String
    Dim strCrtdBy As String
    Dim strCrtdDt As String
    ''' <summary>
    ''' Business date from evBusnsDt. The fetch paths overwrite it from the fetched record, and
    ''' FnFetchForEdit reformats it to dd-MM-yyyy.
    ''' </summary>
    Dim strBusnDt As String
    Dim strVchEntry As String
    ''' <summary>
    ''' Loop counters kept at class level; inti indexes the validation-message loops and the amount
    ''' loop in FnGetTxnDetForEdit.
    ''' </summary>
    Dim inti, intj As Integer
    Dim strCyID, strVchNo, strVchType As String
    ''' <summary>
    ''' When strIDHFetch is "Y", a new fetch is handled as a modify, FnUpdateTransDet inserts
    ''' instead of updating, and FnInsertTransDet keeps the incoming InsGrpID.
    ''' </summary>
    Dim strTxnID, strIDHFetch, strFASTxnID As String
    Dim strFASID() As String
    ''' <summary>
    ''' strBsnsXML is the BOXML text from TBLCONTROL; when it is empty, the insert, update and print
    ''' paths skip their posting or report work. strBOXml receives the rows built by
    ''' FnBOforXsIntRev.
    ''' </summary>
    Dim strBsnsXML, strBOXml As String
    Dim strDelXml As String
    Dim strBrID As String
    Dim strGLHeadXML As String
    Dim stroprID As String
    Dim strPrdID As String
    Dim strAcctID As String

    ''' <summary>
    ''' Header counter read from TBLCONTROL HdrCnt before FnBOforXsIntRev runs. FnFrameBO stamps it
    ''' as HdrUnqID on the generated row, and FnFetchAppropDet writes it back one lower.
    ''' </summary>
    Dim IntHdrCnt As Integer
    ''' <summary>
    ''' InsGrpID value. It is read in FnAsgnXMLToStrVar and replaced by the posting result on
    ''' insert, update and approve. It is passed to the ledger, reject and approval calls.
    ''' </summary>
    Dim intInsGrp As Integer
    Dim strsetlmntID As String
    Dim strHdrPK As String
    Dim strJVNo As String
    ''' <summary>
    ''' Handed to every FuncGetXMLString call, so it has to be set before any entry point runs.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal value As String)
            XMLSchema = value
        End Set
    End Property
    ''' <summary>
    ''' Caption schema used to resolve field captions for validation messages; it is also handed to
    ''' the posting helper and to the business-rule validator.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return ScrCaptnSchema
        End Get
        Set(ByVal value As String)
            ScrCaptnSchema = value
        End Set
    End Property

    Private XMLSchema As String

    Private ScrCaptnSchema As String
    ''' <summary>
    ''' Message XML built up through FuncAppendMessage during a call and serialized into element 1
    ''' of each reply. Some failure paths replace it outright with a helper's message XML.
    ''' </summary>
    Private StrErrMsg As String

#Region "clsVoucherEntry"


    ''' <summary>
    ''' Shared result array for DAL calls in FnFetchFrmDB; element 0 is the status and element 1 the
    ''' payload XML.
    ''' </summary>
    Private strResult() As String

    Private strUserID As String
    Private strLogDt As String
    ''' <summary>
    ''' Key for objTxn's connection and transaction, built by joining menu ID, user ID and log time.
    ''' Every DAL and posting call in one request passes the same key.
    ''' </summary>
    Private strUniqueID As String
    Private strConn As String
    Private strLinkID As String
    Private strScrID As String
    Private strMsgID As String
    Private strLang As String
    ''' <summary>
    ''' Set to "Y" once a transaction begins; the Catch blocks roll back only while it is "Y".
    ''' </summary>
    Private strTxnFlg As String
    Private strSendToEdit As String
    ''' <summary>
    ''' Set to "Y" when FnChkApprvTXN returns status "0". It chooses between messages P020 and P006
    ''' and is stored through FnUpdateRegister. In FnUpdateTransDet it also triggers the
    ''' Func_DEP_sINSInstLdgr_H call.
    ''' </summary>
    Private strAppTag As String
    ''' <summary>
    ''' Operation type name read by operation ID. FnCallFrmUIEvent and the appropriation methods
    ''' compare it, upper-cased, with OPENING, RECEIPTS, CLOSURE and PRECLOSURE.
    ''' </summary>
    Private strOprtnType As String
    Private strMsgs As String
    Private strTName As String

    ''' <summary>
    ''' Appropriation XML strings used only by FnFetchAppropDetEdit, copied to and from TBLCONTROL
    ''' PendingApp and ActualApp.
    ''' </summary>
    Private strPendingApp As String
    Private strActualApp As String

    Private _ParentMnuId As String
    Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property
    Private _ParentScrId As String

    Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property

    Private _ParentXML As String
    Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property

    Dim MainPrdType As String
    Dim StrRptCode As String
    ''' <summary>
    ''' Posting helper that inserts, updates, approves and deletes ledger entries. Element 0 of its
    ''' results is the status; on success element 1 is the InsGrpID value, and for insert and update
    ''' element 4 is the message XML.
    ''' </summary>
    Private ObjILP As New clsInstLdgrPosting

    Private objDal As New DAL_IBTRegister
    Private ObjBl As New BL_IBTRegister

    Private objDraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Private objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' Connection manager; each create, begin, commit, rollback and close call names the connection
    ''' by strUniqueID.
    ''' </summary>
    Private objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Private objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Private objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Approval helper; FnChkApprvTXN, FnRejectTXN and FnInsertUnauthTxn all take the XML that
    ''' FnRtnXMLForApprvl builds.
    ''' </summary>
    Private objApprval As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private ObjChrgCal As New clsDmdChrgCalc
    Private ObjIntCalc As New clsIRC_IntRoutine

    Dim objBRVld As New BRValidation.ClsBRValidation


    Dim objBLCom As New clsBLBusnValidation
    Dim objDALCom As New clsDALBusnValidation
    Dim objBsnscmp As New clsBusnsOprtnComp

    Private objBnkSys As New WELNONO.DAL_WELNONO.clsWELNONO
    Private objBnkSysGen As New WELNONOGEN.clsWELNONOGEN
    Private objVchEntry As New clsDAL_VoucherEntry
    ''' <summary>
    ''' Supplies overdue and pending amounts for an account, which are merged into the ActualApp
    ''' XML.
    ''' </summary>
    Dim ObjApprptn As New clsDALAppropriation

    ''' <summary>
    ''' Report parameter lookup and report runner used by Fnprint.
    ''' </summary>
    Dim objReports As New DAL_ViewReport
    Dim objViewReport As New OM_Reports.Report

#End Region


#End Region

    ''' <summary>
    ''' Fetch entry point. It reads the register record by IBTNo to capture its origin text,
    ''' remarks, value date and amount, then branches on the operation. "N" validates the number and
    ''' fills the header from the automatic BO details. The view, unauthorised, modify, held and
    ''' draft tags go through FnSelect. After the branch, the record is read again and its values,
    ''' plus a one-row ActualApp, are written into the screen.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try

            Dim strArrResult(2) As String
            dsDep = New DataSet
            strTxnFlg = ""

            ' The XML is parsed here and again inside FnAsgnXMLToStrVar. That second parse also
            ' fills the class fields (operation, branch, user, unique ID) that the lookups below
            ' read.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, Me.XMLSchema)
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsDep)

            Dim strTxnDesc, strOrgnDtls, strValueDt, strTxnAmt As String

            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)

            strResult = objDal.FnGetRecs(strUniqueID, dsDep.Tables("IBT_tRegister").Rows(0).Item("IBTNo"))
            If strResult(0) = "-1" Then

                dsDum = objTdll.FnXMLToDS(strResult(1))

                With dsDum.Tables(0).Rows(0)
                    ' The origin text joins OprtnName, MainBrId, MainPrdId and MainAcctId with
                    ' hyphens; for example "Transfer", "001", "12" and "345" give
                    ' "Transfer-001-12-345".
                    strOrgnDtls = .Item("OprtnName") & "-" & .Item("MainBrId") & "-" & .Item("MainPrdId") & "-" & .Item("MainAcctId")
                    strTxnDesc = .Item("Remarks")
                    strValueDt = .Item("ValueDt")
                    strTxnAmt = .Item("TxnAmt")
                End With
            End If

            objTxn.FuncCloseConnection(strUniqueID)

            ' A new fetch while strIDHFetch is "Y" is handled as a modify, so it reaches FnSelect
            ' and then FnFetchForHDU instead of the "N" branch.
            If strIDHFetch = "Y" And strOperation = "N" Then
                strOperation = "M"
            End If
            Select Case strOperation
                Case "N"
                    strConn = objBConfg.GetCnStr
                    objTxn.FuncCreateConnection(strUniqueID, strConn)
                    Dim strIBTNo As String
                    strIBTNo = dsDep.Tables("IBT_tRegister").Rows(0).Item("IBTNo")
                    ' FnValidIBT decides whether the number may be taken up as new; only then is
                    ' the record read and the header filled.
                    If ObjBl.FnValidIBT(strUniqueID, strIBTNo, "N") Then

                        strResult = objDal.FnGetRecs(strUniqueID, strIBTNo)

                        If strResult(0) = "-1" Then
                            dsDum = objTdll.FnXMLToDS(strResult(1))
                            With dsDum.Tables(0).Rows(0)
                                dsDep.Tables("TBLCONTROL").Rows(0).Item("OriginDetail") = .Item("OprtnName") & "-" & .Item("MainBrId") & "-" & .Item("MainPrdId") & "-" & .Item("MainAcctId")
                                Dim strBO As String
                                ' The BO name is "IBT_" followed by the record's OptionType, and
                                ' FnGetAutoBODetls_IBT resolves it for the operating branch.
                                strBO = "IBT_" & .Item("OptionType")

                                strResult = objDal.FnGetAutoBODetls_IBT(strUniqueID, strOprBrID, strBO, strIBTNo)
                                If strResult(0) = "-1" Then
                                    dsDum = objTdll.FnXMLToDS(strResult(1))
                                    With dsDum.Tables(0).Rows(0)
                                        ' The header takes the BO's operation, product and account
                                        ' but keeps the operating branch, with InsGrpID 1 as the
                                        ' starting value.
                                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID") = .Item("MainBOID")
                                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID") = strOprBrID
                                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID") = .Item("MainPrdID")
                                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID") = .Item("MainAcctID")
                                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 1
                                    End With
                                End If
                            End With
                            strArrResult(0) = "-1"
                        End If
                    Else
                        ' An invalid number returns "0" with message V025, whose parameter is the
                        ' caption of the IBTNo field read from the caption schema.
                        Dim dsMain = "IBT_tRegister", strField = "IBTNo", strFieldCaption, strMsg, strparam As String
                        strFieldCaption = objXMLMsg.FnReadCaption(ScrXmlCaption, dsMain, strField)
                        strMsg = objTdll.FNReadResource("V025", strLang, "MSG")
                        strparam = objXMLMsg.FnAssgnMsgParam(strFieldCaption, strMsg)

                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V025", "VALIDATION", strparam)
                        strArrResult(0) = "0"
                    End If

                Case "V", "U", "M", "H", "G"
                    ' FnSelect returns the fetched screen XML in element 1. Any status other than
                    ' "0" is reported as "-1", and DynTlBrChange is set to "P|Y".
                    strArrResult = FnSelect(strXml)

                    If strArrResult(0) <> "0" Then
                        dsDep.Tables("TBLCONTROLDEF").Rows(0).Item("DynTlBrChange") = "P|Y"
                        strArrResult(0) = "-1"
                    End If
            End Select
            ' The record is read again after the branch, so the remarks, value date and amount
            ' written below come from the stored register whichever branch ran.
            strResult = objDal.FnGetRecs(strUniqueID, dsDep.Tables("IBT_tRegister").Rows(0).Item("IBTNo"))
            If strResult(0) = "-1" Then

                dsDum = objTdll.FnXMLToDS(strResult(1))

                With dsDum.Tables(0).Rows(0)
                    strOrgnDtls = .Item("OprtnName") & "-" & .Item("MainBrId") & "-" & .Item("MainPrdId") & "-" & .Item("MainAcctId")
                    strTxnDesc = .Item("Remarks")
                    strValueDt = .Item("ValueDt")
                    strTxnAmt = .Item("TxnAmt")
                End With
            End If
            dsDep.Tables("IBT_tRegister").Rows(0).Item("MULRemarks") = strTxnDesc
            dsDep.Tables("IBT_tRegister").Rows(0).Item("OrgValueDt") = strValueDt
            dsDep.Tables("IBT_tRegister").Rows(0).Item("TxnAmt") = strTxnAmt

            dsDep.Tables("TBLCONTROL").Rows(0).Item("OriginDetail") = strOrgnDtls
            ' ActualApp is replaced by a single Principal row with all amounts zero, carrying the
            ' header's BrID, PrdID and AcctID, so the appropriation after a fetch covers only this
            ' account.
            dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = "<Apprptn>  <ApprRec OptnTypeID=""1"" OptnType=""Principal"" OverDueAmt=""0"" OptnAmt=""0"" PendAmt=""0"" BrID=""" + dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID") + """ PrdID=""" + dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID") + """ AcctID=""" + dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID") + """ GLHeadName=""IBT"" MainHead=""Y"" OSAmt=""0"" GLHeadIDCD=""C"" Purpose=""IBT"" CurrDueAmt=""0"" CurrPendingAmt=""0"" PrevDueAmt=""0"" PrevPendingAmt=""0"" /> </Apprptn>"
            strArrResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strArrResult
        Catch
            Throw

        Finally
            ' Closes the connection opened by the "N" branch or by the fetch helpers that FnSelect
            ' calls.
            objTxn.FuncCloseConnection(strUniqueID)
        End Try

    End Function

    ''' <summary>
    ''' Writes one control instruction into TBLOMTASK. Without IsNewDataRow it overwrites the last
    ''' existing row, so the table must already hold a row. With IsNewDataRow it targets index Count
    ''' and adds a row when needed: for a one-row table, intCnt becomes 1, a second row is added and
    ''' filled, and row 0 is left as it was. Each flag left as Nothing is written as an empty
    ''' string.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim intCnt As Integer
            intCnt = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow Then
                intCnt = intCnt + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= intCnt Then
                    Dim dsrowTask As DataRow = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(dsrowTask)
                End If

            End If
            dsTask.Tables("TBLOMTASK").Rows(intCnt).Item("CTLID") = CtlID
            ' An omitted Char parameter is Nothing, which VB treats as Chr(0). So only a passed
            ' value such as "y" or "n" is written; otherwise the column is cleared.
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intCnt).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(intCnt).Item("ENABLE") = ""
            End If

            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intCnt).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(intCnt).Item("VISIBLE") = ""
            End If
            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intCnt).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(intCnt).Item("READONLY") = ""
            End If

            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intCnt).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(intCnt).Item("ROWHIDE") = ""
            End If
            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intCnt).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(intCnt).Item("CLEARCTL") = ""
            End If
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intCnt).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(intCnt).Item("FOCUSTOCTRL") = ""
            End If
        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Save entry point. It fills the class fields, then checks the transaction amount for the IBT
    ''' number against the BOXML on a short connection. Only when that check returns "-1" does it
    ''' dispatch by operation: confirm-type tags go to FnConfirm, NF and GF to FnSetDraft, VR to
    ''' FnReject and P to Fnprint.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strResult(2), dsResult(2) As String
            Dim dsDum As New DataSet

            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsDep)
            ' The second parse into a local DataSet supplies the IBT number and BOXML for the
            ' check, and the screen for the reply when the check fails.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDum, StrErrMsg, Me.XMLSchema)
            Dim strIBTNo As String
            strIBTNo = dsDum.Tables("IBT_tRegister").Rows(0).Item("IBTNo")
            Dim strBOXMLDet As String
            strBOXMLDet = dsDum.Tables("TBLCONTROL").Rows(0).Item("BOXML")
            Try
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)
                ' The check runs on its own connection, closed in the inner Finally, so each
                ' dispatched method opens a fresh one.
                dsResult = objDal.FnChkTxnAmount(strUniqueID, strIBTNo, strBOXMLDet)
            Catch
                Throw
            Finally
                objTxn.FuncCloseConnection(strUniqueID)
            End Try

            If dsResult(0) = "-1" Then

                Select Case strOperation
                    Case "NC", "MC", "GC", "VA", "A", "R"
                        strResult = FnConfirm(strXml, AllowOverride)
                    Case "NF", "GF"
                        strResult = FnSetDraft(strXml)
                    Case "VR"
                        strResult = FnReject(strXml, AllowOverride)
                    Case "P"
                        strResult = Fnprint(strXml, AllowOverride)
                End Select

            Else


                ' A failed amount check returns "0" with message V325 and the locally parsed
                ' screen.
                strResult(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V325", "Process", objTdll.FNReadResource("V325", strLang, "MSG"))
                strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDum, StrErrMsg)
            End If

            Return strResult

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Removes the ledger entry for the operating branch, business date and InsGrpID inside one
    ''' transaction. On status "-1" it commits and adds P002. Otherwise element 1 of the helper's
    ''' result is a message code, used both as message ID and to read its text, and the transaction
    ''' is rolled back.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strResult(2), StrResulte(2) As String
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsDep)

            strConn = objBConfg.GetCnStr

            objTxn.FuncCreateConnection(strUniqueID, strConn)
            objTxn.FuncBeginTransaction(strUniqueID)
            strTxnFlg = "Y"
            strResult = ObjILP.FnDeleteInstLdgrEntry(strUniqueID, strOprBrID, strBusnDt, intInsGrp, "INT", "Y")
            If strResult(0) = "-1" Then

                objTxn.FuncCommitTransaction(strUniqueID)
                StrResulte(0) = "-1"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "Process", objTdll.FNReadResource("P002", strLang, "MSG"))
            Else

                objTxn.FuncRollbackTransaction(strUniqueID)
                StrResulte(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strResult(1), "Process", objTdll.FNReadResource(strResult(1), strLang, "MSG"))

            End If

            StrResulte(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return StrResulte
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try

    End Function

    ''' <summary>
    ''' Returns list values for the given purpose as DataSet XML. FnAsgnXMLToStrVar is not called
    ''' here, so the user, menu and log time are read directly and strUniqueID is built locally.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim List As New Collection

            colParam = New Collection
            dsDep = New DataSet
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            strUserID = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuId = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strUniqueID = strMnuId & strUserID & strLogDt

            Select Case strPurpose
                Case "BSOPR"
                    ' Values and parameter names are added in matching order, so the first value
                    ' goes with @p_MnuID and the second with @p_BrID. "CY" and any other purpose
                    ' pass both collections empty.
                    colParam.Add(objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVMNUID"))
                    colParam.Add(objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVBRID"))
                    List.Add("@p_MnuID")
                    List.Add("@p_BrID")
                Case "CY"
            End Select
            objBnkSys.FuncInitComp()

            dsDep = objBnkSys.FnRtnListItem(strUniqueID, strPurpose, colParam, List)
            Return objTdll.FnDSToXML(dsDep)


        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Prepares a blank screen from environment values only: business date, branch and currency go
    ''' into the header, and the branch into TBLCONTROL OprBrID. No connection is opened, and the
    ''' status is always "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strResult(2) As String
            dsDep = New DataSet
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            strMnuId = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evMnuId")

            objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "HideDepAmt")
            ' EVRECSTATUS is cleared so the blank screen carries no record status; evTaskName is
            ' set here and set again after the header is filled.
            objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")


            dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BusnDt") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("CyID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVBRCYID")
            dsDep.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "HideFrmIDH")

            strResult(0) = "-1"
            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strResult
        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Handles a screen event. Only a change of TXTAcctID with a non-empty account does any lookup:
    ''' it validates the account status, fills customer and description fields, shows or hides
    ''' TXTDDCID, exposes the deposit amount for opening and receipt operations, and loads the
    ''' appropriation through FnFetchAppropDet. Every other event just moves focus back to
    ''' TXTAcctID.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal strXml As String, ByVal CtrlID As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strResult(2), strArrResult(2), strCus(2) As String
            Dim dsDesc, dsAppt As New DataSet
            dsDep = New DataSet
            strResult(0) = "-1"

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, Me.XMLSchema)
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsDep)
            ' Account, branch and product are read from the header before the test below, ready
            ' for FnGetCusID and FnGetDescFld.
            strAcctID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID")
            strBrID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID")
            strPrdID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID")
            If (CtrlID = "TXTAcctID") And (strAcctID <> "") Then
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)
                strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"))

                ' Closure and preclosure use the closure-specific status check, which also takes
                ' the business date, menu and operating branch; every other operation type uses
                ' the general check.
                If UCase(strOprtnType) = "PRECLOSURE" Or UCase(strOprtnType) = "CLOSURE" Then
                    strResult = objDALCom.Fn_SAM_sValdnAcctStatus_Clsr(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BusnDt"), strMnuId, strOprBrID)
                Else

                    strResult = objDal.Fn_Dep_sValdAcctStat(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID"))
                End If
                If strResult(0) = "-1" Then


                    ' The customer ID is filled only on screens whose TBLCONTROL has a CusID
                    ' column; a lookup that returns no table writes an empty string.
                    If dsDep.Tables("TBLCONTROL").Columns.Contains("CusID") = True Then
                        strCus = objDal.FnGetCusID(strUniqueID, strBrID, strPrdID, strAcctID)
                        If strCus(0) = "-1" Then
                            dsCus = objTdll.FnXMLToDS(strCus(1))
                            If dsCus.Tables.Count > 0 Then
                                dsDep.Tables("TBLCONTROL").Rows(0).Item("CusID") = dsCus.Tables(0).Rows(0).Item("CusID")
                            Else
                                dsDep.Tables("TBLCONTROL").Rows(0).Item("CusID") = ""
                            End If
                        End If
                    End If


                    strArrResult = objDal.FnGetDescFld(strUniqueID, strBrID, strPrdID, strAcctID)
                    If strArrResult(0) = "-1" Then
                        dsDesc = objTdll.FnXMLToDS(strArrResult(1))
                        If dsDesc.Tables.Count > 0 Then

                            dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("DBrID") = dsDesc.Tables(0).Rows(0).Item("BrName")
                            dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("DAcctID") = dsDesc.Tables(0).Rows(0).Item("AccountName")


                        End If
                    End If

                    ' On screens with a DDCID field, TBLOMTASK is dropped and rebuilt with one
                    ' empty row and seven control columns. FnTaskGroup with IsNewDataRow then
                    ' writes TXTDDCID into the second row, and the first row stays blank.
                    If dsDep.Tables("INT_tInstLdgrHdr").Columns.Contains("DDCID") = True Then
                        Dim strArrDDCReq(2) As String
                        Dim dsDDCReq As New DataSet
                        strArrDDCReq = objDal.Fn_SAM_sSelIsDDCReq(strUniqueID, strPrdID)
                        If strArrDDCReq(0) = "-1" Then
                            dsDep.Tables.Remove("TBLOMTASK")
                            dsDep.Tables.Add("TBLOMTASK")


                            Dim dsrowTask As DataRow
                            dsrowTask = dsDep.Tables("TBLOMTASK").NewRow()
                            dsDep.Tables("TBLOMTASK").Rows.Add(dsrowTask)

                            Dim dtCol As DataColumnCollection
                            dtCol = dsDep.Tables("TBLOMTASK").Columns
                            With dtCol
                                .Add("CTLID", Type.GetType("System.String"))
                                .Add("ENABLE", Type.GetType("System.String"))
                                .Add("VISIBLE", Type.GetType("System.String"))
                                .Add("READONLY", Type.GetType("System.String"))
                                .Add("ROWHIDE", Type.GetType("System.String"))
                                .Add("CLEARCTL", Type.GetType("System.String"))
                                .Add("FOCUSTOCTRL", Type.GetType("System.String"))
                            End With
                            dsDDCReq = objTdll.FnXMLToDS(strArrDDCReq(1))
                            ' IsDDCReq "Y" makes TXTDDCID enabled and visible. Any other value
                            ' disables, hides and clears it and hides its row.
                            If dsDDCReq.Tables(0).Rows(0).Item("IsDDCReq") = "Y" Then

                                Call FnTaskGroup(dsDep, "TXTDDCID", "y", "y", "n", "n", "n", , True)
                            Else
                                Call FnTaskGroup(dsDep, "TXTDDCID", "n", "n", "n", "y", "y", , True)


                            End If

                        End If

                    End If


                    ' For opening and receipt operations, element 1 of the status check holds the
                    ' deposit amount. Empty hides it and anything else shows it; either way the
                    ' value is copied to TBLCONTROL DepAmt.
                    If UCase(strOprtnType) = "OPENING" Or UCase(strOprtnType) = "RECEIPTS" Then
                        If strResult(1) = "" Then
                            objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "HideDepAmt|HideKeyFlds")

                        Else
                            objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "ShowDepAmt|HideKeyFlds")

                        End If
                        dsDep.Tables("TBLCONTROL").Rows(0).Item("DepAmt") = strResult(1)
                    End If
                    ' FnFetchAppropDet returns "-1" on success or a message code. A code is shown
                    ' as a VALIDATION message, the account field is cleared with focus back on it,
                    ' and the status becomes "0".
                    strResult(0) = FnFetchAppropDet()
                    If strResult(0) <> "-1" Then

                        Call FnTaskGroup(dsDep, "TXTAcctID", , , , , "Y", "TXTAcctID", True)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strResult(0), "VALIDATION", objTdll.FNReadResource(strResult(0), strLang, "MSG"))
                        strResult(0) = "0"
                    Else


                        Call FnTaskGroup(dsDep, "TXTAcctID", , , , , , "TXTAcctID", True)


                    End If
                Else
                    ' A failed status check clears TXTAcctID by overwriting the last task row.
                    ' Each returned validation row becomes a message: the text for ERRORNO and
                    ' CTRL, a space, then VALUE.
                    strResult(0) = "0"

                    Call FnTaskGroup(dsDep, "TXTAcctID", , , , , "Y", "TXTAcctID")
                    DsVald = New DataSet
                    DsVald = objTdll.FnXMLToDS(strResult(1))

                    Dim strValMsg As String
                    For inti = 0 To DsVald.Tables(0).Rows.Count - 1
                        strValMsg = objXMLMsg.FnGetMsg(DsVald.Tables(0).Rows(inti).Item("ERRORNO"), strLang, DsVald.Tables(0).Rows(inti).Item("CTRL"), "INT_tInstLdgrHdr", ScrXmlCaption)
                        strValMsg = strValMsg + " " + DsVald.Tables(0).Rows(inti).Item("VALUE")
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, DsVald.Tables(0).Rows(inti).Item("ERRORNO"), "VALIDATION", strValMsg)
                    Next

                End If
                ' The connection opened for the account lookup is closed here on both outcomes;
                ' the Catch closes it when a call throws.
                objTxn.FuncCloseConnection(strUniqueID)
            Else
                ' Other events rewrite the last task row to focus TXTAcctID, with every other flag
                ' cleared.
                Call FnTaskGroup(dsDep, "TXTAcctID", , , , , , "TXTAcctID")

            End If
            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strResult
        Catch
            objTxn.FuncCloseConnection(strUniqueID)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Print path. After business-rule validation it picks a report code from the Option values of
    ''' the first two BOXML rows. Each parameter from FnGetParamByOrder is built as "Name=value"
    ''' according to its ParamSection, the report is rendered, and its path is returned in
    ''' TBLCONTROLDEF URL. With an empty BOXML nothing is validated or printed, and the status stays
    ''' "-1".
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)
        Try
            Dim dsResr(2), dsAppr(3) As String
            Dim strRptPath As String = ""
            Dim dsData, dsAppData, dsRptPrmtr, dsData1 As New DataSet
            Dim arrParamName(), arrParamTblName(), arrParamFldName() As String
            Dim strParamType As String
            Dim StrXMLInEltFrmt As String
            Dim strApprXML As String

            Dim dsres(2) As String
            Dim dsResult As New DataSet
            Dim dsODAmt As DataSet
            Dim StrODAmt As String
            dsResr(0) = "-1"

            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            If strBsnsXML <> "" Then
                dsResult = objTdll.FnXMLToDS(strBsnsXML)
                ' Element-format XML of the BOXML rows becomes the value of "X" parameters in the
                ' VCH_IBT path.
                StrXMLInEltFrmt = objTdll.FnXMLInEltFrmt(dsResult)

                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)

                dsODAmt = New DataSet
                If dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML") <> "" Then
                    dsODAmt = objTdll.FnXMLToDS(dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML"))
                End If
                ' The amount comes from the SB column of the first BOXML row only when that row
                ' has AutoCr "Y" and AOprtnID "320"; otherwise it is 0.
                If dsODAmt.Tables(0).Rows(0).Item("AutoCr") = "Y" And dsODAmt.Tables(0).Rows(0).Item("AOprtnID") = "320" Then
                    StrODAmt = dsODAmt.Tables(0).Rows(0).Item("SB")
                Else
                    StrODAmt = 0
                End If


                dsAppr(0) = "-1"

                Dim strOption1, strOption2 As String
                Dim strBusnXml As String
                Dim X As Integer

                ' Single- and double-escaped brackets both become literal: "&lt;Row&gt;" and
                ' "&amp;lt;Row&amp;gt;" both give "<Row>". The MAINTAG root makes the text a
                ' single document for the validator.
                strBusnXml = strXML.Replace("&lt;", "<")
                strBusnXml = strBusnXml.Replace("&gt;", ">")
                strBusnXml = strBusnXml.Replace("&amp;gt;", ">")
                strBusnXml = strBusnXml.Replace("&amp;lt;", "<")
                strBusnXml = "<MAINTAG>" & strBusnXml & "</MAINTAG>"

                ' The validator gets the menu, wrapped XML, operation, unique ID, language,
                ' override flag, caption schema, log time and user. Status "-1" lets printing go
                ' on; any other status puts its element 1 in place of the message XML.
                dsResr = objBRVld.FnBrValidation(strMnuId, strBusnXml, strOperation, strUniqueID, strLang, AllowOverride, ScrXmlCaption, strLogDt, strUserID)


                If dsResr(0) = "-1" Then

                    If dsODAmt.Tables.Count > 0 Then
                        strOption1 = dsODAmt.Tables(0).Rows(0).Item("Option")
                        ' strOption2 stays Nothing when BOXML has one row. VB string comparison
                        ' treats Nothing as empty, so UCase(strOption2) <> "TCSH" is then true.
                        If dsODAmt.Tables(0).Rows.Count > 1 Then
                            strOption2 = dsODAmt.Tables(0).Rows(1).Item("Option")
                        End If


                        ' Worked cases: TTFR with one row falls to the fourth test and gives
                        ' VCH_IBT, and TCHK then TTFR also gives VCH_IBT. TTFR then TCSH gives
                        ' DEPDISP_IBT, as does any first option of TCSH and any first option
                        ' outside TTFR, TCHK, TDFT, BTFR, BDFT and BCHK.
                        If UCase(strOption1) = "TTFR" And UCase(strOption2) = "TTFR" Then
                            StrRptCode = "VCH_IBT"
                        ElseIf UCase(strOption1) = "TTFR" And UCase(strOption2) = "TCHK" Then
                            StrRptCode = "VCH_IBT"
                        ElseIf UCase(strOption1) = "TTFR" And UCase(strOption2) = "TDFT" Then
                            StrRptCode = "VCH_IBT"
                        ElseIf (UCase(strOption1) = "TTFR" And UCase(strOption2) <> "TCSH") Or
                                (UCase(strOption1) = "TCHK" And UCase(strOption2) <> "TCSH") Or
                        (UCase(strOption1) = "TDFT" And UCase(strOption2) <> "TCSH") Then
                            StrRptCode = "VCH_IBT"
                        ElseIf UCase(strOption1) = "BTFR" Or UCase(strOption1) = "BDFT" Or UCase(strOption1) = "BCHK" Then
                            StrRptCode = "VCH_IBT"
                        Else
                            StrRptCode = "DEPDISP_IBT"

                            dsResr = objReports.FnGetParamByOrder(strUniqueID, StrRptCode)

                            ' ActualApp is parsed only when non-empty. A table holding the
                            ' header's BusnDt (as BusnsDate), InsGrpID and OprID is then added
                            ' beside the appropriation rows for the report.
                            If dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp") <> "" Then
                                dsAppData = objTdll.FnXMLToDS(dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp"))
                            End If
                            Dim BusnDt, InsGrpID, OprID As String
                            BusnDt = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BusnDt")
                            InsGrpID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID")
                            OprID = dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID")
                            Dim dtBusnDt As New DataTable
                            dtBusnDt.Columns.Add(New DataColumn("BusnsDate"))
                            dtBusnDt.Columns.Add(New DataColumn("InsGrpID"))
                            dtBusnDt.Columns.Add(New DataColumn("OprID"))
                            Dim drnew As DataRow = dtBusnDt.NewRow()
                            drnew.Item("BusnsDate") = BusnDt
                            drnew.Item("InsGrpID") = InsGrpID
                            drnew.Item("OprID") = OprID

                            dtBusnDt.Rows.Add(drnew)
                            dsAppData.Tables.Add(dtBusnDt)

                            strBusnXml = strApprXML
                            strApprXML = objTdll.FnDSToXML(dsAppData)

                            ' The appropriation is rendered in element format, and its escaped
                            ' brackets are restored in the same order as for the validator input
                            ' so it parses back as markup.
                            strApprXML = objTdll.FnXMLInEltFrmt(dsAppData)

                            strApprXML = strApprXML.Replace("&lt;", "<")
                            strApprXML = strApprXML.Replace("&gt;", ">")
                            strApprXML = strApprXML.Replace("&amp;gt;", ">")
                            strApprXML = strApprXML.Replace("&amp;lt;", "<")
                            dsData1 = objTdll.FnXMLToDS(strApprXML)


                            ' When the first ApprRec row has GLHeadName "MI", its OSAmt takes the
                            ' amount chosen from the BOXML above.
                            If dsData1.Tables("ApprRec").Rows(0).Item("GLHeadName") = "MI" Then

                                dsData1.Tables("ApprRec").Rows(0).Item("OSAmt") = StrODAmt

                            End If
                            strApprXML = objTdll.FnDSToXML(dsData1)

                            If dsResr(0) = "-1" Then


                                dsRptPrmtr = objTdll.FnXMLToDS(dsResr(1))
                                arrParamName = New String(dsRptPrmtr.Tables(0).Rows.Count - 1) {}
                                arrParamFldName = New String(dsRptPrmtr.Tables(0).Rows.Count - 1) {}
                                arrParamTblName = New String(dsRptPrmtr.Tables(0).Rows.Count - 1) {}
                                For X = 0 To dsRptPrmtr.Tables(0).Rows.Count - 1

                                    arrParamName(X) = dsRptPrmtr.Tables(0).Rows(X).Item("ParameterName")
                                    arrParamTblName(X) = dsRptPrmtr.Tables(0).Rows(X).Item("ParamTblName")
                                    arrParamFldName(X) = dsRptPrmtr.Tables(0).Rows(X).Item("ParameterField")
                                    strParamType = dsRptPrmtr.Tables(0).Rows(X).Item("ParamSection")

                                    ' ParamSection "D" reads the named field from the named dsDep
                                    ' table, "H" reads an environment value, "X" takes the
                                    ' appropriation XML and "V" takes the stored ParamValue. For
                                    ' example, a "D" parameter named p1 on a blank header field
                                    ' becomes "p1=Null". Other sections leave the bare name.
                                    If strParamType = "D" Then


                                        arrParamName(X) = arrParamName(X) & "=" & FnGetFldValues(dsDep, arrParamTblName(X), arrParamFldName(X))

                                    ElseIf strParamType = "H" Then
                                        arrParamName(X) = arrParamName(X) & "=" & objBnkSysGen.FnRtnEntColValue(ColnEntVar, arrParamFldName(X))

                                    ElseIf strParamType = "X" Then
                                        arrParamName(X) = arrParamName(X) & "=" & strApprXML
                                    ElseIf strParamType = "V" Then
                                        arrParamName(X) = arrParamName(X) + "=" + dsRptPrmtr.Tables(0).Rows(X).Item("ParamValue")
                                    End If
                                Next
                                objTxn.FuncCloseConnection(strUniqueID)

                                ' The connection is closed before rendering, and the report path
                                ' goes into TBLCONTROLDEF URL before the reply is built and
                                ' returned at once.
                                strRptPath = objViewReport.ViewReport(strUniqueID, StrRptCode, strUserID, arrParamName, Nothing, Nothing)
                                dsResr(0) = "-1"
                                dsDep.Tables("TBLCONTROLDEF").Rows(0).Item("URL") = strRptPath
                                dsResr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                                Return dsResr
                            End If
                        End If
                    End If

                    If StrRptCode <> "DEPDISP" Then

                        ' The VCH_IBT path arrives here. Parameters are built the same way, except
                        ' that "X" parameters take the element-format BOXML instead of the
                        ' appropriation.
                        dsResr = objReports.FnGetParamByOrder(strUniqueID, StrRptCode)

                        If dsResr(0) = "-1" Then
                            dsRptPrmtr = objTdll.FnXMLToDS(dsResr(1))
                            arrParamName = New String(dsRptPrmtr.Tables(0).Rows.Count - 1) {}
                            arrParamFldName = New String(dsRptPrmtr.Tables(0).Rows.Count - 1) {}
                            arrParamTblName = New String(dsRptPrmtr.Tables(0).Rows.Count - 1) {}
                            For X = 0 To dsRptPrmtr.Tables(0).Rows.Count - 1

                                arrParamName(X) = dsRptPrmtr.Tables(0).Rows(X).Item("ParameterName")
                                arrParamTblName(X) = dsRptPrmtr.Tables(0).Rows(X).Item("ParamTblName")
                                arrParamFldName(X) = dsRptPrmtr.Tables(0).Rows(X).Item("ParameterField")
                                strParamType = dsRptPrmtr.Tables(0).Rows(X).Item("ParamSection")

                                If strParamType = "D" Then


                                    arrParamName(X) = arrParamName(X) & "=" & FnGetFldValues(dsDep, arrParamTblName(X), arrParamFldName(X))

                                ElseIf strParamType = "H" Then
                                    arrParamName(X) = arrParamName(X) & "=" & objBnkSysGen.FnRtnEntColValue(ColnEntVar, arrParamFldName(X))

                                ElseIf strParamType = "X" Then
                                    arrParamName(X) = arrParamName(X) & "=" & StrXMLInEltFrmt
                                ElseIf strParamType = "V" Then
                                    arrParamName(X) = arrParamName(X) + "=" + dsRptPrmtr.Tables(0).Rows(X).Item("ParamValue")
                                End If
                            Next
                            objTxn.FuncCloseConnection(strUniqueID)
                            strRptPath = objViewReport.ViewReport(strUniqueID, StrRptCode, strUserID, arrParamName, Nothing, Nothing)
                            dsResr(0) = "-1"
                            dsDep.Tables("TBLCONTROLDEF").Rows(0).Item("URL") = strRptPath
                            dsResr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                        Else
                            ' When no parameters come back for the report code, the result is "0"
                            ' with V002.
                            dsResr(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTdll.FNReadResource("V002", strLang, "MSG"))
                            dsResr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                        End If
                    Else
                        dsResr(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V245", "Validation", objTdll.FNReadResource("V245", strLang, "MSG"))
                        dsResr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                    End If

                Else

                    ' A failed validation returns "0", with the validator's message XML standing
                    ' in for StrErrMsg.
                    dsResr(0) = "0"
                    StrErrMsg = dsResr(1)

                End If

            End If

            dsResr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return dsResr
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

    ''' <summary>
    ''' Returns the value in row 0 of the named field, from the first table whose name matches
    ''' exactly. A blank or whitespace value comes back as the text "Null", so the report parameter
    ''' always has a value. The table must have a row; if no table matches, the function returns
    ''' Nothing.
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        Try
            Dim strRetVal As Object
            Dim intCnt As Integer
            For intCnt = 0 To Ds.Tables.Count - 1

                If Ds.Tables(intCnt).TableName = TableName Then

                    strRetVal = Ds.Tables(intCnt).Rows(0).Item(FieldName)
                    If Len(Trim(strRetVal)) = 0 Then
                        strRetVal = "Null"
                    End If
                    Return strRetVal

                End If

            Next
        Catch ex As Exception
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Builds extra BO rows from the appropriation XML. When the XML has rows, FnInitBODS shapes an
    ''' empty ITEMDET table and FnFrameBO fills it. AppropXml is ByRef and is rewritten from the
    ''' same DataSet, so the amounts FnFrameBO resets go back to the caller. The return value is the
    ''' built rows in attribute format, or an empty string when none were made.
    ''' </summary>
    Private Function FnBOforXsIntRev(ByVal strUnqID As String, _
         ByVal DsOM As DataSet, _
         ByRef AppropXml As String) As String

        Try
            Dim DsBO As New DataSet
            Dim dsBoXml As New DataSet
            Dim BOXML As String = ""

            DsBO = objTdll.FnXMLToDS(AppropXml)
            If DsBO.Tables.Count <> 0 Then
                If DsBO.Tables(0).Rows.Count <> 0 Then
                    FnInitBODS(dsBoXml)
                    FnFrameBO(strUnqID, dsBoXml, DsBO, DsOM)
                    AppropXml = objTdll.FnDSToXML(DsBO)
                End If
            End If

            If dsBoXml.Tables.Count <> 0 Then
                If dsBoXml.Tables(0).Rows.Count <> 0 Then
                    BOXML = objTdll.FnXMLInAttrFrmt(dsBoXml)
                End If
            End If

            Return BOXML

        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Creates the ITEMDET schema for generated BO rows: fixed account columns, one column per GL
    ''' head returned for the operation, then the transaction, instrument and bookkeeping columns.
    ''' It also leaves the option list in DsOprDet for FnFrameBO. Column names come from data, so a
    ''' GL head named like a later fixed column, for example TxnAmount, makes Add throw.
    ''' </summary>
    Private Function FnInitBODS(ByRef dsCharge As DataSet)
        Try
            Dim dtCol As DataColumnCollection
            Dim intCntr As Integer
            Dim StrArrDet(2) As String
            DsOprDet = New DataSet
            ' dsCharge is ByRef, so the caller's variable now points at this new DataSet.
            dsCharge = New DataSet

            dsCharge.Tables.Add("ITEMDET")
            dtCol = dsCharge.Tables(0).Columns

            StrArrDet = objDal.Func_SAM_sSelOprsOptions(strUniqueID, stroprID)
            DsOprDet = objTdll.FnXMLToDS(StrArrDet(1))
            With dtCol
                .Add("HeadName", Type.GetType("System.String"))
                .Add("BrID", Type.GetType("System.String"))
                .Add("PrdID", Type.GetType("System.String"))
                .Add("AcctID", Type.GetType("System.String"))

                For intCntr = 0 To DsOprDet.Tables(0).Rows.Count - 1
                    .Add(DsOprDet.Tables(0).Rows(intCntr).Item("GLHeadName"), Type.GetType("System.String"))
                Next intCntr
                .Add("TxnAmount", Type.GetType("System.String"))
                .Add("AOprtnID", Type.GetType("System.String"))

                .Add("TxnBranch", Type.GetType("System.String"))
                .Add("TxnProduct", Type.GetType("System.String"))
                .Add("TxnACNo", Type.GetType("System.String"))
                .Add("TxnJVNo", Type.GetType("System.String"))
                .Add("TxnChqNo", Type.GetType("System.String"))
                .Add("TxnChqDt", Type.GetType("System.String"))
                .Add("TxnDraweeBnk", Type.GetType("System.String"))
                .Add("TxnDraweeBrn", Type.GetType("System.String"))
                .Add("TxnInFavour", Type.GetType("System.String"))
                .Add("GLType", Type.GetType("System.String"))
                .Add("GLHead", Type.GetType("System.String"))
                .Add("ValueDt", Type.GetType("System.String"))
                .Add("AvailDt", Type.GetType("System.String"))
                .Add("Narration", Type.GetType("System.String"))
                .Add("Option", Type.GetType("System.String"))
                .Add("PKID", Type.GetType("System.String"))
                .Add("IDHID", Type.GetType("System.String"))
                .Add("AutoCr", Type.GetType("System.String"))
                .Add("GLHeadGrp", Type.GetType("System.String"))
                .Add("VchType", Type.GetType("System.String"))
                .Add("HdrUnqID", Type.GetType("System.String"))
                .Add("InsGrpSlNo", Type.GetType("System.String"))
                .Add("IsIDH", Type.GetType("System.String"))
                .Add("GrdRecStatus", Type.GetType("System.String"))
                .Add("TokenNo", Type.GetType("System.String"))
                .Add("TmpVch", Type.GetType("System.String"))

                .Add("Purpose", Type.GetType("System.String"))
                .Add("ChargeID", Type.GetType("System.String"))
                .Add("CyID", Type.GetType("System.String"))
                .Add("TxnID", Type.GetType("System.String"))
                .Add("FASTxnID", Type.GetType("System.String"))
                .Add("BRSID", Type.GetType("System.String"))
                .Add("OprID", Type.GetType("System.String"))

            End With
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Turns negative overdue amounts for the header account into one ITEMDET row. For each ApprRec
    ''' row in the filtered view, the inner loop finds rows with the same keys and OptnTypeID. Rows
    ''' with OptnTypeID 1 or with a non-negative OverDueAmt are skipped. The first qualifying row
    ''' creates the ITEMDET row and fills it from the Fn_SAM_sGetXsIntRev lookup; each later one
    ''' adds its amount to that row.
    ''' </summary>
    Private Function FnFrameBO(ByVal StrUnqID As String, _
        ByRef DsXsInt As DataSet, ByRef DsApp As DataSet, _
        ByVal DsOM As DataSet)

        Try
            Dim intRow As Integer
            Dim NewRows As DataRow

            Dim Tagflg As Integer = 0
            Dim DsBO As New DataSet
            Dim DvOM As DataView
            Dim intCol, intColCnt As Integer
            Dim StrFetchBO(2) As String
            DvOM = New DataView(DsApp.Tables("ApprRec"))
            ' The filter is set on the table's DefaultView, and the loops read through that view.
            ' The filter does not involve OverDueAmt, so resetting amounts inside the loop leaves
            ' the view's rows unchanged.
            DvOM.Table.DefaultView.RowFilter = "AcctID='" & DsOM.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID") & "' and PrdID='" & DsOM.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID") & "' and BrID='" & DsOM.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID") & "'"

            For intCol = 0 To DvOM.Table.DefaultView.Count - 1
                For intColCnt = 0 To DsApp.Tables("ApprRec").Rows.Count - 1
                    If DsApp.Tables("ApprRec").Rows(intColCnt).Item("BrID") = DsOM.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID") And _
                    DsApp.Tables("ApprRec").Rows(intColCnt).Item("PrdID") = DsOM.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID") And _
                        DsApp.Tables("ApprRec").Rows(intColCnt).Item("AcctID") = DsOM.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID") And _
                        DsApp.Tables("ApprRec").Rows(intColCnt).Item("OptnTypeID") = DvOM.Table.DefaultView(intCol).Item("OptnTypeID") Then

                        ' Tagflg 0 means no row has been made yet; setting it to 2 sends later
                        ' matches to the add-on branch.
                        If Tagflg = 0 And DvOM.Table.DefaultView(intCol).Item("OptnTypeID") <> 1 And DvOM.Table.DefaultView(intCol).Item("OverDueAmt") < 0 Then
                            Tagflg = 2
                            NewRows = DsXsInt.Tables(0).NewRow
                            DsXsInt.Tables(0).Rows.Add(NewRows)

                            ' Every GL head column starts at 0.0, so heads without an overdue
                            ' amount still carry a number.
                            For intRow = 0 To DsOprDet.Tables(0).Rows.Count - 1
                                With NewRows
                                    .Item(DsOprDet.Tables(0).Rows(intRow).Item("GLHeadName")) = 0.0
                                End With
                            Next intRow

                            NewRows.Item("BrID") = DsApp.Tables("ApprRec").Rows(intColCnt).Item("BrID")

                            NewRows.Item("PrdID") = DsApp.Tables("ApprRec").Rows(intColCnt).Item("PrdID")
                            NewRows.Item("AcctID") = DsApp.Tables("ApprRec").Rows(intColCnt).Item("AcctID")
                            ' A negative overdue amount is rounded to two places and negated:
                            ' -150.456 gives 150.46, both as TxnAmount and as the value of that
                            ' row's GL head column.
                            NewRows.Item("TxnAmount") = Math.Round(CDbl(DvOM.Table.DefaultView(intCol).Item("OverDueAmt")), 2) * -1
                            NewRows.Item("TxnBranch") = strOprBrID

                            With NewRows
                                .Item(DsApp.Tables("ApprRec").Rows(intColCnt).Item("GLHeadName")) = Math.Round(CDbl(DvOM.Table.DefaultView(intCol).Item("OverDueAmt")), 2) * -1

                            End With

                            StrFetchBO = Fn_SAM_sGetXsIntRev(StrUnqID, strMnuId, stroprID, DsApp.Tables("ApprRec").Rows(intColCnt).Item("OptnTypeID"), DsApp.Tables("ApprRec").Rows(intColCnt).Item("PrdID"))

                            ' Only a successful BO lookup fills the settlement, GL and voucher
                            ' fields and resets OverDueAmt and PendAmt of the matched ApprRec row
                            ' to 0.
                            If StrFetchBO(0) = "-1" Then
                                DsBO = objTdll.FnXMLToDS(StrFetchBO(1))
                                NewRows.Item("AOprtnID") = DsBO.Tables(0).Rows(0).Item("AOprtnID")
                                NewRows.Item("TxnProduct") = DsApp.Tables("ApprRec").Rows(intColCnt).Item("PrdID")
                                NewRows.Item("TxnACNo") = DsApp.Tables("ApprRec").Rows(intColCnt).Item("AcctID")
                                NewRows.Item("Option") = DsBO.Tables(0).Rows(0).Item("SetlmntID")
                                NewRows.Item("HeadName") = DsBO.Tables(0).Rows(0).Item("HeadName")
                                NewRows.Item("GLHeadGrp") = DsBO.Tables(0).Rows(0).Item("GLHeadGrp")
                                NewRows.Item("VchType") = DsBO.Tables(0).Rows(0).Item("VchType")
                                NewRows.Item("GLType") = DsBO.Tables(0).Rows(0).Item("GLType")
                                NewRows.Item("GLHead") = DsBO.Tables(0).Rows(0).Item("GLHead")
                                NewRows.Item("AutoCr") = DsBO.Tables(0).Rows(0).Item("AutoCr")
                                NewRows.Item("IDHID") = DsBO.Tables(0).Rows(0).Item("IDHID")

                                NewRows.Item("OprID") = stroprID
                                NewRows.Item("CyID") = DsOM.Tables("INT_tInstLdgrHdr").Rows(0).Item("CyID")
                                NewRows.Item("TxnChqNo") = " "
                                NewRows.Item("TxnChqDt") = " "
                                NewRows.Item("TxnDraweeBnk") = " "
                                NewRows.Item("TxnDraweeBrn") = " "
                                NewRows.Item("TxnInFavour") = " "
                                NewRows.Item("PKID") = " "
                                NewRows.Item("IsIDH") = strIDHFetch
                                NewRows.Item("GrdRecStatus") = "NI"
                                NewRows.Item("TokenNo") = " "
                                NewRows.Item("TmpVch") = " "
                                NewRows.Item("TxnJVNo") = ""
                                NewRows.Item("ValueDt") = strBusnDt
                                NewRows.Item("AvailDt") = strBusnDt
                                NewRows.Item("Purpose") = "Auto"
                                NewRows.Item("ChargeID") = ""
                                NewRows.Item("Narration") = "Oprtn. ID " & stroprID & " "
                                ' HdrUnqID is the header counter read by FnFetchAppropDet.
                                ' InsGrpSlNo is one past the grid's current row count, so 3 grid
                                ' rows give 4.
                                NewRows.Item("HdrUnqID") = IntHdrCnt
                                NewRows.Item("InsGrpSlNo") = dsDep.Tables("TBLCONTROL").Rows(0).Item("GetGridRowsCnt") + 1

                                DsApp.Tables("ApprRec").Rows(intColCnt).Item("OverDueAmt") = 0
                                DsApp.Tables("ApprRec").Rows(intColCnt).Item("PendAmt") = 0

                            End If
                        ElseIf Tagflg <> 0 And DvOM.Table.DefaultView(intCol).Item("OptnTypeID") <> 1 And DvOM.Table.DefaultView(intCol).Item("OverDueAmt") < 0 Then


                            With DsXsInt.Tables(0).Rows(DsXsInt.Tables(0).Rows.Count - 1)
                                ' Later matches add to the last row: a second overdue of -20 turns
                                ' TxnAmount 150.46 into 170.46 and puts 20 in its own GL head
                                ' column. VB converts the string column value to a number for the
                                ' addition.
                                .Item("TxnAmount") += Math.Round(CDbl(DvOM.Table.DefaultView(intCol).Item("OverDueAmt")), 2) * -1

                                .Item(DsApp.Tables("ApprRec").Rows(intColCnt).Item("GLHeadName")) = Math.Round(CDbl(DvOM.Table.DefaultView(intCol).Item("OverDueAmt")), 2) * -1

                            End With


                        End If
                    End If
                Next
            Next
            Tagflg = 0

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads the appropriation for the header account into TBLCONTROL ActualApp and returns "-1",
    ''' or returns a message code from the overdue lookup. If ActualApp already lists rows for this
    ''' account, it returns "-1" without change; if it lists only other accounts, the new rows are
    ''' spliced into the same root. For a preclosure, it also builds BO rows through FnBOforXsIntRev
    ''' and appends them to BOXML.
    ''' </summary>
    Private Function FnFetchAppropDet() As String
        Try

            Dim dsAppropOD As New DataSet
            Dim strPendApp, StrActApp As String
            Dim dsActApp As New DataSet
            Dim dvActApp As DataView
            Dim arrApp(2) As String
            arrApp(0) = "-1"

            strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, stroprID)
            strPendApp = dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp")
            StrActApp = dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp")
            If strPendApp = "" Then
                ' A placeholder PendingApp is used when none was sent, so the paths that store
                ' appropriation rows never write PendingApp back empty.
                strPendApp = "<Apprptn><ApprRec OptnType="" OverDueAmt="" PendAmt="" OSAmt="" /></Apprptn>"
            End If


            If StrActApp <> "" Then

                'Set ActualApp in DataSet

                dsActApp = objTdll.FnXMLToDS(StrActApp)

                dvActApp = New DataView(dsActApp.Tables(0))
                ' The filter matches the header's AcctID, PrdID and BrID; any match means this
                ' account's appropriation is already loaded.
                dvActApp.Table.DefaultView.RowFilter = "AcctID='" & dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID") & "' and PrdID='" & dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID") & "' and BrID='" & dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID") & "'"


                If dvActApp.Table.DefaultView.Count = 0 And arrApp(0) <> "0" Then

                    dsAppropOD = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, strBusnDt, strOprtnType))
                    If StrActApp = "" Then
                        StrActApp = StrActApp & objTdll.FnXMLInAttrFrmt(dsAppropOD)

                    Else
                        ' Removing "<Apprptn>" from the new XML and replacing the existing
                        ' "</Apprptn>" with it moves the new rows inside the existing root. For
                        ' example, "<Apprptn><ApprRec A/></Apprptn>" plus "<Apprptn><ApprRec
                        ' B/></Apprptn>" become "<Apprptn><ApprRec A/><ApprRec B/></Apprptn>".
                        Dim StrAddcusStr As String = objTdll.FnXMLInAttrFrmt(dsAppropOD).Replace("<Apprptn>", "")
                        StrActApp = StrActApp.Replace("</Apprptn>", StrAddcusStr)
                        dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendApp
                        dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = StrActApp
                    End If

                    If UCase(strOprtnType) = "PRECLOSURE" Then

                        ' Example: with HdrCnt 5 and GetGridRowsCnt 3, the generated row gets
                        ' HdrUnqID 5 and InsGrpSlNo 4. TBLCONTROL is then left with HdrCnt 4 and
                        ' GetGridRowsCnt 4 for the next generated row.
                        IntHdrCnt = dsDep.Tables("TBLCONTROL").Rows(0).Item("HdrCnt")

                        strBOXml = FnBOforXsIntRev(strUniqueID, dsDep, StrActApp)

                        If strBOXml <> "" Then
                            strBsnsXML = dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML")
                            If strBsnsXML <> "" Then
                                strBsnsXML = objXMLMsg.GetTagValue(strBsnsXML, "NewDataSet")
                            End If
                            ' The existing BOXML rows and the new rows are each taken from inside
                            ' their NewDataSet roots and joined under one new NewDataSet root.
                            strBsnsXML = "<NewDataSet>" & strBsnsXML & objXMLMsg.GetTagValue(strBOXml, "NewDataSet") & "</NewDataSet>"


                            dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML") = strBsnsXML
                            dsDep.Tables("TBLCONTROL").Rows(0).Item("HdrCnt") = IntHdrCnt - 1
                            dsDep.Tables("TBLCONTROL").Rows(0).Item("GetGridRowsCnt") = dsDep.Tables("TBLCONTROL").Rows(0).Item("GetGridRowsCnt") + 1

                        End If

                    End If
                    dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendApp
                    dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = StrActApp

                    Return "-1"
                Else

                    Return "-1"

                End If

            Else
                If arrApp(0) <> "0" Then

                    dsAppropOD = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, strBusnDt, strOprtnType))

                    If dsAppropOD.Tables.Count <> 0 Then
                        If dsAppropOD.Tables(0).Rows.Count <> 0 Then
                            ' A result with more than one column is appropriation data. A
                            ' single-column result carries a message code in its first cell, which
                            ' is returned after PendingApp and ActualApp are cleared.
                            If dsAppropOD.Tables(0).Columns.Count <> 1 Then
                                StrActApp = objTdll.FnXMLInAttrFrmt(dsAppropOD)

                                dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendApp
                                dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = StrActApp

                                If UCase(strOprtnType) = "PRECLOSURE" Then

                                    IntHdrCnt = dsDep.Tables("TBLCONTROL").Rows(0).Item("HdrCnt")

                                    strBOXml = FnBOforXsIntRev(strUniqueID, dsDep, StrActApp)

                                    If strBOXml <> "" Then
                                        strBsnsXML = dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML")
                                        If strBsnsXML <> "" Then
                                            strBsnsXML = objXMLMsg.GetTagValue(strBsnsXML, "NewDataSet")
                                        End If
                                        strBsnsXML = "<NewDataSet>" & strBsnsXML & objXMLMsg.GetTagValue(strBOXml, "NewDataSet") & "</NewDataSet>"

                                        dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML") = strBsnsXML
                                        dsDep.Tables("TBLCONTROL").Rows(0).Item("HdrCnt") = IntHdrCnt - 1
                                        dsDep.Tables("TBLCONTROL").Rows(0).Item("GetGridRowsCnt") = dsDep.Tables("TBLCONTROL").Rows(0).Item("GetGridRowsCnt") + 1

                                    End If
                                End If

                                dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendApp
                                dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = StrActApp
                                Return "-1"

                            Else
                                dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = ""
                                dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = ""

                                Return dsAppropOD.Tables(0).Rows(0).Item(0)

                            End If

                        End If
                    End If
                End If
            End If
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Insert path for NC and GC. It checks whether approval is needed, runs the business
    ''' validation and, inside a transaction, posts the ledger entry; GC also deletes the draft. On
    ''' success, FnUpdateRegister records the IBT against the new InsGrpID before the commit. The
    ''' reply then carries P023 with that number, plus P020 when approval is needed or P006
    ''' otherwise. Each failure rolls back and shows InsGrpID 1 instead of 0.
    ''' </summary>
    Private Function FnInsertTransDet(ByVal strXML As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strArrResult(2), dsApprRslt(2), strErrStatus(4) As String
            Dim blnTxnFlg As Boolean = True

            Dim dsChrgs As New DataSet
            Dim strArrAppr(2) As String

            Dim Strmsg As String = "N"
            Dim dsResult As New DataSet


            strTxnFlg = ""
            Dim strArrFASDet(2) As String
            DsVald = New DataSet

            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsDep, StrErrMsg, XMLSchema)

            Dim strIBTNo As String
            strIBTNo = dsDep.Tables("IBT_tRegister").Rows(0).Item("IBTNo")
            Dim strBOXMLDet As String
            strBOXMLDet = dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML")

            If strIDHFetch <> "Y" Then
                ' InsGrpID 0 is written before the XML is serialized again below, so the posting
                ' helper receives it.
                dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0
            End If
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)

            strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            If strBsnsXML <> "" Then


                ' FnChkApprvTXN returning "0" means approval is needed, which sets strAppTag to
                ' "Y".
                strArrResult = objApprval.FnChkApprvTXN(strUniqueID, FnRtnXMLForApprvl())
                If strArrResult(0) = "0" Then
                    strAppTag = "Y"
                Else
                    strAppTag = "N"
                End If

                strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, stroprID)


                dsApprRslt = objDal.Fn_SAM_sBusnsValdn(strUniqueID, strBsnsXML, strMnuId, strOprBrID)

                ' Business validation runs on the BOXML, menu and operating branch before any
                ' transaction begins. Status "0" means rejected; any other status lets posting go
                ' on.
                If dsApprRslt(0) <> "0" Then

                    'Begin Transaction  

                    objTxn.FuncBeginTransaction(strUniqueID)
                    strTxnFlg = "Y"


                    ObjILP.ScrXmlCaption = ScrCaptnSchema


                    strErrStatus = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "INT", "RSAPP", AllowOverride)

                    If strErrStatus(0) = "-1" Then
                        strArrResult(0) = strErrStatus(0)
                        StrErrMsg = strErrStatus(4)
                        ' Element 1 of a successful posting is the new InsGrpID, and element 4 is
                        ' the message XML, which replaces StrErrMsg.
                        intInsGrp = strErrStatus(1)


                        If strOperation = "GC" And strArrResult(0) <> "0" Then

                            objDraft.FnInitComp()
                            ' strArrResult is replaced by the draft delete result. A delete
                            ' returning "0" adds P027 and turns the outcome into a rollback below.
                            strArrResult = objDraft.FnDeleteDraft(strUniqueID, strPKID)
                            If strArrResult(0) = "0" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "Process", objTdll.FNReadResource("P027", strLang, "MSG"))
                            End If
                        End If

                    Else
                        ' Status "0" with "0" in element 1 is a plain failure. Status "0" with
                        ' anything else there carries message XML, which replaces StrErrMsg.
                        If strErrStatus(0) = "0" And strErrStatus(1) = "0" Then
                            strArrResult(0) = "0"
                        ElseIf strErrStatus(0) = "0" Then
                            StrErrMsg = strErrStatus(1)
                            Strmsg = "Y"
                            strArrResult(0) = strErrStatus(0)
                        End If

                    End If
                Else

                    DsVald = objTdll.FnXMLToDS(dsApprRslt(1))
                    Dim strValMsg As String
                    For inti = 0 To DsVald.Tables(0).Rows.Count - 1
                        strValMsg = objXMLMsg.FnGetMsg(DsVald.Tables(0).Rows(inti).Item("ERRORNO"), strLang, DsVald.Tables(0).Rows(inti).Item("CTRL"), "INT_tInstLdgrHdr", ScrXmlCaption)
                        strValMsg = strValMsg + " " + DsVald.Tables(0).Rows(inti).Item("VALUE")
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, DsVald.Tables(0).Rows(inti).Item("ERRORNO"), "VALIDATION", strValMsg)
                    Next
                    strArrResult(0) = "0"
                    strArrResult(1) = StrErrMsg
                    Strmsg = "Y"

                End If
            End If

            If strArrResult(0) = "-1" Then
                strTxnFlg = "N"
                Dim arrSetUnauthTran(2) As String
                ' The register update gets the IBT number, the BOXML, the new InsGrpID, the
                ' approval flag and the user. Only its "-1" commits, so the posting and the
                ' register change stand or fall together.
                arrSetUnauthTran = objDal.FnUpdateRegister(strUniqueID, strIBTNo, strBOXMLDet, intInsGrp, strAppTag, strUserID)
                If arrSetUnauthTran(0) = "-1" Then
                    objTxn.FuncCommitTransaction(strUniqueID)
                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = intInsGrp

                    ' P023 takes the InsGrpID as its parameter; for example, 57 is filled into the
                    ' P023 text.
                    strMsgs = objXMLMsg.FnAssgnMsgParam(intInsGrp.ToString, objTdll.FNReadResource("P023", strLang, "MSG"))
                    If strAppTag = "Y" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objTdll.FNReadResource("P020", strLang, "MSG"))

                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "Process", objTdll.FNReadResource("P006", strLang, "MSG"))

                    End If
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "Process", strMsgs)

                Else
                    objTxn.FuncRollbackTransaction(strUniqueID)
                    ' A rolled-back insert shows InsGrpID 1 rather than 0 on the screen.
                    If dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0 Then
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 1

                    End If
                    strTxnFlg = "N"
                End If

            ElseIf strArrResult(0) = "0" And Strmsg = "N" Then


                objTxn.FuncRollbackTransaction(strUniqueID)

                If dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0 Then
                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 1

                End If

                strTxnFlg = "N"

            Else
                objTxn.FuncRollbackTransaction(strUniqueID)
                If dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0 Then
                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 1

                End If
                strTxnFlg = "N"
            End If

            strArrResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strArrResult
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUniqueID)

            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

    ''' <summary>
    ''' Update path for MC. Like the insert path, it checks approval and validation first, but
    ''' validation must return "-1". The posting inserts when strIDHFetch is "Y" and updates
    ''' otherwise. When approval is needed, Func_DEP_sINSInstLdgr_H follows, and in the strIDHFetch
    ''' case an unauthorised transaction is recorded. Success commits with P001; a plain failure
    ''' rolls back with E001; failures that carry messages roll back and keep those messages.
    ''' </summary>
    Private Function FnUpdateTransDet(ByVal strXML As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strArrResult(2), dsApprRslt(2), strErrStatus(4) As String
            Dim strSendToEdit As String = "N"

            Dim DsApprDet As DataSet
            DsVald = New DataSet
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)

            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsDep, StrErrMsg, XMLSchema)

            Dim strIBTNo As String
            Dim strBOXMLDet As String
            strIBTNo = dsDep.Tables("IBT_tRegister").Rows(0).Item("IBTNo")
            strBOXMLDet = dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML")

            If strBsnsXML <> "" Then
                strArrResult = objApprval.FnChkApprvTXN(strUniqueID, FnRtnXMLForApprvl())
                If strArrResult(0) = "0" Then
                    strAppTag = "Y"
                Else
                    strAppTag = "N"
                End If

                dsApprRslt = objDal.Fn_SAM_sBusnsValdn(strUniqueID, strBsnsXML, strMnuId, strOprBrID)
                If dsApprRslt(0) = "-1" Then
                    objTxn.FuncBeginTransaction(strUniqueID)
                    strTxnFlg = "Y"

                    ObjILP.ScrXmlCaption = ScrCaptnSchema
                    If strIDHFetch = "Y" Then
                        strErrStatus = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "INT", , AllowOverride)
                    Else
                        strErrStatus = ObjILP.FnUpdateInstLdgrEntry(strUniqueID, strXML, "INT", , AllowOverride)
                    End If

                    If strErrStatus(0) = "-1" Then
                        StrErrMsg = strErrStatus(4)
                        intInsGrp = strErrStatus(1)
                        strArrResult(0) = "-1"
                        If strAppTag = "Y" Then
                            ' Each later step replaces strArrResult, so a failing
                            ' Func_DEP_sINSInstLdgr_H or FnInsertUnauthTxn ends in the rollback
                            ' below.
                            strArrResult = objDal.Func_DEP_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)
                        End If
                        If strIDHFetch = "Y" And strArrResult(0) = "-1" Then
                            strArrResult = objApprval.FnInsertUnauthTxn(strUniqueID, FnRtnXMLForApprvl())
                        End If
                    Else
                        ' Status "0" with element 1 "0" gives E001 below. Status "0" with message
                        ' XML sets strSendToEdit, so only that XML is shown.
                        If strErrStatus(0) = "0" And strErrStatus(1) = "0" Then
                            strArrResult(0) = "0"
                        ElseIf strErrStatus(0) = "0" Then
                            StrErrMsg = strErrStatus(1)
                            strSendToEdit = "Y"
                            strArrResult(0) = strErrStatus(0)
                        End If
                    End If
                Else

                    DsVald = objTdll.FnXMLToDS(dsApprRslt(1))
                    Dim strValMsg As String
                    For inti = 0 To DsVald.Tables(0).Rows.Count - 1
                        strValMsg = objXMLMsg.FnGetMsg(DsVald.Tables(0).Rows(inti).Item("ERRORNO"), strLang, DsVald.Tables(0).Rows(inti).Item("CTRL"), "INT_tInstLdgrHdr", ScrXmlCaption)
                        strValMsg = strValMsg + " " + DsVald.Tables(0).Rows(inti).Item("VALUE")
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, DsVald.Tables(0).Rows(inti).Item("ERRORNO"), "VALIDATION", strValMsg)
                    Next
                    strArrResult(0) = "0"
                    strArrResult(1) = StrErrMsg
                    strSendToEdit = "Y"

                End If
            End If

            If strArrResult(0) = "-1" Then
                strTxnFlg = "N"
                objTxn.FuncCommitTransaction(strUniqueID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objTdll.FNReadResource("P001", strLang, "MSG"))
            ElseIf strArrResult(0) = "0" And strSendToEdit = "N" Then

                objTxn.FuncRollbackTransaction(strUniqueID)
                strTxnFlg = "N"
                If dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0 Then
                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 1

                End If
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"))
            Else
                objTxn.FuncRollbackTransaction(strUniqueID)

                If dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0 Then
                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 1

                End If
                strTxnFlg = "N"
            End If
            strArrResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strArrResult
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

    ''' <summary>
    ''' Approve path for A and VA. Inside one transaction it runs FnJLPosting_DIV1 for the listed
    ''' products, approves the ledger entry, calls Func_DEP_sINSInstLdgr_H, then approves the
    ''' register. Only a register result of -1 commits, adding P003. Any failure rolls back with no
    ''' message added here and shows InsGrpID 1 instead of 0.
    ''' </summary>
    Private Function FnApproveTransDet(ByVal strXML As String, ByVal AllowOverride As Boolean)
        Try
            Dim dsChrgCal, DsNBase, dsApp As New DataSet
            Dim strIBTNo As String

            Dim blnTxnFlg As Boolean = True

            Dim strResult(4), strArrFASDet(2) As String
            DsVald = New DataSet
            strMsgID = ""
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, stroprID)

            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            strIBTNo = dsDep.Tables("IBT_tRegister").Rows(0).Item("IBTNo")

            DsNBase = objTdll.FnXMLToDS(dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML"))
            Dim strProductID, strTxnAmount, strACTNO As String
            ' The product, amount and account come from the first BOXML row only.
            strProductID = DsNBase.Tables(0).Rows(0).Item("TxnProduct")
            strTxnAmount = DsNBase.Tables(0).Rows(0).Item("TxnAmount")
            strACTNO = DsNBase.Tables(0).Rows(0).Item("TxnACNo")
            strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)

            objTxn.FuncBeginTransaction(strUniqueID)
            strTxnFlg = "Y"
            ' For products outside this list, strArrFASDet(0) stays Nothing, which VB compares as
            ' an empty string, so the test below still passes and approval runs.
            If strProductID = "1115" Or strProductID = "1116" Or strProductID = "1117" Or strProductID = "1118" Or strProductID = "1119" Or strProductID = "1120" Or strProductID = "1121" Or strProductID = "1122" Or strProductID = "1123" Or strProductID = "1124" Or strProductID = "1125" Or strProductID = "1126" Or strProductID = "1127" Or strProductID = "1128" Or strProductID = "1129" Then
                strArrFASDet = objDal.FnJLPosting_DIV1(strUniqueID, strUserID, strBusnDt, strOprBrID, strProductID, strTxnAmount, strACTNO, strXML)
            End If
            If strArrFASDet(0) <> "0" Then
                ' The approve result replaces strArrFASDet, so a "0" from it also stops the
                ' register step.
                strResult = ObjILP.FnApproveInstLdgrEntry(strUniqueID, strXML, "INT", "RSAPP", AllowOverride)
                strArrFASDet = strResult
            End If
            ' If FnJLPosting_DIV1 returned "0", approval is skipped and strResult(0) is still
            ' Nothing, so this step is skipped too and the rollback branch runs.
            If strResult(0) = "-1" Then

                intInsGrp = strResult(1)
                strArrFASDet = objDal.Func_DEP_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)

            End If

            If strArrFASDet(0) <> "0" Then


                strArrFASDet = objDal.FnApproveRegister(strUniqueID, strIBTNo, strUserID)
                ' CDbl is applied to the status, so the register step must return a numeric
                ' status; -1 commits.
                If CDbl(strArrFASDet(0)) = -1 Then
                    strArrFASDet(0) = "-1"
                    strTxnFlg = "N"
                    strMsgID = "P003"
                    objTxn.FuncCommitTransaction(strUniqueID)
                Else
                    strArrFASDet(0) = "0"
                    strTxnFlg = "N"
                    If dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0 Then
                        dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 1

                    End If
                    objTxn.FuncRollbackTransaction(strUniqueID)

                End If
            Else

                strArrFASDet(0) = "0"

                strTxnFlg = "N"
                If dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0 Then
                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 1

                End If
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If


            If strMsgID <> "" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgID, "Process", objTdll.FNReadResource(strMsgID, strLang, "MSG"))
            End If

            strArrFASDet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strArrFASDet

        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUniqueID)

            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

    ''' <summary>
    ''' Builds the grid XML for an existing InsGrpID. It returns "0" when the DAL sends a Msg
    ''' column, and "2" for a modify or "3" for a view when the DAL sends no tables. Table 1 lists
    ''' serial numbers and table 0 holds detail rows. Each serial becomes one grid row whose
    ''' TxnAmount sums its detail amounts and whose GL head columns hold each detail amount.
    ''' Appropriation and charges are loaded per serial.
    ''' </summary>
    Private Function FnGetTxnDetForEdit() As String
        Try
            Dim i, j, intCntr As Integer

            Dim strArrDetl(2) As String
            Dim GridTxnDetRow As DataRow
            Dim intHdrCount As Integer
            Dim dvfilter As DataView
            Dim intGrp As Integer = 1
            Dim intFetchSlNo As Integer = 0
            Dim intFetchGrp As Integer = 1
            Dim doubAmount As Double
            Dim strStatus, strIBTNo As String
            dsDum = New DataSet
            dsHdrDet = New DataSet
            dsResult = New DataSet
            dsHdrUnqDet = New DataSet

            With dsDep.Tables("INT_tInstLdgrHdr").Rows(0)
                strJVNo = ""

                ' An intInsGrp of 0, compared with the string "0", leaves the header showing
                ' InsGrpID 1.
                If intInsGrp = "0" Then
                    .Item("InsGrpID") = 1
                End If
            End With

            strIBTNo = dsDep.Tables("IBT_tRegister").Rows(0).Item("IBTNo")

            ' The status passed to the selection is "Y" for held, "V" for view and "N" otherwise.
            If strOperation = "H" Then
                strStatus = "Y"
            ElseIf strOperation = "V" Then
                strStatus = "V"
            Else
                strStatus = "N"
            End If

            strArrDetl(0) = "-1"

            If strArrDetl(0) <> "0" Then


                FnInitResultDS()
                ' strJVNo, reset to empty above, is passed to the selection along with the key
                ' values and status.
                strArrDetl = objDal.Func_DEP_sInstLdgr_SEL(strUniqueID, strIBTNo, strBrID, stroprID, strBusnDt, intInsGrp, strStatus, strJVNo, strIDHFetch, strPrdID)
                dsDum = objTdll.FnXMLToDS(strArrDetl(1))
                If dsDum.Tables.Count <> 0 Then

                    ' A Msg column in table 0 means the DAL returned a message instead of rows;
                    ' the result is then "0" with approve and reject off.
                    If Not dsDum.Tables(0).Columns.Contains("Msg") Then

                        ' intHdrCount is fixed at 1, so the outer loop runs once and the serial
                        ' loop does the work.
                        intHdrCount = 1
                        i = 0

                        For i = 0 To intHdrCount - 1
                            For j = 0 To dsDum.Tables(intFetchGrp).Rows.Count - 1
                                ' Each serial's detail rows are found by filtering table 0 on
                                ' InsGrpSlNo through the table's DefaultView, which every read
                                ' below uses.
                                dvfilter = New DataView(dsDum.Tables(intFetchSlNo))
                                dvfilter.Table.DefaultView.RowFilter = "InsGrpSlNo ='" & dsDum.Tables(intFetchGrp).Rows(j).Item("insgrpSlno") & "'"
                                dvfilter.RowStateFilter = DataViewRowState.ModifiedCurrent
                                GridTxnDetRow = dsResult.Tables(0).NewRow()

                                dsResult.Tables(0).Rows.Add(GridTxnDetRow)
                                With dsResult.Tables(0).Rows(intCntr)

                                    strJVNo = dvfilter.Table.DefaultView(0).Item("TxnJVNo")

                                    ' The header account is overwritten for each serial, so after
                                    ' the loop it holds the last serial's values.
                                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID") = dvfilter.Table.DefaultView(0).Item("AcctID")
                                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID") = dvfilter.Table.DefaultView(0).Item("BrID")
                                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID") = dvfilter.Table.DefaultView(0).Item("PrdID")
                                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("CyID") = dvfilter.Table.DefaultView(0).Item("CyID")

                                    .Item("HeadName") = dvfilter.Table.DefaultView(0).Item("SetlmntName")
                                    .Item("BrID") = dvfilter.Table.DefaultView(0).Item("BrID")
                                    .Item("PrdID") = dvfilter.Table.DefaultView(0).Item("PrdID")
                                    .Item("AcctID") = dvfilter.Table.DefaultView(0).Item("AcctID")
                                    .Item("TxnBranch") = dvfilter.Table.DefaultView(0).Item("TxnBrID")
                                    .Item("TxnProduct") = dvfilter.Table.DefaultView(0).Item("TxnPrdID")
                                    .Item("TxnACNo") = dvfilter.Table.DefaultView(0).Item("TxnAcctNo")
                                    .Item("TxnJVNo") = dvfilter.Table.DefaultView(0).Item("TxnJVNo")
                                    .Item("TxnChqNo") = dvfilter.Table.DefaultView(0).Item("InstrNo")
                                    .Item("TxnDraweeBnk") = dvfilter.Table.DefaultView(0).Item("DrawnBnk")
                                    .Item("TxnDraweeBrn") = dvfilter.Table.DefaultView(0).Item("DrawnBr")
                                    .Item("TxnInFavour") = dvfilter.Table.DefaultView(0).Item("InFavourof")
                                    .Item("GLType") = dvfilter.Table.DefaultView(0).Item("GLHeadIdCD")
                                    .Item("GLHead") = dvfilter.Table.DefaultView(0).Item("GLHead")
                                    .Item("InsGrpID") = intInsGrp
                                    If Not IsNothing(dvfilter.Table.DefaultView(0).Item("InstrDt")) Then
                                        ' Dates are converted to strings with the hi-IN culture.
                                        .Item("TxnChqDt") = Convert.ToString(dvfilter.Table.DefaultView(0).Item("InstrDt"), cul)
                                    Else

                                        .Item("TxnChqDt") = dvfilter.Table.DefaultView(0).Item("InstrDt")


                                    End If
                                    If Not IsNothing(dvfilter.Table.DefaultView(0).Item("ValueDt")) Then
                                        .Item("ValueDt") = Convert.ToString(dvfilter.Table.DefaultView(0).Item("ValueDt"), cul)
                                    Else

                                        .Item("ValueDt") = dvfilter.Table.DefaultView(0).Item("ValueDt")


                                    End If
                                    If Not IsNothing(dvfilter.Table.DefaultView(0).Item("AvailDt")) Then
                                        .Item("AvailDt") = Convert.ToString(dvfilter.Table.DefaultView(0).Item("AvailDt"), cul)
                                    Else

                                        .Item("AvailDt") = dvfilter.Table.DefaultView(0).Item("AvailDt")


                                    End If
                                    .Item("Narration") = dvfilter.Table.DefaultView(0).Item("Narration")
                                    .Item("Option") = dvfilter.Table.DefaultView(0).Item("SetGLHeadID")
                                    .Item("PKID") = dvfilter.Table.DefaultView(0).Item("PK_ID")
                                    .Item("IDHID") = dvfilter.Table.DefaultView(0).Item("IDHID")
                                    .Item("AutoCr") = dvfilter.Table.DefaultView(0).Item("AutoCr")
                                    .Item("GLHeadGrp") = dvfilter.Table.DefaultView(0).Item("GLHeadGrp")
                                    .Item("VchType") = dvfilter.Table.DefaultView(0).Item("VchType")
                                    .Item("InsGrpSlNo") = dvfilter.Table.DefaultView(0).Item("InsGrpSlNo")
                                    .Item("AOprtnID") = dvfilter.Table.DefaultView(0).Item("AOprtnID")
                                    .Item("IsIDH") = dvfilter.Table.DefaultView(0).Item("IsIDH")
                                    .Item("GrdRecStatus") = dvfilter.Table.DefaultView(0).Item("GrdRecStatus")
                                    .Item("TokenNo") = dvfilter.Table.DefaultView(0).Item("TokenNo")
                                    .Item("OprID") = dvfilter.Table.DefaultView(0).Item("OprID")

                                    If dsDep.Tables("INT_tInstLdgrHdr").Columns.Contains("DDCID") = True Then
                                        .Item("DDCID") = dvfilter.Table.DefaultView(0).Item("DDCID")

                                    End If
                                    ' HdrUnqID groups rows by TxnID in the order received: TxnIDs
                                    ' 10, 10, 11 give 1, 1, 2, and 10, 11, 10 give 1, 2, 3, since
                                    ' only the previous row is compared.
                                    If intCntr = 0 Then


                                        .Item("HdrUnqID") = intGrp
                                    ElseIf dvfilter.Table.DefaultView(0).Item("TxnID") = dsResult.Tables(0).Rows(intCntr - 1).Item("TxnID") Then

                                        .Item("HdrUnqID") = dsResult.Tables(0).Rows(intCntr - 1).Item("HdrUnqID")

                                    Else
                                        intGrp = intGrp + 1
                                        .Item("HdrUnqID") = intGrp

                                    End If

                                    .Item("TxnID") = dvfilter.Table.DefaultView(0).Item("TxnID")
                                    .Item("FASTxnID") = dvfilter.Table.DefaultView(0).Item("FASTxnID")
                                    .Item("CyID") = dvfilter.Table.DefaultView(0).Item("CyID")
                                    .Item("TmpVch") = dvfilter.Table.DefaultView(0).Item("TmpVch")
                                    ' With detail amounts 100 and 25, TxnAmount ends at 125, while
                                    ' the two GL head columns get 100 and 25. doubAmount is reset
                                    ' after the row.
                                    For inti = 0 To dvfilter.Table.DefaultView.Count - 1
                                        doubAmount = doubAmount + dvfilter.Table.DefaultView(inti).Item("TxnAmt")
                                        .Item("TxnAmount") = doubAmount
                                        .Item(dvfilter.Table.DefaultView(inti).Item("GLHeadName")) = dvfilter.Table.DefaultView(inti).Item("TxnAmt")
                                    Next inti
                                End With

                                doubAmount = 0

                                intCntr = intCntr + 1
                                ' The Approve and Reject flags come from the first detail row of
                                ' each serial, so the last serial's values are kept.
                                strApprove = dvfilter.Table.DefaultView(0).Item("Approve")
                                strReject = dvfilter.Table.DefaultView(0).Item("Reject")

                                'Fetching the appropriation for the given IBT.....

                                Call FnFetchAppropDetEdit(dvfilter)
                                ' Charges are applied after the serial's appropriation is in
                                ' ActualApp, because FnAppendAdjChrgs edits that XML.
                                Call Fn_SAM_sFrameChrgs(strUniqueID, dvfilter)
                            Next j
                        Next i

                        If strOperation = "H" Then
                            strApprove = "N"
                            strReject = "N"
                        End If
                        If dsDep.Tables("INT_tInstLdgrHdr").Columns.Contains("DDCID") = False Then

                            ' DDCID is always part of the grid schema; it is dropped here when the
                            ' screen header has no DDCID column.
                            dsResult.Tables(0).Columns.Remove("DDCID")
                        End If
                        Return objTdll.FnXMLInAttrFrmt(dsResult)

                    Else
                        strApprove = "N"
                        strReject = "N"
                        Return "0"
                    End If
                Else
                    ' With no tables returned, a modify returns "2" and a view returns "3", each
                    ' with approve enabled; FnFetchForEdit maps these codes to V038 and P019.
                    If strOperation = "M" Then
                        strApprove = "Y"
                        strReject = "N"
                        Return "2"
                    ElseIf strOperation = "V" Then
                        strApprove = "Y"
                        strReject = "N"
                        Return "3"

                    End If
                End If
            Else
                strApprove = "N"
                strReject = "N"
                Return "0"

            End If
        Catch ex As Exception
            Throw

        End Try
    End Function

#Region "Function Sam_FrameCharges "


    ''' <summary>
    ''' Applies the charges set up for the serial's settlement head and account to ActualApp. Each
    ''' charge goes through FnAppendAdjChrgs, which reads ActualApp, and the result is written back
    ''' at once, so each charge builds on the previous one. The empty Catch means a failure here
    ''' leaves ActualApp as last written and does not stop the fetch.
    ''' </summary>
    Private Function Fn_SAM_sFrameChrgs(ByVal StrUnqID As String, ByVal Dview As DataView) As String

        Try
            Dim DSChrgs, dsCharges As New DataSet
            Dim intLoop As Integer
            Dim strAppXML As String


            strAppXML = objBnkSys.Fn_SAM_sGetChrgs(StrUnqID, strMnuId, stroprID, Dview.Table.DefaultView(0).Item("SetGLHeadID"), Dview.Table.DefaultView(0).Item("BrID"), Dview.Table.DefaultView(0).Item("PrdID"), Dview.Table.DefaultView(0).Item("AcctID"), strBusnDt)

            If strAppXML <> "" Then
                dsCharges = objTdll.FnXMLToDS(strAppXML)


            End If

            If dsCharges.Tables.Count > 0 Then
                If dsCharges.Tables(0).Rows.Count > 0 Then

                    For intLoop = 0 To dsCharges.Tables(0).Rows.Count - 1
                        DSChrgs = FnAppendAdjChrgs(StrUnqID, dsCharges, intLoop, Dview.Table.DefaultView(0).Item("PrdID"))

                        dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = objTdll.FnDSToXML(DSChrgs)

                    Next
                End If
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Adds one charge to the matching appropriation rows and returns the updated DataSet; the
    ''' charge amount comes from FnChrgRoutine. For each row, the filter looks for a row of the same
    ''' account with the charge's OptnTypeID whose OverDueAmt already equals the charge. Only when
    ''' none exists, and the row's OptnTypeID matches, is OptnAmt zeroed and the charge added to
    ''' OverDueAmt and PendAmt. For example, 0 with a charge of 50 becomes 50, and reapplying the
    ''' same charge adds nothing.
    ''' </summary>
    Private Function FnAppendAdjChrgs(ByVal StrUnqID As String, ByVal DsChrg As DataSet, ByVal intChrg As Integer, ByVal strChrgPrdID As String) As DataSet
        Try
            Dim IntLoop As Integer
            Dim StrAppXML As String
            Dim DsChrgXML As New DataSet
            Dim DsChrgApl As New DataSet
            Dim DsAppnewBs As New DataSet
            Dim DvChrgXML As DataView


            StrAppXML = dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp")
            DsChrgXML = ObjChrgCal.FnChrgRoutine(StrUnqID, strChrgPrdID, DsChrg.Tables(0).Rows(intChrg).Item("PrdChrgID"), DsChrg.Tables(0).Rows(intChrg).Item("Amt"), 0, 0, 0, 0)

            DsAppnewBs = objTdll.FnXMLToDS(StrAppXML)

            For IntLoop = 0 To DsAppnewBs.Tables(0).Rows.Count - 1
                DvChrgXML = New DataView(DsAppnewBs.Tables(0))
                Dim StrFilter As String
                ' The charge amount enters the filter as CDbl text, so it must print the same way
                ' as the stored OverDueAmt for a match.
                StrFilter = "AcctID='" & DsAppnewBs.Tables(0).Rows(IntLoop).Item("AcctID") & "' and BrID='" & DsAppnewBs.Tables(0).Rows(IntLoop).Item("BrID") & "' And PrdID='" & DsAppnewBs.Tables(0).Rows(IntLoop).Item("PrdID") & "' AND OverDueAmt='" & CDbl(DsChrgXML.Tables(0).Rows(0).Item("ChrgAmt")) & "' AND OptnTypeID='" & DsChrgXML.Tables(0).Rows(0).Item("OptnTypeID") & "'"
                DvChrgXML.Table.DefaultView.RowFilter = StrFilter
                If DvChrgXML.Table.DefaultView.Count = 0 Then
                    If DsChrgXML.Tables(0).Rows(0).Item("OptnTypeID") = DsAppnewBs.Tables(0).Rows(IntLoop).Item("OptnTypeID") Then
                        DsAppnewBs.Tables(0).Rows(IntLoop).Item("OptnAmt") = 0
                        DsAppnewBs.Tables(0).Rows(IntLoop).Item("OverDueAmt") = CDbl(DsAppnewBs.Tables(0).Rows(IntLoop).Item("OverDueAmt")) + CDbl(DsChrgXML.Tables(0).Rows(0).Item("ChrgAmt"))
                        DsAppnewBs.Tables(0).Rows(IntLoop).Item("PendAmt") = CDbl(DsAppnewBs.Tables(0).Rows(IntLoop).Item("PendAmt")) + CDbl(DsChrgXML.Tables(0).Rows(0).Item("ChrgAmt"))
                    End If
                End If
            Next
            FnAppendAdjChrgs = DsAppnewBs

        Catch ex As Exception
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Counterpart of FnFetchAppropDet for one fetched serial. It exits if ActualApp already has
    ''' rows for the serial's account. Otherwise, view and held operations read overdue amounts by
    ''' product, date and InsGrpID, and other operations read them for the account as of the
    ''' serial's ValueDt. Negative overdue amounts are reset to 0, along with PendAmt, before the
    ''' rows are spliced into or stored as ActualApp.
    ''' </summary>
    Private Function FnFetchAppropDetEdit(ByVal DView As DataView) As String
        Try

            Dim dsAppropOD, dsAppropActApp As New DataSet
            Dim intLoop As Integer

            strOprtnType = objDal.Fn_SAM_sSelOprtnType(strUniqueID, stroprID)
            strPendingApp = dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp")
            strActualApp = dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp")

            If strPendingApp = "" Then
                strPendingApp = "<Apprptn><ApprRec GLHeadName="" OverDueAmt="" PendAmt="" /></Apprptn>"
            End If

            If strActualApp <> "" Then

                'Set ActualApp in DataSet
                dsAppropActApp = objTdll.FnXMLToDS(strActualApp)

                Dim dvActApp As New DataView(dsAppropActApp.Tables(0))
                dvActApp.Table.DefaultView.RowFilter = "AcctID='" & DView.Table.DefaultView(0).Item("AcctID") & "' and PrdID='" & DView.Table.DefaultView(0).Item("PrdID") & "' and BrID='" & DView.Table.DefaultView(0).Item("BrID") & "'"

                If dvActApp.Table.DefaultView.Count <> 0 Then
                    Exit Function
                End If

                If strOperation = "V" Or strOperation = "H" Then
                    dsAppropOD = objTdll.FnXMLToDS(ObjApprptn.Fn_SAM_sGetODAmt_View(strUniqueID, DView.Table.DefaultView(0).Item("PrdID"), strBusnDt, intInsGrp))
                Else
                    dsAppropOD = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, DView.Table.DefaultView(0).Item("AcctID"), DView.Table.DefaultView(0).Item("PrdID"), DView.Table.DefaultView(0).Item("BrID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, DView.Table.DefaultView(0).Item("ValueDt"), strOprtnType))
                End If


                For intLoop = 0 To dsAppropOD.Tables("ApprRec").Rows.Count - 1

                    ' Rows with a negative overdue amount show 0 overdue and 0 pending when viewed
                    ' or edited.
                    If dsAppropOD.Tables(0).Rows(intLoop).Item("OverDueAmt") < 0 Then
                        dsAppropOD.Tables("ApprRec").Rows(intLoop).Item("OverDueAmt") = 0
                        dsAppropOD.Tables("ApprRec").Rows(intLoop).Item("PendAmt") = 0
                    End If

                Next

                If strActualApp = "" Then
                    strActualApp = strActualApp & objTdll.FnXMLInAttrFrmt(dsAppropOD)

                Else

                    Dim StrAddcusStr As String = objTdll.FnXMLInAttrFrmt(dsAppropOD).Replace("<Apprptn>", "")
                    strActualApp = strActualApp.Replace("</Apprptn>", StrAddcusStr)
                    dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendingApp
                    dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActualApp
                End If

            Else
                If strOperation = "V" Or strOperation = "H" Then
                    dsAppropOD = objTdll.FnXMLToDS(ObjApprptn.Fn_SAM_sGetODAmt_View(strUniqueID, DView.Table.DefaultView(0).Item("PrdID"), strBusnDt, intInsGrp))
                Else
                    dsAppropOD = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, DView.Table.DefaultView(0).Item("AcctID"), DView.Table.DefaultView(0).Item("PrdID"), DView.Table.DefaultView(0).Item("BrID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"), strBusnDt, DView.Table.DefaultView(0).Item("ValueDt"), strOprtnType))
                End If


                For intLoop = 0 To dsAppropOD.Tables("ApprRec").Rows.Count - 1

                    If dsAppropOD.Tables(0).Rows(intLoop).Item("OverDueAmt") < 0 Then
                        dsAppropOD.Tables("ApprRec").Rows(intLoop).Item("OverDueAmt") = 0
                        dsAppropOD.Tables("ApprRec").Rows(intLoop).Item("PendAmt") = 0
                    End If

                Next

                If dsAppropOD.Tables.Count <> 0 Then
                    If dsAppropOD.Tables(0).Rows.Count <> 0 Then
                        If dsAppropOD.Tables(0).Columns.Count <> 1 Then
                            strActualApp = objTdll.FnXMLInAttrFrmt(dsAppropOD)

                            dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendingApp
                            dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActualApp

                            Return "-1"

                        Else
                            dsDep.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = ""
                            dsDep.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = ""

                            ' A single-column result clears both strings and returns its first
                            ' cell as a message code.
                            Return dsAppropOD.Tables(0).Rows(0).Item(0)

                        End If

                    End If


                End If

            End If

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Creates the ITEMDET grid schema that FnGetTxnDetForEdit fills: account columns and
    ''' TxnAmount, one column per GL head of the operation, then transaction and bookkeeping
    ''' columns, with InsGrpSlNo and InsGrpID as Int32. Unlike FnInitBODS, the head columns come
    ''' after TxnAmount, and CVNo, DDCID and InsGrpID are included.
    ''' </summary>
    Private Function FnInitResultDS()
        Try

            Dim intCntr As Integer

            Dim arrGLHeadDet(2) As String

            dsResult = New DataSet
            dsResult.Tables.Add("ITEMDET")
            Dim dtCol As DataColumnCollection
            dtCol = dsResult.Tables(0).Columns
            arrGLHeadDet = objDal.Func_SAM_sSelOprsOptions(strUniqueID, stroprID)
            dsHdrDet = New DataSet
            dsHdrDet = objTdll.FnXMLToDS(arrGLHeadDet(1))
            With dtCol
                .Add("HeadName", Type.GetType("System.String"))
                .Add("BrID", Type.GetType("System.String"))
                .Add("PrdID", Type.GetType("System.String"))
                .Add("AcctID", Type.GetType("System.String"))
                .Add("TxnAmount", Type.GetType("System.String"))

                For intCntr = 0 To dsHdrDet.Tables(0).Rows.Count - 1
                    .Add(dsHdrDet.Tables(0).Rows(intCntr).Item("GLHeadName"), Type.GetType("System.String"))
                Next intCntr

                .Add("TxnBranch", Type.GetType("System.String"))
                .Add("CVNo", Type.GetType("System.String"))
                .Add("TxnProduct", Type.GetType("System.String"))
                .Add("TxnACNo", Type.GetType("System.String"))
                .Add("TxnJVNo", Type.GetType("System.String"))
                .Add("TxnChqNo", Type.GetType("System.String"))
                .Add("TxnChqDt", Type.GetType("System.String"))
                .Add("TxnDraweeBnk", Type.GetType("System.String"))
                .Add("TxnDraweeBrn", Type.GetType("System.String"))
                .Add("TxnInFavour", Type.GetType("System.String"))
                .Add("GLType", Type.GetType("System.String"))
                .Add("GLHead", Type.GetType("System.String"))
                .Add("ValueDt", Type.GetType("System.String"))
                .Add("AvailDt", Type.GetType("System.String"))
                .Add("Narration", Type.GetType("System.String"))
                .Add("Option", Type.GetType("System.String"))
                .Add("PKID", Type.GetType("System.String"))
                .Add("IDHID", Type.GetType("System.String"))
                .Add("AutoCr", Type.GetType("System.String"))
                .Add("GLHeadGrp", Type.GetType("System.String"))
                .Add("VchType", Type.GetType("System.String"))
                .Add("InsGrpSlNo", Type.GetType("System.Int32"))
                .Add("HdrUnqID", Type.GetType("System.String"))
                .Add("AOprtnID", Type.GetType("System.String"))
                .Add("IsIDH", Type.GetType("System.String"))
                .Add("GrdRecStatus", Type.GetType("System.String"))
                .Add("TokenNo", Type.GetType("System.String"))
                .Add("Purpose", Type.GetType("System.String"))
                .Add("ChargeID", Type.GetType("System.String"))

                .Add("OprID", Type.GetType("System.String"))
                .Add("TmpVch", Type.GetType("System.String"))

                .Add("CyID", Type.GetType("System.String"))
                .Add("TxnID", Type.GetType("System.String"))
                .Add("FASTxnID", Type.GetType("System.String"))
                .Add("DDCID", Type.GetType("System.String"))
                .Add("InsGrpID", Type.GetType("System.Int32"))

            End With

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Must run before any method that relies on class fields. It parses the XML into a fresh
    ''' DataSet and writes the normalized XML back to the ByRef string. It then copies the
    ''' environment values, derives strUniqueID, and reads BOXML, the key string, InsGrpID, OprID
    ''' and the draft key from the parsed tables. CInt on InsGrpID throws when the value is empty or
    ''' not numeric.
    ''' </summary>
    Private Function FnAsgnXMLToStrVar(ByRef strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            DS = New DataSet
            dsHdrDet = New DataSet
            objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, XMLSchema)
            strXML = objXMLMsg.FuncSetXMLString(Coln, DS, StrErrMsg)
            With objBnkSysGen
                strOprBrID = .FnRtnEntColValue(Coln, "evBrID")
                strUserID = .FnRtnEntColValue(Coln, "evUsrId")
                strOperation = .FnRtnEntColValue(Coln, "evOprtnTag")
                strMnuId = .FnRtnEntColValue(Coln, "evMnuId")
                strScrID = .FnRtnEntColValue(Coln, "evScrId")
                strLogDt = .FnRtnEntColValue(Coln, "evDateTime")
                strCyID = .FnRtnEntColValue(Coln, "evBrCyID")
                strBusnDt = .FnRtnEntColValue(Coln, "evBusnsDt")
                strLang = .FnRtnEntColValue(Coln, "evUsrBrwLang")
            End With
            ' strTName is the header table's name as stored in the DataSet; the fetch paths use it
            ' to address that table.
            strTName = DS.Tables("INT_tInstLdgrHdr").TableName

            strUniqueID = strMnuId & strUserID & strLogDt

            strBsnsXML = DS.Tables("TBLCONTROL").Rows(0).Item("BOXML")

            strScrKeyVal = "OprID|BrID|PrdID|AcctID|BusnDt"  'Combination of key values
            ' Example: OprID 5, BrID 001, PrdID 12 and AcctID 345 give "5|001|12|345|" followed by
            ' the business date.
            strScrMnVal = DS.Tables(strTName).Rows(0).Item("OprID") + "|" + DS.Tables(strTName).Rows(0).Item("BrID") + "|" + DS.Tables(strTName).Rows(0).Item("PrdID") + "|" + DS.Tables(strTName).Rows(0).Item("AcctID") + "|" + strBusnDt
            intInsGrp = CInt(DS.Tables(strTName).Rows(0).Item("InsGrpID"))
            stroprID = CStr(DS.Tables(strTName).Rows(0).Item("OprID"))
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")


        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Routes the confirm-type operations to their handlers and passes the handler's result back
    ''' unchanged to FnSetToDB.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strArrResult(2), dsAppr(2) As String
            dsAppr(0) = "-1"

            If dsAppr(0) <> "0" Then

                ' NC and GC insert, MC updates, A and VA approve and R rejects the IBT.
                If strOperation = "NC" Or strOperation = "GC" Then

                    strArrResult = FnInsertTransDet(XMLStr, AllowOverride)

                ElseIf strOperation = "MC" Then
                    strArrResult = FnUpdateTransDet(XMLStr, AllowOverride)
                ElseIf strOperation = "A" Or strOperation = "VA" Then
                    strArrResult = FnApproveTransDet(XMLStr, AllowOverride)
                ElseIf strOperation = "R" Then
                    strArrResult = FnReject_IBT(XMLStr, AllowOverride)
                End If
            Else
                strArrResult(0) = "0"
                strArrResult(1) = XMLStr
            End If
            Return strArrResult

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves the whole screen DataSet as a draft inside a transaction. When HDU_PK_ID is empty it
    ''' creates a new draft, keyed by the screen key values; otherwise it updates that draft. Status
    ''' "0" rolls back with P026; anything else commits with P005.
    ''' </summary>
    Private Function FnSetDraft(ByVal strXml As String) As String()
        Try
            Dim strResult(2) As String
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            objTxn.FuncBeginTransaction(strUniqueID)
            strTxnFlg = "Y"
            With objDraft
                If dsDep.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = "" Then

                    strResult = .FnInsertDraft(strUniqueID, strMnuId, strScrMnVal, strOprBrID, "", objTdll.FnDSToXML(dsDep), strUserID, strLogDt)
                Else
                    strResult = .FnUpdateDraft(strUniqueID, dsDep.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"), "", objTdll.FnDSToXML(dsDep), strUserID, strLogDt)
                End If
            End With
            If strResult(0) = "0" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
                strTxnFlg = "N"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "Process", objTdll.FNReadResource("P026", strLang, "MSG"))
            Else
                objTxn.FuncCommitTransaction(strUniqueID)
                strTxnFlg = "N"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "Process", objTdll.FNReadResource("P005", strLang, "MSG"))
            End If
            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strResult


        Catch

            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUniqueID)

            End If

            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try

    End Function

    ''' <summary>
    ''' Reject path for VR. It rejects the unauthorised transaction, then the ledger entries for the
    ''' InsGrpID, then calls Func_DEP_sINSInstLdgr_H, running each step only after the previous one
    ''' returned "-1". If all three succeed it commits with P004; otherwise the transaction rolls
    ''' back with Err006.
    ''' </summary>
    Private Function FnReject(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strArrResult(2) As String

            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            objTxn.FuncBeginTransaction(strUniqueID)
            strTxnFlg = "Y"

            strArrResult = objApprval.FnRejectTXN(strUniqueID, FnRtnXMLForApprvl())

            If strArrResult(0) = "-1" Then
                strArrResult = objDal.Func_DEP_sInstLdgr_RJT(strUniqueID, strOprBrID, intInsGrp, strBusnDt, AllowOverride)
                If strArrResult(0) = "-1" Then
                    strArrResult = objDal.Func_DEP_sINSInstLdgr_H(strOprBrID, intInsGrp, strBusnDt, strUniqueID)

                End If
            End If

            If strArrResult(0) = "-1" Then

                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "Process", objTdll.FNReadResource("P004", strLang, "MSG"))

                objTxn.FuncCommitTransaction(strUniqueID)
                strTxnFlg = "N"
            Else

                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err006", "Error", objTdll.FNReadResource("Err006", strLang, "MSG"))
                objTxn.FuncRollbackTransaction(strUniqueID)
                strTxnFlg = "N"

            End If

            strArrResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strArrResult
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try

    End Function

    ''' <summary>
    ''' Reject path for R. It runs Func_DEP_sInstLdgr_IBT for the InsGrpID in one transaction,
    ''' committing with P004 on "-1" and rolling back with Err006 otherwise.
    ''' </summary>
    Private Function FnReject_IBT(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim DsRjtIBT As New DataSet
            Dim DsRjtIBTRgstr As New DataSet
            Dim arrIBTRjtRslt(2) As String

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsDep, StrErrMsg, XMLSchema)

            Dim strIBTNo As String
            strIBTNo = dsDep.Tables("IBT_tRegister").Rows(0).Item("IBTNo")
            ' The operating branch and unique ID are set again from the environment before the
            ' connection opens.
            strOprBrID = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strConn = objBConfg.GetCnStr
            strUniqueID = strMnuId & strUserID & strLogDt

            objTxn.FuncCreateConnection(strUniqueID, strConn)
            objTxn.FuncBeginTransaction(strUniqueID)
            strTxnFlg = "Y"

            arrIBTRjtRslt = objDal.Func_DEP_sInstLdgr_IBT(strUniqueID, strOprBrID, intInsGrp, strBusnDt, AllowOverride)

            If arrIBTRjtRslt(0) = "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTdll.FNReadResource("P004", strLang, "MSG"))
                objTxn.FuncCommitTransaction(strUniqueID)
            Else

                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "Err006", "Error", objTdll.FNReadResource("Err006", strLang, "MSG"))
                objTxn.FuncRollbackTransaction(strUniqueID)

            End If
            objTxn.FuncCloseConnection(strUniqueID)
            arrIBTRjtRslt(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return arrIBTRjtRslt
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
                objTxn.FuncCloseConnection(strUniqueID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try

    End Function

    ''' <summary>
    ''' Chooses the fetch helper by operation: view and held go to FnFetchForEdit, while draft,
    ''' unauthorised and modify go to FnFetchForHDU. Any other tag returns an array with unset
    ''' elements.
    ''' </summary>
    Private Function FnSelect(ByVal strXML As String) As String()
        Try
            Dim strResult(2) As String
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsDep, StrErrMsg, XMLSchema)

            Select Case strOperation

                Case "V", "H"
                    strResult = FnFetchForEdit()

                Case "G"
                    strResult = FnFetchForHDU(strXML)

                Case "U", "M"
                    strResult = FnFetchForHDU(strXML)

            End Select
            Return strResult

        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Fetch for unauthorised, modify and draft records. It rebuilds dsDep from the XML and fills
    ''' the header and IBT number from the stored record or draft. For U and M it builds the grid
    ''' through FnGetTxnDetForEdit into BOXML. The connection opened here stays open for those
    ''' lookups and is closed by FnFetchFrmDB's Finally.
    ''' </summary>
    Private Function FnFetchForHDU(ByVal strXml As String) As String()
        Dim intHdrCount As Integer
        Try
            Dim strIBTNo, strApBrID As String
            Dim strApBusnDt As String
            Dim strApTxnGrp As Integer
            Dim strTxnDetXML As String
            Dim strArrDet(2), strArrAppDet(2) As String

            dsApproval = New DataSet

            dsDep = New DataSet

            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            Select Case strOperation
                Case "U"
                    ' The record is found by strPKID. Its original operation and InsGrpID become
                    ' the header's OprID and InsGrpID, while BrID is set to the operating branch.
                    strArrDet = objDal.Func_DEP_sSelUNAuthorisedRec(strUniqueID, strPKID)
                    If strArrDet(0) = "-1" Then


                        dsApproval = objTdll.FnXMLToDS(strArrDet(1))
                        With dsApproval
                            If .Tables(0).Rows.Count <> 0 Then


                                strIBTNo = .Tables(0).Rows(0).Item("IBTNo")
                                strBrID = .Tables(0).Rows(0).Item("OprBrId")
                                stroprID = .Tables(0).Rows(0).Item("OrgOprID")
                                intInsGrp = .Tables(0).Rows(0).Item("OrgTxnId")

                                strBusnDt = .Tables(0).Rows(0).Item("BusnsDt")

                                strPrdID = .Tables(0).Rows(0).Item("MainPrdId")
                                strApBusnDt = dsApproval.Tables(0).Rows(0).Item("BusnsDt")

                                dsDep.Tables(strTName).Rows(0).Item("BrID") = strOprBrID
                                dsDep.Tables(strTName).Rows(0).Item("PrdID") = strPrdID
                                dsDep.Tables(strTName).Rows(0).Item("CyID") = strCyID
                                dsDep.Tables(strTName).Rows(0).Item("InsGrpID") = .Tables(0).Rows(0).Item("OrgTxnId")
                                dsDep.Tables(strTName).Rows(0).Item("OprID") = .Tables(0).Rows(0).Item("OrgOprID")
                                dsDep.Tables(strTName).Rows(0).Item("AcctID") = .Tables(0).Rows(0).Item("MainAcctId")

                                dsDep.Tables("IBT_tRegister").Rows(0).Item("IBTNo") = .Tables(0).Rows(0).Item("IBTNo")

                                ' The header count comes back in element 1; an empty value leaves
                                ' HdrCnt at 0.
                                strArrDet = objDal.Func_DEP_sSelHdrCntForInsGrpID(strUniqueID, strBrID, intInsGrp, strBusnDt, strPrdID, strIBTNo)
                                If strArrDet(1) <> "" Then
                                    intHdrCount = strArrDet(1)
                                End If
                                dsDep.Tables("TBLCONTROL").Rows(0).Item("HdrCnt") = intHdrCount

                                strTxnDetXML = FnGetTxnDetForEdit()
                                If strTxnDetXML <> "0" Then
                                    dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML") = strTxnDetXML
                                    strArrDet(0) = "-1"
                                Else
                                    strArrDet(0) = "0"
                                End If

                                dsDep.Tables("TBLCONTROLDEF").Rows(0).Item("DynTlBrChange") = "U#"

                            End If

                        End With

                    End If

                Case "M"
                    Dim strIDHNo As String

                    strIDHNo = dsDep.Tables("IBT_tRegister").Rows(0).Item("IBTNo")
                    ' Modify proceeds only when FnValidIBT accepts the number for this operation;
                    ' otherwise the status is "0" and V017 follows.
                    If ObjBl.FnValidIBT(strUniqueID, strIDHNo, strOperation) = True Then

                        strArrDet = objDal.Func_DEP_sSelRec(strUniqueID, strIDHNo)
                        If strArrDet(0) = "-1" Then

                            dsApproval = objTdll.FnXMLToDS(strArrDet(1))


                            With dsApproval

                                If .Tables(0).Rows.Count <> 0 Then

                                    ' The modify fetch uses the stored RestTxnId as InsGrpID and
                                    ' the OppBO operation and product.
                                    dsDep.Tables(strTName).Rows(0).Item("InsGrpID") = .Tables(0).Rows(0).Item("RestTxnId")
                                    dsDep.Tables(strTName).Rows(0).Item("OprID") = .Tables(0).Rows(0).Item("OppBOOprId")
                                    dsDep.Tables(strTName).Rows(0).Item("BusnDt") = .Tables(0).Rows(0).Item("BusnsDt")
                                    dsDep.Tables(strTName).Rows(0).Item("OprID") = .Tables(0).Rows(0).Item("OppBOOprId")


                                    dsDep.Tables("IBT_tRegister").Rows(0).Item("IBTNo") = .Tables(0).Rows(0).Item("IBTNo")

                                    strBrID = .Tables(0).Rows(0).Item("OprBrId")
                                    stroprID = .Tables(0).Rows(0).Item("OppBOOprId")
                                    intInsGrp = .Tables(0).Rows(0).Item("RestTxnId")
                                    strBusnDt = .Tables(0).Rows(0).Item("BusnsDt")
                                    strPrdID = .Tables(0).Rows(0).Item("OppBOPrdId")
                                    Dim dsAcctDet As New DataSet

                                    strApBusnDt = dsApproval.Tables(0).Rows(0).Item("BusnsDt")

                                    ' The key record supplies the actual branch, product and
                                    ' account for the header.
                                    strArrDet = objDal.FnGetKeyRecs(strUniqueID, stroprID, strBrID, intInsGrp, strBusnDt, strPrdID, strIDHNo, strOperation)


                                    If strArrDet(0) = "-1" Then
                                        dsAcctDet = objTdll.FnXMLToDS(strArrDet(1))
                                        dsDep.Tables(strTName).Rows(0).Item("BrID") = dsAcctDet.Tables(0).Rows(0).Item("BrId")
                                        dsDep.Tables(strTName).Rows(0).Item("PrdID") = dsAcctDet.Tables(0).Rows(0).Item("PrdID")
                                        dsDep.Tables(strTName).Rows(0).Item("AcctID") = dsAcctDet.Tables(0).Rows(0).Item("AcctID")
                                        dsDep.Tables(strTName).Rows(0).Item("CyID") = strCyID
                                        dsDep.Tables("TBLCONTROL").Rows(0).Item("HdrCnt") = intHdrCount
                                        strTxnDetXML = FnGetTxnDetForEdit()

                                        If strTxnDetXML <> "0" Then
                                            dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML") = strTxnDetXML
                                            strArrDet(0) = "-1"
                                        Else
                                            strArrDet(0) = "0"
                                        End If

                                        dsDep.Tables("TBLCONTROLDEF").Rows(0).Item("DynTlBrChange") = "U#"

                                    End If

                                End If

                            End With

                        End If

                    Else
                        strArrDet(0) = "0"
                    End If

                Case "G"
                    strArrDet = objDraft.FnGetDraft(strUniqueID, strPKID)
                    ' Unescaping turns the markup stored inside the draft into real elements, so
                    ' GetTagValue on BOXML returns its child markup rather than escaped text.
                    strArrDet(1) = strArrDet(1).Replace("&lt;", "<")
                    strArrDet(1) = strArrDet(1).Replace("&gt;", ">")
                    strArrDet(1) = strArrDet(1).Replace("&amp;gt;", ">")
                    strArrDet(1) = strArrDet(1).Replace("&amp;lt;", "<")
                    ' Each field is the inner XML of the first element with that tag name anywhere
                    ' in the draft.
                    dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML") = GetTagValue(strArrDet(1), "BOXML")
                    dsDep.Tables("TBLCONTROL").Rows(0).Item("HdrCnt") = GetTagValue(strArrDet(1), "HdrCnt")

                    dsDep.Tables(strTName).Rows(0).Item("OprID") = GetTagValue(strArrDet(1), "OprID")
                    dsDep.Tables(strTName).Rows(0).Item("BrID") = GetTagValue(strArrDet(1), "BrID")
                    dsDep.Tables(strTName).Rows(0).Item("DBrID") = GetTagValue(strArrDet(1), "DBrID")

                    dsDep.Tables(strTName).Rows(0).Item("PrdID") = GetTagValue(strArrDet(1), "PrdID")
                    dsDep.Tables(strTName).Rows(0).Item("AcctID") = GetTagValue(strArrDet(1), "AcctID")
                    dsDep.Tables(strTName).Rows(0).Item("DAcctID") = GetTagValue(strArrDet(1), "DAcctID")
                    dsDep.Tables(strTName).Rows(0).Item("InsGrpID") = GetTagValue(strArrDet(1), "InsGrpID")
                    dsDep.Tables(strTName).Rows(0).Item("CyID") = strCyID
                    dsDep.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID

                    If dsDep.Tables("TBLCONTROL").Columns.Contains("CusID") = True Then
                        dsDep.Tables("TBLCONTROL").Rows(0).Item("CusID") = GetTagValue(strArrDet(1), "CusID")

                    End If
            End Select
            ' "1" and "0" add V017; every other status is returned as "-1".
            If strArrDet(0) = "1" Or strArrDet(0) = "0" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Process", objTdll.FNReadResource("V017", strLang, "MSG"))
            Else
                strArrDet(0) = "-1"


            End If
            ' TBLCONTROL Oprtn is set to the operation tag on every outcome.
            dsDep.Tables("TBLCONTROL").Rows(0).Item("Oprtn") = strOperation


            strArrDet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strArrDet


        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Fetch for an unauthorised record. It copies the record's InsGrpID, operation, product,
    ''' account and business date into the header, then loads its stored BOXML with HdrCnt 1. Any
    ''' status other than "-1" adds V017.
    ''' </summary>
    Private Function FnFetchForApprove(ByVal strXml As String) As String()
        Try
            Dim strArrDet(2), strArrAppDet(2) As String

            dsApproval = New DataSet

            dsDep = New DataSet

            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)

            strArrDet = objDal.Func_DEP_sSelUNAuthorisedRec(strUniqueID, strPKID)
            If strArrDet(0) = "-1" Then


                dsApproval = objTdll.FnXMLToDS(strArrDet(1))
                With dsApproval
                    If .Tables(0).Rows.Count <> 0 Then
                        dsDep.Tables(strTName).Rows(0).Item("InsGrpID") = .Tables(0).Rows(0).Item("OrgTxnId")
                        dsDep.Tables(strTName).Rows(0).Item("OprID") = .Tables(0).Rows(0).Item("OrgOprID")
                        dsDep.Tables(strTName).Rows(0).Item("PrdID") = .Tables(0).Rows(0).Item("MainPrdId")
                        dsDep.Tables(strTName).Rows(0).Item("AcctID") = .Tables(0).Rows(0).Item("MainAcctId")
                        dsDep.Tables(strTName).Rows(0).Item("BusnDt") = .Tables(0).Rows(0).Item("BusnsDt")
                    End If
                End With

                strArrDet = objDal.Func_DEP_sSelBOXML(strUniqueID, strPKID)
                If strArrDet(0) = "-1" Then
                    With dsApproval
                        If .Tables(0).Rows.Count <> 0 Then
                            dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML") = strArrDet(1)
                            dsDep.Tables("TBLCONTROL").Rows(0).Item("HdrCnt") = "1"

                        End If

                    End With


                End If

            End If

            If strArrDet(0) <> "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Process", objTdll.FNReadResource("V017", strLang, "MSG"))

            End If
            dsDep.Tables("TBLCONTROL").Rows(0).Item("Oprtn") = strOperation


            strArrDet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strArrDet


        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Fetch for view and held operations. It maps FnGetTxnDetForEdit's codes to messages: "2"
    ''' gives V038, "0" gives V002 naming the InsGrpID caption, and "3" gives P019. Grid XML is
    ''' stored in BOXML along with the header count and OprID. Whatever the outcome,
    ''' FnReturnRecStatusTxn receives the approve and reject flags before the reply is built.
    ''' </summary>
    Private Function FnFetchForEdit() As String()
        Dim intHdrCount As Integer
        Try
            Dim strArrDet(2) As String

            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            If strOperation = "M" Or strOperation = "H" Or strOperation = "V" Then
                Dim strTxnDetXML As String
                strTxnDetXML = FnGetTxnDetForEdit()

                If strTxnDetXML = "2" Then

                    strArrDet(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "Process", objTdll.FNReadResource("V038", strLang, "MSG"))
                ElseIf strTxnDetXML = "0" Then

                    strArrDet(0) = "0"
                    Dim strParam As String
                    strParam = objXMLMsg.FnAssgnMsgParam(objXMLMsg.FnReadCaption(ScrXmlCaption, "INT_tInstLdgrHdr", "InsGrpID"), objTdll.FNReadResource("V002", strLang, "MSG"))

                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strParam)
                ElseIf strTxnDetXML = "3" Then

                    strArrDet(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTdll.FNReadResource("P019", strLang, "MSG"))
                Else

                    ' The header count is read for the operating branch, InsGrpID, business date
                    ' and product, with no IBT number.
                    strArrDet = objDal.Func_DEP_sSelHdrCntForInsGrpID(strUniqueID, strOprBrID, intInsGrp, strBusnDt, strPrdID, "")
                    If strArrDet(1) <> "" Then
                        intHdrCount = strArrDet(1)
                    End If

                    dsDep.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID") = stroprID
                    dsDep.Tables("TBLCONTROL").Rows(0).Item("HdrCnt") = intHdrCount

                    ' CDate parses the business date under the current culture before it is
                    ' reformatted as dd-MM-yyyy.
                    strBusnDt = Format(CDate(strBusnDt), "dd-MM-yyyy")

                    dsDep.Tables("TBLCONTROL").Rows(0).Item("BOXML") = strTxnDetXML

                    If strTxnDetXML = "0" Then
                        strArrDet(0) = "0"
                    ElseIf strTxnDetXML = "2" Then
                        strArrDet(0) = "-1"

                    Else
                        strArrDet(0) = "-1"
                    End If

                End If
            End If
            dsDep.Tables("TBLCONTROL").Rows(0).Item("Oprtn") = strOperation

            ' The connection opened above is still open here; FnFetchFrmDB's Finally closes it.
            objBnkSys.FnReturnRecStatusTxn(strUniqueID, strLang, FnRtnXMLForApprvl, ColnEntVar, strApprove, strReject)
            strArrDet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strArrDet


        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Builds the one-row approval XML that the approval helper calls take: menu ID as ScrID,
    ''' operation, operating branch, InsGrpID, business date, source DEPOSITS, log time and user,
    ''' with empty settlement and UI map IDs. It replaces the shared dsApproval field. The DataSet
    ''' is renamed NewDataSet before serializing, so that name becomes the root element.
    ''' </summary>
    Private Function FnRtnXMLForApprvl() As String
        Try
            dsApproval = New DataSet
            Dim strArrDet(2), strArrData As String
            With dsApproval
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
                Dim dtCol As DataColumnCollection
                dtCol = .Tables(0).Columns
                .Tables(0).TableName = "HeaderDetail"
                With dtCol
                    .Add("ScrID", Type.GetType("System.String"))
                    .Add("OprtnID", Type.GetType("System.String"))
                    .Add("SetlmntID", Type.GetType("System.String"))
                    .Add("BrID", Type.GetType("System.String"))
                    .Add("UIMapID", Type.GetType("System.String"))
                    .Add("InsGrpID", Type.GetType("System.Int32"))
                    .Add("BusnDt", Type.GetType("System.String"))
                    .Add("TxnSrc", Type.GetType("System.String"))
                    .Add("CrtdDt", Type.GetType("System.String"))
                    .Add("CrtdBy", Type.GetType("System.String"))
                End With
            End With

            Dim dtRow As DataRow
            dtRow = dsApproval.Tables(0).NewRow()

            dsApproval.Tables(0).Rows.Add(dtRow)

            dsApproval.DataSetName = "NewDataSet"

            With dsApproval.Tables(0).Rows(0)
                .Item("ScrID") = strMnuId
                .Item("OprtnID") = stroprID
                .Item("SetlmntID") = ""
                .Item("BrID") = strOprBrID
                .Item("UIMapID") = ""
                .Item("InsGrpID") = intInsGrp
                .Item("BusnDt") = strBusnDt
                .Item("TxnSrc") = "DEPOSITS"
                .Item("CrtdDt") = strLogDt
                .Item("CrtdBy") = strUserID
            End With

            strArrData = objTdll.FnDSToXML(dsApproval)
            Return strArrData
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Same layout as FnRtnXMLForApprvl, with TxnSrc "DEP" instead of "DEPOSITS".
    ''' </summary>
    Private Function FnRtnXMLForApprvl_IBT() As String
        Try
            dsApproval = New DataSet
            Dim strArrDet(2), strArrData As String
            With dsApproval
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
                Dim dtCol As DataColumnCollection
                dtCol = .Tables(0).Columns
                .Tables(0).TableName = "HeaderDetail"
                With dtCol
                    .Add("ScrID", Type.GetType("System.String"))
                    .Add("OprtnID", Type.GetType("System.String"))
                    .Add("SetlmntID", Type.GetType("System.String"))
                    .Add("BrID", Type.GetType("System.String"))
                    .Add("UIMapID", Type.GetType("System.String"))
                    .Add("InsGrpID", Type.GetType("System.Int32"))
                    .Add("BusnDt", Type.GetType("System.String"))
                    .Add("TxnSrc", Type.GetType("System.String"))
                    .Add("CrtdDt", Type.GetType("System.String"))
                    .Add("CrtdBy", Type.GetType("System.String"))
                End With
            End With

            Dim dtRow As DataRow
            dtRow = dsApproval.Tables(0).NewRow()

            dsApproval.Tables(0).Rows.Add(dtRow)

            dsApproval.DataSetName = "NewDataSet"

            With dsApproval.Tables(0).Rows(0)
                .Item("ScrID") = strMnuId
                .Item("OprtnID") = stroprID
                .Item("SetlmntID") = ""
                .Item("BrID") = strOprBrID
                .Item("UIMapID") = ""
                .Item("InsGrpID") = intInsGrp
                .Item("BusnDt") = strBusnDt
                .Item("TxnSrc") = "DEP"
                .Item("CrtdDt") = strLogDt
                .Item("CrtdBy") = strUserID
            End With

            strArrData = objTdll.FnDSToXML(dsApproval)
            Return strArrData
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the inner XML of the first element named TagName, in document order, or an empty
    ''' string when none exists. Malformed input makes LoadXml throw, and the exception is rethrown.
    ''' </summary>
    Private Function GetTagValue(ByVal Str As String, ByVal TagName As String) As String
        Try
            Dim xmlDoc As New Xml.XmlDocument
            Dim xmlNodeList As Xml.XmlNodeList
            ' With XmlResolver set to Nothing, the document loads without resolving external
            ' resources such as DTDs or external entities.
            xmlDoc.XmlResolver = Nothing
            xmlDoc.LoadXml(Str)
            xmlNodeList = xmlDoc.GetElementsByTagName(TagName)
            If xmlNodeList.Count > 0 Then
                Return xmlNodeList.Item(0).InnerXml
            End If
            Return ""
        Catch
            Throw
        End Try
    End Function

End Class
End Namespace
