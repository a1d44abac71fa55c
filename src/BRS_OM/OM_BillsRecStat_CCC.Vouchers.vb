' Builds the voucher entry rows for posting bill recovery transactions, and draws transaction IDs
' and serial numbers from shared generators. Each FAS builder appends rows to the
' TransactionDetails table of the caller's DataSet. It reads header and detail rows from the
' class-level datasets dsxml, dsOppxml, dsComm or dsOBChrg, with the amounts dblPreClose,
' dblCommChrg or dblOBChrg and the date strInputDate. Every value goes through FnAssignToDS3,
' which creates the string columns only while writing row 0. FnGetFASXml is the only builder here
' that adds the table, so it must run before the others append. A failing builder records InstrNo
' through ProcFailedInstrNo and returns False, while the ID and sequence helpers rethrow.
Imports System.Xml
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW


Namespace BRS_OM
Partial Public Class OM_BillsRecStat_CCC

#Region "Gathering the Data For Fas Entries"

    ''' <summary>
    ''' Gets the FAS Xml For Transaction Xml
    ''' </summary>
    Private Function FnGetFASXml(ByRef dsfas As DataSet) As Boolean
        ' Writes one entry per DetailLdgr row of dsxml into a new TransactionDetails table.
        ' Branch, product, account and currency come from HeaderLdgr row 0, and head, direction
        ' and amount come from each detail row. Because FnAssignToDS3 always writes to Tables(0),
        ' the new table must be the first table in dsfas.
        Dim DColl As DataColumnCollection
        Dim DRow As DataRow
        Dim FrstRow As Integer
        Dim TotalRows, i As Integer
        Try
            ' A negative dblPreClose leaves out the last DetailLdgr row, and FnGetPreCloseFASXml
            ' builds an entry from that same row. With three detail rows, i runs 0 to 1 in that
            ' case and 0 to 2 otherwise. With one detail row and a negative dblPreClose, the loop
            ' never runs and no table is added.
            If dblPreClose < 0 Then
                TotalRows = dsxml.Tables("DetailLdgr").Rows.Count - 2
            Else
                TotalRows = dsxml.Tables("DetailLdgr").Rows.Count - 1
            End If

            For i = 0 To TotalRows
                ' Added only on the first pass. If dsfas already holds a TransactionDetails table,
                ' the duplicate name throws and the Catch below handles it.
                If i = 0 Then dsfas.Tables.Add("TransactionDetails")
                ' Read before the row is added, so it is the new row's index. It is 0 on the first
                ' pass, which makes FnAssignToDS3 create each column as it writes it.
                FrstRow = dsfas.Tables("TransactionDetails").Rows.Count
                DRow = dsfas.Tables("TransactionDetails").NewRow
                dsfas.Tables("TransactionDetails").Rows.Add(DRow)
                DColl = dsfas.Tables("TransactionDetails").Columns

                With DColl
                    FnAssignToDS3(dsfas, "OprtngBrID", dsxml.Tables("HeaderLdgr").Rows(0)("BrID"), 0, FrstRow)

                    FnAssignToDS3(dsfas, "VchType", "JV", 0, FrstRow)

                    FnAssignToDS3(dsfas, "VchNo", "", 0, FrstRow)

                    FnAssignToDS3(dsfas, "PrdID", dsxml.Tables("HeaderLdgr").Rows(0)("PrdID"), 0, FrstRow)

                    FnAssignToDS3(dsfas, "GLHeadID", dsxml.Tables("DetailLdgr").Rows(i).Item("OptnID"), 0, FrstRow)

                    FnAssignToDS3(dsfas, "AcctID", dsxml.Tables("HeaderLdgr").Rows(0)("AcctID"), 0, FrstRow)

                    FnAssignToDS3(dsfas, "AcctBrID", dsxml.Tables("HeaderLdgr").Rows(0)("BrID"), 0, FrstRow)

                    FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, FrstRow)

                    FnAssignToDS3(dsfas, "AvalDt", "", 0, FrstRow)

                    FnAssignToDS3(dsfas, "TxnType", dsxml.Tables("DetailLdgr").Rows(i).Item("TxnType"), 0, FrstRow)

                    ' Only "D" is a debit. Any other TxnType puts the amount in CrAmt and "0" in
                    ' DrAmt.
                    If dsxml.Tables("DetailLdgr").Rows(i)("TxnType") = "D" Then

                        FnAssignToDS3(dsfas, "DrAmt", dsxml.Tables("DetailLdgr").Rows(i)("Amount"), 0, FrstRow)

                        FnAssignToDS3(dsfas, "CrAmt", "0", 0, FrstRow)
                    Else

                        FnAssignToDS3(dsfas, "DrAmt", "0", 0, FrstRow)

                        FnAssignToDS3(dsfas, "CrAmt", dsxml.Tables("DetailLdgr").Rows(i)("Amount"), 0, FrstRow)
                    End If

                    FnAssignToDS3(dsfas, "CyID", dsxml.Tables("HeaderLdgr").Rows(0)("CyFK"), 0, FrstRow)

                    FnAssignToDS3(dsfas, "Narration", "", 0, FrstRow)

                    ' The last detail row is marked "INT" when a commission is charged. The loop
                    ' stops one row early when dblPreClose is negative, so this branch is reached
                    ' only when dblPreClose is zero or above.
                    If dblCommChrg > 0 And i = dsxml.Tables("DetailLdgr").Rows.Count - 1 Then
                        FnAssignToDS3(dsfas, "InitFrom", "INT", 0, FrstRow)
                    Else
                        FnAssignToDS3(dsfas, "InitFrom", dsxml.Tables("HeaderLdgr").Rows(0)("Ldgr"), 0, FrstRow)
                    End If
                End With
                FrstRow = FrstRow + 1
            Next
            Return True
        Catch ex As Exception
            ' Rows appended before the error stay in dsfas, so after False the table may hold a
            ' partly filled entry.
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Appends one entry from the last DetailLdgr row of dsxml, using its head and direction but
    ''' dblPreClose as the amount. TransactionDetails must already exist in dsfas. For example,
    ''' TxnType "D" with dblPreClose 250 gives DrAmt "250" and CrAmt "0", and any other TxnType
    ''' gives the reverse.
    ''' </summary>
    Private Function FnGetPreCloseFASXml(ByRef dsfas As DataSet) As Boolean
        Dim DColl As DataColumnCollection
        Dim DRow As DataRow
        Dim FrstRow As Integer
        Dim TotalRows As Integer
        Try

            FrstRow = dsfas.Tables("TransactionDetails").Rows.Count
            ' The index of the last detail row, not a loop bound. With no detail rows it is -1,
            ' and the lookups below fail into the Catch.
            TotalRows = dsxml.Tables("DetailLdgr").Rows.Count - 1
            DRow = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(DRow)
            DColl = dsfas.Tables("TransactionDetails").Columns

            With DColl
                FnAssignToDS3(dsfas, "OprtngBrID", dsxml.Tables("HeaderLdgr").Rows(0)("BrID"), 0, FrstRow)

                FnAssignToDS3(dsfas, "VchType", "JV", 0, FrstRow)

                FnAssignToDS3(dsfas, "VchNo", "", 0, FrstRow)

                FnAssignToDS3(dsfas, "PrdID", dsxml.Tables("HeaderLdgr").Rows(0)("PrdID"), 0, FrstRow)

                FnAssignToDS3(dsfas, "GLHeadID", dsxml.Tables("DetailLdgr").Rows(TotalRows).Item("OptnID"), 0, FrstRow)

                FnAssignToDS3(dsfas, "AcctID", dsxml.Tables("HeaderLdgr").Rows(0)("AcctID"), 0, FrstRow)

                FnAssignToDS3(dsfas, "AcctBrID", dsxml.Tables("HeaderLdgr").Rows(0)("BrID"), 0, FrstRow)

                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, FrstRow)

                FnAssignToDS3(dsfas, "AvalDt", "", 0, FrstRow)

                FnAssignToDS3(dsfas, "TxnType", dsxml.Tables("DetailLdgr").Rows(TotalRows).Item("TxnType"), 0, FrstRow)


                If dsxml.Tables("DetailLdgr").Rows(TotalRows)("TxnType") = "D" Then
                    FnAssignToDS3(dsfas, "DrAmt", dblPreClose, 0, FrstRow)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, FrstRow)
                Else

                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, FrstRow)

                    FnAssignToDS3(dsfas, "CrAmt", dblPreClose, 0, FrstRow)
                End If

                FnAssignToDS3(dsfas, "CyID", dsxml.Tables("HeaderLdgr").Rows(0)("CyFK"), 0, FrstRow)

                FnAssignToDS3(dsfas, "Narration", "", 0, FrstRow)

                FnAssignToDS3(dsfas, "InitFrom", dsxml.Tables("HeaderLdgr").Rows(0)("Ldgr"), 0, FrstRow)
            End With
            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Obtaining the Opposite Entry of the DetailLdgr 
    ''' </summary>
    ''' <remarks>OR ADDITION WITH OPPOSITE ENTRY.</remarks>
    Private Function FnGetFASOppXml(ByRef dsfas As DataSet) As Boolean
        ' Appends one entry from the first DetailLdgr row of dsOppxml and its own Amount, and
        ' ignores any later rows. Unlike the dsxml builders, it stores a single space as
        ' Narration.
        Dim DColl As DataColumnCollection
        Dim DRow As DataRow
        Dim FrstRow As Integer
        Try
            FrstRow = dsfas.Tables("TransactionDetails").Rows.Count
            DRow = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(DRow)
            DColl = dsfas.Tables("TransactionDetails").Columns
            With DColl
                FnAssignToDS3(dsfas, "OprtngBrID", dsOppxml.Tables("HeaderLdgr").Rows(0)("BrID"), 0, FrstRow)

                FnAssignToDS3(dsfas, "VchType", "JV", 0, FrstRow)

                FnAssignToDS3(dsfas, "VchNo", "", 0, FrstRow)

                FnAssignToDS3(dsfas, "PrdID", dsOppxml.Tables("HeaderLdgr").Rows(0)("PrdID"), 0, FrstRow)

                FnAssignToDS3(dsfas, "GLHeadID", dsOppxml.Tables("DetailLdgr").Rows(0).Item("OptnID"), 0, FrstRow)

                FnAssignToDS3(dsfas, "AcctID", dsOppxml.Tables("HeaderLdgr").Rows(0)("AcctID"), 0, FrstRow)

                FnAssignToDS3(dsfas, "AcctBrID", dsOppxml.Tables("HeaderLdgr").Rows(0)("BrID"), 0, FrstRow)

                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, FrstRow)

                FnAssignToDS3(dsfas, "AvalDt", "", 0, FrstRow)

                FnAssignToDS3(dsfas, "TxnType", dsOppxml.Tables("DetailLdgr").Rows(0).Item("TxnType"), 0, FrstRow)

                If dsOppxml.Tables("DetailLdgr").Rows(0)("TxnType") = "D" Then
                    FnAssignToDS3(dsfas, "DrAmt", dsOppxml.Tables("DetailLdgr").Rows(0)("Amount"), 0, FrstRow)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, FrstRow)
                Else

                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, FrstRow)
                    FnAssignToDS3(dsfas, "CrAmt", dsOppxml.Tables("DetailLdgr").Rows(0)("Amount"), 0, FrstRow)
                End If

                FnAssignToDS3(dsfas, "CyID", dsOppxml.Tables("HeaderLdgr").Rows(0)("CyFK"), 0, FrstRow)

                FnAssignToDS3(dsfas, "Narration", " ", 0, FrstRow)

                FnAssignToDS3(dsfas, "InitFrom", dsOppxml.Tables("HeaderLdgr").Rows(0)("Ldgr"), 0, FrstRow)
            End With
            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Bill Recovery Booking Commission Income Xml from Common Xml Generated
    ''' </summary>
    Private Function FnFormCommRecpt(ByRef dsfas As DataSet) As Boolean
        ' Appends two entries from rows 0 and 1 of the third table of dsComm and uses dblCommChrg
        ' as the amount of both. Every field except ValDt and AvalDt is copied from those rows.
        ' TxnType "C" credits and any other value debits, so a "C" row then a "D" row with
        ' dblCommChrg 40 give CrAmt "40" then DrAmt "40".
        Dim DColl As DataColumnCollection
        Dim DRow, CRow As DataRow
        Dim FrstRow As Integer
        Try
            ' The position comes from Tables(0) while the row is added by name, so
            ' TransactionDetails must be the first table. With three rows already present, the
            ' entries land at indexes 3 and 4.
            FrstRow = dsfas.Tables(0).Rows.Count
            ' Fetched before any row is added, so a missing source row fails the call without
            ' changing dsfas.
            CRow = dsComm.Tables(2).Rows(0)
            DRow = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(DRow)
            DColl = dsfas.Tables("TransactionDetails").Columns

            With DColl
                FnAssignToDS3(dsfas, "OprtngBrID", CRow("BrID"), 0, FrstRow)

                FnAssignToDS3(dsfas, "VchType", CRow("VchType"), 0, FrstRow)

                FnAssignToDS3(dsfas, "VchNo", CRow("VchNo"), 0, FrstRow)

                FnAssignToDS3(dsfas, "PrdID", CRow("PrdID"), 0, FrstRow)

                FnAssignToDS3(dsfas, "GLHeadID", CRow("GLHeadID"), 0, FrstRow)

                FnAssignToDS3(dsfas, "AcctID", CRow("AcctID"), 0, FrstRow)

                FnAssignToDS3(dsfas, "AcctBrID", CRow("AcctBrID"), 0, FrstRow)

                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, FrstRow)

                FnAssignToDS3(dsfas, "AvalDt", "", 0, FrstRow)

                FnAssignToDS3(dsfas, "TxnType", CRow("TxnType"), 0, FrstRow)

                If CRow("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, FrstRow)
                    FnAssignToDS3(dsfas, "CrAmt", dblCommChrg, 0, FrstRow)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblCommChrg, 0, FrstRow)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, FrstRow)
                End If

                FnAssignToDS3(dsfas, "CyID", CRow("CyID"), 0, FrstRow)

                FnAssignToDS3(dsfas, "Narration", CRow("Narration"), 0, FrstRow)

                FnAssignToDS3(dsfas, "InitFrom", CRow("InitFrom"), 0, FrstRow)
            End With

            ' Recounted after the first entry, so this is one past the previous index.
            FrstRow = dsfas.Tables(0).Rows.Count
            DRow = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(DRow)
            DColl = dsfas.Tables("TransactionDetails").Columns
            CRow = dsComm.Tables(2).Rows(1)
            With DColl
                FnAssignToDS3(dsfas, "OprtngBrID", CRow("BrID"), 0, FrstRow)

                FnAssignToDS3(dsfas, "VchType", CRow("VchType"), 0, FrstRow)

                FnAssignToDS3(dsfas, "VchNo", CRow("VchNo"), 0, FrstRow)

                FnAssignToDS3(dsfas, "PrdID", CRow("PrdID"), 0, FrstRow)

                FnAssignToDS3(dsfas, "GLHeadID", CRow("GLHeadID"), 0, FrstRow)

                FnAssignToDS3(dsfas, "AcctID", CRow("AcctID"), 0, FrstRow)

                FnAssignToDS3(dsfas, "AcctBrID", CRow("AcctBrID"), 0, FrstRow)

                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, FrstRow)

                FnAssignToDS3(dsfas, "AvalDt", "", 0, FrstRow)

                FnAssignToDS3(dsfas, "TxnType", CRow("TxnType"), 0, FrstRow)

                If CRow("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, FrstRow)
                    FnAssignToDS3(dsfas, "CrAmt", dblCommChrg, 0, FrstRow)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblCommChrg, 0, FrstRow)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, FrstRow)
                End If

                FnAssignToDS3(dsfas, "CyID", CRow("CyID"), 0, FrstRow)

                FnAssignToDS3(dsfas, "Narration", CRow("Narration"), 0, FrstRow)

                FnAssignToDS3(dsfas, "InitFrom", CRow("InitFrom"), 0, FrstRow)
            End With

            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Booking Outright Bill Recovery Charge
    ''' </summary>
    Private Function FnFormOBRecpt(ByRef dsfas As DataSet) As Boolean
        ' Follows the same two-entry pattern as FnFormCommRecpt, with rows 0 and 1 of the third
        ' table of dsOBChrg and dblOBChrg as the amount. Here the second destination row is added
        ' before source row 1 is fetched. If that row is missing, a filled first entry and an
        ' empty second row remain in dsfas when False is returned.
        Dim DColl As DataColumnCollection
        Dim DRow, CRow As DataRow
        Dim FrstRow As Integer
        Try
            FrstRow = dsfas.Tables(0).Rows.Count
            DRow = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(DRow)
            DColl = dsfas.Tables("TransactionDetails").Columns

            CRow = dsOBChrg.Tables(2).Rows(0)
            With DColl
                FnAssignToDS3(dsfas, "OprtngBrID", CRow("BrID"), 0, FrstRow)

                FnAssignToDS3(dsfas, "VchType", CRow("VchType"), 0, FrstRow)

                FnAssignToDS3(dsfas, "VchNo", CRow("VchNo"), 0, FrstRow)

                FnAssignToDS3(dsfas, "PrdID", CRow("PrdID"), 0, FrstRow)

                FnAssignToDS3(dsfas, "GLHeadID", CRow("GLHeadID"), 0, FrstRow)

                FnAssignToDS3(dsfas, "AcctID", CRow("AcctID"), 0, FrstRow)

                FnAssignToDS3(dsfas, "AcctBrID", CRow("AcctBrID"), 0, FrstRow)

                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, FrstRow)

                FnAssignToDS3(dsfas, "AvalDt", "", 0, FrstRow)

                FnAssignToDS3(dsfas, "TxnType", CRow("TxnType"), 0, FrstRow)

                If CRow("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, FrstRow)
                    FnAssignToDS3(dsfas, "CrAmt", dblOBChrg, 0, FrstRow)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblOBChrg, 0, FrstRow)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, FrstRow)
                End If

                FnAssignToDS3(dsfas, "CyID", CRow("CyID"), 0, FrstRow)

                FnAssignToDS3(dsfas, "Narration", CRow("Narration"), 0, FrstRow)

                FnAssignToDS3(dsfas, "InitFrom", CRow("InitFrom"), 0, FrstRow)
            End With
            FrstRow = dsfas.Tables(0).Rows.Count
            DRow = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(DRow)
            DColl = dsfas.Tables("TransactionDetails").Columns
            CRow = dsOBChrg.Tables(2).Rows(1)
            With DColl
                FnAssignToDS3(dsfas, "OprtngBrID", CRow("BrID"), 0, FrstRow)

                FnAssignToDS3(dsfas, "VchType", CRow("VchType"), 0, FrstRow)

                FnAssignToDS3(dsfas, "VchNo", CRow("VchNo"), 0, FrstRow)

                FnAssignToDS3(dsfas, "PrdID", CRow("PrdID"), 0, FrstRow)

                FnAssignToDS3(dsfas, "GLHeadID", CRow("GLHeadID"), 0, FrstRow)

                FnAssignToDS3(dsfas, "AcctID", CRow("AcctID"), 0, FrstRow)

                FnAssignToDS3(dsfas, "AcctBrID", CRow("AcctBrID"), 0, FrstRow)

                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, FrstRow)

                FnAssignToDS3(dsfas, "AvalDt", "", 0, FrstRow)

                FnAssignToDS3(dsfas, "TxnType", CRow("TxnType"), 0, FrstRow)

                If CRow("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, FrstRow)
                    FnAssignToDS3(dsfas, "CrAmt", dblOBChrg, 0, FrstRow)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblOBChrg, 0, FrstRow)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, FrstRow)
                End If

                FnAssignToDS3(dsfas, "CyID", CRow("CyID"), 0, FrstRow)

                FnAssignToDS3(dsfas, "Narration", CRow("Narration"), 0, FrstRow)

                FnAssignToDS3(dsfas, "InitFrom", CRow("InitFrom"), 0, FrstRow)
            End With
            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try
    End Function
#End Region
#Region "Generates TxnID"

    ''' <summary>
    ''' Generates TxnID
    ''' </summary>
    Private Function FnRtnTxnID(ByRef strTxnID As String, ByVal strUnqID As String, ByVal strPurp As String)
        ' Asks objBnkSys for an ID for the key, purpose, StrOprBrId and strBusnDt. strTxnID is
        ' written only when both this call and FuncSetTxnID return "-1" as their first element,
        ' and it takes the second element of the set result. Otherwise strTxnID keeps the caller's
        ' value. The function has no Return, and exceptions are rethrown.
        Try

            'Call the Function to get the TxnID2 for the OprBHId
            StrRet = objBnkSys.FuncGetTxnID(strUnqID, strPurp, StrOprBrId, strBusnDt)
            If StrRet(0) = "-1" Then
                'Call the Function to set the TxnID2 for the OprBHId
                StrRet = objBnkSys.FuncSetTxnID(strUnqID, strPurp, StrOprBrId, StrRet(1), strBusnDt)

                If StrRet(0) = "-1" Then

                    strTxnID = StrRet(1)

                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
#Region "Generates AuthCode/CtrlCode"
    ''Function To Generate Serial No

    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        ' Reads the next serial for the key, purpose and branch from objSeqGen, turning each XML
        ' reply into a DataSet through objthedll.FnXMLToDS, then calls SetNextValue with that
        ' value. If the set reply's Changed is not "0", its Value replaces the one read. An empty
        ' get reply returns Nothing.
        Try
            Dim dsRes As DataSet
            Dim dsSeq As DataSet
            Dim strSeqNO As String
            dsRes = New DataSet
            dsSeq = New DataSet
            With objSeqGen
                dsRes = objthedll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If dsRes.Tables.Count > 0 Then
                    If dsRes.Tables(0).Rows.Count > 0 Then
                        'Get the Serial Number
                        strSeqNO = dsRes.Tables(0).Rows(0).Item("Value")
                        'Increment & Update the Serial No
                        dsSeq = objthedll.FnXMLToDS(.SetNextValue(strUnqID, strSeqNO, strPurpose, "", strBrID), "")
                        ' The set reply must have a first table and row. If it does not, this
                        ' lookup throws and the error is rethrown.
                        If dsSeq.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            strSeqNO = dsSeq.Tables(0).Rows(0).Item("Value")
                        End If
                        Return strSeqNO
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function
#End Region
#Region "Setting The DSet Items"


    ''' <summary>
    ''' Adds the string column ItmName to the table at index TableRow and sets it on row 0, so that
    ''' row must exist. Each name can be used only once per table, because a repeat makes
    ''' Columns.Add throw. Values reach the table as text, since ItmVal is a String.
    ''' </summary>
    Private Function FnAssignToDS2(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal TableRow As Integer)
        Try
            DSet.Tables(TableRow).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(TableRow).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Creates the column only when RowNo is 0. Row 0 of an empty table must therefore name every
    ''' column before later rows are written, and an unknown name on a later row throws. For
    ''' example, FnGetFASXml creates OprtngBrID while writing row 0, then fills that same column on
    ''' row 1.
    ''' </summary>
    Private Function FnAssignToDS3(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal TableRow As Integer, ByVal RowNo As Integer)
        Try
            If RowNo = 0 Then
                DSet.Tables(TableRow).Columns.Add(ItmName, Type.GetType("System.String"))
            End If
            DSet.Tables(TableRow).Rows(RowNo).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try

    End Function
#End Region
    ''' <summary>
    ''' Adds the number to the comma-separated StrInstrNo and clears blnTxnFlag on every call.
    ''' Starting empty, "A1" then "B2" leave "A1,B2", and a repeated number is appended again.
    ''' </summary>
    Private Sub ProcFailedInstrNo(ByVal InstrNo As String)
        If StrInstrNo = "" Then
            StrInstrNo = StrInstrNo & InstrNo
        Else
            StrInstrNo = StrInstrNo & "," & InstrNo
        End If
        blnTxnFlag = False
    End Sub
#Region "Generating Code"
    ''' <summary>
    ''' Returns the value read by GetNextValue. The result of SetNextValue is not consulted, and it
    ''' is called with strBrID. Returns Nothing when the get
    ''' result is empty.
    ''' </summary>
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim objRes As DataSet
            Dim objSeq As DataSet
            Dim strSeqNO As String
            objRes = New DataSet
            objSeq = New DataSet
            With objSeqGen
                objRes = objthedll.FnXMLToDS(.GetNextValue(strunqid, strPurpose, strBrID), "")
                If objRes.Tables.Count > 0 Then
                    If objRes.Tables(0).Rows.Count > 0 Then
                        'Get the Serial Number
                        strSeqNO = objRes.Tables(0).Rows(0).Item("Value")
                        'Increment & Update the Serial No
                        objSeq = objthedll.FnXMLToDS(.SetNextValue(strunqid, strSeqNO, strPurpose, "", strBrID), "")
                        ' Unlike FnSetAutoNum, the value read before SetNextValue is returned even
                        ' when the set reply carries a changed Value.
                        Return strSeqNO
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

End Class
End Namespace
