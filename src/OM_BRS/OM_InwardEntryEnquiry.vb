Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports System.Data
Imports WELNONO.Utils
Imports WELNONO.DAL_BRS
Imports WELNONO.BL_BRS
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTDraft
Imports DAL_Address
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONO.DAL_WELNONO
Imports WELNONO.BRValidation

Namespace OM_BRS
''' <summary>
''' Serves an inward clearing entry enquiry screen, and every public method takes one XML message
''' that holds event data (user, screen, operation tag, date-time, branch) plus the screen data.
''' Each method first calls FnAssgnEvToStr to fill the shared fields such as strOPRTN, strUnqID and
''' strConn. It then parses the screen XML into a DataSet through clsXMLMessage and acts on the
''' operation tag or the clicked control. It returns a string array whose element 0 is "-1" or "0"
''' and whose element 1 is the screen XML, rebuilt with any appended messages. Connections and
''' transactions are keyed by strUnqID, and the Finally blocks close the connection and roll back
''' while TxnFlag is still True.
''' </summary>
Public Class OM_InwardEntryEnquiry

    ''' <summary>
    ''' StrRet is the array the public methods return (FnInitPage uses its own local one), and
    ''' StrLclRet receives results from the DAL, BL and unauthorised-record calls; a bound of 2
    ''' gives indices 0 to 2.
    ''' </summary>
    Dim StrRet(2), StrLclRet(2) As String
    ''' <summary>
    ''' Filled by clsXMLMessage while parsing, and handed back to FuncSetXMLString so the reply XML
    ''' is rebuilt with the same structure.
    ''' </summary>
    Dim ColnEntVar() As Collection
    ''' <summary>
    ''' strOPRTN comes from evOprtnTag and picks the Select Case branch in the fetch, save and
    ''' delete methods.
    ''' </summary>
    Dim strXML, strScrID, strUsrID, strOPRTN, strMnuID, StringXml As String
    ''' <summary>
    ''' Messages are appended to this ERRMSG element. It is a field and the methods here never reset
    ''' it, so text appended in one call is still present in later calls on the same instance.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Dim dsobj As New Data.DataSet
    Dim ds As New Data.DataSet
    Dim dssel, dsun As New Data.DataSet
    ''' <summary>
    ''' Set True right after a transaction begins and False after an explicit commit or rollback;
    ''' each Finally block that checks it rolls back whatever is still open.
    ''' </summary>
    Dim TxnFlag As Boolean
    Dim strConn, strScrMVal, strTblName, StrBrid, StrCusId As String
    ''' <summary>
    ''' strUnqID is built in FnAssgnEvToStr and is the key DAComCon uses to find this request's
    ''' connection and transaction.
    ''' </summary>
    Dim strUnqID, strPkid, strDtTime, strscreenxml As String
    Dim strLang As String
    Dim strbusnsdt As String
    ''' <summary>
    ''' The branch from evBrId, used by FnInitPage as the default branch on the screen.
    ''' </summary>
    Dim StrOprBrId As String
    Dim StrDispFld As String
    Dim dsStat As New Data.DataSet
    Dim StrRetLcl(2) As String
    Dim Ret(2) As String
    Dim dsDesc As New Data.DataSet
    ''' <summary>
    ''' In FnDeleteFrmDB, "-1" means commit; any failed step sets it to "0" so the transaction is
    ''' rolled back instead.
    ''' </summary>
    Dim StrCommitFld As String
    Dim dsRtn As New Data.DataSet
    Dim dsDes As New Data.DataSet
    Dim StrEdit As String

    Dim objTheDll As New StrManip
    Dim objDraft As New DAL_Draft
    Dim objXMLMsg As New clsXMLMessage
    Dim objSeqGen As New DAComCon_SeqCreator
    Dim objuna As New TTUnAuthorized
    Dim objdal As New DAL_InwardEntryEnquiry
    Dim objBSGen As New clsWELNONOGEN
    Dim objBConfg As New CBS_Config
    Dim objDATxn As New DAComCon
    Dim objbl As New BL_InwardEntryEnquiry
    Dim objadd As New DAL_Address
    Dim objsys As New clsWELNONO
    Dim objBr As New ClsBRValidation

    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property

    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property

    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property

#Region "Property"
    ''' <summary>
    ''' Passed to FuncGetXMLString when the screen XML is parsed, and copied onto objbl before
    ''' business-layer calls.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property
    Private _ScrXmlSchema As String
    ''' <summary>
    ''' Only copied onto objbl alongside ScrXmlSchema; nothing else here reads it.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property
    Private _ScrXmlCaption As String
    Private _ParentMnuId, _ParentScrId, _ParentXML As String
#End Region

#Region "Fetching From DB By Passing PKID"
    ''' <summary>
    ''' Loads a record for display by operation tag. "N" proposes a new code from the sequence
    ''' generator, while "M" and "V" read the stored record through the DAL and copy its code and
    ''' name into the screen DataSet.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            ' Must run first, because the strOPRTN, strUnqID, strConn and strLang used below are
            ' only set here.
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsRtn, StrErrMsg, _ScrXmlSchema)
            XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
            ' Opens the connection under strUnqID; the Finally block closes it on every path,
            ' early returns included.
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            ' Clears the DataGrid1 value in dsobj's control row before the record is loaded.
            dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1") = ""
            Select Case strOPRTN
                Case "N"
                    ' FnGetAutoNum only reads the next sequence value without reserving it; the
                    ' value is reserved later by FnSetAutoNum when an "NC" save succeeds.
                    dsRtn.Tables("SAM_tCountryMaster").Rows(0).Item("CouCode") = FnGetAutoNum(strUnqID, "CONMT", "")
                    objDATxn.FuncCloseConnection(strUnqID)
                    StrRet(0) = "-1"
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                Case "M"
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' The lookup key is the code the user entered on the screen.
                    Dim StrCntrCode As String = dsRtn.Tables("SAM_tCountryMaster").Rows(0).Item("CouCode")
                    StrLclRet = objdal.FuncCUS_sSelEnt(strUnqID, StrCntrCode)
                    ' "0" from the DAL means no record, so message V017 is appended and the method
                    ' returns at once with StrRet(0) = "0".
                    If StrLclRet(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTheDll.FNReadResource("V017", strLang, "MSG"))
                        StrRet(0) = "0"
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                        Return StrRet
                    End If
                    ' The DAL returns XML; only the first row of its first table is copied back
                    ' below.
                    dsDes = objTheDll.FnXMLToDS(StrLclRet(1))

                    If dsDes.Tables.Count > 0 Then 'if attribute of the tag is lost the dataset will not be populated
                        dsRtn.Tables("SAM_tCountryMaster").Rows(0).Item("CouCode") = dsDes.Tables(0).Rows(0).Item("CouCode")
                        dsRtn.Tables("SAM_tCountryMaster").Rows(0).Item("CouName") = dsDes.Tables(0).Rows(0).Item("CouName")
                        StrRet(0) = "-1"
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTheDll.FNReadResource("V017", strLang, "MSG"))
                        StrRet(0) = "0"
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                    End If
                ' Same flow as "M" except that the record is read with FuncCUS_sView instead of
                ' FuncCUS_sSelEnt.
                Case "V"
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    Dim StrCntrCode As String = dsRtn.Tables("SAM_tCountryMaster").Rows(0).Item("CouCode")
                    StrLclRet = objdal.FuncCUS_sView(strUnqID, StrCntrCode)
                    If StrLclRet(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTheDll.FNReadResource("V017", strLang, "MSG"))
                        StrRet(0) = "0"
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                        Return StrRet
                    End If
                    dsDes = objTheDll.FnXMLToDS(StrLclRet(1))

                    If dsDes.Tables.Count > 0 Then 'if attribute of the tag is lost the dataset will not be populated
                        dsRtn.Tables("SAM_tCountryMaster").Rows(0).Item("CouCode") = dsDes.Tables(0).Rows(0).Item("CouCode")
                        dsRtn.Tables("SAM_tCountryMaster").Rows(0).Item("CouName") = dsDes.Tables(0).Rows(0).Item("CouName")
                        StrRet(0) = "-1"
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTheDll.FNReadResource("V017", strLang, "MSG"))
                        StrRet(0) = "0"
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                    End If
            End Select
            ' Rebuilds the reply after any branch. For a tag other than N, M or V, StrRet(0) keeps
            ' whatever value the field held from the previous call.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

#End Region

#Region "Save To DB"
    ''' <summary>
    ''' Saves the screen record: "NC" inserts a new record that is marked approved, and "MC" updates
    ''' an existing one. Each branch commits only when the DAL returns "-1".
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        Dim ss As String
        Dim lstrret(2), RetVal(2) As String, strOdPrNoAmt, strOdIntAmt, strSerIrr, StrFlg As String
        Dim strLstModif As String
        Dim strOprn, strFlag As String
        Dim dsRet As New DataSet
        Dim StrCnt As String = "N"
        Dim TotAccount As Integer
        Dim strCrntDueDt As String, strCloSdt As String, strPrvsDueDt, strDbt As String
        Dim strCrd As String, strAllowOverride As String, strOperGridLin As String
        Dim dsResult As DataSet
        Dim StrOperLst As String
        Dim StrSelldAg As String, StrSelldOff As String, StrDefTxt As String, strOprAmt As String
        Dim StrCmm As String, StrCmm1 As String, StrCmm2 As String, StrComVal As String, StrCmmVal As String, dsChg As DataSet, strtRet() As String
        Dim StrThirdPartyID As String
        Dim StrDesc As String
        Dim dsCode As DataSet
        Dim lstrXML As String
        Dim dsINDuplDraft As DataSet
        Dim strTabName, strCond As String
        Dim dsunl, dsupl, dsins, dseli, dstra As DataSet
        Dim strCus2Cus As String
        Dim strOldDocId As String
        Dim AcctIDPassBook As String
        Dim ACCTPRID As String
        Dim address As String
        Dim Street As String
        Dim City As String
        Dim state As String
        Dim Pincode As String
        Dim StrPANExempt As String
        Dim StrPANIssued As String
        Dim StrTAX1 As String
        Dim StrTAX2 As String
        Dim strAccept As String
        Dim strReject As String
        Dim StrCusId As String
        Dim dsTAW As DataSet
        Dim CusTyp As String
        Dim lstradd As String
        Try
            StrFlag = "Y"
            ' StrCommitFld and StrCusId reset here refer to the field and to the local declared
            ' above; StrRet(0) defaults to success for tags that do no database work.
            StrCommitFld = "-1"
            StrCusId = "-1"
            StrRet(0) = "-1"
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsRtn, StrErrMsg, _ScrXmlSchema)
            ' A snapshot taken before any audit columns are added; the "MC" branch serialises
            ' again after adding them.
            strXML = objTheDll.FnDSToXML(dsRtn)
            objDATxn.FuncCreateConnection(strUnqID, strConn)

            Select Case strOPRTN

                Case "NC"
                    ' FnAssignToDS adds each name as a new column, so an incoming
                    ' SAM_tCountryMaster table that already has one of these columns makes
                    ' Columns.Add throw and the save fails through the rethrow.
                    FnAssignToDS(dsRtn, "Approve", "Y") 'assigning the authorising flag for a new record which ultimately directed the record to insert into the main table.
                    FnAssignToDS(dsRtn, "Reject", "N")
                    FnAssignToDS(dsRtn, "SendToEdit", "N")
                    FnAssignToDS(dsRtn, "CrtdDt", strDtTime)
                    FnAssignToDS(dsRtn, "CrtdBy", strUsrID)
                    FnAssignToDS(dsRtn, "ApprvdDt", strDtTime)
                    FnAssignToDS(dsRtn, "ApprvdBy", strUsrID)
                    ' Serialised after the flag and audit columns are added, so the insert
                    ' receives them.
                    XMLStr = objTheDll.FnDSToXML(dsRtn)
                    ' TxnFlag is raised right after the transaction begins, so an exception or the
                    ' failure branch below leaves it True and the Finally block rolls the insert
                    ' back.
                    objDATxn.FuncBeginTransaction(strUnqID, IsolationLevel.ReadCommitted)
                    TxnFlag = True
                    StrLclRet = objdal.FuncCUS_sInsNGO(strUnqID, XMLStr, AllowOverride)
                    If StrLclRet(0) = "-1" Then
                        ' The sequence number is reserved only after the insert succeeds and
                        ' before the commit, using the same strUnqID.
                        Dim StrCntrCode As String = FnSetAutoNum(strUnqID, "CONMT", "")
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                        ' This message text, like the others in this method, is read for "en-US"
                        ' rather than the user's strLang.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objTheDll.FNReadResource("P006", "en-US", "MSG"))
                        StrRet(0) = "-1"
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                        Return StrRet
                    Else
                        ' TxnFlag is still True on this path, so the Finally block rolls back the
                        ' transaction before the connection closes.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTheDll.FNReadResource("E001", "en-US", "MSG"))
                        StrRet(0) = "0"
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                        Return StrRet
                    End If
                Case "MC"
                    ' The last-approved and last-modified stamps get the same user and event
                    ' date-time.
                    FnAssignToDS(dsRtn, "LstApprvdDt", strDtTime)
                    FnAssignToDS(dsRtn, "LstApprvdBy", strUsrID)
                    FnAssignToDS(dsRtn, "LstModDt", strDtTime)
                    FnAssignToDS(dsRtn, "LstModBy", strUsrID)

                    objDATxn.FuncBeginTransaction(strUnqID, IsolationLevel.ReadCommitted)
                    TxnFlag = True
                    strXML = objTheDll.FnDSToXML(dsRtn)
                    ' AllowOverride is passed on as the string received, unlike the Boolean
                    ' optional used by the other methods.
                    StrLclRet = objdal.FuncCUS_sUpdEnt(strUnqID, strXML, AllowOverride)
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objTheDll.FNReadResource("P001", "en-US", "MSG"))
                        StrRet(0) = "-1"
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                        Return StrRet
                    Else
                        ' As in "NC", failure leaves TxnFlag True so the Finally block performs
                        ' the rollback.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTheDll.FNReadResource("E001", "en-US", "MSG"))
                        StrRet(0) = "0"
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                        Return StrRet
                    End If
            End Select

            ' Reached only for tags other than "NC" and "MC"; nothing is written and StrRet(0)
            ' stays "-1".
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            If TxnFlag Then
                objDATxn.FuncRollbackTransaction(strUnqID)
            End If
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region

#Region "UI Event"
    ''' <summary>
    ''' Handles screen button events by control name. One button loads item details for a selected
    ''' row into DataGrid1, and another runs a filtered search into DataGrid2; any other control
    ''' only echoes the parsed screen back.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        Dim strControlName As String
        Dim StrHoldSerisID As String, StrPdgHoldSts As String
        Dim StrHoldSts As String
        Dim strBrid, strACCVIN, strLnamt As String
        Dim str, StrIntOpTyp, StrstmtFrq, StrSolr, StrAcctCode, StrSchmCat As String
        Dim Strty, StrFrmdt, StrLtDt, strbrid1, StrPrid, StrAc, StrCurr As String
        Dim StrAccBrId As String, StrAccPrId As String, StrAccID As String, StrDTLGrid1Act As String
        Dim StrNumBrid As String, StrNumPrId As String, StrNumAccId As String, StrFrmDate As String, StrToDate As String
        Dim strInstrType As String, StrStats As String, StrDTLAct As String, StrChknum As String, StrAmount As String, StrClrType As String

        Try
            FnAssgnEvToStr(xmlstr, ColnEntVar, dsobj)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            ' Defaults to success; only a failed DAL call below changes it to "0".
            StrLclRet(0) = "-1"


            ' hdnbrid holds a pipe-separated key of at least six parts, for example "a|b|c|d|e|f"
            ' gives Account(0) to Account(5). Split replaces the preallocated array, so a key with
            ' fewer than five pipes makes Account(5) throw IndexOutOfRangeException.
            If ctrlname = "BTNGrid1select" Then
                Dim dsAct As New Data.DataSet
                Dim Account() As String = New String(6) {}
                Dim StrKeyCtrl As String

                StrKeyCtrl = ds.Tables("TBLCONTROL").Rows(0).Item("hdnbrid")
                Account = Split(StrKeyCtrl, "|")

                objDATxn.FuncCreateConnection(strUnqID, strConn)

                StrLclRet = objdal.FnBRS_sSELGrid2Detail(strUnqID, Account(0), Account(1), Account(2), Account(3), Account(4), Account(5))
                If StrLclRet(0) = "-1" Then
                    dsAct = objTheDll.FnXMLToDS(StrLclRet(1))
                    ' The result table and DataSet are renamed before conversion, so the
                    ' attribute-format XML stored in the grid field carries these names.
                    dsAct.Tables(0).TableName = "ITEMDET"
                    dsAct.DataSetName = "NewDataSet"
                    ' The grid content travels as an XML string inside a field of the screen row,
                    ' not as a separate table.
                    ds.Tables("BRS_tIWClrEntry").Rows(0).Item("DataGrid1") = objTheDll.FnXMLInAttrFrmt(dsAct)
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objTheDll.FNReadResource("V017", strLang, "MSG"))
                    StrLclRet(1) = StrErrMsg
                    StrErrMsg = StrLclRet(1)
                    StrLclRet(0) = "0"
                End If
            End If
            ' This is checked independently of the previous block; a control name matches at most
            ' one of them.
            If ctrlname = "BTNFilter" Then
                Dim dsAct As Data.DataSet
                ' Each filter value is read from the first screen row or control row. The date
                ' range comes from TBLCONTROL, and everything else comes from BRS_tIWClrEntry.
                StrNumBrid = ds.Tables("BRS_tIWClrEntry").Rows(0).Item("BRID")
                strInstrType = ds.Tables("BRS_tIWClrEntry").Rows(0).Item("InstrType")
                StrClrType = ds.Tables("BRS_tIWClrEntry").Rows(0).Item("ClrType")
                StrStats = ds.Tables("BRS_tIWClrEntry").Rows(0).Item("Status")
                StrFrmDate = ds.Tables("TBLCONTROL").Rows(0).Item("FromDate")
                StrToDate = ds.Tables("TBLCONTROL").Rows(0).Item("ToDate")
                StrAccBrId = ds.Tables("BRS_tIWClrEntry").Rows(0).Item("AcctBrID")
                StrAccPrId = ds.Tables("BRS_tIWClrEntry").Rows(0).Item("AcctPrID")
                StrAccID = ds.Tables("BRS_tIWClrEntry").Rows(0).Item("AcctID")
                StrChknum = ds.Tables("BRS_tIWClrEntry").Rows(0).Item("ChequeNo")
                StrAmount = ds.Tables("BRS_tIWClrEntry").Rows(0).Item("TxnAmount")

                strscreenxml = objTheDll.FnDSToXML(ds)
                dsAct = New Data.DataSet
                objDATxn.FuncCreateConnection(strUnqID, strConn)


                ' All eleven criteria are passed positionally, so their order must match the DAL
                ' signature.
                StrLclRet = objdal.FnBRS_sSELGridDetail(strUnqID, StrNumBrid, strInstrType, StrStats, StrFrmDate, StrToDate, StrAccBrId, StrAccPrId, StrAccID, StrChknum, StrClrType, StrAmount)

                If StrLclRet(0) = "-1" Then
                    dsAct = objTheDll.FnXMLToDS(StrLclRet(1))
                    dsAct.Tables(0).TableName = "ITEMDET"
                    dsAct.DataSetName = "NewDataSet"
                    ' Filtered results go to DataGrid2, whereas the row selection fills DataGrid1.
                    ds.Tables("BRS_tIWClrEntry").Rows(0).Item("DataGrid2") = objTheDll.FnXMLInAttrFrmt(dsAct)
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objTheDll.FNReadResource("V017", strLang, "MSG"))
                    StrLclRet(1) = StrErrMsg
                    StrErrMsg = StrLclRet(1)
                    StrLclRet(0) = "0"
                End If
            End If

            ' The reply is rebuilt from ds, including any grid XML stored above, and StrRet copies
            ' both elements of StrLclRet.
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            StrRet(0) = StrLclRet(0)
            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            If TxnFlag Then
                objDATxn.FuncRollbackTransaction(strUnqID)
            End If
            ' Closes any connection opened by a button branch; the call uses the same strUnqID
            ' even when no branch opened one.
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region

#Region "Delete From DB"
    ''' <summary>
    ''' Deletes a record for operation tag "D". It removes pending unauthorised entries for the
    ''' record's key and then the record itself, all inside one transaction that commits only if
    ''' every step returned "-1".
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal AllowOverride As Boolean = False)
        Try
            Dim StrTrnsNo As String
            StrRet(0) = "-1"
            StrLclRet(0) = "-1"
            StrCommitFld = "-1"
            FnAssgnEvToStr(strXML, ColnEntVar, dsobj)
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsRtn, StrErrMsg, _ScrXmlSchema)
            ' The key values come from two tables: BrID from SAM_tCountryMaster, and CusId and
            ' DCusId from CUS_tOthBnkAcct.
            strTblName = dsRtn.Tables("CUS_tOthBnkAcct").TableName
            StrDispFld = dsRtn.Tables("CUS_tOthBnkAcct").Rows(0).Item("DCusId")
            StrBrid = dsRtn.Tables("SAM_tCountryMaster").Rows(0).Item("BrID")
            StrCusId = dsRtn.Tables("CUS_tOthBnkAcct").Rows(0).Item("CusId")
            ' Builds the key passed to FnDelUnAuthRecs; for example, BrID "01" and CusId "C7" give
            ' "01|C7".
            strScrMVal = StrBrid & "|" & StrCusId
            dsRtn.Tables("TBLCONTROL").Rows(0).Item("BusnsDt") = strbusnsdt
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            ' The transaction begins before the tag is checked. For any tag other than "D",
            ' TxnFlag stays True and the Finally block rolls back the empty transaction.
            objDATxn.FuncBeginTransaction(strUnqID, IsolationLevel.ReadCommitted)
            TxnFlag = True
            Select Case strOPRTN
                Case "D"
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' The business-layer validation picks the path. "-1" proceeds straight to the
                    ' deletes, and any other result requires FnOthBnkseditChk to return "-1"
                    ' first.
                    StrLclRet = objbl.FnRecValdtn(strUnqID, strXML)
                    If StrLclRet(0) = "-1" Then
                        ' Pending unauthorised entries are removed before the main record, and any
                        ' step not returning "-1" marks the transaction for rollback.
                        StrLclRet = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If StrLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objdal.FnDelOthBnkAcct(strUnqID, strMnuID, strXML, strOPRTN, StrBrid, StrCusId, strLang)
                            If StrLclRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If
                            If StrLclRet(0) = "-1" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTheDll.FNReadResource("P002", strLang, "MSG"))
                                StrLclRet(1) = StrErrMsg
                            Else
                                ' On failure, the DAL's element 1 is used as the message text and
                                ' the status is forced to "0".
                                StrErrMsg = StrLclRet(1)
                                StrLclRet(0) = "0"
                            End If
                        End If
                    Else
                        ' Only element 0 is replaced here, so element 1 still holds the validation
                        ' text. If the check does not return "-1", nothing is deleted,
                        ' StrCommitFld stays "-1", and the empty transaction is committed with the
                        ' check's value returned as the status.
                        StrLclRet(0) = objdal.FnOthBnkseditChk(strUnqID, StrBrid, StrCusId)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If StrLclRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objdal.FnDelOthBnkAcct(strUnqID, strMnuID, strXML, strOPRTN, StrBrid, StrCusId, strLang)
                                If StrLclRet(0) <> "-1" Then
                                    StrCommitFld = "0"
                                End If
                                If StrLclRet(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTheDll.FNReadResource("P002", strLang, "MSG"))
                                    StrLclRet(1) = StrErrMsg
                                Else
                                    StrErrMsg = StrLclRet(1)
                                    StrLclRet(0) = "0"
                                End If
                            End If
                        End If
                    End If
                    ' The commit or rollback is explicit, and TxnFlag is cleared either way so the
                    ' Finally block does not roll back a second time.
                    If StrCommitFld = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                    End If
            End Select
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            StrRet(0) = StrLclRet(0)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            If TxnFlag Then
                objDATxn.FuncRollbackTransaction(strUnqID)
            End If
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region

#Region "Initialise Page by getting system information"
    ''' <summary>
    ''' Prepares a fresh screen and defaults the entry branch and account branch to the user's
    ''' branch. It touches no database and declares its own StrRet, which shadows the field.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsRes, dsende As New Data.DataSet
            Dim StrEndDt, strDesc, strCat, strKeyRef As String
            Dim StrRet(2) As String
            Dim strstatus As String
            dsRes.DataSetName = "DETAIL"
            ' The first parse fills ColnEntVar and dsRes using the schema; the second reads the
            ' event part into dsende.
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, dsRes, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strxml, dsende, dsRes, StrErrMsg)
            ' Must precede the branch assignment below, because StrOprBrId is only set inside
            ' FnAssgnEvToStr.
            FnAssgnEvToStr(strxml, ColnEntVar, dsRes)
            dsRes.Tables("BRS_tIWClrEntry").Rows(0).Item("BrID") = StrOprBrId
            dsRes.Tables("BRS_tIWClrEntry").Rows(0).Item("AcctBrID") = StrOprBrId
            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRes, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Auto Numbering"
    ''' <summary>
    ''' Returns the first Value row from the sequence generator without reserving it. With no rows
    ''' the function returns Nothing, and it reads Tables(0) without first checking that a table
    ''' exists.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)

        Try
            Dim dsret, dsval As New Data.DataSet
            Dim strret As String
            With objSeqGen
                dsret = objTheDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))

                If dsret.Tables(0).Rows.Count > 0 Then

                    strret = dsret.Tables(0).Rows(0).Item("Value")

                    Return strret
                End If
            End With
        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Copies the event fields from the first row of the event table into class fields that every
    ''' other method relies on. A missing column or an empty event table throws and is rethrown.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As Data.DataSet)
        Try
            Dim dsEvDt As New Data.DataSet
            objXMLMsg.FuncGetXMLString(strXML, dsEvDt, DS, StrErrMsg)
            strScrID = dsEvDt.Tables(0).Rows(0).Item("evScrId")
            strUsrID = dsEvDt.Tables(0).Rows(0).Item("evUsrId")
            strLang = dsEvDt.Tables(0).Rows(0).Item("evUsrBrwLang")
            strOPRTN = dsEvDt.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = dsEvDt.Tables(0).Rows(0).Item("evMnuId")
            strbusnsdt = dsEvDt.Tables(0).Rows(0).Item("evBusnsDt")
            strDtTime = dsEvDt.Tables(0).Rows(0).Item("evDateTime")
            ' Concatenates user, screen and date-time, then strips spaces; for example, "U1",
            ' "SCR" and "10 30" become "U1SCR1030". The result keys the connection and transaction
            ' for this request.
            strUnqID = strUsrID & strScrID & strDtTime
            strUnqID = Replace(strUnqID, " ", "")
            StrOprBrId = dsEvDt.Tables(0).Rows(0).Item("evBrId")
            ' The connection string comes from configuration on each call rather than from the
            ' message.
            strConn = objBConfg.GetCnStr

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds a string column named ItmName to SAM_tCountryMaster and sets it to ItmVal in each row.
    ''' The loop runs as many times as the DataSet's first table has rows.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As Data.DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim j As Integer
            DSet.Tables("SAM_tCountryMaster").Columns.Add(ItmName, Type.GetType("System.String"))
            For j = 0 To DSet.Tables(0).Rows.Count - 1
                DSet.Tables("SAM_tCountryMaster").Rows(j).Item(ItmName) = ItmVal.ToString
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Reads the next sequence value and then reserves it with SetNextValue. If the reply's Changed
    ''' is not "0", its Value is returned instead; for example, a read of "15" answered with Changed
    ''' "1" and Value "16" returns "16". It returns Nothing when the read yields no table or no
    ''' rows.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)

        Try
            Dim dsret, dsval As New Data.DataSet
            Dim strret As String
            With objSeqGen
                dsret = objTheDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))

                If dsret.Tables.Count > 0 AndAlso dsret.Tables(0).Rows.Count > 0 Then

                    strret = dsret.Tables(0).Rows(0).Item("Value")
                    dsval = objTheDll.FnXMLToDS(.SetNextValue(strUnqID, strret, strPurpose, "", strBrID))
                    If dsval.Tables(0).Rows(0).Item("Changed") <> "0" Then
                        strret = dsval.Tables(0).Rows(0).Item("Value")
                    End If
                    Return strret

                End If
            End With
        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function
#End Region

#Region "Listitem for the page to fill the dropdown values"
    ''' <summary>
    ''' Returns dropdown items for strPurpose as XML produced by clsWELNONO. The Select Case has no
    ''' code in either branch, so every purpose takes the same path.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim colName As New Collection
        Dim colID As New Collection
        Dim ds1 As New Data.DataSet
        Dim str As String
        Try
            ' Called for its side effects, chiefly setting strUnqID, which FnRtnListItem below
            ' requires.
            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            Select Case strPurpose
                Case "BSOPR"
                Case "CY"
            End Select
            ' Must precede the list call below, which receives strUnqID together with two empty
            ' collections.
            objsys.FuncInitComp()
            ds1 = objsys.FnRtnListItem(strUnqID, strPurpose, colName, colID)
            str = objTheDll.FnDSToXML(ds1)
            Return str
        Catch ex As Exception
            Throw
        Finally
            ds1 = Nothing
        End Try
    End Function
#End Region
End Class
End Namespace
