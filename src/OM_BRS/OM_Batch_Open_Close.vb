' Serves one screen: each public entry point takes a request XML, reads the event fields into
' instance fields, parses the screen data into a dataset and branches on the operation tag. Every
' entry point must call FnAssgnEvToStr before anything else, because the connection string, the
' operation tag and the per-request key strUnqID are set there. That key names the connection and
' the transaction in DAComCon, and Finally blocks close the connection by it. Results go back as
' string arrays: index 0 holds a status code ("-1" on success) and index 1 holds the response XML
' with the accumulated messages. Instance fields hold all state, so calls on one instance share
' it.
Imports System.Collections.ObjectModel
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONO.DAL_BRS
Imports WELNONO.BRValidation
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONO.BL_BRS
Imports WELNONO.DAL_WELNONO
Namespace OM_BRS

''' <summary>
''' State lives in fields, not locals, so each public method leaves its values (messages, tag, key,
''' datasets) for the next call on the same instance.
''' </summary>
Public Class OM_Batch_Open_Close

#Region "Global Variables"
    'ADO Result
    Dim StrRet(2) As String
    Dim StrLclRet(2) As String
    Dim strXML As String
    Dim strScrID As String              'Screen Id
    Dim strUsrID As String             'User Id
    Dim strOPRTN As String             'Operation Tag like R,S...
    Dim strMnuID As String             'Menu ID 
    Dim StringXml As String
    Dim strScrMVal As String
    Dim strTblName As String           'Main Table Involved in the Screen 
    Dim strConn As String
    'Objects Used
    Dim strUnqID As String
    Dim strPkid As String
    Dim strDtTime As String
    Dim strscreenxml As String
    Dim ColnEntVar() As Collection         'Each Control Properties used in V0 screen
    'used for UIMapping
    Dim _ScrXmlSchema As String
    Dim _ScrXmlCaption As String
    ''' <summary>
    ''' FuncAppendMessage adds messages to this XML root. The shown methods never reset it, only
    ''' replace it on some failure paths. Text appended in one call therefore stays for later calls
    ''' on this instance.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Dim dsobj As New DataSet
    Dim ds As New DataSet
    Dim dssel As New DataSet
    Dim dsun As New DataSet
    ''' <summary>
    ''' Set True right after a transaction begins and False once it is committed or rolled back.
    ''' Finally blocks roll back while it is still True, so an exception or early return between
    ''' those points undoes the work.
    ''' </summary>
    Dim TxnFlag As Boolean
    Dim StrBrid As String
    Dim StrCusId As String
    Dim strLang As String
    Dim strbusnsdt As String
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String

    Dim StrOprBrId As String
    Dim strctrltype As String
    Dim strlctrloptn As String
    Dim StrDispFld As String
    Dim dsStat As New DataSet
    Dim StrRetLcl(2) As String
    Dim StrLclBR(2) As String
    Dim Ret(2) As String
    Dim dsDesc As New DataSet
    ''' <summary>
    ''' At the end of a delete, "-1" means commit. Any step that fails sets it to "0", and the whole
    ''' transaction is then rolled back.
    ''' </summary>
    Dim StrCommitFld As String
    ''' <summary>
    ''' The As New clause gives each variable its own DataSet. FuncGetXMLString fills dsRtn as the
    ''' working copy of the request data. dsDes receives lookup results from the data layer.
    ''' </summary>
    Dim dsRtn, dsDes As New DataSet
    Dim StrEdit As String

#End Region
#Region "DataMember"
    Dim objTheDll As New StrManip
    Dim objDraft As New DAL_Draft
    Dim objXMLMsg As New clsXMLMessage
    Dim objSeqGen As New DAComCon_SeqCreator
    Dim objuna As New TTUnAuthorized
    Dim objdal As New DAL_Batch_Open_Close
    Dim objbr As New ClsBRValidation
    Dim objBSGen As New clsWELNONOGEN
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objbl As New BL_Batch_Open_CLose
    Dim objadd As New DAL_Address
    Dim objsys As New clsWELNONO
#End Region

#Region "Public Method declaration"
    ''' <summary>
    ''' Loads data for the screen. Tag "N" hands out a new number, "M" and "V" look up the record
    ''' named by CouCode in the request, and a not-found record is reported through message V017
    ''' with status "0".
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsRtn, StrErrMsg, _ScrXmlSchema)
            XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)

            ' The connection is registered under strUnqID, which FnAssgnEvToStr built from the
            ' user, screen and timestamp. The Finally block closes it under the same key on every
            ' exit path.
            objDATxn.FuncCreateConnection(strUnqID, strConn)



            Select Case strOPRTN
                Case "N"
                    ' Draws the next value for purpose "CONMT" with an empty branch and writes it
                    ' into CouCode, so the response carries the proposed number. Only GetNextValue
                    ' is called here, so the sequence is read but not advanced.
                    dsRtn.Tables("SAM_tCountryMaster").Rows(0).Item("CouCode") = FnGetAutoNum(strUnqID, "CONMT", "")
                    objDATxn.FuncCloseConnection(strUnqID)
                    StrRet(0) = "-1"
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                Case "M"

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption

                    Dim Couid As String
                    ' The lookup key comes from the first row of SAM_tCountryMaster in the
                    ' request, so that table must be present with at least one row.
                    Couid = dsRtn.Tables("SAM_tCountryMaster").Rows(0).Item("CouCode")

                    StrLclRet = objdal.FuncCUS_sSelEnt(strUnqID, Couid)
                    ' A data-layer status of "0" means the record was not found. The method
                    ' returns early with status "0", and the Finally block still closes the
                    ' connection.
                    If StrLclRet(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTheDll.FNReadResource("V017", strLang, "MSG"))
                        StrRet(0) = "0"
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                        Return StrRet
                    End If
                    dsDes = objTheDll.FnXMLToDS(StrLclRet(1))
                    ' A result that parses into no tables is treated as not found. Otherwise the
                    ' code copies CouCode and CouName from the first row of the first table, which
                    ' assumes that table has a row.
                    If dsDes.Tables.Count > 0 Then
                        dsRtn.Tables("SAM_tCountryMaster").Rows(0).Item("CouCode") = dsDes.Tables(0).Rows(0).Item("CouCode")
                        dsRtn.Tables("SAM_tCountryMaster").Rows(0).Item("CouName") = dsDes.Tables(0).Rows(0).Item("CouName")


                        StrRet(0) = "-1"
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTheDll.FNReadResource("V017", strLang, "MSG"))
                        StrRet(0) = "0"
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                    End If
                ' Follows the same steps as "M" but reads through FuncCUS_sView, with the same
                ' not-found handling.
                Case "V"

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption

                    Dim Couid As String
                    Couid = dsRtn.Tables("SAM_tCountryMaster").Rows(0).Item("CouCode")

                    StrLclRet = objdal.FuncCUS_sView(strUnqID, Couid)
                    If StrLclRet(0) = "0" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "Validation", objTheDll.FNReadResource("V017", strLang, "MSG"))
                        StrRet(0) = "0"
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                        Return StrRet
                    End If
                    dsDes = objTheDll.FnXMLToDS(StrLclRet(1))
                    If dsDes.Tables.Count > 0 Then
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


            ' Branches that did not return early come here. Index 0 keeps what the branch set, and
            ' index 1 is rebuilt from dsRtn and the current messages.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
            Return StrRet


        Catch ex As Exception
            ' Rethrows with the original stack. The Finally block still closes the connection.
            Throw

        Finally
            objDATxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    ''' <summary>
    ''' Writes to the database. Tag "E" checks status, runs business-rule validation and then
    ''' inserts a clearing record. Tag "MC" stamps audit columns and updates inside an explicit
    ''' transaction.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        Try

            Dim strClrOprtn As String = "N"
            Dim StrCmpltd As String = "Y"
            Dim ErrStr1 As String = "E"
            Dim dsStatCheck As New DataSet
            Dim strAdvStatus1, StrAdvStatus2 As String
            Dim strResult(2) As String
            Dim strResult1(2) As String
            Dim ClrAlwRev, ClrDate, BrId, ClrSts, ClrTyp, ClrOpt As String
            Dim AcBrId As String
            Dim CusId As String
            StrCommitFld = "-1"
            Dim strPayos As String = "-1"
            Dim StrOurBrID As String
            ' This is the default status for the final return, used when a branch does not return
            ' on its own.
            StrRet(0) = "-1"
            '****** Assign Event & Column Information to Class Variable 
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsRtn, StrErrMsg, _ScrXmlSchema)

            'Create Connection
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            Select Case strOPRTN
                Case "E"
                    ClrOpt = dsRtn.Tables(0).Rows(0).Item("ClrOptn")
                    ClrTyp = dsRtn.Tables(0).Rows(0).Item("ClrType")
                    BrId = dsRtn.Tables(0).Rows(0).Item("BrID")
                    ClrDate = dsRtn.Tables(0).Rows(0).Item("ClrDate")
                    ClrSts = dsRtn.Tables(0).Rows(0).Item("clrstatus")

                    ' FnchkStat returns a status. "-1" allows the insert, while "1" and "2" are
                    ' answered with messages V443 and V444 further down.
                    StrLclRet = objbl.FnchkStat(strUnqID, XMLStr, _ScrXmlSchema)


                    'Business Rule Validation
                    objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsRtn, StrErrMsg, _ScrXmlSchema)

                    strXML = objTheDll.FnDSToXML(dsRtn)
                    ' FnBrValidation receives the menu, the serialised dataset and the operation
                    ' tag. "-1" means the rules passed. Otherwise its index 1 becomes the message
                    ' set.
                    StrLclBR = objbr.FnBrValidation(strMnuID, strXML, strOPRTN, strUnqID, strLang, False)

                    If StrLclBR(0) = "-1" Then
                        If StrLclRet(0) = "-1" Then

                            ' StrRet is replaced by the data layer's array. Codes "3" and "4" both
                            ' commit and return status "-1", with messages V448 and V449
                            ' respectively. Any other code returns status "1" and uses the data
                            ' layer's text as the messages.
                            StrRet = objdal.FuncBRS_sInsClearing(strUnqID, strXML, AllowOverride)
                            If StrRet(0) = "3" Then

                                objDATxn.FuncCommitTransaction(strUnqID)
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V448", "Validation", objTheDll.FNReadResource("V448", "en-US", "MSG"))
                                StrLclRet(0) = "-1"
                                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                                Return StrLclRet

                            ElseIf StrRet(0) = "4" Then

                                objDATxn.FuncCommitTransaction(strUnqID)
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V449", "Validation", objTheDll.FNReadResource("V449", "en-US", "MSG"))
                                StrLclRet(0) = "-1"
                                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                                Return StrLclRet
                            Else
                                StrErrMsg = StrRet(1)
                                StrLclRet(0) = "1"
                                ' This path serialises dsobj, the dataset passed to
                                ' FnAssgnEvToStr, rather than dsRtn.
                                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                                Return StrLclRet
                            End If
                        ElseIf StrLclRet(0) = "1" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V443", "validation", objTheDll.FNReadResource("V443", "en-us", "MSG"))
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                            Return StrLclRet
                        ElseIf StrLclRet(0) = "2" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V444", "validation", objTheDll.FNReadResource("V444", "en-us", "MSG"))
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                            Return StrLclRet
                        End If

                    Else
                        StrErrMsg = StrLclBR(1)
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        Return StrLclRet
                    End If
                Case "MC"
                    ' Adds four string columns to SAM_tCountryMaster and fills every row with the
                    ' request timestamp and user id, so the update records who approved and
                    ' modified the record.
                    FnAssignToDS(dsRtn, "LstApprvdDt", strDtTime)
                    FnAssignToDS(dsRtn, "LstApprvdBy", strUsrID)
                    FnAssignToDS(dsRtn, "LstModDt", strDtTime)
                    FnAssignToDS(dsRtn, "LstModBy", strUsrID)


                    ' The flag is raised right after the transaction begins. If the update throws
                    ' or fails, the Finally block rolls back.
                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.TTBCRU)
                    TxnFlag = True
                    strXML = objTheDll.FnDSToXML(dsRtn)
                    StrLclRet = objdal.FuncCUS_sUpdEnt(strUnqID, strXML, AllowOverride)
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False

                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objTheDll.FNReadResource("P001", "en-US", "MSG"))
                        StrRet(0) = "-1"
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                        Return StrRet
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTheDll.FNReadResource("E001", "en-US", "MSG"))
                        StrRet(0) = "0"
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                        Return StrRet
                    End If
            End Select

            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
            Return StrRet


        Catch ex As Exception
            Throw

        Finally
            ' The rollback runs only while a transaction is still open. Paths that committed have
            ' already cleared the flag.
            If TxnFlag Then
                objDATxn.FuncRollbackTransaction(strUnqID)
            End If
            objDATxn.FuncCloseConnection(strUnqID)

        End Try
    End Function

    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)

    End Function


    ''' <summary>
    ''' Deletes the record identified by branch and customer id in one transaction. Unauthorised
    ''' pending entries are removed first, then the account rows. Either failure rolls back both.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal AllowOverride As Boolean = False)
        Try
            StrRet(0) = "-1"
            StrLclRet(0) = "-1"
            StrCommitFld = "-1"
            '***** Assign Event & Column Information to Class Variable 
            FnAssgnEvToStr(strXML, ColnEntVar, dsobj)
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsRtn, StrErrMsg, _ScrXmlSchema)
            strTblName = dsRtn.Tables("CUS_tOthBnkAcct").TableName
            StrDispFld = dsRtn.Tables("CUS_tOthBnkAcct").Rows(0).Item("DCusId")
            StrBrid = dsRtn.Tables("SAM_tCountryMaster").Rows(0).Item("BrID")
            StrCusId = dsRtn.Tables("CUS_tOthBnkAcct").Rows(0).Item("CusId")
            ' Joins the branch and customer id with a pipe to form the key for the
            ' unauthorised-record lookup. For example, BrID "01" and CusId "500" give "01|500".
            strScrMVal = StrBrid & "|" & StrCusId
            ' Needs a TBLCONTROL table with a row in the request, and writes the business date
            ' from the event data into it.
            dsRtn.Tables("TBLCONTROL").Rows(0).Item("BusnsDt") = strbusnsdt
            'Create Connection
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            'Begin Transaction
            objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.TTBCRU)
            'Set Trans Flag
            TxnFlag = True
            'Operational Tags Evaluation
            Select Case strOPRTN
                Case "D"
                    'Validation for Record Existence
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' FnRecValdtn returning "-1" leads straight to the deletes. Any other result
                    ' falls back to FnOthBnkseditChk, and the same delete sequence runs only if
                    ' that check returns "-1".
                    StrLclRet = objbl.FnRecValdtn(strUnqID, strXML)
                    If StrLclRet(0) = "-1" Then

                        ' Unauthorised entries are removed before the account rows. A failure in
                        ' either step sets StrCommitFld to "0" and skips the later steps.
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
                                ' On delete failure, the data layer's text becomes the message set
                                ' and the status is forced to "0".
                                StrErrMsg = StrLclRet(1)
                                StrLclRet(0) = "0"
                            End If
                        End If
                    Else
                        ' Only index 0 is replaced here, so index 1 still holds FnRecValdtn's
                        ' value. If this check fails, nothing is deleted, StrCommitFld stays "-1",
                        ' and the empty transaction is committed.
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
                    'Commit
                    If StrCommitFld = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                    End If
            End Select
            ' For tags other than "D", the transaction begun above is still open with TxnFlag
            ' True, so the Finally block rolls it back.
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

    ''' <summary>
    ''' Builds the initial screen data. It parses the request into a local dataset named "DETAIL"
    ''' and pre-fills the clearing date and branch of its first "Table" row.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsrtn As New DataSet
            Dim dsTemp As New DataSet
            Dim strResult(2) As String
            dsrtn.DataSetName = "DETAIL"
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, dsrtn, StrErrMsg, _ScrXmlSchema)
            FnAssgnEvToStr(strxml, ColnEntVar, dsrtn)
            ' ClrDate comes from the evBusnsDt entry that FnRtnEntColValue finds in ColnEntVar.
            dsrtn.Tables("Table").Rows(0).Item("ClrDate") = objBSGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ' StrOprBrId is set by FnAssgnEvToStr from evBrId, so the call above must come before
            ' this line.
            dsrtn.Tables("Table").Rows(0).Item("BrID") = StrOprBrId
            strResult(0) = "-1"
            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsrtn, StrErrMsg)
            Return strResult
        Catch
            Throw
        End Try
    End Function

#End Region
#Region "Private Method declaration"
    ''' <summary>
    ''' Reads the next sequence value for a purpose and branch without committing it. If the first
    ''' table has no rows, the function returns Nothing. If the result has no tables, indexing
    ''' Tables(0) throws.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim strSeqNo As String
            Dim dsTemp As New DataSet
            Dim dsrtn As New DataSet
            With objSeqGen
                dsTemp = objTheDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                If dsTemp.Tables(0).Rows.Count > 0 Then
                    strSeqNo = dsTemp.Tables(0).Rows(0).Item("Value")
                    Return strSeqNo
                End If
            End With
        Catch
            Throw
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Copies the event fields from the first row of the parsed event table into instance fields.
    ''' It then builds strUnqID and loads the connection string. Every public method depends on
    ''' these values.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            Dim dsrtn As New DataSet
            objXMLMsg.FuncGetXMLString(strXML, dsrtn, DS, StrErrMsg)
            strScrID = dsrtn.Tables(0).Rows(0).Item("evScrId")
            strUsrID = dsrtn.Tables(0).Rows(0).Item("evUsrId")
            strLang = dsrtn.Tables(0).Rows(0).Item("evUsrBrwLang")
            strOPRTN = dsrtn.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = dsrtn.Tables(0).Rows(0).Item("evMnuId")
            strbusnsdt = dsrtn.Tables(0).Rows(0).Item("evBusnsDt")
            strDtTime = dsrtn.Tables(0).Rows(0).Item("evDateTime")
            ' The key is user + screen + timestamp with spaces removed. For example, "U1", "S9"
            ' and "12:00 PM" give "U112:00PM". Two requests with the same three values share a
            ' key.
            strUnqID = strUsrID & strScrID & strDtTime
            strUnqID = Replace(strUnqID, " ", "")
            StrOprBrId = dsrtn.Tables(0).Rows(0).Item("evBrId")
            strConn = objBConfg.GetCnStr

        Catch ex As Exception
            Throw

        End Try
    End Function
    ''' <summary>
    ''' Adds a string column to SAM_tCountryMaster and sets it on each row. Adding a name that
    ''' already exists throws DuplicateNameException, so each name can be added only once per
    ''' dataset.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim recCnt As Integer
            DSet.Tables("SAM_tCountryMaster").Columns.Add(ItmName, Type.GetType("System.String"))
            ' The row count comes from Tables(0), while values are written to SAM_tCountryMaster.
            ' Both refer to the same rows when that table is first in the dataset.
            For recCnt = 0 To DSet.Tables(0).Rows.Count - 1
                DSet.Tables("SAM_tCountryMaster").Rows(recCnt).Item(ItmName) = ItmVal.ToString
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reserves a sequence number. It reads the next value, then passes it to SetNextValue with an
    ''' empty fourth argument. If the reply's Changed field is not "0", the value in that reply
    ''' replaces the one read.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim strSeqNo As String
            Dim dsTemp, dsrtn As New DataSet
            With objSeqGen
                dsTemp = objTheDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                If dsTemp.Tables.Count > 0 Then
                    If dsTemp.Tables(0).Rows.Count > 0 Then
                        strSeqNo = dsTemp.Tables(0).Rows(0).Item("Value")
                        dsrtn = objTheDll.FnXMLToDS(.SetNextValue(strUnqID, strSeqNo, strPurpose, "", strBrID))
                        If dsrtn.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            strSeqNo = dsrtn.Tables(0).Rows(0).Item("Value")
                        End If
                        Return strSeqNo
                    End If
                End If
            End With
        Catch
            Throw
        Finally

        End Try
    End Function


    ''' <summary>
    ''' Returns list items for a purpose as XML. The event fields are loaded first so that strUnqID
    ''' exists, then the request is passed to objsys with empty value and name collections.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim StrRetValue As String
        Dim sCSVValues As New Collection
        Dim sCSVName As New Collection
        Dim ds1 As New DataSet
        Try
            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            Select Case strPurpose
                Case "BSOPR"


                Case "CY"

            End Select

            ' FuncInitComp is called on objsys before FnRtnListItem on every request.
            objsys.FuncInitComp()
            ds1 = objsys.FnRtnListItem(strUnqID, strPurpose, sCSVValues, sCSVName)
            StrRetValue = objTheDll.FnDSToXML(ds1)
            Return StrRetValue
        Catch ex As Exception
            Throw
        Finally
            ds1 = Nothing

        End Try
    End Function

#End Region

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

    ''' <summary>
    ''' Passed to FuncGetXMLString on each parse and copied into objbl before record checks. Callers
    ''' set it before invoking the public methods.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property
    ''' <summary>
    ''' Not used here directly; it is only forwarded to objbl in the "M", "V" and "D" branches.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property
End Class
End Namespace
