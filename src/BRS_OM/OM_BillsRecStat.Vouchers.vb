' Builds double-entry voucher rows in a caller's DataSet. Each row is one debit or credit leg,
' filled from ledger data the class holds in dsxml, dsOppxml, dsComm and dsOBChrg, with amounts
' from dblPreClose, dblCommChrg and dblOBChrg. Every builder appends an empty row to
' TransactionDetails and fills it one column at a time through FnAssignToDS3. That helper creates
' a string column only while filling row 0, so the first row written sets the schema that every
' later row relies on. On any exception a builder calls ProcFailedInstrNo with the current InstrNo
' and returns False. Two helpers fetch a transaction ID and the next sequence value from outside
' generator objects.
Imports System.Data.SqlClient
Imports WELNONOFRW.FRW
Imports TTDataAccess
Imports DAL_BRS
Imports DAL_LOANS

Namespace BRS_OM
Partial Public Class OM_BillsRecStat
#Region " TransMaker"
    ''' <summary>
    ''' Creates the TransactionDetails table and adds one leg per DetailLdgr row of dsxml, copying
    ''' branch, product, account and currency from the single HeaderLdgr row. Every value is written
    ''' to dsfas.Tables(0), because FnAssignToDS3 is always called with table index 0, so
    ''' TransactionDetails must be the first table in dsfas.
    ''' </summary>
    Private Function FnGetFASXml(ByRef dsfas As DataSet) As Boolean
        Try

            Dim count, i, j As Integer
            Dim col As DataColumnCollection
            Dim row As DataRow
            ' When dblPreClose is negative, the last DetailLdgr row is left out. With 3 detail
            ' rows the loop covers indexes 0 to 1 instead of 0 to 2. FnGetPreCloseFASXml reads
            ' that same last row. If the count comes out negative, the loop never runs and no
            ' TransactionDetails table is added.
            If dblPreClose < 0 Then

                count = dsxml.Tables("DetailLdgr").Rows.Count - 2
            Else
                count = dsxml.Tables("DetailLdgr").Rows.Count - 1
            End If

            For i = 0 To count
                ' The table is added only on the first pass, so dsfas must not already hold a
                ' table with this name.
                If i = 0 Then
                    dsfas.Tables.Add("TransactionDetails")
                End If
                ' j is read again from the row count on every pass, so it always indexes the row
                ' added just below. On the first pass it is 0, which makes FnAssignToDS3 create
                ' all 15 columns.
                j = dsfas.Tables("TransactionDetails").Rows.Count
                row = dsfas.Tables("TransactionDetails").NewRow
                dsfas.Tables("TransactionDetails").Rows.Add(row)
                col = dsfas.Tables("TransactionDetails").Columns

                With col
                    FnAssignToDS3(dsfas, "OprtngBrID", dsxml.Tables("HeaderLdgr").Rows(0)("BrID"), 0, j)
                    FnAssignToDS3(dsfas, "VchType", "JV", 0, j)
                    FnAssignToDS3(dsfas, "VchNo", "", 0, j)
                    FnAssignToDS3(dsfas, "PrdID", dsxml.Tables("HeaderLdgr").Rows(0)("PrdID"), 0, j)
                    FnAssignToDS3(dsfas, "GLHeadID", dsxml.Tables("DetailLdgr").Rows(i)("OptnID"), 0, j)
                    FnAssignToDS3(dsfas, "AcctID", dsxml.Tables("HeaderLdgr").Rows(0)("AcctID"), 0, j)
                    FnAssignToDS3(dsfas, "AcctBrID", dsxml.Tables("HeaderLdgr").Rows(0)("BrID"), 0, j)
                    ' Every leg carries the same value date, taken from strInputDate, and a blank
                    ' AvalDt.
                    FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, j)
                    FnAssignToDS3(dsfas, "AvalDt", "", 0, j)
                    FnAssignToDS3(dsfas, "TxnType", dsxml.Tables("DetailLdgr").Rows(i)("TxnType"), 0, j)
                    ' Only "D" puts Amount in DrAmt. Any other TxnType puts it in CrAmt, and the
                    ' opposite column gets "0", so each row fills both amount columns.
                    If dsxml.Tables("DetailLdgr").Rows(i)("TxnType") = "D" Then
                        FnAssignToDS3(dsfas, "DrAmt", dsxml.Tables("DetailLdgr").Rows(i)("Amount"), 0, j)
                        FnAssignToDS3(dsfas, "CrAmt", "0", 0, j)
                    Else
                        FnAssignToDS3(dsfas, "DrAmt", "0", 0, j)
                        FnAssignToDS3(dsfas, "CrAmt", dsxml.Tables("DetailLdgr").Rows(i)("Amount"), 0, j)
                    End If
                    FnAssignToDS3(dsfas, "CyID", dsxml.Tables("HeaderLdgr").Rows(0)("CyFK"), 0, j)
                    FnAssignToDS3(dsfas, "Narration", "", 0, j)
                    ' InitFrom becomes "INT" only for the last DetailLdgr row, and only when a
                    ' commission charge is positive. If dblPreClose is negative, the loop stops
                    ' one row earlier, so no row gets "INT".
                    If dblCommChrg > 0 And i = dsxml.Tables("DetailLdgr").Rows.Count - 1 Then
                        FnAssignToDS3(dsfas, "InitFrom", "INT", 0, j)
                    Else
                        FnAssignToDS3(dsfas, "InitFrom", dsxml.Tables("HeaderLdgr").Rows(0)("Ldgr"), 0, j)
                    End If
                End With
                j = j + 1
            Next
            Return True
        Catch ex As Exception
            ' The exception is discarded. The caller learns of the failure only from the False
            ' return and the state that ProcFailedInstrNo leaves behind.
            ProcFailedInstrNo(InstrNo)
            Return False
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Appends one leg for the last DetailLdgr row of dsxml, which is the row FnGetFASXml leaves
    ''' out when dblPreClose is negative. The amount is dblPreClose itself, not the row's Amount. It
    ''' needs TransactionDetails to exist already. Columns are created only if this new row turns
    ''' out to be row 0.
    ''' </summary>
    Private Function FnGetPreCloseFASXml(ByRef dsfas As DataSet) As Boolean
        Try
            Dim i, j As Integer
            Dim col As DataColumnCollection
            Dim row As DataRow


            j = dsfas.Tables("TransactionDetails").Rows.Count
            ' Index of the final DetailLdgr row. This method does not check dblPreClose, so it
            ' posts that row whatever the value.
            i = dsxml.Tables("DetailLdgr").Rows.Count - 1

            row = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(row)
            col = dsfas.Tables("TransactionDetails").Columns


            With col
                FnAssignToDS3(dsfas, "OprtngBrID", dsxml.Tables("HeaderLdgr").Rows(0)("BrID"), 0, j)
                FnAssignToDS3(dsfas, "VchType", "JV", 0, j)
                FnAssignToDS3(dsfas, "VchNo", "", 0, j)
                FnAssignToDS3(dsfas, "PrdID", dsxml.Tables("HeaderLdgr").Rows(0)("PrdID"), 0, j)
                FnAssignToDS3(dsfas, "GLHeadID", dsxml.Tables("DetailLdgr").Rows(i)("OptnID"), 0, j)
                FnAssignToDS3(dsfas, "AcctID", dsxml.Tables("HeaderLdgr").Rows(0)("AcctID"), 0, j)
                FnAssignToDS3(dsfas, "AcctBrID", dsxml.Tables("HeaderLdgr").Rows(0)("BrID"), 0, j)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, j)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, j)
                FnAssignToDS3(dsfas, "TxnType", dsxml.Tables("DetailLdgr").Rows(i)("TxnType"), 0, j)
                ' Same side rule as FnGetFASXml: "D" fills DrAmt and anything else fills CrAmt.
                ' dblPreClose is converted to String when passed to FnAssignToDS3.
                If dsxml.Tables("DetailLdgr").Rows(i)("TxnType") = "D" Then
                    FnAssignToDS3(dsfas, "DrAmt", dblPreClose, 0, j)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, j)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, j)
                    FnAssignToDS3(dsfas, "CrAmt", dblPreClose, 0, j)
                End If
                FnAssignToDS3(dsfas, "CyID", dsxml.Tables("HeaderLdgr").Rows(0)("CyFK"), 0, j)
                FnAssignToDS3(dsfas, "Narration", "", 0, j)
                FnAssignToDS3(dsfas, "InitFrom", dsxml.Tables("HeaderLdgr").Rows(0)("Ldgr"), 0, j)
            End With

            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Appends one leg built from the first DetailLdgr row and the HeaderLdgr row of dsOppxml
    ''' rather than dsxml. This lets a second ledger's posting share the same voucher table.
    ''' TransactionDetails must already exist.
    ''' </summary>
    Private Function FnGetFASOppXml(ByRef dsfas As DataSet) As Boolean
        Try
            Dim j As Integer
            Dim col As DataColumnCollection
            Dim row As DataRow


            j = dsfas.Tables("TransactionDetails").Rows.Count
            row = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(row)
            col = dsfas.Tables("TransactionDetails").Columns

            With col
                FnAssignToDS3(dsfas, "OprtngBrID", dsOppxml.Tables("HeaderLdgr").Rows(0)("BrID"), 0, j)
                FnAssignToDS3(dsfas, "VchType", "JV", 0, j)
                FnAssignToDS3(dsfas, "VchNo", "", 0, j)
                FnAssignToDS3(dsfas, "PrdID", dsOppxml.Tables("HeaderLdgr").Rows(0)("PrdID"), 0, j)
                FnAssignToDS3(dsfas, "GLHeadID", dsOppxml.Tables("DetailLdgr").Rows(0)("OptnID"), 0, j)
                FnAssignToDS3(dsfas, "AcctID", dsOppxml.Tables("HeaderLdgr").Rows(0)("AcctID"), 0, j)
                FnAssignToDS3(dsfas, "AcctBrID", dsOppxml.Tables("HeaderLdgr").Rows(0)("BrID"), 0, j)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, j)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, j)
                FnAssignToDS3(dsfas, "TxnType", dsOppxml.Tables("DetailLdgr").Rows(0)("TxnType"), 0, j)
                If dsOppxml.Tables("DetailLdgr").Rows(0)("TxnType") = "D" Then
                    FnAssignToDS3(dsfas, "DrAmt", dsOppxml.Tables("DetailLdgr").Rows(0)("Amount"), 0, j)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, j)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, j)
                    FnAssignToDS3(dsfas, "CrAmt", dsOppxml.Tables("DetailLdgr").Rows(0)("Amount"), 0, j)
                End If
                FnAssignToDS3(dsfas, "CyID", dsOppxml.Tables("HeaderLdgr").Rows(0)("CyFK"), 0, j)
                ' The narration here is a single space, while the other dsxml-based builders write
                ' an empty string.
                FnAssignToDS3(dsfas, "Narration", " ", 0, j)
                FnAssignToDS3(dsfas, "InitFrom", dsOppxml.Tables("HeaderLdgr").Rows(0)("Ldgr"), 0, j)
            End With

            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Appends two legs copied from rows 0 and 1 of dsComm.Tables(2), so that table needs at least
    ''' two rows. Branch, voucher, GL, account, currency, narration and origin come from each
    ''' template row. The value date is forced to strInputDate and the amount to dblCommChrg.
    ''' </summary>
    Private Function FnFormCommRecpt(ByRef dsfas As DataSet) As Boolean
        Try

            Dim i As Integer
            Dim col As DataColumnCollection
            Dim row, row1 As DataRow
            ' The new row's index comes from the row count of Tables(0) before the add. This
            ' matches the TransactionDetails row just appended only when that table is first in
            ' dsfas.
            i = dsfas.Tables(0).Rows.Count
            row = dsComm.Tables(2).Rows(0)

            row1 = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(row1)
            col = dsfas.Tables("TransactionDetails").Columns

            With col
                FnAssignToDS3(dsfas, "OprtngBrID", row("BrID"), 0, i)
                FnAssignToDS3(dsfas, "VchType", row("VchType"), 0, i)
                FnAssignToDS3(dsfas, "VchNo", row("VchNo"), 0, i)
                FnAssignToDS3(dsfas, "PrdID", row("PrdID"), 0, i)
                FnAssignToDS3(dsfas, "GLHeadID", row("GLHeadID"), 0, i)
                FnAssignToDS3(dsfas, "AcctID", row("AcctID"), 0, i)
                FnAssignToDS3(dsfas, "AcctBrID", row("AcctBrID"), 0, i)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, i)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, i)
                FnAssignToDS3(dsfas, "TxnType", row("TxnType"), 0, i)
                ' The test here is for "C", unlike the "D" test in the ledger builders, so any
                ' TxnType other than "C" is posted as a debit. If the two template rows carry "C"
                ' and "D", the pair posts equal debit and credit of dblCommChrg.
                If row("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, i)
                    FnAssignToDS3(dsfas, "CrAmt", dblCommChrg, 0, i)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblCommChrg, 0, i)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, i)
                End If
                FnAssignToDS3(dsfas, "CyID", row("CyID"), 0, i)
                FnAssignToDS3(dsfas, "Narration", row("Narration"), 0, i)
                FnAssignToDS3(dsfas, "InitFrom", row("InitFrom"), 0, i)
            End With

            ' The count is read again after the first leg, so the second leg lands on the next
            ' index. For example, if 4 rows existed beforehand, the legs go to rows 4 and 5.
            i = dsfas.Tables(0).Rows.Count
            row1 = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(row1)
            col = dsfas.Tables("TransactionDetails").Columns
            row = dsComm.Tables(2).Rows(1)

            With col
                FnAssignToDS3(dsfas, "OprtngBrID", row("BrID"), 0, i)
                FnAssignToDS3(dsfas, "VchType", row("VchType"), 0, i)
                FnAssignToDS3(dsfas, "VchNo", row("VchNo"), 0, i)
                FnAssignToDS3(dsfas, "PrdID", row("PrdID"), 0, i)
                FnAssignToDS3(dsfas, "GLHeadID", row("GLHeadID"), 0, i)
                FnAssignToDS3(dsfas, "AcctID", row("AcctID"), 0, i)
                FnAssignToDS3(dsfas, "AcctBrID", row("AcctBrID"), 0, i)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, i)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, i)
                FnAssignToDS3(dsfas, "TxnType", row("TxnType"), 0, i)
                If row("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, i)
                    FnAssignToDS3(dsfas, "CrAmt", dblCommChrg, 0, i)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblCommChrg, 0, i)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, i)
                End If
                FnAssignToDS3(dsfas, "CyID", row("CyID"), 0, i)
                FnAssignToDS3(dsfas, "Narration", row("Narration"), 0, i)
                FnAssignToDS3(dsfas, "InitFrom", row("InitFrom"), 0, i)
            End With
            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Works like FnFormCommRecpt, but takes rows 0 and 1 of dsOBChrg.Tables(2) as templates and
    ''' dblOBChrg as the amount for both legs. dsfas must already hold TransactionDetails as its
    ''' first table, with its columns in place.
    ''' </summary>
    Private Function FnFormOBRecpt(ByRef dsfas As DataSet) As Boolean
        Try
            Dim i As Integer
            Dim col As DataColumnCollection
            Dim row, row1 As DataRow
            i = dsfas.Tables(0).Rows.Count

            row1 = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(row1)
            col = dsfas.Tables("TransactionDetails").Columns

            ' The template row is read after the new row is added. This order does not matter
            ' here, because the template comes from a different DataSet.
            row = dsOBChrg.Tables(2).Rows(0)
            With col
                FnAssignToDS3(dsfas, "OprtngBrID", row("BrID"), 0, i)
                FnAssignToDS3(dsfas, "VchType", row("VchType"), 0, i)
                FnAssignToDS3(dsfas, "VchNo", row("VchNo"), 0, i)
                FnAssignToDS3(dsfas, "PrdID", row("PrdID"), 0, i)
                FnAssignToDS3(dsfas, "GLHeadID", row("GLHeadID"), 0, i)
                FnAssignToDS3(dsfas, "AcctID", row("AcctID"), 0, i)
                FnAssignToDS3(dsfas, "AcctBrID", row("AcctBrID"), 0, i)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, i)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, i)
                FnAssignToDS3(dsfas, "TxnType", row("TxnType"), 0, i)
                If row("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, i)
                    FnAssignToDS3(dsfas, "CrAmt", dblOBChrg, 0, i)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblOBChrg, 0, i)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, i)
                End If
                FnAssignToDS3(dsfas, "CyID", row("CyID"), 0, i)
                FnAssignToDS3(dsfas, "Narration", row("Narration"), 0, i)
                FnAssignToDS3(dsfas, "InitFrom", row("InitFrom"), 0, i)
            End With


            i = dsfas.Tables(0).Rows.Count

            row1 = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(row1)
            col = dsfas.Tables("TransactionDetails").Columns
            row = dsOBChrg.Tables(2).Rows(1)

            With col
                FnAssignToDS3(dsfas, "OprtngBrID", row("BrID"), 0, i)
                FnAssignToDS3(dsfas, "VchType", row("VchType"), 0, i)
                FnAssignToDS3(dsfas, "VchNo", row("VchNo"), 0, i)
                FnAssignToDS3(dsfas, "PrdID", row("PrdID"), 0, i)
                FnAssignToDS3(dsfas, "GLHeadID", row("GLHeadID"), 0, i)
                FnAssignToDS3(dsfas, "AcctID", row("AcctID"), 0, i)
                FnAssignToDS3(dsfas, "AcctBrID", row("AcctBrID"), 0, i)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, i)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, i)
                FnAssignToDS3(dsfas, "TxnType", row("TxnType"), 0, i)
                If row("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, i)
                    FnAssignToDS3(dsfas, "CrAmt", dblOBChrg, 0, i)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblOBChrg, 0, i)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, i)
                End If
                FnAssignToDS3(dsfas, "CyID", row("CyID"), 0, i)
                FnAssignToDS3(dsfas, "Narration", row("Narration"), 0, i)
                FnAssignToDS3(dsfas, "InitFrom", row("InitFrom"), 0, i)
            End With
            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        Finally

        End Try
    End Function

    ''' <summary>
    ''' The result comes back only through strTxnID. The function's own return value is never set,
    ''' and it also overwrites the shared StrRet field.
    ''' </summary>
    Private Function FnRtnTxnID(ByRef strTxnID As String, ByVal strUnqID As String, ByVal strPurp As String)
        Try
            StrRet = objBnkSys.FuncGetTxnID(strUnqID, strPurp, StrOprBrId, strBusnDt)
            ' FuncSetTxnID is called only when FuncGetTxnID reports "-1" in element 0, and it
            ' receives that call's element 1 along with the operating branch and business date.
            If StrRet(0) = "-1" Then
                StrRet = objBnkSys.FuncSetTxnID(strUnqID, strPurp, StrOprBrId, StrRet(1), strBusnDt)
                ' strTxnID is assigned only when both calls report "-1". In every other case it
                ' keeps whatever the caller passed in.
                If StrRet(0) = "-1" Then
                    strTxnID = StrRet(1)
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads the next sequence value for the given ID, purpose and branch, then writes it back
    ''' through SetNextValue, and returns the value as a String.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim dsSeq As New DataSet
        Dim dsCntrl As New DataSet
        Dim strSeqVal As String
        Try
            With objSeqGen
                dsSeq = objthedll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                ' If the first reply yields no table or no rows, the function ends without a
                ' Return and so gives back Nothing.
                If dsSeq.Tables.Count > 0 AndAlso dsSeq.Tables(0).Rows.Count > 0 Then
                    strSeqVal = dsSeq.Tables(0).Rows(0)("Value")
                    dsCntrl = objthedll.FnXMLToDS(.SetNextValue(strUnqID, strSeqVal, strPurpose, "", strBrID), "")
                    ' When SetNextValue's reply has a "Changed" flag other than "0", its own
                    ' "Value" replaces the one read first. Otherwise the original value is
                    ' returned.
                    If dsCntrl.Tables(0).Rows(0)("Changed") <> "0" Then
                        strSeqVal = dsCntrl.Tables(0).Rows(0)("Value")
                    End If
                    Return strSeqVal
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Adds a string column to the given table on every call and sets it on row 0. That row must
    ''' exist, and reusing a column name raises the duplicate-name error, which is rethrown.
    ''' </summary>
    Private Function FnAssignToDS2(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal TableRow As Integer)
        Try
            DSet.Tables(TableRow).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(TableRow).Rows(0)(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Stores one string value in a given row and column. The column is created only when RowNo is
    ''' 0, so rows after the first must use names that row 0 already created. Calling it twice for
    ''' the same name on row 0 raises the duplicate-column error, which is rethrown.
    ''' </summary>
    Private Function FnAssignToDS3(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal TableRow As Integer, ByVal RowNo As Integer)
        Try
            If RowNo = 0 Then
                DSet.Tables(TableRow).Columns.Add(ItmName, Type.GetType("System.String"))
            End If
            ' Row RowNo must already exist. Callers add the empty row with Rows.Add before the
            ' first assign.
            DSet.Tables(TableRow).Rows(RowNo)(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Records a failed instrument number in the comma-separated list StrInstrNo and marks the
    ''' whole transaction as failed.
    ''' </summary>
    Private Sub ProcFailedInstrNo(ByVal InstrNo As String)
        ' The comma goes in only between entries. Starting from empty, recording "A1" and then
        ' "B2" gives "A1,B2".
        If StrInstrNo = "" Then
            StrInstrNo = StrInstrNo & InstrNo
        Else
            StrInstrNo = StrInstrNo & "," & InstrNo
        End If
        ' blnTxnFlag is only ever cleared here. A single failing builder leaves it False for the
        ' rest of the run, whatever later builders return.
        blnTxnFlag = False
    End Sub
#End Region
End Class
End Namespace
