' Builds the rows of a journal-voucher table named "TransactionDetails" inside a caller-supplied
' DataSet, using ledger, commission and charge data held in class fields, and adds helpers for
' transaction IDs and sequence numbers. FnGetFASXml must run first: it creates the table and
' writes one row per "DetailLdgr" entry. The other row builders then append to that table: a
' pre-close row, a row from the opposite ledger, and two-row pairs for the commission and OB
' charges. Every value goes through FnAssignToDS3, which defines the string columns only while row
' 0 is written, so "TransactionDetails" must be table 0 of the DataSet. The row builders catch
' every exception, record the instruction number through ProcFailedInstrNo and return False, while
' the helpers rethrow.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math

Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.DAL_WELNONO

Namespace BRS_OM
    Partial Public Class OM_BillsRecStat_EMP

        ''' <summary>
        ''' Creates "TransactionDetails" in dsfas and writes one voucher row for each "DetailLdgr"
        ''' row of dsxml. Branch, product, account and currency come from header row 0, and GL head,
        ''' side and amount come from the detail row. Returns True on success; rows already added
        ''' stay in dsfas when it fails.
        ''' </summary>
        Private Function FnGetFASXml(ByRef dsfas As DataSet) As Boolean
            Dim Coll As DataColumnCollection, NumCtr As Integer, rRow As DataRow
            Dim NoOfDtlRows As Integer, ChildCtr As Integer
            Try
                ' With a negative dblPreClose the last detail row is left out here, because
                ' FnGetPreCloseFASXml writes it with dblPreClose as the amount. For example, with
                ' 3 detail rows the loop runs 0 to 1 when dblPreClose is -5, and 0 to 2 otherwise.
                If dblPreClose < 0 Then
                    NoOfDtlRows = dsxml.Tables("DetailLdgr").Rows.Count - 2
                Else
                    NoOfDtlRows = dsxml.Tables("DetailLdgr").Rows.Count - 1
                End If

                ' With no detail rows and a non-negative dblPreClose, NoOfDtlRows is -1, so the
                ' loop never runs, no table is created, and the function still returns True.
                For ChildCtr = 0 To NoOfDtlRows
                    ' The table is added only on the first pass. If dsfas already holds a table of
                    ' this name, the Add throws and the call counts as failed.
                    If ChildCtr = 0 Then dsfas.Tables.Add("TransactionDetails")
                    ' The row count taken before the Add is the index of the new row, so it is 0
                    ' on the first pass, which is when FnAssignToDS3 creates the columns.
                    NumCtr = dsfas.Tables("TransactionDetails").Rows.Count
                    rRow = dsfas.Tables("TransactionDetails").NewRow
                    dsfas.Tables("TransactionDetails").Rows.Add(rRow)
                    Coll = dsfas.Tables("TransactionDetails").Columns

                    With Coll
                        ' Column order in the table follows the order of these calls on row 0, and
                        ' every column is typed as String.
                        FnAssignToDS3(dsfas, "OprtngBrID", dsxml.Tables("HeaderLdgr").Rows(0)("BrID"), 0, NumCtr)
                        FnAssignToDS3(dsfas, "VchType", "JV", 0, NumCtr)
                        FnAssignToDS3(dsfas, "VchNo", "", 0, NumCtr)
                        FnAssignToDS3(dsfas, "PrdID", dsxml.Tables("HeaderLdgr").Rows(0)("PrdID"), 0, NumCtr)
                        FnAssignToDS3(dsfas, "GLHeadID", dsxml.Tables("DetailLdgr").Rows(ChildCtr)("OptnID"), 0, NumCtr)
                        FnAssignToDS3(dsfas, "AcctID", dsxml.Tables("HeaderLdgr").Rows(0)("AcctID"), 0, NumCtr)
                        FnAssignToDS3(dsfas, "AcctBrID", dsxml.Tables("HeaderLdgr").Rows(0)("BrID"), 0, NumCtr)
                        FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, NumCtr)
                        FnAssignToDS3(dsfas, "AvalDt", "", 0, NumCtr)
                        FnAssignToDS3(dsfas, "TxnType", dsxml.Tables("DetailLdgr").Rows(ChildCtr)("TxnType"), 0, NumCtr)
                        ' Only "D" writes the amount to DrAmt; any other TxnType value puts it in
                        ' CrAmt, and the opposite side gets "0".
                        If dsxml.Tables("DetailLdgr").Rows(ChildCtr)("TxnType") = "D" Then
                            FnAssignToDS3(dsfas, "DrAmt", dsxml.Tables("DetailLdgr").Rows(ChildCtr)("Amount"), 0, NumCtr)
                            FnAssignToDS3(dsfas, "CrAmt", "0", 0, NumCtr)
                        Else
                            FnAssignToDS3(dsfas, "DrAmt", "0", 0, NumCtr)
                            FnAssignToDS3(dsfas, "CrAmt", dsxml.Tables("DetailLdgr").Rows(ChildCtr)("Amount"), 0, NumCtr)
                        End If
                        FnAssignToDS3(dsfas, "CyID", dsxml.Tables("HeaderLdgr").Rows(0)("CyFK"), 0, NumCtr)
                        FnAssignToDS3(dsfas, "Narration", "", 0, NumCtr)
                        ' When a commission charge exists, the last detail row is tagged "INT"
                        ' instead of the header ledger. With a negative dblPreClose that row is
                        ' never reached, so every row gets the header ledger.
                        If dblCommChrg > 0 And ChildCtr = dsxml.Tables("DetailLdgr").Rows.Count - 1 Then
                            FnAssignToDS3(dsfas, "InitFrom", "INT", 0, NumCtr)
                        Else
                            FnAssignToDS3(dsfas, "InitFrom", dsxml.Tables("HeaderLdgr").Rows(0)("Ldgr"), 0, NumCtr)
                        End If

                    End With
                    NumCtr = NumCtr + 1
                Next

                Return True
            Catch ex As Exception
                ' Failure adds InstrNo to the failed list and clears blnTxnFlag instead of
                ' throwing, so callers must check the Boolean result.
                ProcFailedInstrNo(InstrNo)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Appends one row built from the last "DetailLdgr" row, but with dblPreClose in place of
        ''' its Amount. This is the row that FnGetFASXml leaves out when dblPreClose is negative.
        ''' </summary>
        Private Function FnGetPreCloseFASXml(ByRef dsfas As DataSet) As Boolean
            Dim Coll As DataColumnCollection, NumCtr As Integer, rRow As DataRow
            Dim NoOfDtlRows As Integer
            Try
                ' The table must already exist and hold at least one row. With a row count of 0,
                ' FnAssignToDS3 would try to add columns that already exist.
                NumCtr = dsfas.Tables("TransactionDetails").Rows.Count
                NoOfDtlRows = dsxml.Tables("DetailLdgr").Rows.Count - 1

                rRow = dsfas.Tables("TransactionDetails").NewRow
                dsfas.Tables("TransactionDetails").Rows.Add(rRow)
                Coll = dsfas.Tables("TransactionDetails").Columns

                With Coll
                    FnAssignToDS3(dsfas, "OprtngBrID", dsxml.Tables("HeaderLdgr").Rows(0)("BrID"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "VchType", "JV", 0, NumCtr)
                    FnAssignToDS3(dsfas, "VchNo", "", 0, NumCtr)
                    FnAssignToDS3(dsfas, "PrdID", dsxml.Tables("HeaderLdgr").Rows(0)("PrdID"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "GLHeadID", dsxml.Tables("DetailLdgr").Rows(NoOfDtlRows)("OptnID"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "AcctID", dsxml.Tables("HeaderLdgr").Rows(0)("AcctID"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "AcctBrID", dsxml.Tables("HeaderLdgr").Rows(0)("BrID"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, NumCtr)
                    FnAssignToDS3(dsfas, "AvalDt", "", 0, NumCtr)
                    FnAssignToDS3(dsfas, "TxnType", dsxml.Tables("DetailLdgr").Rows(NoOfDtlRows)("TxnType"), 0, NumCtr)
                    ' The side is chosen by the detail row's TxnType as in FnGetFASXml, but the
                    ' amount written is dblPreClose itself, including its sign.
                    If dsxml.Tables("DetailLdgr").Rows(NoOfDtlRows)("TxnType") = "D" Then
                        FnAssignToDS3(dsfas, "DrAmt", dblPreClose, 0, NumCtr)
                        FnAssignToDS3(dsfas, "CrAmt", "0", 0, NumCtr)
                    Else
                        FnAssignToDS3(dsfas, "DrAmt", "0", 0, NumCtr)
                        FnAssignToDS3(dsfas, "CrAmt", dblPreClose, 0, NumCtr)
                    End If
                    FnAssignToDS3(dsfas, "CyID", dsxml.Tables("HeaderLdgr").Rows(0)("CyFK"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "Narration", "", 0, NumCtr)
                    FnAssignToDS3(dsfas, "InitFrom", dsxml.Tables("HeaderLdgr").Rows(0)("Ldgr"), 0, NumCtr)
                End With
                Return True
            Catch ex As Exception
                ProcFailedInstrNo(InstrNo)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Appends one row taken from header row 0 and detail row 0 of dsOppxml, the other ledger's
        ''' data. The column layout is the same as the rows from dsxml, and the table must already
        ''' have rows.
        ''' </summary>
        Private Function FnGetFASOppXml(ByRef dsfas As DataSet) As Boolean
            Dim Coll As DataColumnCollection, NumCtr As Integer, rRow As DataRow
            Try
                NumCtr = dsfas.Tables("TransactionDetails").Rows.Count
                rRow = dsfas.Tables("TransactionDetails").NewRow
                dsfas.Tables("TransactionDetails").Rows.Add(rRow)
                Coll = dsfas.Tables("TransactionDetails").Columns
                With Coll
                    FnAssignToDS3(dsfas, "OprtngBrID", dsOppxml.Tables("HeaderLdgr").Rows(0)("BrID"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "VchType", "JV", 0, NumCtr)
                    FnAssignToDS3(dsfas, "VchNo", "", 0, NumCtr)
                    FnAssignToDS3(dsfas, "PrdID", dsOppxml.Tables("HeaderLdgr").Rows(0)("PrdID"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "GLHeadID", dsOppxml.Tables("DetailLdgr").Rows(0)("OptnID"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "AcctID", dsOppxml.Tables("HeaderLdgr").Rows(0)("AcctID"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "AcctBrID", dsOppxml.Tables("HeaderLdgr").Rows(0)("BrID"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, NumCtr)
                    FnAssignToDS3(dsfas, "AvalDt", "", 0, NumCtr)
                    FnAssignToDS3(dsfas, "TxnType", dsOppxml.Tables("DetailLdgr").Rows(0)("TxnType"), 0, NumCtr)
                    ' The same rule as in FnGetFASXml applies: "D" means debit, and any other
                    ' value means credit.
                    If dsOppxml.Tables("DetailLdgr").Rows(0)("TxnType") = "D" Then
                        FnAssignToDS3(dsfas, "DrAmt", dsOppxml.Tables("DetailLdgr").Rows(0)("Amount"), 0, NumCtr)
                        FnAssignToDS3(dsfas, "CrAmt", "0", 0, NumCtr)
                    Else
                        FnAssignToDS3(dsfas, "DrAmt", "0", 0, NumCtr)
                        FnAssignToDS3(dsfas, "CrAmt", dsOppxml.Tables("DetailLdgr").Rows(0)("Amount"), 0, NumCtr)
                    End If
                    FnAssignToDS3(dsfas, "CyID", dsOppxml.Tables("HeaderLdgr").Rows(0)("CyFK"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "Narration", " ", 0, NumCtr)
                    FnAssignToDS3(dsfas, "InitFrom", dsOppxml.Tables("HeaderLdgr").Rows(0)("Ldgr"), 0, NumCtr)
                End With
                Return True
            Catch ex As Exception
                ProcFailedInstrNo(InstrNo)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Appends two rows copied field by field from rows 0 and 1 of table 2 of dsComm. Each row
        ''' takes dblCommChrg as its amount, and voucher type and number come from the source rows
        ''' instead of "JV" and an empty value. dsComm needs at least three tables, and table 2
        ''' needs at least two rows.
        ''' </summary>
        Private Function FnFormCommRecpt(ByRef dsfas As DataSet) As Boolean
            Dim Coll As DataColumnCollection, NumCtr As Integer, rRow As DataRow, rCommRow As DataRow
            Try
                ' Indexes by table 0 and not by name, which matches FnAssignToDS3 writing to table
                ' 0. The count is the index of the row added next.
                NumCtr = dsfas.Tables(0).Rows.Count
                rCommRow = dsComm.Tables(2).Rows(0)
                rRow = dsfas.Tables("TransactionDetails").NewRow
                dsfas.Tables("TransactionDetails").Rows.Add(rRow)
                Coll = dsfas.Tables("TransactionDetails").Columns
                With Coll
                    FnAssignToDS3(dsfas, "OprtngBrID", rCommRow("BrID"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "VchType", rCommRow("VchType"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "VchNo", rCommRow("VchNo"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "PrdID", rCommRow("PrdID"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "GLHeadID", rCommRow("GLHeadID"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "AcctID", rCommRow("AcctID"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "AcctBrID", rCommRow("AcctBrID"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, NumCtr)
                    FnAssignToDS3(dsfas, "AvalDt", "", 0, NumCtr)
                    FnAssignToDS3(dsfas, "TxnType", rCommRow("TxnType"), 0, NumCtr)
                    ' Here the test is for "C": only "C" credits, and any other value debits, the
                    ' reverse of the default used by the ledger builders.
                    If rCommRow("TxnType") = "C" Then
                        FnAssignToDS3(dsfas, "DrAmt", "0", 0, NumCtr)
                        FnAssignToDS3(dsfas, "CrAmt", dblCommChrg, 0, NumCtr)
                    Else
                        FnAssignToDS3(dsfas, "DrAmt", dblCommChrg, 0, NumCtr)
                        FnAssignToDS3(dsfas, "CrAmt", "0", 0, NumCtr)
                    End If
                    FnAssignToDS3(dsfas, "CyID", rCommRow("CyID"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "Narration", rCommRow("Narration"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "InitFrom", rCommRow("InitFrom"), 0, NumCtr)
                End With

                ' Re-read after the first row is added, so the second row lands one index higher.
                ' For example, with 4 rows before the call, the rows go to indexes 4 and 5.
                NumCtr = dsfas.Tables(0).Rows.Count
                rRow = dsfas.Tables("TransactionDetails").NewRow
                dsfas.Tables("TransactionDetails").Rows.Add(rRow)
                Coll = dsfas.Tables("TransactionDetails").Columns

                ' The second source row gives its own GL head and side; the amount is again
                ' dblCommChrg.
                rCommRow = dsComm.Tables(2).Rows(1)

                With Coll
                    FnAssignToDS3(dsfas, "OprtngBrID", rCommRow("BrID"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "VchType", rCommRow("VchType"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "VchNo", rCommRow("VchNo"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "PrdID", rCommRow("PrdID"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "GLHeadID", rCommRow("GLHeadID"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "AcctID", rCommRow("AcctID"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "AcctBrID", rCommRow("AcctBrID"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, NumCtr)
                    FnAssignToDS3(dsfas, "AvalDt", "", 0, NumCtr)
                    FnAssignToDS3(dsfas, "TxnType", rCommRow("TxnType"), 0, NumCtr)
                    If rCommRow("TxnType") = "C" Then
                        FnAssignToDS3(dsfas, "DrAmt", "0", 0, NumCtr)
                        FnAssignToDS3(dsfas, "CrAmt", dblCommChrg, 0, NumCtr)
                    Else
                        FnAssignToDS3(dsfas, "DrAmt", dblCommChrg, 0, NumCtr)
                        FnAssignToDS3(dsfas, "CrAmt", "0", 0, NumCtr)
                    End If
                    FnAssignToDS3(dsfas, "CyID", rCommRow("CyID"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "Narration", rCommRow("Narration"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "InitFrom", rCommRow("InitFrom"), 0, NumCtr)
                End With
                Return True
            Catch ex As Exception
                ProcFailedInstrNo(InstrNo)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Same two-row pattern as FnFormCommRecpt, drawn from rows 0 and 1 of table 2 of dsOBChrg,
        ''' with dblOBChrg as the amount.
        ''' </summary>
        Private Function FnFormOBRecpt(ByRef dsfas As DataSet) As Boolean
            Dim Coll As DataColumnCollection, NumCtr As Integer, rRow As DataRow, rOBRow As DataRow
            Try
                NumCtr = dsfas.Tables(0).Rows.Count
                rRow = dsfas.Tables("TransactionDetails").NewRow
                dsfas.Tables("TransactionDetails").Rows.Add(rRow)
                Coll = dsfas.Tables("TransactionDetails").Columns

                ' The source row is read after the target row is added, so a missing table or row
                ' throws with an empty row already appended.
                rOBRow = dsOBChrg.Tables(2).Rows(0)
                With Coll
                    FnAssignToDS3(dsfas, "OprtngBrID", rOBRow("BrID"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "VchType", rOBRow("VchType"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "VchNo", rOBRow("VchNo"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "PrdID", rOBRow("PrdID"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "GLHeadID", rOBRow("GLHeadID"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "AcctID", rOBRow("AcctID"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "AcctBrID", rOBRow("AcctBrID"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, NumCtr)
                    FnAssignToDS3(dsfas, "AvalDt", "", 0, NumCtr)
                    FnAssignToDS3(dsfas, "TxnType", rOBRow("TxnType"), 0, NumCtr)
                    If rOBRow("TxnType") = "C" Then
                        FnAssignToDS3(dsfas, "DrAmt", "0", 0, NumCtr)
                        FnAssignToDS3(dsfas, "CrAmt", dblOBChrg, 0, NumCtr)
                    Else
                        FnAssignToDS3(dsfas, "DrAmt", dblOBChrg, 0, NumCtr)
                        FnAssignToDS3(dsfas, "CrAmt", "0", 0, NumCtr)
                    End If
                    FnAssignToDS3(dsfas, "CyID", rOBRow("CyID"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "Narration", rOBRow("Narration"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "InitFrom", rOBRow("InitFrom"), 0, NumCtr)
                End With

                NumCtr = dsfas.Tables(0).Rows.Count
                rRow = dsfas.Tables("TransactionDetails").NewRow
                dsfas.Tables("TransactionDetails").Rows.Add(rRow)
                Coll = dsfas.Tables("TransactionDetails").Columns

                rOBRow = dsOBChrg.Tables(2).Rows(1)

                With Coll
                    FnAssignToDS3(dsfas, "OprtngBrID", rOBRow("BrID"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "VchType", rOBRow("VchType"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "VchNo", rOBRow("VchNo"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "PrdID", rOBRow("PrdID"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "GLHeadID", rOBRow("GLHeadID"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "AcctID", rOBRow("AcctID"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "AcctBrID", rOBRow("AcctBrID"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, NumCtr)
                    FnAssignToDS3(dsfas, "AvalDt", "", 0, NumCtr)
                    FnAssignToDS3(dsfas, "TxnType", rOBRow("TxnType"), 0, NumCtr)
                    If rOBRow("TxnType") = "C" Then
                        FnAssignToDS3(dsfas, "DrAmt", "0", 0, NumCtr)
                        FnAssignToDS3(dsfas, "CrAmt", dblOBChrg, 0, NumCtr)
                    Else
                        FnAssignToDS3(dsfas, "DrAmt", dblOBChrg, 0, NumCtr)
                        FnAssignToDS3(dsfas, "CrAmt", "0", 0, NumCtr)
                    End If
                    FnAssignToDS3(dsfas, "CyID", rOBRow("CyID"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "Narration", rOBRow("Narration"), 0, NumCtr)
                    FnAssignToDS3(dsfas, "InitFrom", rOBRow("InitFrom"), 0, NumCtr)
                End With
                Return True
            Catch ex As Exception
                ProcFailedInstrNo(InstrNo)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Writes strTxnID only when both the get call and the follow-up set call return "-1" as
        ''' their first element; otherwise strTxnID keeps its incoming value. Results go through the
        ''' class field StrRet, and no return value is assigned.
        ''' </summary>
        Private Function FnRtnTxnID(ByRef strTxnID As String, ByVal strUnqID As String, ByVal strPurp As String)
            Try
                StrRet = objBnkSys.FuncGetTxnID(strUnqID, strPurp, StrOprBrId, strBusnDt)
                ' The set call receives element 1 of the get result, so the order of the two calls
                ' matters.
                If StrRet(0) = "-1" Then
                    StrRet = objBnkSys.FuncSetTxnID(strUnqID, strPurp, StrOprBrId, StrRet(1), strBusnDt)
                    If StrRet(0) = "-1" Then
                        strTxnID = StrRet(1)
                    End If
                End If
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Fetches the next sequence value for the ID, purpose and branch, then passes that value
        ''' back through SetNextValue. It returns the value from the set call when that call reports
        ''' Changed other than "0", and otherwise the fetched value.
        ''' </summary>
        Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, _
                                        ByVal strBrID As String)
            Dim ds, ds1 As New DataSet
            Dim strValue As String
            Try
                With objSeqGen
                    ds = objthedll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                    ' When the fetched XML yields no table or no row, the function falls through
                    ' and returns Nothing.
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            strValue = ds.Tables(0).Rows(0).Item("Value")
                            ds1 = objthedll.FnXMLToDS(.SetNextValue(strUnqID, strValue, strPurpose, "", strBrID), "")
                            ' The set result is indexed without checks, so an empty result throws,
                            ' and the exception is rethrown to the caller.
                            If ds1.Tables(0).Rows(0).Item("Changed") <> "0" Then
                                strValue = ds1.Tables(0).Rows(0).Item("Value")
                            End If
                            Return strValue
                        End If
                    End If
                End With
            Catch ex As Exception
                Throw
            Finally
            End Try
        End Function

        ''' <summary>
        ''' Adds a String column named ItmName to the table at index TableRow and writes ItmVal into
        ''' row 0. The column is added on every call, so a repeated name throws, and row 0 must
        ''' already exist.
        ''' </summary>
        Private Function FnAssignToDS2(ByRef DSet As DataSet, _
                                    ByVal ItmName As String, ByVal ItmVal As String, ByVal TableRow As Integer)
            Try
                DSet.Tables(TableRow).Columns.Add(ItmName, Type.GetType("System.String"))
                DSet.Tables(TableRow).Rows(0)(ItmName) = ItmVal.ToString
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Writes one field of one row as a string. TableRow is a table index, not a row index, and
        ''' RowNo is the row. Values reach ItmVal through implicit conversion, so a DBNull source
        ''' field fails here and lands in the caller's Catch.
        ''' </summary>
        Private Function FnAssignToDS3(ByRef DSet As DataSet, _
                                                   ByVal ItmName As String, ByVal ItmVal As String, ByVal TableRow As Integer, ByVal RowNo As Integer)
            Try
                ' Columns are created only while row 0 is written. Later rows rely on row 0 having
                ' defined every column, and a name first seen on a later row throws because the
                ' column does not exist.
                If RowNo = 0 Then
                    DSet.Tables(TableRow).Columns.Add(ItmName, Type.GetType("System.String"))
                End If
                ' The target row must already have been added to the table; RowNo past the end
                ' throws.
                DSet.Tables(TableRow).Rows(RowNo)(ItmName) = ItmVal.ToString
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Records a failed instruction by appending it to the comma-separated StrInstrNo list, and
        ''' clears blnTxnFlag so the whole run is marked as failed.
        ''' </summary>
        Private Sub ProcFailedInstrNo(ByVal InstrNo As String)
            ' The first entry goes in without a separator. For example, failures "A1" and then
            ' "B2" give "A1" and then "A1,B2".
            If StrInstrNo = "" Then
                StrInstrNo = StrInstrNo + InstrNo
            Else
                StrInstrNo = StrInstrNo + "," + InstrNo
            End If
            blnTxnFlag = False
        End Sub
    End Class
End Namespace
