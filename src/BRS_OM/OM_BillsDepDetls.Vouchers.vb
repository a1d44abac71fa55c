' Builds the rows of a TransactionDetails journal table inside a caller-supplied DataSet. The data
' comes from ledger DataSets the class already holds (dsxml, dsOppxml, dsComm, dsOBChrg), plus the
' shared strInputDate and charge amounts. FnGetFASXml has to run first, because it is the only
' builder that adds the table, and its first row is what makes FnAssignToDS3 create the 15 string
' columns; the other builders only append rows. Each builder writes cells through FnAssignToDS3
' against table index 0, so TransactionDetails must be the first table in the DataSet. An
' exception inside a builder goes to ProcFailedInstrNo, which records the instrument number and
' clears blnTxnFlag, and the builder then returns False.
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.DAL_WELNONO
Imports WELNONO.BL_WELNONO
Imports WELNONOFRW.FRW.TTSeqCreator

Namespace BRS_OM
Partial Public Class OM_BillsDepDetls

#Region "Private Variables"

#End Region

#Region "Process Functions"

    ''' <summary>
    ''' Writes one journal row per DetailLdgr row of dsxml. Branch, product, account and currency
    ''' come from the single HeaderLdgr row, while GL head, debit/credit side and amount come from
    ''' the detail row. The table is added only when i = 0, so dsfas must not already hold a
    ''' TransactionDetails table, and if the loop has no rows to process no table is added at all.
    ''' </summary>
    Private Function FnGetFASXml(ByRef dsfas As DataSet) As Boolean

        Dim ColCollection As DataColumnCollection
        Dim objrow As DataRow
        Dim rows As Integer
        Dim j As Integer
        Try

            ' A negative dblPreClose holds back the last detail row for FnGetPreCloseFASXml.
            ' Example: with 3 detail rows and dblPreClose = -5, rows = 1, so i runs 0..1 and row 2
            ' is left; with dblPreClose >= 0, rows = 2 and all three rows are written.
            If dblPreClose < 0 Then
                rows = dsxml.Tables("DetailLdgr").Rows.Count - 2
            Else
                rows = dsxml.Tables("DetailLdgr").Rows.Count - 1
            End If
            For i As Integer = 0 To rows
                If i = 0 Then
                    dsfas.Tables.Add("TransactionDetails")
                End If
                ' j is the index of the row about to be added. It is 0 only on the first pass, and
                ' that is what makes FnAssignToDS3 create the columns.
                j = dsfas.Tables("TransactionDetails").Rows.Count
                objrow = dsfas.Tables("TransactionDetails").NewRow
                dsfas.Tables("TransactionDetails").Rows.Add(objrow)
                ColCollection = dsfas.Tables("TransactionDetails").Columns
                ' Cells go to Tables(0) by index, which is the table just added by name only when
                ' dsfas held no tables before.
                FnAssignToDS3(dsfas, "OprtngBrID", dsxml.Tables("HeaderLdgr").Rows(0).Item("BrID"), 0, j)
                FnAssignToDS3(dsfas, "VchType", "JV", 0, j)
                FnAssignToDS3(dsfas, "VchNo", "", 0, j)
                FnAssignToDS3(dsfas, "PrdID", dsxml.Tables("HeaderLdgr").Rows(0).Item("PrdID"), 0, j)
                FnAssignToDS3(dsfas, "GLHeadID", dsxml.Tables("DetailLdgr").Rows(i).Item("OptnID"), 0, j)
                FnAssignToDS3(dsfas, "AcctID", dsxml.Tables("HeaderLdgr").Rows(0).Item("AcctID"), 0, j)
                FnAssignToDS3(dsfas, "AcctBrID", dsxml.Tables("HeaderLdgr").Rows(0).Item("BrID"), 0, j)
                FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, j)
                FnAssignToDS3(dsfas, "AvalDt", "", 0, j)
                FnAssignToDS3(dsfas, "TxnType", dsxml.Tables("DetailLdgr").Rows(i).Item("TxnType"), 0, j)
                ' Only a TxnType equal to "D" goes to the debit side; any other value is written
                ' as a credit, and the opposite side is set to "0".
                If dsxml.Tables("DetailLdgr").Rows(i).Item("TxnType") = "D" Then
                    FnAssignToDS3(dsfas, "DrAmt", dsxml.Tables("DetailLdgr").Rows(i).Item("Amount"), 0, j)
                    FnAssignToDS3(dsfas, "CrAmt", "0", 0, j)
                Else
                    FnAssignToDS3(dsfas, "DrAmt", "0", 0, j)
                    FnAssignToDS3(dsfas, "CrAmt", dsxml.Tables("DetailLdgr").Rows(i).Item("Amount"), 0, j)
                End If
                FnAssignToDS3(dsfas, "CyID", dsxml.Tables("HeaderLdgr").Rows(0).Item("CyFK"), 0, j)
                FnAssignToDS3(dsfas, "Narration", "", 0, j)
                ' The last detail row is tagged "INT" instead of the header's Ldgr when a
                ' commission charge is set. For example, with 3 detail rows and dblCommChrg = 10,
                ' only i = 2 is tagged. When a negative dblPreClose has shortened the loop, i
                ' never reaches that index and no row gets "INT".
                If dblCommChrg > 0 And i = dsxml.Tables("DetailLdgr").Rows.Count - 1 Then
                    FnAssignToDS3(dsfas, "InitFrom", "INT", 0, j)
                Else
                    FnAssignToDS3(dsfas, "InitFrom", dsxml.Tables("HeaderLdgr").Rows(0).Item("Ldgr"), 0, j)
                End If
                ColCollection = Nothing
                j = j + 1
            Next i
            Return True
        Catch ex As Exception
            ' Any failure, including a missing table or a DBNull cell that cannot become a String,
            ' lands here. Rows already added stay in dsfas.
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Appends the single held-back row. GL head and debit/credit side come from the last
    ''' DetailLdgr row, but the amount is dblPreClose rather than that row's Amount. It relies on
    ''' FnGetFASXml having created TransactionDetails; otherwise the lookup by name finds no table
    ''' and the exception path returns False.
    ''' </summary>
    Private Function FnGetPreCloseFASXml(ByRef dsfas As DataSet) As Boolean

        Dim ColCollection As DataColumnCollection
        Dim objrow As DataRow
        Dim rows As Integer
        Dim j As Integer
        Try

            j = dsfas.Tables("TransactionDetails").Rows.Count
            ' rows is the last index of DetailLdgr, which is the row FnGetFASXml skipped when
            ' dblPreClose < 0.
            rows = dsxml.Tables("DetailLdgr").Rows.Count - 1
            objrow = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(objrow)
            ColCollection = dsfas.Tables("TransactionDetails").Columns
            FnAssignToDS3(dsfas, "OprtngBrID", dsxml.Tables("HeaderLdgr").Rows(0).Item("BrID"), 0, j)
            FnAssignToDS3(dsfas, "VchType", "JV", 0, j)
            FnAssignToDS3(dsfas, "VchNo", "", 0, j)
            FnAssignToDS3(dsfas, "PrdID", dsxml.Tables("HeaderLdgr").Rows(0).Item("PrdID"), 0, j)
            FnAssignToDS3(dsfas, "GLHeadID", dsxml.Tables("DetailLdgr").Rows(rows).Item("OptnID"), 0, j)
            FnAssignToDS3(dsfas, "AcctID", dsxml.Tables("HeaderLdgr").Rows(0).Item("AcctID"), 0, j)
            FnAssignToDS3(dsfas, "AcctBrID", dsxml.Tables("HeaderLdgr").Rows(0).Item("BrID"), 0, j)
            FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, j)
            FnAssignToDS3(dsfas, "AvalDt", "", 0, j)
            FnAssignToDS3(dsfas, "TxnType", dsxml.Tables("DetailLdgr").Rows(rows).Item("TxnType"), 0, j)
            ' dblPreClose is written as it stands. For example, -5 on a "D" row gives DrAmt "-5"
            ' and CrAmt "0".
            If dsxml.Tables("DetailLdgr").Rows(rows).Item("TxnType") = "D" Then
                FnAssignToDS3(dsfas, "DrAmt", dblPreClose, 0, j)
                FnAssignToDS3(dsfas, "CrAmt", "0", 0, j)
            Else
                FnAssignToDS3(dsfas, "DrAmt", "0", 0, j)
                FnAssignToDS3(dsfas, "CrAmt", dblPreClose, 0, j)
            End If
            FnAssignToDS3(dsfas, "CyID", dsxml.Tables("HeaderLdgr").Rows(0).Item("CyFK"), 0, j)
            FnAssignToDS3(dsfas, "Narration", "", 0, j)
            FnAssignToDS3(dsfas, "InitFrom", dsxml.Tables("HeaderLdgr").Rows(0).Item("Ldgr"), 0, j)
            ColCollection = Nothing
            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Appends one row for the opposite ledger from dsOppxml, using only its HeaderLdgr row and the
    ''' first DetailLdgr row. The cell mapping matches FnGetFASXml, but the row is added to a table
    ''' that must already exist.
    ''' </summary>
    Private Function FnGetFASOppXml(ByRef dsfas As DataSet) As Boolean

        Dim ColCollection As DataColumnCollection
        Dim objrow As DataRow
        Dim j As Integer
        Try
            j = dsfas.Tables("TransactionDetails").Rows.Count

            objrow = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(objrow)
            ColCollection = dsfas.Tables("TransactionDetails").Columns

            FnAssignToDS3(dsfas, "OprtngBrID", dsOppxml.Tables("HeaderLdgr").Rows(0).Item("BrID"), 0, j)
            FnAssignToDS3(dsfas, "VchType", "JV", 0, j)
            FnAssignToDS3(dsfas, "VchNo", "", 0, j)
            FnAssignToDS3(dsfas, "PrdID", dsOppxml.Tables("HeaderLdgr").Rows(0).Item("PrdID"), 0, j)
            FnAssignToDS3(dsfas, "GLHeadID", dsOppxml.Tables("DetailLdgr").Rows(0).Item("OptnID"), 0, j)
            FnAssignToDS3(dsfas, "AcctID", dsOppxml.Tables("HeaderLdgr").Rows(0).Item("AcctID"), 0, j)
            FnAssignToDS3(dsfas, "AcctBrID", dsOppxml.Tables("HeaderLdgr").Rows(0).Item("BrID"), 0, j)
            FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, j)
            FnAssignToDS3(dsfas, "AvalDt", "", 0, j)
            FnAssignToDS3(dsfas, "TxnType", dsOppxml.Tables("DetailLdgr").Rows(0).Item("TxnType"), 0, j)
            If dsOppxml.Tables("DetailLdgr").Rows(0).Item("TxnType") = "D" Then
                FnAssignToDS3(dsfas, "DrAmt", dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount"), 0, j)
                FnAssignToDS3(dsfas, "CrAmt", "0", 0, j)
            Else
                FnAssignToDS3(dsfas, "DrAmt", "0", 0, j)
                FnAssignToDS3(dsfas, "CrAmt", dsOppxml.Tables("DetailLdgr").Rows(0).Item("Amount"), 0, j)
            End If
            FnAssignToDS3(dsfas, "CyID", dsOppxml.Tables("HeaderLdgr").Rows(0).Item("CyFK"), 0, j)
            ' Narration is a single space here, where the dsxml builders write an empty string.
            FnAssignToDS3(dsfas, "Narration", " ", 0, j)
            FnAssignToDS3(dsfas, "InitFrom", dsOppxml.Tables("HeaderLdgr").Rows(0).Item("Ldgr"), 0, j)
            ColCollection = Nothing
            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try


    End Function

    ' Temp Add
    Private Function FnFormCommRecpt(ByRef dsfas As DataSet) As Boolean

        ' Appends two commission rows, one from each of the first two rows of dsComm.Tables(2), so
        ' that table must hold at least two rows. Unlike the ledger builders, voucher type,
        ' number, GL head, account, narration and InitFrom are copied from those rows, and only
        ' the amount comes from dblCommChrg.
        Dim ColCollection As DataColumnCollection
        Dim objrow, obj1 As DataRow
        Dim j As Integer
        Try
            ' The row count is read from Tables(0) rather than by name, which matches
            ' TransactionDetails only while it is the first table.
            j = dsfas.Tables(0).Rows.Count
            obj1 = dsComm.Tables(2).Rows(0)
            objrow = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(objrow)
            ColCollection = dsfas.Tables("TransactionDetails").Columns
            FnAssignToDS3(dsfas, "OprtngBrID", obj1.Item("BrID"), 0, j)
            FnAssignToDS3(dsfas, "VchType", obj1.Item("VchType"), 0, j)
            FnAssignToDS3(dsfas, "VchNo", obj1.Item("VchNo"), 0, j)
            FnAssignToDS3(dsfas, "PrdID", obj1.Item("PrdID"), 0, j)
            FnAssignToDS3(dsfas, "GLHeadID", obj1.Item("GLHeadID"), 0, j)
            FnAssignToDS3(dsfas, "AcctID", obj1.Item("AcctID"), 0, j)
            FnAssignToDS3(dsfas, "AcctBrID", obj1.Item("AcctBrID"), 0, j)
            FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, j)
            FnAssignToDS3(dsfas, "AvalDt", "", 0, j)
            FnAssignToDS3(dsfas, "TxnType", obj1.Item("TxnType"), 0, j)
            ' The test here is on "C": a TxnType of "C" is a credit and anything else is a debit.
            ' This reverses the "D" test in the ledger builders, so a blank TxnType becomes a
            ' debit here but a credit there.
            If obj1.Item("TxnType") = "C" Then
                FnAssignToDS3(dsfas, "DrAmt", "0", 0, j)
                FnAssignToDS3(dsfas, "CrAmt", dblCommChrg, 0, j)
            Else
                FnAssignToDS3(dsfas, "DrAmt", dblCommChrg, 0, j)
                FnAssignToDS3(dsfas, "CrAmt", "0", 0, j)
            End If
            FnAssignToDS3(dsfas, "CyID", obj1.Item("CyID"), 0, j)
            FnAssignToDS3(dsfas, "Narration", obj1.Item("Narration"), 0, j)
            FnAssignToDS3(dsfas, "InitFrom", obj1.Item("InitFrom"), 0, j)
            ColCollection = Nothing
            ' The count is taken again after the first append, so the second row gets the next
            ' index.
            j = dsfas.Tables(0).Rows.Count
            objrow = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(objrow)
            ColCollection = dsfas.Tables("TransactionDetails").Columns
            obj1 = dsComm.Tables(2).Rows(1)
            FnAssignToDS3(dsfas, "OprtngBrID", obj1.Item("BrID"), 0, j)
            FnAssignToDS3(dsfas, "VchType", obj1.Item("VchType"), 0, j)
            FnAssignToDS3(dsfas, "VchNo", obj1.Item("VchNo"), 0, j)
            FnAssignToDS3(dsfas, "PrdID", obj1.Item("PrdID"), 0, j)
            FnAssignToDS3(dsfas, "GLHeadID", obj1.Item("GLHeadID"), 0, j)
            FnAssignToDS3(dsfas, "AcctID", obj1.Item("AcctID"), 0, j)
            FnAssignToDS3(dsfas, "AcctBrID", obj1.Item("AcctBrID"), 0, j)
            FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, j)
            FnAssignToDS3(dsfas, "AvalDt", "", 0, j)
            FnAssignToDS3(dsfas, "TxnType", obj1.Item("TxnType"), 0, j)
            If obj1.Item("TxnType") = "C" Then
                FnAssignToDS3(dsfas, "DrAmt", "0", 0, j)
                FnAssignToDS3(dsfas, "CrAmt", dblCommChrg, 0, j)
            Else
                FnAssignToDS3(dsfas, "DrAmt", dblCommChrg, 0, j)
                FnAssignToDS3(dsfas, "CrAmt", "0", 0, j)
            End If
            FnAssignToDS3(dsfas, "CyID", obj1.Item("CyID"), 0, j)
            FnAssignToDS3(dsfas, "Narration", obj1.Item("Narration"), 0, j)
            FnAssignToDS3(dsfas, "InitFrom", obj1.Item("InitFrom"), 0, j)
            ColCollection = Nothing
            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Follows the same two-row pattern as FnFormCommRecpt, reading rows 0 and 1 of
    ''' dsOBChrg.Tables(2) and writing dblOBChrg as the amount on each row.
    ''' </summary>
    Private Function FnFormOBRecpt(ByRef dsfas As DataSet) As Boolean

        Dim ColCollection As DataColumnCollection
        Dim objrow, obj1 As DataRow
        Dim j As Integer
        Try
            j = dsfas.Tables(0).Rows.Count
            objrow = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(objrow)
            ColCollection = dsfas.Tables("TransactionDetails").Columns
            obj1 = dsOBChrg.Tables(2).Rows(0)
            FnAssignToDS3(dsfas, "OprtngBrID", obj1.Item("BrID"), 0, j)
            FnAssignToDS3(dsfas, "VchType", obj1.Item("VchType"), 0, j)
            FnAssignToDS3(dsfas, "VchNo", obj1.Item("VchNo"), 0, j)
            FnAssignToDS3(dsfas, "PrdID", obj1.Item("PrdID"), 0, j)
            FnAssignToDS3(dsfas, "GLHeadID", obj1.Item("GLHeadID"), 0, j)
            FnAssignToDS3(dsfas, "AcctID", obj1.Item("AcctID"), 0, j)
            FnAssignToDS3(dsfas, "AcctBrID", obj1.Item("AcctBrID"), 0, j)
            FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, j)
            FnAssignToDS3(dsfas, "AvalDt", "", 0, j)
            FnAssignToDS3(dsfas, "TxnType", obj1.Item("TxnType"), 0, j)
            If obj1.Item("TxnType") = "C" Then
                FnAssignToDS3(dsfas, "DrAmt", "0", 0, j)
                FnAssignToDS3(dsfas, "CrAmt", dblOBChrg, 0, j)
            Else
                FnAssignToDS3(dsfas, "DrAmt", dblOBChrg, 0, j)
                FnAssignToDS3(dsfas, "CrAmt", "0", 0, j)
            End If
            FnAssignToDS3(dsfas, "CyID", obj1.Item("CyID"), 0, j)
            FnAssignToDS3(dsfas, "Narration", obj1.Item("Narration"), 0, j)
            FnAssignToDS3(dsfas, "InitFrom", obj1.Item("InitFrom"), 0, j)
            ColCollection = Nothing
            j = dsfas.Tables(0).Rows.Count
            objrow = dsfas.Tables("TransactionDetails").NewRow
            dsfas.Tables("TransactionDetails").Rows.Add(objrow)
            ColCollection = dsfas.Tables("TransactionDetails").Columns
            ' The second row's source fields come from row 1, while its amount is still dblOBChrg.
            obj1 = dsOBChrg.Tables(2).Rows(1)
            FnAssignToDS3(dsfas, "OprtngBrID", obj1.Item("BrID"), 0, j)
            FnAssignToDS3(dsfas, "VchType", obj1.Item("VchType"), 0, j)
            FnAssignToDS3(dsfas, "VchNo", obj1.Item("VchNo"), 0, j)
            FnAssignToDS3(dsfas, "PrdID", obj1.Item("PrdID"), 0, j)
            FnAssignToDS3(dsfas, "GLHeadID", obj1.Item("GLHeadID"), 0, j)
            FnAssignToDS3(dsfas, "AcctID", obj1.Item("AcctID"), 0, j)
            FnAssignToDS3(dsfas, "AcctBrID", obj1.Item("AcctBrID"), 0, j)
            FnAssignToDS3(dsfas, "ValDt", strInputDate, 0, j)
            FnAssignToDS3(dsfas, "AvalDt", "", 0, j)
            FnAssignToDS3(dsfas, "TxnType", obj1.Item("TxnType"), 0, j)
            If obj1.Item("TxnType") = "C" Then
                FnAssignToDS3(dsfas, "DrAmt", "0", 0, j)
                FnAssignToDS3(dsfas, "CrAmt", dblOBChrg, 0, j)
            Else
                FnAssignToDS3(dsfas, "DrAmt", dblOBChrg, 0, j)
                FnAssignToDS3(dsfas, "CrAmt", "0", 0, j)
            End If
            FnAssignToDS3(dsfas, "CyID", obj1.Item("CyID"), 0, j)
            FnAssignToDS3(dsfas, "Narration", obj1.Item("Narration"), 0, j)
            FnAssignToDS3(dsfas, "InitFrom", obj1.Item("InitFrom"), 0, j)
            ColCollection = Nothing
            Return True
        Catch ex As Exception
            ProcFailedInstrNo(InstrNo)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Gets a transaction ID for strUnqID and strPurp at the operating branch and business date,
    ''' then passes the returned value to FuncSetTxnID. strTxnID changes only when both calls return
    ''' "-1" in the first array element, and it then takes the second element of the set call's
    ''' result; otherwise the caller's value stays. No return type or value is declared, so the
    ''' function's result is Nothing.
    ''' </summary>
    Private Function FnRtnTxnID(ByRef strTxnID As String, ByVal strUnqID As String, ByVal strPurp As String)
        Try
            StrRet = objBnkSys.FuncGetTxnID(strUnqID, strPurp, StrOprBrId, strBusnDt)
            ' StrRet is a shared field, so after this method it holds the reply of whichever call
            ' ran last.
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
    ''' Reads the next sequence value for strUnqID and strPurpose at branch strBrID, then passes
    ''' that value back to SetNextValue. If the set reply's Changed column is anything but "0", its
    ''' Value replaces the one read. Example: read "41", set reply Changed "1" with Value "42"
    ''' returns "42"; with Changed "0" it returns "41". If the get reply has no table or row, the
    ''' result is Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dsGetVal As New DataSet
            Dim dsSetVal As New DataSet
            With objSeqGen
                ' GetNextValue answers in XML; FnXMLToDS turns it into a DataSet whose first
                ' table's first row carries the number in its Value column.
                dsGetVal = objthedll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If dsGetVal.Tables.Count > 0 AndAlso dsGetVal.Tables(0).Rows.Count > 0 Then
                    Dim StrVal As String = dsGetVal.Tables(0).Rows(0)("Value")
                    dsSetVal = objthedll.FnXMLToDS(.SetNextValue(strUnqID, StrVal, strPurpose, "", strBrID), "")
                    ' The set reply is not checked for tables or rows, so an empty reply raises an
                    ' exception, which is rethrown to the caller.
                    If dsSetVal.Tables(0).Rows(0)("Changed") <> "0" Then
                        StrVal = dsSetVal.Tables(0).Rows(0)("Value")
                    End If
                    Return StrVal
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Adds a String column named ItmName to the table at index TableRow, which is a table index
    ''' despite its name, and writes ItmVal into that table's row 0. A second call with the same
    ''' name throws, because the column already exists.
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
    ''' Writes one cell of row RowNo in table TableRow and creates the column only when RowNo = 0,
    ''' so the first row defines the schema. Later rows must use names added for that first row, and
    ''' the row must already be in the table, which is why each builder adds its row before
    ''' assigning. All five builders write the same 15 names. ItmVal is a String, so a DBNull source
    ''' item fails conversion at the call.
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

    ''' <summary>
    ''' Builds a comma-separated list of failed instrument numbers in StrInstrNo. For example, ""
    ''' plus "101" gives "101", and a later "102" gives "101,102"; a number that fails twice is
    ''' listed twice. Every call leaves blnTxnFlag False, whichever builder failed.
    ''' </summary>
    Private Sub ProcFailedInstrNo(ByVal InstrNo As String) 'Failed Cheque no
        If StrInstrNo = "" Then
            StrInstrNo = StrInstrNo + InstrNo
        Else
            StrInstrNo = StrInstrNo + "," + InstrNo
        End If
        blnTxnFlag = False
    End Sub

#End Region

End Class
End Namespace
