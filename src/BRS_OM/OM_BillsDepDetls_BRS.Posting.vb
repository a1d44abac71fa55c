' Posts deposited instruments from a screen XML message to the ledgers inside one database
' transaction, and returns a status code together with the screen XML and its messages.
' FnPostSetToDB merges the account-link grid into the instrument grid. For each instrument and
' each matching account row, it builds own-side and opposite-side ledger XML, FAS XML and item
' rows through the form helpers. FnAppendAdjChrgs folds computed charges into the appropriation
' rows. Class-level datasets and strings such as ds, ds2, dsnew, dsxml, dsOppxml, dsfas and
' StrHdrXML carry state between these helpers, so ProcClearDS and resets empty them between rows
' and after each call.
Imports System.Data.SqlClient
Imports TTDataAccess.FRW.TTDataAccess
Imports System
Imports COLLMsg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
Imports WELNONOFRWdll = WELNONOFRW.FRW
Imports WELNONOdll=WELNONO.DAL_WELNONO

Imports System.Data.Odbc
Imports System.Data
Imports TTFASDll = WELNONO.DAL_BRS

Namespace BRS_OM
Partial Public Class OM_BillsDepDetls_BRS

#Region "Private Variable Declaration"

#End Region


#Region "Public Functions"
    ''' <summary>
    ''' Element 0 of the returned array is "-1" when the inserts succeeded and were committed, "0"
    ''' when an insert failed, or the validator's own code. Element 1 is the screen XML rebuilt from
    ''' dsobj with the collected messages. AllowOverride is passed only to FnBrValidation. The
    ''' connection keyed by strunqid is opened here and closed in Finally on every exit path.
    ''' </summary>
    Public Function FnPostSetToDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()

        Dim IsCommLedger As Boolean
        Dim IsPrcCloseLedger As Boolean
        Dim dsPreclose As DataSet
        Dim DsOthbnkchrg As DataSet
        Dim DsODAmt As DataSet
        Dim drChrgs As DataRow
        Dim dsChrg_PrecloseXML As DataSet
        Dim drChrg As DataRow
        Dim StrODChrg As String
        Dim DsODChrg As DataSet
        Dim StrODAmt As String
        Dim strPrecloseAmt As String
        Dim strAmt As String
        Dim StrODCharges As String
        Dim IsODProcessed As Boolean
        Dim dsChrg As New DataSet
        Dim intChrg As Integer
        Dim StrInstNo As String
        Dim BRIDL As String
        Dim StrWaiveOthBnkChrg As String
        Dim StrPendBRID As String
        Dim StrPendBRDID As String
        Dim IsFASInstNo As Boolean
        Dim introw As Integer
        Dim IsPostFAS As Boolean
        Dim strcrtddt1 As String
        Dim objCom As String
        Dim DsComXml As New DataSet
        Dim StrCommPost As String
        Dim strwavedchrg As String
        Dim IsChrgWaved As Boolean
        Dim drWaveCommChrg As DataRow
        Dim dsout As DataSet

        Try
            Dim dsGrid As New DataSet

            Dim dsDtl As New DataSet
            Dim StrODCod As String
            Dim dsOD As New DataSet
            StrODCod = "-1"
            Dim StrOthbnkChrg As String

            Dim dsout1 As DataSet
            Dim ds1 As DataSet


            ' The header values below are read from the first row of dsobj's first table after
            ' this call, so that row must exist.
            Call FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
            strTblName = "BRS_tBillsReceivDet"
            strInputDate = CStr(dsobj.Tables(0).Rows(0).Item("InstrDepDt"))
            strTxnPrdID = CStr(dsobj.Tables(0).Rows(0).Item("BRSPrdID"))
            strTxnAcctID = CStr(dsobj.Tables(0).Rows(0).Item("BRSAcctID"))
            strTxnBrID = CStr(dsobj.Tables(0).Rows(0).Item("BrID"))
            strconn = objconfig.GetCnStr
            ' The connection is registered under strunqid, and every later data call and the
            ' transaction use that key.
            Call objDATxn.FuncCreateConnection(strunqid, strconn)
            Dim returnstr(2) As String
            objbl.ScrXmlSchema = _ScrXmlSchema
            ' XMLStr is rebuilt from dsobj here. The same call is made at the end to return the
            ' screen XML with its messages.
            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            Dim StrXML As String

            Dim item As String
            Dim gridxml As String
            Dim GridStr As String
            Dim BRID As String

            Dim BRDID As String
            Dim AcctBlnc As String


            Dim DsActDet As DataSet
            Dim FlagDD As Boolean
            Dim IsComm As Boolean
            Dim DSAcctDet As New DataSet
            Dim DsBRSDetails As New DataSet
            Dim dtDSAcctDet As DataTable
            Dim AcctType As String
            Dim PrdType As String
            Dim Brnch As String


            ' DataGrid1 holds the instrument rows, and GrdActDet_GrdXml holds the account-link
            ' rows that are embedded into them below.
            StrXML = CStr(dsobj.Tables("TBLCONTROL").Rows(0).Item("DataGrid1"))
            item = """&hdnaccdet&"""

            gridxml = CStr(dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdActDet_GrdXml"))
            DSAcctDet = objthedll.FnXMLToDS(CStr(dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdActDet_GrdXml")), "")
            ' A copy is needed because a DataTable can belong to only one DataSet. ds2.Tables(0)
            ' is read right after the Add, so ds2 must be empty on entry; the Finally block clears
            ' it for the next call.
            dtDSAcctDet = DSAcctDet.Tables(0).Copy()
            ds2.Tables.Add(dtDSAcctDet)

            ' The first account row supplies the BRID and BRDID that are used to fetch the
            ' operation type, product type and operating branch.
            BRID = CStr(ds2.Tables(0).Rows(0).Item("BRID_BRS_tInstrAcctLink"))
            BRDID = CStr(ds2.Tables(0).Rows(0).Item("BRDID_BRS_tInstrAcctLink"))


            Dim strDtls() As String
            strDtls = objdal.FnFetchIDS(strunqid, BRID, BRDID)

            ' A result of "-1" carries the detail XML in element 1. Any other result leaves
            ' DsBRSDetails as the empty DataSet created above.
            If (strDtls(0) = "-1") Then
                DsBRSDetails = objthedll.FnXMLToDS(strDtls(1), "")
            End If
            Dim OprType As String
            Dim PrdType1 As String
            Dim OprBrID As String
            OprType = CStr(DsBRSDetails.Tables(0).Rows(0).Item("OprType"))
            PrdType1 = CStr(DsBRSDetails.Tables(0).Rows(0).Item("PrdType"))
            OprBrID = CStr(DsBRSDetails.Tables(0).Rows(0).Item("OprtngBrID"))
            ' Replace acts on every "/>", so each row element of the account grid gets the three
            ' attributes in this order. For example, <R A="1" /> becomes <R A="1"  OprType ="X"
            ' PrdType ="Y"  OprtngBrID ="Z" />.
            gridxml = Replace(gridxml, "/>", " OprType =""" & OprType & """ />")
            gridxml = Replace(gridxml, "/>", " PrdType =""" & PrdType1 & """ />")
            gridxml = Replace(gridxml, "/>", " OprtngBrID =""" & OprBrID & """ />")
            ' Escapes the grid XML so it can sit as the value of one hdnaccdet attribute. Quotes
            ' become "&amp;quot;", which parses back to "&quot;" and is turned into a quote again
            ' when the rows are read below.
            gridxml = Replace(gridxml, """", "&amp;quot;")
            ' item is a quoted placeholder, so this wraps the escaped grid XML in double quotes.
            ' The angle brackets are then escaped so the whole value can stand as one attribute
            ' value.
            gridxml = Replace(item, "&hdnaccdet&", gridxml)
            gridxml = Replace(gridxml, "<", "&lt;")
            gridxml = Replace(gridxml, ">", "&gt;")

            ' The closing "/></NewDataSet>" is cut off, the attribute is written in its place, and
            ' the element and root are closed again on the next line.
            StrXML = Replace(StrXML, "/></NewDataSet>", "hdnaccdet=" & gridxml)
            StrXML = StrXML & " /></NewDataSet>"

            dsGrid = objthedll.FnXMLToDS(StrXML, "")

            Dim dtDS As DataTable
            dtDS = dsGrid.Tables(0).Copy()
            ' As with ds2, Tables(0) is taken to be this copy, which holds only if ds was emptied
            ' beforehand.
            Me.ds.Tables.Add(dtDS)

            ' The column is dropped from ds, so the instrument rows posted below do not carry the
            ' embedded XML. dsGrid still holds the column for reading in the loop.
            If Not Me.ds.Tables(0).Columns.Contains("hdnaccdet") Then
            Else
                Me.ds.Tables(0).Columns.Remove("hdnaccdet")
                dsnew = New DataSet

                For Me.i = 0 To dsGrid.Tables(0).Rows.Count - 1
                    Dim item1 As String
                    ' Only the last grid row carries the account XML; the other rows are skipped.
                    If IsDBNull(dsGrid.Tables(0).Rows(Me.i).Item("hdnaccdet")) Then Continue For
                    item1 = CStr(dsGrid.Tables(0).Rows(Me.i).Item("hdnaccdet"))
                    item1 = Replace(item1, "&quot;", """")
                    dsDtl = objthedll.FnXMLToDS(item1, "")
                    ' The first XML read supplies dsnew whole, including its table layout.
                    If (dsnew.Tables.Count = 0) Then

                        dsnew = dsDtl.Copy



                    Else
                        Dim RC As String
                        Dim drow As DataRow

                        For Me.k = 0 To dsDtl.Tables(0).Rows.Count - 1
                            ' RC is read before the row is added, so it is the new row's index
                            ' when table 0 is ITEMDET. FnAssignToDS1 receives the column name, the
                            ' value and that index.
                            RC = CStr(dsnew.Tables(0).Rows.Count)
                            drow = dsnew.Tables("ITEMDET").NewRow
                            dsnew.Tables("ITEMDET").Rows.Add(drow)
                            For Me.j = 0 To dsDtl.Tables(0).Columns.Count() - 1

                                Call FnAssignToDS1(dsnew, dsnew.Tables(0).Columns.Item(Me.j).ColumnName, CStr(dsDtl.Tables(0).Rows(Me.k).Item(j)), CInt(RC))

                            Next
                        Next


                    End If
                Next
            End If
            IsCommLedger = False
            IsPrcCloseLedger = False
            StrXMLPost = ""
            StrFASPost = ""
            ' All inserts and status updates below run inside this read-uncommitted transaction
            ' until the commit or rollback after the loop.
            objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.CP_READ_UNCOMMITTED)
            For Me.i = 0 To ds.Tables(0).Rows.Count - 1
                Dim BRDID1 As Long
                BRDID1 = CLng(Me.i)
                ' A new group number is drawn for each instrument. VB names ignore case, so
                ' strInsGrpID in the ITEMDET element below is this same field.
                StrInsGrpID = FnSetAutoNum(strunqid, "IGRP", StrOprBrId)
                ' CommAmt must be present and numeric on every instrument row, because unlike the
                ' two columns below it has no null check.
                dblCommChrg = CDbl(ds.Tables(0).Rows(Me.i).Item("CommAmt"))
                ' When a column is missing or null, its value is cleared for this instrument row.
                StrWaiveOthBnkChrg = ""
                dblOBChrg = 0
                If ds.Tables(0).Columns.Contains("WaiveOthBnkChrg") = True Then
                    If Not IsDBNull(ds.Tables(0).Rows(Me.i).Item("WaiveOthBnkChrg")) Then
                        StrWaiveOthBnkChrg = CStr(ds.Tables(0).Rows(Me.i).Item("WaiveOthBnkChrg"))
                    End If
                End If
                If ds.Tables(0).Columns.Contains("OthBnkChrg") = True Then
                    If Not IsDBNull(ds.Tables(0).Rows(Me.i).Item("OthBnkChrg")) Then
                        dblOBChrg = CDbl(ds.Tables(0).Rows(Me.i).Item("OthBnkChrg"))
                    End If
                End If
                StrHdrXML = ""
                StrOppXML = ""
                StrXMLPost = ""
                StrFASPost = ""
                Dim StrDetID As String
                Dim StrLdgrXML As String
                StrDetID = ""
                ' Each instrument is compared with every account-link row, and only rows whose
                ' BRDID_BRS_tInstrAcctLink equals the instrument's BRDID build ledgers.
                For Me.j = 0 To dsnew.Tables(0).Rows.Count() - 1
                    ' BRIDL is overwritten on every pass, so the status update after this loop
                    ' uses the BRID of the last account row.
                    BRIDL = CStr(dsnew.Tables(0).Rows(Me.j).Item("BRID_BRS_tInstrAcctLink"))
                    StrInstNo = CStr(ds.Tables(0).Rows(Me.i).Item("BRDID"))
                    InstrNo = CStr(ds.Tables(0).Rows(Me.i).Item("InstrNo"))
                    Dim OprtnIdPost As String
                    OprtnIdPost = CStr(dsnew.Tables(0).Rows(Me.j).Item("OprtnId"))
                    Dim StrInstrNo1 As Integer
                    Dim StrInstrNo2 As Integer

                    StrInstrNo1 = CInt(ds.Tables(0).Rows(Me.i).Item("BRDID"))
                    StrInstrNo2 = CInt(dsnew.Tables(0).Rows(Me.j).Item("BRDID_BRS_tInstrAcctLink"))

                    dblAcctRealzAmt = CDbl(dsnew.Tables(0).Rows(Me.j).Item("AcctRealzAmt"))

                    ' The flag is set on every pass, so the posting block further down runs for
                    ' each account row, whether it matched or not.
                    IsFASInstNo = True

                    If (StrInstrNo1 = StrInstrNo2) Then
                        ' A transaction ID is drawn for each matched row from the product type
                        ' plus "TXN". A false return from any form or FAS helper leaves the
                        ' account loop through Exit For.
                        Call FnRtnTxnID(strTxnID, strunqid, CStr(dsnew.Tables(0).Rows(Me.j).Item("PrdType") & "TXN"))
                        If Not FnFormHeaderLdgr(dsxml) Then
                            Exit For
                        End If

                        objCom = objBnkSys.Fn_SAM_sGetChrgs(strunqid, strMnuID, OprtnIdPost, "BCHK", CStr(dsnew.Tables(0).Rows(Me.j).Item("BRID_BRS_tInstrAcctLink")), CStr(dsnew.Tables(0).Rows(Me.j).Item("PrdID")), CStr(dsnew.Tables(0).Rows(Me.j).Item("AcctID")), strBusnDt)

                        ' An empty reply means there are no charges, so DsComXml has no tables and
                        ' the whole charge block is skipped.
                        If objCom <> "" Then
                            DsComXml = objthedll.FnXMLToDS(objCom, "")
                        Else
                            DsComXml = New DataSet
                        End If
                        If DsComXml.Tables.Count > 0 Then
                            If DsComXml.Tables(0).Rows.Count > 0 Then
                                For introw = 0 To DsComXml.Tables(0).Rows.Count - 1
                                    dsout = ObjChrgCal.FnChrgRoutine(strunqid, CStr(dsnew.Tables(0).Rows(Me.j).Item("PrdID")), CStr(DsComXml.Tables(0).Rows(introw).Item("PrdChrgID")), CDbl(DsComXml.Tables(0).Rows(introw).Item("Amt")), CInt(DsComXml.Tables(0).Rows(introw).Item("Yrs")), CInt(DsComXml.Tables(0).Rows(introw).Item("Mnths")), CInt(DsComXml.Tables(0).Rows(introw).Item("Days")), CInt(DsComXml.Tables(0).Rows(introw).Item("CalcDays")))
                                    dblPreClose = CDbl(dsout.Tables(0).Rows(0).Item("ChrgAmt"))

                                    ' The first charge's overdue amount is computed on the realised
                                    ' amount net of that charge. For example, 10000 realised with a
                                    ' 150 charge passes "9850". Each later charge is taken from the
                                    ' main head of the previous result, so the adjustments accumulate,
                                    ' unless FnAppendAdjChrgs takes it as already added.
                                    If introw = 0 Then
                                        StrODAmt = objdal1.FnGetODAmt(strunqid, CStr(dsnew.Tables(0).Rows(Me.j).Item("AcctID")), CStr(dsnew.Tables(0).Rows(Me.j).Item("PrdID")), CStr(dsnew.Tables(0).Rows(Me.j).Item("BRID_BRS_tInstrAcctLink")), CStr(dblAcctRealzAmt - dblPreClose), CStr(dsnew.Tables(0).Rows(Me.j).Item("OprtnId")), strBusnDt, CStr(ds.Tables(0).Rows(Me.i).Item("InstrStatDt")), CStr(dsnew.Tables(0).Rows(Me.j).Item("OprType")))
                                    Else
                                        ' The Select looks for a row that already holds this
                                        ' charge as its overdue amount for the same option type.
                                        ' Only when none exists is the charge taken off the first
                                        ' main-head row. For example, OptnAmt 9850 and a second
                                        ' charge of 40 give 9810.
                                        If dsChrg.Tables(0).Select("OverDueAmt = '" & dblPreClose & "' AND OptnTypeID = '" & dsout.Tables(0).Rows(0).Item("OptnTypeID") & "'").Length = 0 Then dsChrg.Tables(0).Select("MainHead = 'Y'")(0).Item("OptnAmt") -= dblPreClose
                                        StrODAmt = dsChrg.GetXml()
                                    End If

                                    ' The result replaces dsChrg and becomes the base for the next
                                    ' charge row.
                                    dsChrg = FnAppendAdjChrgs(strunqid, DsComXml, introw, CStr(dsnew.Tables(0).Rows(Me.j).Item("PrdID")), StrODAmt)
                                    ProcClearDS(dsout)

                                Next
                                ' The dataset and table are renamed before dsChrg is turned into
                                ' attribute-format XML. That XML replaces StrODAmt and is embedded
                                ' in the own-side ledger below.
                                dsChrg.DataSetName = "Apprptn"
                                dsChrg.Tables(0).TableName = "ApprRec"
                                StrODAmt = objthedll.FnXMLInAttrFrmt(dsChrg)
                            End If

                            ' The first row of option type "15" with a positive overdue amount is
                            ' kept in drChrg and switches on the extra detail and FAS entries.
                            ' dblPreClose then holds its overdue amount.
                            For intChrg = 0 To dsChrg.Tables(0).Rows.Count - 1
                                If dsChrg.Tables(0).Rows(intChrg).Item("OptnTypeID") = "15" Then
                                    drChrg = dsChrg.Tables(0).Rows(intChrg)
                                    dblPreClose = CDbl(drChrg.Item("OverDueAmt"))
                                    If dblPreClose > 0 Then
                                        IsPrcCloseLedger = True
                                        Exit For
                                    End If
                                End If
                            Next
                            ' ProcClearDS removes the table before clearing, so the removed table
                            ' keeps its rows and drChrg stays readable for FnFormPreCloseChrgDet.
                            ProcClearDS(dsChrg)
                        End If

                        If Not FnFormDetailLdgr(dsxml, StrODAmt) Then
                            Exit For
                        End If

                        If IsPrcCloseLedger Then
                            If Not FnFormPreCloseChrgDet(dsxml, drChrg) Then
                                Exit For
                            End If
                        End If

                        StrLdgrXML = objthedll.FnXMLInAttrFrmt(dsxml)
                        ' The own-side ledger XML and the appropriation XML go into one Ledger
                        ' element, and StrHdrXML collects these for the account row.
                        StrHdrXML = StrHdrXML + "<Ledger>" + StrLdgrXML + StrODAmt + "</Ledger>"

                        If Not FnGetFASXml(dsfas) Then
                            Exit For
                        End If


                        If IsPrcCloseLedger Then
                            If Not FnGetPreCloseFASXml(dsfas) Then
                                Exit For
                            End If
                        End If
                        ' The product category of the own-side ledger's TxnPrdID gives the
                        ' opposite side's product type in element 2 when element 0 is "-1". Any
                        ' other result marks the instrument as failed and stops the account loop.
                        StrRet = objdal1.FnSAM_sGetPrdCatgy(strunqid, CStr(dsxml.Tables("DetailLdgr").Rows(0).Item("TxnPrdID")))

                        If StrRet(0) = "-1" Then
                            strPrdType = StrRet(2)

                            Call FnRtnTxnID(strTxnID, strunqid, CStr(strPrdType & "TXN"))
                            If Not FnFormOppHeaderLdgr(dsOppxml) Then
                                Exit For
                            End If
                            If Not FnFormOppDetailLedger(dsOppxml) Then
                                Exit For
                            End If
                            StrLdgrXML = objthedll.FnXMLInAttrFrmt(dsOppxml)
                            StrOppXML = StrOppXML + "<Ledger>" + StrLdgrXML + "</Ledger>"
                            If FnGetFASOppXml(dsfas) = False Then
                                Exit For
                            End If
                        Else
                            Call ProcFailedInstrNo(InstrNo)
                            Exit For
                        End If


                        ' One ITEMDET row is added per matched account row, stamped with the
                        ' instrument's group number as FASTxnID.
                        StrDetID = StrDetID + "<ITEMDET BrID=""" & StrOprBrId & """ BusnDt=""" & strBusnDt & """ CrtdBy=""" & strUsrID & """ CrtdDt=""" & strCrtdDt & """ FASTxnID=""" & strInsGrpID & """ />"
                        dblAcctRealzAmt = 0
                        dblPreClose = 0
                        IsPrcCloseLedger = False
                        StrODAmt = ""
                        ' StrPendBRDID takes the opposite-side amount before dsOppxml is cleared,
                        ' and it is later passed to FnInsertInstLdgrEntry.
                        StrPendBRDID = CStr(dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount"))
                        ProcClearDS(dsxml)
                        ProcClearDS(dsOppxml)
                    End If
                    If IsFASInstNo Then

                        ' Commission forms a pair of own and opposite ledgers plus a receipt in
                        ' dsfas, only on the first account-link row and only when CommAmt is above zero.
                        If dblCommChrg > 0 And Me.j = 0 Then

                            If Not FnFormCommLdgr(dsxml) Then
                                Exit For
                            End If
                            If Not FnFormOppCommLdgr(dsOppxml) Then
                                Exit For
                            End If

                            If Not FnFormCommRecpt(dsfas) Then
                                Exit For
                            End If
                            ' In VB a string compared with Nothing is treated like an empty
                            ' string, so the amount is replaced only when a matched row has
                            ' already set it.
                            If StrPendBRDID <> Nothing Then
                                StrPendBRDID = CStr(dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount"))
                            End If
                            StrHdrXML = StrHdrXML + "<Ledger>" + objthedll.FnXMLInAttrFrmt(dsxml) + "</Ledger>"
                            StrOppXML = StrOppXML + "<Ledger>" + objthedll.FnXMLInAttrFrmt(dsOppxml) + "</Ledger>"
                            ProcClearDS(dsxml)
                            ProcClearDS(dsOppxml)
                        End If

                        ' Other-bank charges are posted only when waived with "Y" and above zero,
                        ' and only on the first account row. Their datasets are cleared at the end
                        ' of the account row.
                        If StrWaiveOthBnkChrg = "Y" And dblOBChrg > 0 And Me.j = 0 Then

                            If Not FnFormOBChrgLdgr(dsxml) Then
                                Exit For
                            End If
                            If Not FnFormOppOBChrgLdgr(dsOppxml) Then
                                Exit For
                            End If

                            If Not FnFormOBRecpt(dsfas) Then
                                Exit For
                            End If

                            If StrPendBRDID <> Nothing Then
                                StrPendBRDID = CStr(dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount"))
                            End If

                            StrHdrXML = StrHdrXML + "<Ledger>" + objthedll.FnXMLInAttrFrmt(dsxml) + "</Ledger>"
                            StrOppXML = StrOppXML + "<Ledger>" + objthedll.FnXMLInAttrFrmt(dsOppxml) + "</Ledger>"

                        End If

                        ' Own-side ledgers come before opposite-side ledgers in the posted XML.
                        StrXMLPost = StrHdrXML + StrOppXML
                        StrFASPost = objthedll.FnXMLInAttrFrmt(dsfas)

                        StrDetID = "<NewDataSet>" + StrDetID + "</NewDataSet>"

                        Dim inputXML As String
                        inputXML = "<BRLedger>" & StrXMLPost & "</BRLedger>"

                        ' Validation runs on this account row's ledgers before anything is
                        ' inserted. Any result other than "-1" returns at once with the
                        ' validator's array and the rebuilt screen XML, skipping both commit and
                        ' rollback; Finally still closes the connection.
                        StrLclRet = objBRVld.FnBrValidation(strMnuID, inputXML, "A", strunqid, strlang, AllowOverride, _ScrXmlSchema, strCrtdDt, strUsrID, "BO", StrOprBrId)
                        If StrLclRet(0) <> "-1" Then
                            StrErrMsg = StrLclRet(1)

                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)

                            Return StrLclRet
                        End If

                        ' Inserts the ledgers, the FAS XML and the item rows in the open
                        ' transaction. "-1" in element 0 means success.
                        StrRtnILP = objILP.FnInsertInstLdgrEntry(strunqid, StrXMLPost, "", StrFASPost, StrDetID, "MT", strlang, StrErrMsg, True, strMnuID, StrPendBRDID)


                        If StrRtnILP(0) <> "-1" Then
                            ' Exit For leaves the account-row loop, and the instrument loop then
                            ' stops as well.
                            Exit For
                        End If

                    End If

                    ' Resets the state for the next account row so that no ledger or FAS XML is
                    ' carried over.
                    ProcClearDS(dsxml)
                    ProcClearDS(dsOppxml)

                    ProcClearDS(dsfas)
                    ProcClearDS(dsfas2)
                    StrXMLPost = ""
                    StrFASPost = ""
                    StrHdrXML = ""
                    StrOppXML = ""
                    StrDetID = ""
                Next
                ' A failed insert also stops the instrument loop. The status update for that
                ' instrument and all later instruments is skipped.
                If StrRtnILP(0) <> "-1" Then
                    Exit For
                End If
                ' The status is updated for the instrument just posted, inside the same
                ' transaction.
                objdal1.FnBRS_sUpdInstrStatus(strunqid, BRIDL, StrInstNo)
            Next
            ' Commit or rollback follows the last insert result. Each instrument's status is
            ' updated after its rows are posted.
            If StrRtnILP(0) = "-1" Then

                StrLclRet(0) = StrRtnILP(0)
                Dim StrFASDesc As String
                ' On success, StrRtnILP(1) fills the parameter of message P023, which is appended
                ' after message P020.
                StrFASDesc = COLLMsg.FnAssgnMsgParam(StrRtnILP(1).ToString, objthedll.FNReadResource("P023", strlang, "MSG"))

                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objthedll.FNReadResource("P020", strlang, "MSG"), "")

                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P023", "Process", StrFASDesc, "")
                Call objDATxn.FuncCommitTransaction(strunqid)
            Else
                ' On failure, the insert's message replaces all collected messages, and the
                ' instrument number goes to ProcFailedInstrNo before rollback.
                StrLclRet(0) = "0"
                StrErrMsg = StrRtnILP(1)
                Call ProcFailedInstrNo(InstrNo)
                Call objDATxn.FuncRollbackTransaction(strunqid)
            End If
            ' When StrInstrNo holds text, message P037 is added with it as the parameter.
            ' Otherwise the product, account, deposit date and grid are blanked in dsobj so the
            ' returned screen XML has those fields empty.
            If StrInstrNo <> "" Then
                StrErrMsg1 = objthedll.FNReadResource("P037", strlang, "MSG")
                Dim StrFASDesc1 As String
                StrFASDesc1 = COLLMsg.FnAssgnMsgParam(StrInstrNo, StrErrMsg1)
                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P037", "PROCESS", StrFASDesc1, "")
            Else
                dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("BRSPrdId") = ""
                dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("BRSAcctID") = ""
                dsobj.Tables("BRS_tBillsReceivDet").Rows(0)("InstrDepDt") = ""
                dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = ""

            End If
            ' Uses the same serialisation as at the start, now carrying the collected messages.
            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
            Return StrLclRet

        Catch ex As Exception
            ' After rollback the exception is passed on to the caller.
            objDATxn.FuncRollbackTransaction(strunqid)
            Throw
        Finally
            ' Clearing here empties the class-level datasets, which the next call reads by index
            ' right after adding tables to them.
            objDATxn.FuncCloseConnection(strunqid)
            ProcClearDS(dsxml)
            ProcClearDS(dsOppxml)
            ProcClearDS(dsfas)
            ProcClearDS(ds)
            ProcClearDS(dsnew)
            ProcClearDS(ds2)
            StrXMLPost = ""
            StrFASPost = ""
        End Try
    End Function

#End Region

#Region "Private Function"
    'Appends adjusted charges to the amt
    Private Function FnAppendAdjChrgs(ByVal StrUnqID As String, ByVal DsChrg As DataSet, ByVal intChrg As Integer, ByVal StrPrdID As String, ByRef StrApprXML As String) As DataSet
        ' Recomputes the charge and adds it into each appropriation row of the same option type.
        ' This happens only when no row already has an overdue amount equal to the charge for that
        ' account, branch and product. For example, OptnAmt 500, OverDueAmt 500 and charge 150
        ' give 650 and 650, with PendAmt set to 0. Any exception is passed on to the caller.
        Try
            Dim dview As DataView
            Dim dsRetAdjChrg As New DataSet
            Dim dsTmpChrg As New DataSet
            Dim dsODChrg As New DataSet
            Dim intRow As Integer
            Dim strFilter As String
            Dim StrAppRec As String
            StrAppRec = StrApprXML
            ' The charge is computed again from the same charge row, with the same inputs the
            ' caller used.
            dsRetAdjChrg = ObjChrgCal.FnChrgRoutine(StrUnqID, StrPrdID, CStr(DsChrg.Tables(0).Rows(intChrg).Item("PrdChrgID")), CDbl(DsChrg.Tables(0).Rows(intChrg).Item("Amt")), CInt(DsChrg.Tables(0).Rows(intChrg).Item("Yrs")), CInt(DsChrg.Tables(0).Rows(intChrg).Item("Mnths")), CInt(DsChrg.Tables(0).Rows(intChrg).Item("Days")), CInt(DsChrg.Tables(0).Rows(intChrg).Item("CalcDays")))
            dsODChrg = objthedll.FnXMLToDS(StrAppRec, "")
            For intRow = 0 To dsODChrg.Tables(0).Rows.Count - 1
                dview = New DataView(dsODChrg.Tables(0))
                ' The filter matches rows of the same account, branch and product that already
                ' hold this charge as their overdue amount for its option type. The charge value
                ' is joined into the filter as text.
                strFilter = "AcctID='" & dsODChrg.Tables(0).Rows(intRow).Item("AcctID") & "' and BrID='" & dsODChrg.Tables(0).Rows(intRow).Item("BrID") & "' And PrdID='" & dsODChrg.Tables(0).Rows(intRow).Item("PrdID") & "' AND OverDueAmt='" & CDbl(dsRetAdjChrg.Tables(0).Rows(0).Item("ChrgAmt")) & "' AND OptnTypeID='" & dsRetAdjChrg.Tables(0).Rows(0).Item("OptnTypeID") & "'"
                dview.Table.DefaultView.RowFilter = strFilter
                ' The filter is set on the table's DefaultView, and Count is read from that view.
                If dview.Table.DefaultView.Count = 0 Then
                    ' Rows of other option types are left unchanged.
                    If dsRetAdjChrg.Tables(0).Rows(0).Item("OptnTypeID") = dsODChrg.Tables(0).Rows(intRow).Item("OptnTypeID") Then
                        dsODChrg.Tables(0).Rows(intRow).Item("OptnAmt") = CDbl(dsODChrg.Tables(0).Rows(intRow).Item("OptnAmt")) + CDbl(dsRetAdjChrg.Tables(0).Rows(0).Item("ChrgAmt"))
                        dsODChrg.Tables(0).Rows(intRow).Item("OverDueAmt") = CDbl(dsODChrg.Tables(0).Rows(intRow).Item("OverDueAmt")) + CDbl(dsRetAdjChrg.Tables(0).Rows(0).Item("ChrgAmt"))
                        dsODChrg.Tables(0).Rows(intRow).Item("PendAmt") = 0
                    End If
                End If
            Next
            ' Returns the updated appropriation dataset, which the caller reads again for the next
            ' charge.
            FnAppendAdjChrgs = dsODChrg
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region " Clear DataSet "

    ''' <summary>
    ''' Tables are removed first, so Clear has nothing left to empty. The DataSet object itself is
    ''' kept so class fields stay usable, and removed tables keep their rows for any code still
    ''' holding them.
    ''' </summary>
    Private Sub ProcClearDS(ByRef DS As DataSet)
        DS.Tables.Clear()
        DS.Clear()
    End Sub

#End Region

End Class
End Namespace
