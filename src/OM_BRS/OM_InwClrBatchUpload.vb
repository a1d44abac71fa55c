' Handles screen requests for one page by parsing incoming screen XML, checked against the
' ScrXmlSchema property, into a shared entity collection and a DataSet, then serializing them back
' into a response array. Each public entry point puts "-1" in slot 0 and the rebuilt XML in slot
' 1. Private helpers pull event header fields into string fields, ask the sequence generator for
' codes, add string columns to table 0, and fill TBLOMTASK rows that tell the client how to treat
' a control. The class fields colnEntVar and StrErrMsg are handed to every parse and serialize
' call. strunqid, which is built only in FnAssgnEvToStr, keys the connection cleanup and the list
' and sequence lookups, so that method has to run on the instance before FnRtnListItem.
Imports System
Imports System.Linq
Imports System.Data
Imports WELNONO.WELNONOGEN
Imports System.Math
Imports WELNONOFRW
Imports WELNONOFRW.FRW
Imports WELNONO.DAL_WELNONO
Imports WELNONO.DAL_BRS
Imports TTDataAccess.FRW
Imports WELNONO.BL_BRS
Imports WELNONOFRW.FRW.TTSeqCreator
Namespace OM_BRS
Public Class OM_InwClrBatchUpload


#Region "Variable Declarations"

    ''' <summary>
    ''' Entity-variable collections shared by every parse and serialize call, so each request reuses
    ''' and repopulates the same instance state.
    ''' </summary>
    Private colnEntVar() As Collection
    Private colparam As Collection
    Private ds As DataSet = New DataSet
    Private _ScrXmlSchema As String


    Private _ScrXmlCaption As String

    Private objXMLMsg As New FRW.TTXMLMessage.clsXMLMessage
    Private ObjWELNONO As New DAL_WELNONO.clsWELNONO
    Private objTheDll As New FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' Starts as an empty ERRMSG element and is passed to each parse and serialize call as the
    ''' error carrier.
    ''' </summary>
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    Private strscreenxml, strconn, strunqid As String
    Private StrRet(2), strdraft, strstatus As String
    Private StrLclRet(2), StrGrdRet(2) As String
    Private StrLclBR(2) As String
    Private strmode As String
    Private strCrtdBy As String
    Private strDtTime As String
    Private strScrChangXML As String
    Private strScrMVal As String
    Private strScrID As String
    Private strUsrID As String
    Private strKyFlds As String
    Private strPKID As String
    Private strTblName As String
    Private strid As String
    Private strMsgID As String
    Private strlinkid As String
    Private stropbrid As String, strdispfld As String = ""
    Private strtxnflag As String
    Private strMnuID As String
    Private strxml, strxml2 As String
    Private strlogtime As String
    Private dsnew As New DataSet

    Private dsobj As New DataSet
    Private dsapp As New DataSet
    Private dsby As New DataSet
    Private dsdraft As New DataSet
    Private dsHis As New DataSet
    Private dssel As New DataSet
    Private dsun As New DataSet
    Private dt As New DataTable
    Private TxnFlag As Boolean
    Private StrMsgParam As String
    Private strerrmsg1 As String
    Private strBrID As String
    Private strPrdID As String
    Private strAcctID As String
    Private strBatchID As String
    Private strmsgparam1 As String
    Private strmsgparam2 As String
    Private strerrmsgBR As String

    Dim objdal As New DAL_BRS.DAL_OWClrEntry
    Dim objsys As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objWELNONOGEN As New clsWELNONOGEN
    Dim objtheysdll As New FRW.TTDeveloper.StrManip
    Dim objdraft As New FRW.TTDraft.DAL_Draft
    Dim objuna As New FRW.TTUnAuthorized.TTUnAuthorized
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objconfig As New FRW.CBS_Config.CBS_Config
    Dim objbl As New BL_BRS.BL_OWClrEntry
    Dim objSeqGen As New FRW.TTSeqCreator.DAComCon_SeqCreator

    Dim strLang As String
    Dim objbr As New BRValidation.ClsBRValidation

    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String

#End Region
    ''' <summary>
    ''' Parses the request into colnEntVar and a local DataSet and serializes it straight back;
    ''' nothing is read from a database here. The Finally block rolls back only when TxnFlag is
    ''' True, and it always closes the connection keyed by strunqid, on success or failure.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
        Try
            Dim StrResponseXML(2) As String
            Dim ds As DataSet = New DataSet
            Dim objAppliInfoXMLMsg As New FRW.TTXMLMessage.clsXMLMessage
            objAppliInfoXMLMsg.FuncGetXMLString(XMLStr, colnEntVar, ds, StrErrMsg, Me._ScrXmlSchema)

            StrResponseXML(0) = "-1"  'send -1 if there is no sequence checking and flow not required else send normal sequence no
            StrResponseXML(1) = objAppliInfoXMLMsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return StrResponseXML
        Catch ex As Exception
            Throw
        Finally
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    ''' <summary>
    ''' Same round trip and connection cleanup as FnFetchFrmDB. No return type is declared, so
    ''' callers get the String array typed as Object.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal blnAllowOverride As Boolean = False)
        Try
            Dim StrResponseXML(2) As String
            Dim ds As DataSet = New DataSet
            Dim objAppliInfoXMLMsg As New FRW.TTXMLMessage.clsXMLMessage
            objAppliInfoXMLMsg.FuncGetXMLString(strXML, colnEntVar, ds, StrErrMsg, Me._ScrXmlSchema)

            StrResponseXML(0) = "-1"  'send -1 if there is no sequence checking and flow not required else send normal sequence no
            StrResponseXML(1) = objAppliInfoXMLMsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return StrResponseXML
        Catch ex As Exception
            Throw
        Finally
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strunqid)
            End If
            objDATxn.FuncCloseConnection(strunqid)
        End Try
    End Function
    ''' <summary>
    ''' DataColumnCollection.Add throws when a column of that name already exists, so this helper
    ''' suits only new names. It writes only to row 0, which must already exist.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw

        End Try
    End Function
    ''' <summary>
    ''' Adds the column only when no existing column name matches exactly, then writes into the
    ''' given row. Example: if a table already has column "AMT" and a call passes "AMT" with row 3,
    ''' no column is added and only row 3 is set.
    ''' </summary>
    Private Function FnAssignToDS1(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Int32)
        Dim ColexistsFl As Boolean = False
        Dim itmCol As New DataColumn
        Try
            For cid As Integer = 0 To DSet.Tables(0).Columns.Count - 1
                If DSet.Tables(0).Columns(cid).ColumnName = ItmName Then
                    ColexistsFl = True
                    Exit For
                End If
            Next
            If ColexistsFl = False Then
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            End If
            DSet.Tables(0).Rows(RowID)(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw

        End Try
    End Function


    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property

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
    ''' Parses the request twice: once against the schema into colnEntVar and DS, and once into DC,
    ''' whose first row holds the event header (screen, user, operation tag, menu, log time,
    ''' date-time, language, branch). DS is replaced with a new DataSet first, so the caller's
    ''' reference is overwritten. A missing header column, an empty DC, or a missing TBLCONTROLDEF
    ''' table raises an exception.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)

        Try
            Dim DC As DataSet = New DataSet
            DS = New DataSet

            objXMLMsg.FuncGetXMLString(strXML, Me.colnEntVar, DS, StrErrMsg, Me._ScrXmlSchema)

            objXMLMsg.FuncGetXMLString(strXML, DC, DS, StrErrMsg) 'Get XML to data set


            strScrID = DC.Tables(0).Rows(0)("evScrId")
            strUsrID = DC.Tables(0).Rows(0)("evUsrId")
            strmode = DC.Tables(0).Rows(0)("evOprtnTag")
            strMnuID = DC.Tables(0).Rows(0)("evMnuId")
            strlogtime = DC.Tables(0).Rows(0)("evLogTime")
            strDtTime = DC.Tables(0).Rows(0)("evDateTime")
            strLang = DC.Tables(0).Rows(0)("evUsrBrwLang")

            strTblName = DS.Tables(0).TableName
            ' The request key is plain concatenation; for example user "U1", screen "S9" and
            ' date-time "D" give "U1S9D". It later keys connection close, rollback and lookups.
            strunqid = strUsrID + strScrID + strDtTime
            strconn = objconfig.GetCnStr
            strscreenxml = objTheDll.FnDSToXML(DS)
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            stropbrid = DC.Tables(0).Rows(0)("evBrId")
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads "Value" from the first row the sequence generator returns. If that XML yields no table
    ''' or no rows, no Return runs, so the caller gets Nothing.
    ''' </summary>
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim dsTemp As New DataSet
            Dim dtTemp As New DataSet

            dsTemp = objTheDll.FnXMLToDS(objSeqGen.GetNextValue(strunqid, strPurpose, strBrID), "")
            If dsTemp.Tables.Count > 0 AndAlso dsTemp.Tables(0).Rows.Count > 0 Then
                Return CStr(dsTemp.Tables(0).Rows(0)("Value"))
            End If
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Replaces the class-level ds with the list returned for strPurpose. It uses the strunqid
    ''' field, which stays Nothing until FnAssgnEvToStr has run.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            ds = New DataSet

            ObjWELNONO.FuncInitComp()

            ds = ObjWELNONO.FnRtnListItem(strunqid, strPurpose, Nothing, Nothing)

            Return objTheDll.FnDSToXML(ds)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Asks the generator whether strCurVal is still valid. A "Changed" flag other than "0" means a
    ''' different value was issued: for example, current "100" with Changed "1" and Value "101"
    ''' returns "101", and Changed "0" returns "100" unchanged. A missing table or row throws.
    ''' </summary>
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim dsTemp As New DataSet
            Dim dtTemp As New DataSet
            dtTemp = objTheDll.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
            If dtTemp.Tables(0).Rows(0)("Changed") <> "0" Then
                Return CStr(dtTemp.Tables(0).Rows(0)("Value"))
            Else
                Return strCurVal
            End If

        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Besides the round trip, copies evBrId from the entity collection into BrID of the first
    ''' TBLCONTROL row, so that table must come back from the parse with at least one row.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim StrResponseXML(2) As String
            Dim ds As DataSet
            ds = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, colnEntVar, ds, StrErrMsg, Me._ScrXmlSchema)
            ds.Tables("TBLCONTROL").Rows(0)("BrID") = objWELNONOGEN.FnRtnEntColValue(Me.colnEntVar, "evBrId")
            StrResponseXML(0) = "-1"  'send -1 if there is no sequence checking and flow not required else send normal sequence no
            StrResponseXML(1) = objXMLMsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return StrResponseXML
        Catch ex As Exception
            Throw

        End Try
    End Function
    ''' <summary>
    ''' Control and event names play no part in the result; the request is only parsed and
    ''' re-serialized.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As Boolean = False)
        Try
            Dim StrResponseXML(2) As String
            Dim ds As DataSet = New DataSet
            Dim objAppliInfoXMLMsg As New FRW.TTXMLMessage.clsXMLMessage
            objAppliInfoXMLMsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, Me._ScrXmlSchema)
            StrResponseXML(0) = "-1"  'send -1 if there is no sequence checking and flow not required else send normal sequence no
            StrResponseXML(1) = objAppliInfoXMLMsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
            Return StrResponseXML
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Round trip like the others, with no connection cleanup. Slot 2 of the response array is
    ''' never set and stays Nothing.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXmlMsg As String, ByVal blnAllowOverride As Boolean) As String()
        Try

            Dim StrResponseXML(2) As String
            Dim ds As DataSet = New DataSet

            objXMLMsg.FuncGetXMLString(strXmlMsg, colnEntVar, ds, StrErrMsg, Me._ScrXmlSchema)
            StrResponseXML(0) = "-1"  'send -1 if there is no sequence checking and flow not required else send normal sequence no
            StrResponseXML(1) = objXMLMsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)

            Return StrResponseXML

        Catch
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Writes one control-behaviour row to TBLOMTASK. Without IsNewDataRow it overwrites the last
    ''' row, so an empty table gives index -1 and fails. With IsNewDataRow it appends a row and
    ''' writes there: for example, with 2 rows the index becomes 2, 2 &lt;= 2 adds a row, and row 2
    ''' is filled.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing,
                            Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)

        Try
            Dim CtlRowidx As Integer

            CtlRowidx = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow = True Then
                CtlRowidx = CtlRowidx + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= CtlRowidx Then

                    Dim NewDR As DataRow = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(NewDR)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(CtlRowidx).Item("CTLID") = CtlID


            ' An omitted Char flag defaults to Nothing, which is Chr(0), so passing Chr(0)
            ' explicitly also stores "".
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(CtlRowidx).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(CtlRowidx).Item("ENABLE") = ""
            End If

            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(CtlRowidx).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(CtlRowidx).Item("VISIBLE") = ""
            End If
            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(CtlRowidx).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(CtlRowidx).Item("READONLY") = ""
            End If

            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(CtlRowidx).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(CtlRowidx).Item("ROWHIDE") = ""
            End If

            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(CtlRowidx).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(CtlRowidx).Item("CLEARCTL") = ""
            End If


            ' VB treats a Nothing String as equal to "", so both an omitted and an empty focus
            ' target store "".
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(CtlRowidx).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(CtlRowidx).Item("FOCUSTOCTRL") = ""
            End If


        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Caption companion to ScrXmlSchema; nothing else in the class reads the backing field.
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
