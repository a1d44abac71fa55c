' Drives a clean-tally screen. Each screen-event method takes the screen's XML and splits it into
' environment values (ColnEntVar) and data tables. It then opens a connection under a key built
' from menu, user and date-time values, calls the data-access and business objects, and returns a
' string array holding a status in element 0 and rebuilt screen XML in element 1. Calls share
' state through class fields: FnCallFrmUIEvent with the BTNView control stores the screen XML in
' strscreenxml, which FnFetchFrmDB reads in "V" mode, and FnDeleteFrmDB fills strbrid, strprdid
' and stracctid, which FnFetchFrmDB passes on. Status "-1" marks success, while "0" or "1" come
' back with a message appended to the XML.
Imports System
Imports System.Data
Imports WELNONO.DAL_WELNONO
Imports WELNONO.BRS.BL
Imports WELNONO.BRS.DAL
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW
Imports TTDataAccess.FRW
Imports WELNONO.CBS_Config
Imports WELNONO.CBSDAL_Config

Namespace BRS.OM
Public Class OM_CleanTally1

#Region "Variable declarations"

    Private objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Private objBL As New BL_CleanTally1
    ''' <summary>
    ''' Data-access object for this screen; it supplies the batch, issue-date, grid and delete
    ''' queries used below, each returning a status/XML string array.
    ''' </summary>
    Private objdal As New DAL_CleanTally1
    Dim ObjWELNONO As New clsWELNONO
    Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objsys As New clsWELNONO
    Private objthedll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' objtxn and objDATxn are separate connection objects, each tracking connections by a
    ''' caller-supplied key. FnFetchFrmDB opens one on each under different keys, so each must be
    ''' closed under the key it was opened with.
    ''' </summary>
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator

    Dim mode As String
    Dim strerrmsg As String
    Dim stropbrid As String
    Dim _ScrXmlSchema As String
    Dim _ScrXmlCaption As String

    Dim strconn As String
    Dim passval As String
    ''' <summary>
    ''' Three-element arrays. The first element holds a status ("-1" success, "0"/"1" with a
    ''' message), the second holds XML and the third is unused here. FnFetchFrmDB declares its own
    ''' local StrRet, so this field is only read and written by FnDeleteFrmDB and FnCallFrmUIEvent.
    ''' </summary>
    Dim StrRet(2), StrLRet(2), StrLclRet(2) As String
    Private strScreen As String
    Private strCrtdBy As String
    Private strCrtdDt As String
    ''' <summary>
    ''' Connection and transaction key. FnAssgnEvToStr builds it as user+screen+date-time, while the
    ''' other methods rebuild it as menu+user+date-time with spaces removed, so its value depends on
    ''' which method ran last.
    ''' </summary>
    Private struniqueid As String
    Private strMnuid As String
    Private strScrMnVal As String
    Private strTblName As String
    Private strlang As String
    Private strtxnflag As String
    Private strCrtdDtTm As String
    Private strapprove As String
    Private strPKID As String
    Private strDispFields As String
    ''' <summary>
    ''' Set only by FnCallFrmUIEvent when BTNView is pressed, and read back by FnFetchFrmDB in "V"
    ''' mode. The view button therefore has to run on the same instance before the fetch.
    ''' </summary>
    Private strscreenxml As String
    Private StrOprBrID As String
    ''' <summary>
    ''' strbrid, strprdid and stracctid are filled from BRS_tInstEnt in FnDeleteFrmDB and reused by
    ''' FnFetchFrmDB's Fngetdata call, keeping whatever values the last delete left.
    ''' </summary>
    Private strbrid As String
    Private strprdid As String
    Private stracctid As String

    Private strIssueDate As String

    Dim strPrdtID(2) As String
    Private strMsgID As String
    Private StringXml As String
    Dim Ret(2) As String
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String
    Dim tranmode1 As Boolean
    Dim tranmode2 As Boolean
    ''' <summary>
    ''' True between beginning a transaction and committing or rolling it back. The Finally blocks
    ''' roll back while it is still True, and because it is a field, a later call sees the value an
    ''' earlier call left.
    ''' </summary>
    Dim TxnFlag As Boolean = False
    Private EFlag As Boolean
    Dim strXML As String
    Dim strretval As String
    Dim StrMsgParam As String
    Dim straddxml As String
    Dim dsAddRef As New DataSet
    Dim dsadd As New DataSet
    Dim dradd As DataRow, stradd As String
    Dim count, i, j As Integer
    Dim StrAddRet(2) As String
    Private StrCommitFld As String

    Private dsAddUpd As New DataSet
    Dim objadd As New DAL_Address
    Private strmode, strUsrID, strScrID, strlogtime, strDtTime As String
    Private dsby As New DataSet, ds1 As New DataSet, dss1 As New DataSet, dssupd As New DataSet, Dsparam As New DataSet, dsdraft As New DataSet, dss As New DataSet, dshdr As New DataSet, dssnew As New DataSet, ds As New DataSet, dsstat As New DataSet, dsreturn As New DataSet
    Private DsSel As New DataSet, dsDesc As New DataSet, dsobj As New DataSet, dsun As New DataSet
    Private dt As New DataTable
    Private colparam As Collection

    ''' <summary>
    ''' Environment-variable collections (user, screen, menu, date-time, language and so on) that
    ''' FuncGetXMLString fills from the incoming XML and FuncSetXMLString writes back into the
    ''' outgoing XML.
    ''' </summary>
    Dim ColnEntVar() As Collection

#End Region

#Region "Init and Main function"

    ''' <summary>
    ''' Prepares a fresh screen by setting the detail row's IssueDate to the business date
    ''' (evBusnsDt) and returning status "-1" with the rebuilt XML. The connection uses struniqueid
    ''' and strconn as left by an earlier call, so on a new instance both are still unset.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String,  Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsHead As New DataSet
            Dim varRetStr(2) As String
            dsHead.DataSetName = "DETAIL"
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsHead, strerrmsg, _ScrXmlSchema)
            ' The second parse splits the header part into dshdr, while the first fills ColnEntVar
            ' and dsHead against the screen schema.
            objXMLMsg.FuncGetXMLString(strXml, dshdr, dsHead, strerrmsg)
            objDATxn.FuncCreateConnection(struniqueid, strconn)

            ' Only row 0 of BRS_tOWClrEntrydtl is set, so the incoming XML must already contain
            ' that row or the indexer throws.
            dsHead.Tables("BRS_tOWClrEntrydtl").rows(0)("IssueDate") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            varRetStr(0) = "-1"
            varRetStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsHead, strerrmsg)
            Return varRetStr
        Catch ex As Exception
            Throw
        Finally
            ' Closed under the same key it was opened with, whether or not the body succeeded.
            objDATxn.FuncCloseConnection(struniqueid)
        End Try
    End Function

    ''' <summary>
    ''' Parses the submitted XML into ColnEntVar and ds. On any exception it rolls back the objtxn
    ''' transaction under the current key and rethrows, and in every case it closes that connection.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
        Try
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
        Catch ex As Exception
            objtxn.FuncRollbackTransaction(struniqueid)
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function
    ''' <summary>
    ''' Fetches grid data for the screen. In "V" mode (evOprtnTag) it restores the screen saved by
    ''' the BTNView event and asks for the batch matching the issue date, and it returns at once if
    ''' a batch is found or the query reports "0". Any other status falls through to a lookup in the
    ''' unauthorized-records store, then to a direct grid query using the branch, product and
    ''' account fields.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Dim strDATxnKey As String = Nothing
        Try
            colparam = New Collection
            Dim CurGrid As String
            Dim StrRet() As String 'This variable holds the Return values from the function
            Dim dtGRid As New DataTable
            StrRet = New String(2) {}
            'DFRD entries details
            FnAssgnEvToStr(strXml, ColnEntVar, dsobj)
            ' Keeps the first key, because struniqueid is rebuilt below as menu+user+date-time.
            ' The Finally block must close objDATxn under the key it was opened with. If
            ' FnAssgnEvToStr throws, this is still Nothing when Finally runs.
            strDATxnKey = struniqueid
            objDATxn.FuncCreateConnection(strDATxnKey, strconn)
            ' Clears any grid XML carried in from the client before the grid is rebuilt.
            dsobj.Tables("brs_towclrentrydtl").Rows(0)("DataGrid1") = ""
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            '******************************************************************************************************
            'Common Section : 1
            CurGrid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strDispFields = ds.Tables("brs_towclrentrydtl").Rows(0)("IssueDate")
            ' For example, menu "M1", user "U 1" and date-time "01 02" give "M1U 101 02", which
            ' becomes "M1U10102" once the spaces are removed.
            struniqueid = strMnuid & strCrtdBy & strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")

            strScrMnVal = ds.Tables("brs_towclrentrydtl").Rows(0)("IssueDate")
            strIssueDate = ds.Tables("brs_towclrentrydtl").Rows(0)("IssueDate")
            strconn = objBbkConfig.GetCnStr
            ' This second connection, on objtxn, is keyed by the rebuilt struniqueid and is the
            ' one FnFetchFrmDB's data calls use.
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)

            objuna.FuncInitComp()
            If CurGrid = "V" Then
                ' Replaces the parsed request with the full screen saved by FnCallFrmUIEvent. The
                ' issue date below is read from that saved screen's second table.
                ds = objthedll.FnXMLToDS(strscreenxml)
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                strXml = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                Dim StrMasterIssueDt As String = ds.Tables(1).Rows(0)("IssueDate")
                'Code Added for Fetching details for the clean tally eoddtls
                '**************************
                StrLclRet = objdal.FnGetBatch(struniqueid, StrMasterIssueDt)
                '**************************
                If StrLclRet(0) = "-1" Then
                    ' Batch found: the first returned table is copied into a dataset named
                    ' NewDataSet with one table ITEMDET, then written in attribute format into the
                    ' DataGrid1 column of the detail row.
                    Dim dsIssuedateXml As New DataSet
                    Dim dtMasterTemp As DataTable
                    Dim dtMaster1 As DataTable
                    Dim dsMaster1 As DataSet
                    dsIssuedateXml = objthedll.FnXMLToDS(StrLclRet(1))
                    dtMasterTemp = New DataTable
                    dtMasterTemp = New DataTable
                    dtMasterTemp.Columns.Add("DataGrid1", System.Type.GetType("System.String"))
                    Dim drGrid As DataRow
                    drGrid = dtMasterTemp.NewRow()
                    dtMasterTemp.Rows.Add(drGrid)
                    dtMaster1 = New DataTable
                    dsMaster1 = New DataSet
                    dtMaster1 = dsIssuedateXml.Tables(0).Copy
                    dsMaster1.Tables.Add(dtMaster1)
                    dsMaster1.Tables(0).TableName = "ITEMDET"
                    dsMaster1.DataSetName = "NewDataSet"
                    ds.Tables("brs_towclrentrydtl").Rows(0)("DataGrid1") = objthedll.FnXMLInAttrFrmt(dsMaster1)
                End If
                If StrLclRet(0) = "0" Then
                    ' "0" means no batch for the issue date. Message V017 is read in the user's
                    ' language and appended, and the status is changed to "1" before returning.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strlang, "MSG"))
                    StrLclRet(0) = "1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet

                ElseIf StrLclRet(0) = "-1" Then
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet

                Else
                    ' Neither "-1" nor "0": the record is looked up among unauthorized entries by
                    ' the menu id and the issue-date value held in strScrMnVal.
                    StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strMnuid, strScrMnVal, stropbrid)
                    If StrRet(0) = "6" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P009", "PROCESS", objthedll.FNReadResource("P009", strlang, "MSG"))
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    ElseIf StrRet(0) <> "0" Then
                        dsun = objthedll.FnXMLToDS(StrRet(1))
                        ds = objthedll.FnXMLToDS(dsun.Tables(0).Rows(0)(0))
                        If ds.Tables(0).Rows.Count > 0 Then

                            ' Sets the record-status environment values before the XML is rebuilt,
                            ' so the screen reflects the unauthorized record.
                            objsys.FnReturnRecStatusEnt(struniqueid, strlang, strMnuid, strScrMnVal, ColnEntVar, strmode, stropbrid, "N", "N")
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            Return StrRet
                        End If
                        Exit Function
                    Else
                        Dim strArrTD() As String
                        ' No unauthorized record: the grid is fetched by branch, product and
                        ' account, with "1" meaning nothing was found.
                        strArrTD = objdal.Fngetdata(struniqueid, strbrid, strprdid, stracctid)
                        Dim dsgrid As New DataSet
                        Dim dtgrid12 As New DataTable
                        If strArrTD(0) <> "1" Then
                            dsgrid = objthedll.FnXMLToDS(strArrTD(1))
                            ' A copy of TBLCONTROLDEF is added because a table cannot belong to
                            ' two datasets.
                            dtgrid12 = dsobj.Tables("TBLCONTROLDEF").Copy
                            dsgrid.Tables.Add(dtgrid12)
                            objsys.FnReturnRecStatusEnt(struniqueid, strlang, strMnuid, strScrMnVal, ColnEntVar, strmode, "Y", "N", "N")

                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsgrid, strerrmsg)
                            StrRet(0) = "-1"
                            Return StrRet
                        Else
                            StrRet(0) = "1"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strlang, "MSG"))
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            Return StrRet

                        End If
                    End If
                End If

            End If
        Catch ex As Exception
            Throw
        Finally
            ' Both connections are closed, each under the key it was opened with.
            objtxn.FuncCloseConnection(struniqueid)
            objDATxn.FuncCloseConnection(strDATxnKey)
        End Try
    End Function


    ''' <summary>
    ''' Deletes an account-creation record in mode "D". It checks whether deletion is allowed,
    ''' removes any pending unauthorized entries for the branch|product|account key, then deletes
    ''' the record, committing only when every step returns "-1".
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String,  Optional ByVal AllowOverride As Boolean = False) As String()

        Try
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            StringXml = objthedll.FnDSToXML(ds)
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' The three key fields come from row 0 of BRS_tInstEnt, which the XML must contain.
            strDispFields = ds.Tables("BRS_tInstEnt").Rows(0)("BrID")
            struniqueid = strMnuid & strCrtdBy & strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")

            ds.Tables("TBLCONTROL").Rows(0)("OprBrID") = StrOprBrID
            strbrid = ds.Tables("BRS_tInstEnt").Rows(0)("BrID")
            strprdid = ds.Tables("BRS_tInstEnt").Rows(0)("PrdID")
            stracctid = ds.Tables("BRS_tInstEnt").Rows(0)("AcctID")
            ' Builds the unauthorized-record key, e.g. BrID "001", PrdID "SB" and AcctID "42" give
            ' "001|SB|42".
            strScrMnVal = ds.Tables("BRS_tInstEnt").Rows(0)("BrID") & "|" & ds.Tables("BRS_tInstEnt").Rows(0)("PrdID") & "|" & ds.Tables("BRS_tInstEnt").Rows(0)("AcctID")
            passval = objTDll.FnDSToXML(ds)
            strconn = objBbkConfig.GetCnStr
            ' This status stays "-1" through to the return, so the result of the delete reaches
            ' the caller through the messages in the XML.
            StrRet(0) = "-1"
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            ' TxnFlag is raised right after the transaction begins so that an exception anywhere
            ' below triggers the rollback in Finally.
            tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.TRANSACTION_DIRTY_COMMITED_ONLY)
            TxnFlag = True
            Dim dsdel As New DataSet
            dsdel = objthedll.FnXMLToDS(passval)
            strXML = objthedll.FnDSToXML(dsdel)
            Select Case mode
                Case "D" ''TABLE NAME CHANGED
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption

                    ' A "-1" from the business check goes straight to clearing unauthorized
                    ' entries. Otherwise the data-access check FnBRSAcctCreationChk gets a second
                    ' chance to allow the delete.
                    StrLclRet = objBL.FnChkDelBRSAcctCreation(struniqueid, XMLStr)
                    If StrLclRet(0) = "-1" Then
                        'checking in unauth object authorization table for non-authorized values
                        StrLclRet = objuna.FnDelUnAuthRecs(struniqueid, strMnuid, strScrMnVal, strlang)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objdal.FuncBRS_sDelAcctCreation(struniqueid, XMLStr, strbrid, strprdid, stracctid)
                            If StrLclRet(0) = "-1" Then
                                ' Success adds process message P002. On failure, the message text
                                ' returned by the delete becomes strerrmsg and the status is
                                ' forced to "0", so the rollback below runs.
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strlang, "MSG"))
                                StrLclRet(1) = strerrmsg
                            Else
                                strerrmsg = StrLclRet(1)
                                StrLclRet(0) = "0"
                            End If
                        End If
                    Else
                        StrLclRet(0) = objdal.FnBRSAcctCreationChk(struniqueid, strbrid, strprdid, stracctid)
                        If StrLclRet(0) = "-1" Then
                            'checking in unauth object authorization table for non-authorized values
                            StrLclRet = objuna.FnDelUnAuthRecs(struniqueid, strMnuid, strScrMnVal, strlang)
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objdal.FuncBRS_sDelAcctCreation(struniqueid, XMLStr, strbrid, strprdid, stracctid)
                                If StrLclRet(0) = "-1" Then
                                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strlang, "MSG"))
                                    StrLclRet(1) = strerrmsg
                                Else
                                    strerrmsg = StrLclRet(1)
                                    StrLclRet(0) = "0"
                                End If
                            End If
                        End If
                    End If
                    ' Only a "-1" from the whole chain commits. Any earlier non-"-1" status,
                    ' including one from FnDelUnAuthRecs, rolls back. TxnFlag is cleared either
                    ' way so Finally does not roll back a second time.
                    If StrLclRet(0) = "-1" Then
                        objDATxn.FuncCommitTransaction(struniqueid)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(struniqueid)
                        TxnFlag = False
                    End If
            End Select
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
            StrRet(1) = StrLclRet(1)
            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            ' Still True if an exception occurred or mode was not "D", so the open transaction is
            ' rolled back.
            If TxnFlag Then
                objDATxn.FuncRollbackTransaction(struniqueid)
            End If
            objDATxn.FuncCloseConnection(struniqueid)
        End Try

    End Function

    ''' <summary>
    ''' Returns list items for strPurpose as XML, built by clsWELNONO.FnRtnListItem under a key of
    ''' menu+user+date-time with spaces removed. Only the environment values in the incoming XML are
    ''' used.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String,  Optional ByVal AllowOverride As Boolean = False) As String
        Dim ds As New DataSet

        objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
        Try
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")

            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StringXml = objthedll.FnDSToXML(ds)
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            struniqueid = strMnuid & strCrtdBy & strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")
            ' The dataset parsed from the request is replaced by the list result.
            ds = ObjWELNONO.FnRtnListItem(struniqueid, strPurpose, Nothing, Nothing)
            Return objthedll.FnDSToXML(ds)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Handles a control event. For BTNView, it saves the whole screen into strscreenxml for the
    ''' next FnFetchFrmDB and loads the batches for the entered issue date into the DataGrid1 column
    ''' of TBLCONTROL. For other controls, it only round-trips the XML.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        Dim StrIssueDtRet(2) As String
        Try
            ' Sets struniqueid (user+screen+date-time) and strconn, which the connection opened
            ' below relies on.
            FnAssgnEvToStr(xmlstr, ColnEntVar, dsobj)

            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            If ctrlname = "BTNView" Then

                Dim StrMasterIssueDt As String = ds.Tables("BRS_tOWClrEntrydtl").Rows(0)("IssueDate")
                strscreenxml = objthedll.FnDSToXML(ds)
                'Code Added for Fetching Batch number Corresponding to the Issue Date
                '*****************************
                Dim dsIssuedate As New DataSet
                objDATxn.FuncCreateConnection(struniqueid, strconn)

                StrIssueDtRet = objdal.FnBRS_sSelIssueDate(struniqueid, StrMasterIssueDt)
                ' "-1" means rows were found: they are renamed ITEMDET under NewDataSet and stored
                ' in attribute format. Any other status appends V017 and returns "0".
                If StrIssueDtRet(0) = "-1" Then
                    dsIssuedate = objthedll.FnXMLToDS(StrIssueDtRet(1))
                    dsIssuedate.Tables(0).TableName = "ITEMDET"
                    dsIssuedate.DataSetName = "NewDataSet"
                    ds.Tables("TBLCONTROL").rows(0)("DataGrid1") = objthedll.FnXMLInAttrFrmt(dsIssuedate)

                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strlang, "MSG"))

                    StrIssueDtRet(1) = strerrmsg
                    strerrmsg = StrIssueDtRet(1)
                    StrIssueDtRet(0) = "0"
                End If
            End If
            ' For controls other than BTNView, StrIssueDtRet(0) is never assigned, so element 0 of
            ' the result is empty.
            StrIssueDtRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

            StrRet(1) = StrIssueDtRet(1)
            StrRet(0) = StrIssueDtRet(0)

            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            ' TxnFlag is the shared field, so this rolls back only if an earlier call on this
            ' instance left a transaction flagged open.
            If TxnFlag Then
                objDATxn.FuncRollbackTransaction(struniqueid)
            End If
            objDATxn.FuncCloseConnection(struniqueid)
        End Try
    End Function

#End Region
    ''' <summary>
    ''' Passed to the business object before its checks run.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property
    ''' <summary>
    ''' Schema given to every FuncGetXMLString call so the incoming XML is parsed against it; it
    ''' must be set before any screen method runs.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property
    ''' <summary>
    ''' ParentScrId, ParentMnuId and ParentXML are stored here but are not read by any method in
    ''' this class.
    ''' </summary>
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property
#Region "Custom Methods"


    ''' <summary>
    ''' Takes the next sequence value for strPurpose and then advances the sequence from that value,
    ''' returning the value reported by SetNextValue. An empty GetNextValue result returns nothing.
    ''' </summary>
    Public Function FuncGenAcctID(ByVal strunqid As String, ByVal strPurpose As String) As String
        Try

            Dim dsauto, dsAutoSetValue As DataSet
            Dim strSeqCode As String
            dsauto = New DataSet
            dsAutoSetValue = New DataSet
            With objSeqGen
                dsauto = objthedll.FnXMLToDS(.GetNextValue(strunqid, strPurpose))
                If dsauto.Tables.Count > 0 AndAlso dsauto.Tables(0).Rows.Count > 0 Then
                    strSeqCode = dsauto.Tables(0).Rows(0).Item("Value")
                    'Update the sequence next value,setvalue of the sequence
                    dsAutoSetValue = objthedll.FnXMLToDS(.SetNextValue(strunqid, strSeqCode, strPurpose, "", ""))
                    Return dsAutoSetValue.Tables(0).Rows(0).Item("Value")
                End If
            End With

        Catch ex As Exception
            Throw

        Finally

        End Try

    End Function

    ''' <summary>
    ''' Adds audit and approval columns to the address XML according to Oprtn. "NC"/"GC" and "A" set
    ''' approval fields plus PURPOSE/ID/SUBID, while "MC" sets last-modified fields. CRTDBY/CRTDDT
    ''' are added in every case.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Try
            Dim dsAdd As New DataSet, StrAcsAdd As String
            Dim New_ds As DataTable = New DataTable
            Dim strapprv(2) As String
            dsAdd = objTDll.FnXMLToDS(strAddsXml)
            If Oprtn = "NC" Or Oprtn = "GC" Then
                ' FnChkApprv returning "0" makes the record auto-approved by "Auto" on AccessdDt.
                ' Otherwise, for new records, it is left pending with SENDTOEDIT "Y". The check
                ' relies on struniqueid and strMnuid being set by an earlier call.
                strapprv = objuna.FnChkApprv(struniqueid, strMnuid)
                If strapprv(0) = "0" Then
                    Call FnAssignToDS(dsAdd, "LSTAPPRVDBY", "Auto")
                    Call FnAssignToDS(dsAdd, "LSTAPPRVDDT", AccessdDt)
                    Call FnAssignToDS(dsAdd, "APPROVE", "Y")
                    Call FnAssignToDS(dsAdd, "REJECT", "N")
                    Call FnAssignToDS(dsAdd, "SENDTOEDIT", "N")
                Else
                    Call FnAssignToDS(dsAdd, "LSTAPPRVDBY", "")
                    Call FnAssignToDS(dsAdd, "LSTAPPRVDDT", "")
                    Call FnAssignToDS(dsAdd, "APPROVE", "N")
                    Call FnAssignToDS(dsAdd, "REJECT", "")
                    Call FnAssignToDS(dsAdd, "SENDTOEDIT", "Y")
                End If
                Call FnAssignToDS(dsAdd, "PURPOSE", Purp)
                Call FnAssignToDS(dsAdd, "ID", KeyFldID)
                Call FnAssignToDS(dsAdd, "SUBID", SubID)
            ElseIf Oprtn = "MC" Then
                Call FnAssignToDS(dsAdd, "LSTMODBY", AccessdBy)
                Call FnAssignToDS(dsAdd, "LSTMODDT", AccessdDt)
            ElseIf Oprtn = "A" Then
                strapprv = objuna.FnChkApprv(struniqueid, strMnuid)
                If strapprv(0) = "0" Then
                    Call FnAssignToDS(dsAdd, "LSTAPPRVDBY", "Auto")
                    Call FnAssignToDS(dsAdd, "LSTAPPRVDDT", AccessdDt)
                    Call FnAssignToDS(dsAdd, "APPROVE", "Y")
                    Call FnAssignToDS(dsAdd, "REJECT", "N")
                    Call FnAssignToDS(dsAdd, "SENDTOEDIT", "N")
                Else
                    ' For "A", APPROVE is "Y" in both branches; the last-approved fields are only
                    ' stamped when approval is not required.
                    Call FnAssignToDS(dsAdd, "APPROVE", "Y")
                    Call FnAssignToDS(dsAdd, "REJECT", "N")
                    Call FnAssignToDS(dsAdd, "SENDTOEDIT", "N")
                End If
                Call FnAssignToDS(dsAdd, "PURPOSE", Purp)
                Call FnAssignToDS(dsAdd, "ID", KeyFldID)
                Call FnAssignToDS(dsAdd, "SUBID", SubID)
            End If
            Call FnAssignToDS(dsAdd, "CRTDBY", AccessdBy)
            Call FnAssignToDS(dsAdd, "CRTDDT", AccessdDt)
            StrAcsAdd = objTDll.FnXMLInAttrFrmt(dsAdd)
            Return StrAcsAdd
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Reads the next sequence value for strPurpose, optionally per branch, without calling
    ''' SetNextValue as FuncGenAcctID does. Nothing is returned if the result has no rows.
    ''' </summary>
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim dsauto As New DataSet
            Dim dsAutoSetValue As New DataSet
            Dim strSeqCode As String
            With objSeqGen
                dsauto = objthedll.FnXMLToDS(.GetNextValue(strunqid, strPurpose, strBrID))
                If dsauto.Tables.Count > 0 AndAlso dsauto.Tables(0).Rows.Count > 0 Then
                    strSeqCode = dsauto.Tables(0).Rows(0).Item("Value")
                    Return strSeqCode
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Parses the screen XML into DS (replacing the caller's dataset) and ColnEntVar, then copies
    ''' the header values into fields. It also sets strTblName to DS's first table, struniqueid to
    ''' user+screen+date-time (spaces kept) and strconn, which later connection calls depend on.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            DS = New DataSet
            Dim ds2 As New DataSet
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema)
            ' The second parse isolates the environment header in ds2, whose first row holds the
            ' ev* values read below; a missing column throws.
            objXMLMsg.FuncGetXMLString(strXML, ds2, DS, strerrmsg)
            strScrID = ds2.Tables(0).Rows(0).Item("evScrId")
            strUsrID = ds2.Tables(0).Rows(0).Item("evUsrId")
            strmode = ds2.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuid = ds2.Tables(0).Rows(0).Item("evMnuId")
            strlogtime = ds2.Tables(0).Rows(0).Item("evLogTime")
            strDtTime = ds2.Tables(0).Rows(0).Item("evDateTime")
            strlang = ds2.Tables(0).Rows(0).Item("evUsrBrwLang")
            strTblName = DS.Tables(0).TableName
            struniqueid = strUsrID & strScrID & strDtTime
            strconn = objBbkConfig.GetCnStr
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Offers strCurVal to the sequence. If the returned Changed flag is "0", strCurVal itself is
    ''' kept; otherwise the sequence's Value replaces it. For example, Changed "0" with strCurVal
    ''' "A5" returns "A5".
    ''' </summary>
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim dsauto, dsAutoSetValue As DataSet
            Dim strSeqCode As String
            dsauto = New DataSet
            dsAutoSetValue = New DataSet
            With objSeqGen
                dsAutoSetValue = objthedll.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID))
                If dsAutoSetValue.Tables(0).Rows(0).Item("Changed") <> "0" Then
                    strSeqCode = dsAutoSetValue.Tables(0).Rows(0).Item("Value")
                Else
                    strSeqCode = strCurVal
                End If
                Return strSeqCode
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds ItmName as a new string column to the first table and sets it on row 0. Adding a name
    ''' that already exists throws DuplicateNameException, and an empty table makes Rows(0) throw,
    ''' so each name may be added only once per dataset.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

End Class
End Namespace
