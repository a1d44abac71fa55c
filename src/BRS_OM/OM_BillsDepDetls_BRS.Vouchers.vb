' Builds the journal rows of a voucher in the TransactionDetails table of a caller's DataSet, one
' FnAssignToDS3 call per column, from the ledger DataSets dsxml and dsOppxml and from the template
' rows in dsComm and dsOBChrg. FnGetFASXml creates the table, and the writes to its first row
' create its string columns; the other builders append rows after it and rely on
' TransactionDetails being table 0. Amounts come from the ledger rows or from the shared totals
' dblPreClose, dblCommChrg and dblOBChrg, and every row takes ValDt from strInputDate. Each
' builder reports failure by returning False after recording InstrNo through ProcFailedInstrNo,
' while the numbering and column helpers rethrow.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW.FRW.TTDeveloper
Imports OM_ReportsBS.OM_Reports
Imports WELNONOFRW.FRW.TTSeqCreator


Namespace BRS_OM
Partial Public Class OM_BillsDepDetls_BRS

    ''' <summary>
    ''' Writes one TransactionDetails row per DetailLdgr row of dsxml, copying account, branch,
    ''' product and currency from the first HeaderLdgr row and the GL head, side and amount from the
    ''' detail row.
    ''' </summary>
    Private Function FnGetFASXml(ByRef dsfas As DataSet) As Boolean
        Dim LoopCntr As Integer
        Dim RowCount As Integer
        Dim TblRowCntr As Integer
        Dim dtRow As DataRow
        Dim cols As DataColumnCollection

        Try
            ' A negative dblPreClose leaves the last detail row out of the loop so that
            ' FnGetPreCloseFASXml can post it with the dblPreClose amount; with 3 detail rows and
            ' dblPreClose = -5, RowCount is 1 and only rows 0 and 1 are written here.
            If dblPreClose < 0 Then
                RowCount = dsxml.Tables("DetailLdgr").Rows.Count - 2
            Else
                RowCount = dsxml.Tables("DetailLdgr").Rows.Count - 1
            End If

            ' With no detail rows RowCount is -1, the loop body never runs, and TransactionDetails
            ' is not created, so the later builders that look it up fail.
            For intCtr As Integer = 0 To RowCount
                ' The table is added on the first pass only; if dsfas already holds a table of
                ' that name, Tables.Add throws and the method returns False.
                If intCtr = 0 Then dsfas.Tables.Add("TransactionDetails")
                ' The current row count is the index the next row will get, and for the first row
                ' it is 0, which makes FnAssignToDS3 add each column as it writes it.
                TblRowCntr = dsfas.Tables("TransactionDetails").Rows.Count

                dtRow = dsfas.Tables("TransactionDetails").NewRow
                ' The row is added before any value is set, so a failure part way through leaves a
                ' partly filled row in the table.
                dsfas.Tables("TransactionDetails").Rows.Add(dtRow)

                cols = dsfas.Tables("TransactionDetails").Columns

                With cols
                    FnAssignToDS3(dsfas, "OprtngBrID", dsxml.Tables("HeaderLdgr").Rows(0).Item("BrID"), 0, TblRowCntr)
                    FnAssignToDS3(dsfas, "VchType", ("JV"), 0, TblRowCntr)
                    FnAssignToDS3(dsfas, "VchNo", (""), 0, TblRowCntr)
                    FnAssignToDS3(dsfas, "PrdID", dsxml.Tables("HeaderLdgr").Rows(0).Item("PrdID"), 0, TblRowCntr)
                    FnAssignToDS3(dsfas, "GLHeadID", dsxml.Tables("DetailLdgr").Rows(intCtr).Item("OptnID"), 0, TblRowCntr)
                    FnAssignToDS3(dsfas, "AcctID", dsxml.Tables("HeaderLdgr").Rows(0).Item("AcctID"), 0, TblRowCntr)
                    FnAssignToDS3(dsfas, "AcctBrID", dsxml.Tables("HeaderLdgr").Rows(0).Item("BrID"), 0, TblRowCntr)
                    FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, TblRowCntr)
                    FnAssignToDS3(dsfas, "AvalDt", (""), 0, TblRowCntr)
                    FnAssignToDS3(dsfas, "TxnType", dsxml.Tables("DetailLdgr").Rows(intCtr).Item("TxnType"), 0, TblRowCntr)

                    ' Only "D" posts to the debit side; any other TxnType, including blank, is
                    ' written as a credit.
                    If dsxml.Tables("DetailLdgr").Rows(intCtr).Item("TxnType") = "D" Then
                        ' Amount is passed to a String parameter, so a DBNull value throws
                        ' InvalidCastException and the method returns False.
                        FnAssignToDS3(dsfas, "DrAmt", dsxml.Tables("DetailLdgr").Rows(intCtr).Item("Amount"), 0, TblRowCntr)
                        FnAssignToDS3(dsfas, "CrAmt", "0", 0, TblRowCntr)
                    Else
                        FnAssignToDS3(dsfas, "DrAmt", "0", 0, TblRowCntr)
                        FnAssignToDS3(dsfas, "CrAmt", dsxml.Tables("DetailLdgr").Rows(intCtr).Item("Amount"), 0, TblRowCntr)
                    End If

                    FnAssignToDS3(dsfas, "CyID", dsxml.Tables("HeaderLdgr").Rows(0).Item("CyFK"), 0, TblRowCntr)
                    FnAssignToDS3(dsfas, "Narration", (""), 0, TblRowCntr)

                    ' The check compares against the last index of DetailLdgr, not RowCount, so
                    ' the "INT" origin can only be reached when dblPreClose is not negative and
                    ' the last row is inside the loop.
                    If (dblCommChrg > 0 And intCtr = dsxml.Tables("DetailLdgr").Rows.Count - 1) Then

                        FnAssignToDS3(dsfas, "InitFrom", ("INT"), 0, TblRowCntr)
                    Else
                        FnAssignToDS3(dsfas, "InitFrom", dsxml.Tables("HeaderLdgr").Rows(0).Item("Ldgr"), 0, TblRowCntr)
                    End If
                End With

                ' This increment is overwritten at the top of the next pass, where the index is
                ' read again from the row count.
                TblRowCntr = TblRowCntr + 1
            Next
            FnGetFASXml = True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            FnGetFASXml = False
            Exit Function
        End Try
    End Function
    ''' <summary>
    ''' Appends one row for the last DetailLdgr row of dsxml, the one FnGetFASXml skips when
    ''' dblPreClose is negative, using dblPreClose as its amount.
    ''' </summary>
    Private Function FnGetPreCloseFASXml(ByRef dsfas As DataSet) As Boolean
        Dim LoopCntr As Integer
        Dim RowCount As Integer
        Dim TblRowCntr As Integer
        Dim dtRow As DataRow
        Dim cols As DataColumnCollection

        Try
            ' Expects TransactionDetails to exist with rows already in it; a nonzero index means
            ' FnAssignToDS3 adds no columns and writes into the ones created for row 0.
            TblRowCntr = dsfas.Tables("TransactionDetails").Rows.Count
            RowCount = dsxml.Tables("DetailLdgr").Rows.Count - 1

            dtRow = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(dtRow)
            cols = dsfas.Tables("TransactionDetails").Columns
            With cols
                FnAssignToDS3(dsfas, "OprtngBrID", dsxml.Tables("HeaderLdgr").Rows(0).Item("BrID"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "VchType", ("JV"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "VchNo", ("").ToString, 0, TblRowCntr)
                FnAssignToDS3(dsfas, "PrdID", dsxml.Tables("HeaderLdgr").Rows(0).Item("PrdID"), 0, TblRowCntr)
                ' RowCount here is the last detail index, so the GL head and side come from that
                ' final ledger row.
                FnAssignToDS3(dsfas, "GLHeadID", dsxml.Tables("DetailLdgr").Rows(RowCount).Item("OptnID"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "AcctID", dsxml.Tables("HeaderLdgr").Rows(0).Item("AcctID"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "AcctBrID", dsxml.Tables("HeaderLdgr").Rows(0).Item("BrID"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, TblRowCntr)
                FnAssignToDS3(dsfas, "AvalDt", ("").ToString, 0, TblRowCntr)
                FnAssignToDS3(dsfas, "TxnType", dsxml.Tables("DetailLdgr").Rows(RowCount).Item("TxnType"), 0, TblRowCntr)

                If dsxml.Tables("DetailLdgr").Rows(RowCount).Item("TxnType") = "D" Then

                    ' The amount is dblPreClose converted to a string as it stands, with no sign
                    ' change, so a negative value is written as a negative debit or credit.
                    FnAssignToDS3(dsfas, "DrAmt", dblPreClose, 0, TblRowCntr)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, TblRowCntr)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, TblRowCntr)
                    FnAssignToDS3(dsfas, "CrAmt", dblPreClose, 0, TblRowCntr)
                End If

                FnAssignToDS3(dsfas, "CyID", dsxml.Tables("HeaderLdgr").Rows(0).Item("CyFK"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "Narration", ("").ToString, 0, TblRowCntr)
                ' InitFrom always takes the header ledger value here, never "INT".
                FnAssignToDS3(dsfas, "InitFrom", dsxml.Tables("HeaderLdgr").Rows(0).Item("Ldgr"), 0, TblRowCntr)
            End With
            FnGetPreCloseFASXml = True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            FnGetPreCloseFASXml = False
            Exit Function
        End Try
    End Function
    ''' <summary>
    ''' Appends one row built from the first HeaderLdgr and first DetailLdgr rows of dsOppxml, laid
    ''' out like the rows of FnGetFASXml.
    ''' </summary>
    Private Function FnGetFASOppXml(ByRef dsfas As DataSet) As Boolean
        Dim TblRowCntr As Integer
        Dim dtRow As DataRow
        Dim cols As DataColumnCollection

        Try
            TblRowCntr = dsfas.Tables("TransactionDetails").Rows.Count

            dtRow = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(dtRow)
            cols = dsfas.Tables("TransactionDetails").Columns
            With cols
                FnAssignToDS3(dsfas, "OprtngBrID", dsOppxml.Tables("HeaderLdgr").Rows(0).Item("BrID"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "VchType", ("JV"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "VchNo", (""), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "PrdID", dsOppxml.Tables("HeaderLdgr").Rows(0).Item("PrdID"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "GLHeadID", dsOppxml.Tables("DetailLdgr").Rows(0).Item("OptnID"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "AcctID", dsOppxml.Tables("HeaderLdgr").Rows(0).Item("AcctID"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "AcctBrID", dsOppxml.Tables("HeaderLdgr").Rows(0).Item("BrID"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, TblRowCntr)
                FnAssignToDS3(dsfas, "AvalDt", (""), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "TxnType", dsOppxml.Tables("DetailLdgr").Rows(0).Item("TxnType"), 0, TblRowCntr)

                If dsOppxml.Tables("DetailLdgr").Rows(0).Item("TxnType") = "D" Then
                    FnAssignToDS3(dsfas, "DrAmt", dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount"), 0, TblRowCntr)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, TblRowCntr)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, TblRowCntr)
                    FnAssignToDS3(dsfas, "CrAmt", dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount"), 0, TblRowCntr)
                End If

                FnAssignToDS3(dsfas, "CyID", dsOppxml.Tables("HeaderLdgr").Rows(0).Item("CyFK"), 0, TblRowCntr)
                ' Narration is a single space here, whereas the other ledger builders write an
                ' empty string.
                FnAssignToDS3(dsfas, "Narration", (" "), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "InitFrom", dsOppxml.Tables("HeaderLdgr").Rows(0).Item("Ldgr"), 0, TblRowCntr)
            End With
            FnGetFASOppXml = True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            FnGetFASOppXml = False
            Exit Function
        End Try
    End Function
    ''' <summary>
    ''' Appends two rows copied from the first two rows of dsComm table 2, giving both the amount
    ''' dblCommChrg and taking the side from each template row's TxnType.
    ''' </summary>
    Private Function FnFormCommRecpt(ByRef dsfas As DataSet) As Boolean
        Dim TblRowCntr As Integer
        Dim dtRow As DataRow
        Dim cols As DataColumnCollection

        Try
            ' The row index is read from table 0 while the row is added to TransactionDetails by
            ' name, and FnAssignToDS3 writes to table 0, so TransactionDetails must be the first
            ' table of dsfas.
            TblRowCntr = dsfas.Tables(0).Rows.Count

            Dim dtRowForCommCamt As DataRow
            Dim dtRowForCommTaxAmt As DataRow
            dtRowForCommCamt = dsComm.Tables(2).Rows(0)
            dtRow = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(dtRow)
            cols = dsfas.Tables("TransactionDetails").Columns
            With cols
                FnAssignToDS3(dsfas, "OprtngBrID", dtRowForCommCamt.Item("BrID"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "VchType", dtRowForCommCamt.Item("VchType"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "VchNo", dtRowForCommCamt.Item("VchNo"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "PrdID", dtRowForCommCamt.Item("PrdID"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "GLHeadID", dtRowForCommCamt.Item("GLHeadID"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "AcctID", dtRowForCommCamt.Item("AcctID"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "AcctBrID", dtRowForCommCamt.Item("AcctBrID"), 0, TblRowCntr)
                ' Apart from the amount, ValDt and AvalDt, every column is copied from the
                ' template row as it is.
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, TblRowCntr)
                FnAssignToDS3(dsfas, "AvalDt", (""), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "TxnType", dtRowForCommCamt.Item("TxnType"), 0, TblRowCntr)

                ' The test here is on "C", the reverse of the ledger builders: any TxnType other
                ' than "C" is written as a debit.
                If dtRowForCommCamt.Item("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, TblRowCntr)
                    FnAssignToDS3(dsfas, "CrAmt", dblCommChrg, 0, TblRowCntr)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblCommChrg, 0, TblRowCntr)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, TblRowCntr)
                End If

                FnAssignToDS3(dsfas, "CyID", dtRowForCommCamt.Item("CyID"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "Narration", dtRowForCommCamt.Item("Narration"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "InitFrom", dtRowForCommCamt.Item("InitFrom"), 0, TblRowCntr)
            End With

            ' Read again after the first row, so the second row gets the next index; with one
            ' ledger row already present the indexes are 1 and then 2.
            TblRowCntr = dsfas.Tables(0).Rows.Count
            dtRow = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(dtRow)

            cols = dsfas.Tables("TransactionDetails").Columns
            ' dsComm table 2 needs at least two rows; with only one, the first commission row
            ' stays in dsfas and the method returns False.
            dtRowForCommTaxAmt = dsComm.Tables(2).Rows(1)

            With cols
                FnAssignToDS3(dsfas, "OprtngBrID", dtRowForCommTaxAmt.Item("BrID"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "VchType", dtRowForCommTaxAmt.Item("VchType"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "VchNo", dtRowForCommTaxAmt.Item("VchNo"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "PrdID", dtRowForCommTaxAmt.Item("PrdID"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "GLHeadID", dtRowForCommTaxAmt.Item("GLHeadID"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "AcctID", dtRowForCommTaxAmt.Item("AcctID"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "AcctBrID", dtRowForCommTaxAmt.Item("AcctBrID"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, TblRowCntr)
                FnAssignToDS3(dsfas, "AvalDt", (""), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "TxnType", dtRowForCommTaxAmt.Item("TxnType"), 0, TblRowCntr)

                If dtRowForCommTaxAmt.Item("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, TblRowCntr)
                    FnAssignToDS3(dsfas, "CrAmt", dblCommChrg, 0, TblRowCntr)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblCommChrg, 0, TblRowCntr)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, TblRowCntr)
                End If

                FnAssignToDS3(dsfas, "CyID", dtRowForCommTaxAmt.Item("CyID"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "Narration", dtRowForCommTaxAmt.Item("Narration"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "InitFrom", dtRowForCommTaxAmt.Item("InitFrom"), 0, TblRowCntr)
            End With
            FnFormCommRecpt = True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            FnFormCommRecpt = False
            Exit Function
        End Try
    End Function
    ''' <summary>
    ''' Appends two rows copied from the first two rows of dsOBChrg table 2, both carrying
    ''' dblOBChrg, by the same steps as FnFormCommRecpt.
    ''' </summary>
    Private Function FnFormOBRecpt(ByRef dsfas As DataSet) As Boolean
        Dim TblRowCntr As Integer
        Dim dtRow As DataRow
        Dim cols As DataColumnCollection

        Try
            ' As in FnFormCommRecpt, the index comes from table 0, which has to be
            ' TransactionDetails.
            TblRowCntr = dsfas.Tables(0).Rows.Count

            Dim dtRowForOBChrg As DataRow
            Dim dtRowForOBTax As DataRow
            dtRow = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(dtRow)
            cols = dsfas.Tables("TransactionDetails").Columns

            dtRowForOBChrg = dsOBChrg.Tables(2).Rows(0)

            With cols
                FnAssignToDS3(dsfas, "OprtngBrID", dtRowForOBChrg.Item("BrID"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "VchType", dtRowForOBChrg.Item("VchType"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "VchNo", dtRowForOBChrg.Item("VchNo"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "PrdID", dtRowForOBChrg.Item("PrdID"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "GLHeadID", dtRowForOBChrg.Item("GLHeadID"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "AcctID", dtRowForOBChrg.Item("AcctID"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "AcctBrID", dtRowForOBChrg.Item("AcctBrID"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, TblRowCntr)
                FnAssignToDS3(dsfas, "AvalDt", (""), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "TxnType", dtRowForOBChrg.Item("TxnType"), 0, TblRowCntr)

                ' Any TxnType other than "C" is written as a debit.
                If dtRowForOBChrg.Item("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, TblRowCntr)
                    FnAssignToDS3(dsfas, "CrAmt", dblOBChrg, 0, TblRowCntr)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblOBChrg, 0, TblRowCntr)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, TblRowCntr)
                End If

                FnAssignToDS3(dsfas, "CyID", dtRowForOBChrg.Item("CyID"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "Narration", dtRowForOBChrg.Item("Narration"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "InitFrom", dtRowForOBChrg.Item("InitFrom"), 0, TblRowCntr)
            End With
            '-------------------- For OBChrgTax
            TblRowCntr = dsfas.Tables(0).Rows.Count

            dtRow = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(dtRow)

            cols = dsfas.Tables("TransactionDetails").Columns
            ' The second template row is required; without it the first row is left in dsfas and
            ' the method returns False.
            dtRowForOBTax = dsOBChrg.Tables(2).Rows(1)

            With cols
                FnAssignToDS3(dsfas, "OprtngBrID", dtRowForOBTax.Item("BrID"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "VchType", dtRowForOBTax.Item("VchType"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "VchNo", dtRowForOBTax.Item("VchNo"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "PrdID", dtRowForOBTax.Item("PrdID"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "GLHeadID", dtRowForOBTax.Item("GLHeadID"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "AcctID", dtRowForOBTax.Item("AcctID"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "AcctBrID", dtRowForOBTax.Item("AcctBrID"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, TblRowCntr)
                FnAssignToDS3(dsfas, "AvalDt", (""), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "TxnType", dtRowForOBTax.Item("TxnType"), 0, TblRowCntr)

                If dtRowForOBTax.Item("TxnType") = "C" Then
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, TblRowCntr)
                    FnAssignToDS3(dsfas, "CrAmt", dblOBChrg, 0, TblRowCntr)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", dblOBChrg, 0, TblRowCntr)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, TblRowCntr)
                End If
                FnAssignToDS3(dsfas, "CyID", dtRowForOBTax.Item("CyID"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "Narration", dtRowForOBTax.Item("Narration"), 0, TblRowCntr)
                FnAssignToDS3(dsfas, "InitFrom", dtRowForOBTax.Item("InitFrom"), 0, TblRowCntr)
            End With
            FnFormOBRecpt = True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            FnFormOBRecpt = False
            Exit Function
        End Try
    End Function
    ''' <summary>
    ''' Sets strTxnID only when FuncGetTxnID and then FuncSetTxnID both return "-1" as their first
    ''' element, taking the value from the second element of the FuncSetTxnID result; in every other
    ''' case strTxnID keeps the value it came in with.
    ''' </summary>
    Private Function FnRtnTxnID(ByRef strTxnID As String, ByVal strUnqID As String, ByVal strPurp As String)
        Try
            ' StrRet is a shared member, so each call here replaces whatever an earlier call left
            ' in it.
            StrRet = objBnkSys.FuncGetTxnID(strUnqID, strPurp, StrOprBrId, strBusnDt)
            If StrRet(0) = "-1" Then
                ' The second element returned by FuncGetTxnID is passed on to FuncSetTxnID.
                StrRet = objBnkSys.FuncSetTxnID(strUnqID, strPurp, StrOprBrId, StrRet(1), strBusnDt)
                If StrRet(0) = "-1" Then strTxnID = StrRet(1)
            End If
        Catch
            ' Errors are rethrown to the caller rather than recorded as a failed instrument.
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Reads the next sequence value, hands it back through SetNextValue, and returns the value
    ''' SetNextValue reports when its Changed column is not "0", otherwise the value first read.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim NewValue As String
            Dim dsNLS As New DataSet
            Dim dsSNextVal As New DataSet
            With objSeqGen
                dsNLS = objthedll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                ' When GetNextValue yields no table or no row, the function falls through and
                ' returns Nothing.
                If dsNLS.Tables.Count > 0 Then
                    If dsNLS.Tables(0).Rows.Count > 0 Then
                        NewValue = dsNLS.Tables(0).Rows(0)("Value")
                        dsSNextVal = objthedll.FnXMLToDS(.SetNextValue(strUnqID, NewValue, strPurpose, "", strBrID), "")
                        ' Assumes the SetNextValue result has a table with a row; if not, the
                        ' lookup throws and the error is rethrown.
                        If (dsSNextVal.Tables(0).Rows(0)("Changed") <> "0") Then
                            NewValue = dsSNextVal.Tables(0).Rows(0)("Value")
                        End If
                        Return NewValue
                    End If
                End If
            End With
        Catch
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Adds a string column named ItmName to the table at index TableRow and sets it in row 0; it
    ''' adds the column on every call, so a second call with the same name throws
    ''' DuplicateNameException, which is rethrown.
    ''' </summary>
    Private Function FnAssignToDS2(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal TableRow As Integer)
        Dim retval As String
        Try
            DSet.Tables(TableRow).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(TableRow).Rows(0).Item(ItmName) = ItmVal.ToString()
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Sets column ItmName of row RowNo in the table at index TableRow, adding the column as a
    ''' string column only when RowNo is 0, so row 0 defines the columns and later rows need them to
    ''' be there already.
    ''' </summary>
    Private Function FnAssignToDS3(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal TableRow As Integer, ByVal RowNo As Integer)
        Dim retval As String
        Try
            ' Writing row 0 of a table whose columns already exist throws DuplicateNameException,
            ' so row 0 must be written only once per table.
            If RowNo = 0 Then
                DSet.Tables(TableRow).Columns.Add(ItmName, System.Type.GetType("System.String"))
            End If
            DSet.Tables(TableRow).Rows(RowNo).Item(ItmName) = ItmVal.ToString()
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Records a failed instrument number and clears blnTxnFlag; numbers pile up comma-separated,
    ''' so after failures for 1001 and then 1002 StrInstrNo reads "1001,1002".
    ''' </summary>
    Private Sub ProcFailedInstrNo(ByVal InstrNo As String)
        ' The first number goes in without a leading comma.
        If StrInstrNo = ("") Then
            StrInstrNo = StrInstrNo + InstrNo
        Else
            StrInstrNo = StrInstrNo + "," + InstrNo
        End If
        blnTxnFlag = False

    End Sub
End Class
End Namespace
