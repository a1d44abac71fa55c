Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW

''' <summary>The framework's rules that every screen's jobs rest on.</summary>
Public Class FrameworkTests
    ''' <summary>
    ''' One DAComCon serves all the tests; the actions are kept apart by opening their own
    ''' connection under a fresh strUnqID.
    ''' </summary>
    Private ReadOnly objDA As New DAComCon
    Private ReadOnly objTDll As New TTDeveloper.StrManip

    ''' <summary>Runs one action on a connection of its own, as a screen does.</summary>
    Private Function InAction(ByVal fnAction As Func(Of String, String)) As String
        ' The GUID makes the ID unique, so actions do not share a connection name.
        Dim strUnqID As String = "FW" & Guid.NewGuid().ToString("N")
        objDA.FuncCreateConnection(strUnqID, New CBS_Config.CBS_Config().GetCnStr())
        Try
            ' The commit runs only when fnAction returns. If it throws, Finally closes the
            ' connection with the transaction still open, and the next test shows that closing
            ' rolls it back.
            objDA.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            Dim strRtn As String = fnAction(strUnqID)
            objDA.FuncCommitTransaction(strUnqID)
            Return strRtn
        Finally
            objDA.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' The first insert (branch 001) is rolled back explicitly. The second (branch 002) is still
    ''' uncommitted when the connection closes, so a count of 0 shows that closing discards it too.
    ''' </summary>
    <Fact>
    Public Sub RollbackUndoesAndCloseRollsBackWhatWasLeftOpen()
        Dim strKey As String = NewKey("K")
        Dim strUnqID As String = "FW" & Guid.NewGuid().ToString("N")
        objDA.FuncCreateConnection(strUnqID, New CBS_Config.CBS_Config().GetCnStr())
        objDA.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
        objDA.FuncExecNonQuery(strUnqID, "INSERT INTO TT_tSequence (Purpose, BrID, NextVal) VALUES (@p0, '001', 1)", strKey)
        objDA.FuncRollbackTransaction(strUnqID)
        objDA.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
        objDA.FuncExecNonQuery(strUnqID, "INSERT INTO TT_tSequence (Purpose, BrID, NextVal) VALUES (@p0, '002', 1)", strKey)
        objDA.FuncCloseConnection(strUnqID)
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM TT_tSequence WHERE Purpose = @p0", strKey))
    End Sub

    <Fact>
    Public Sub SequenceIsTakenOnceAndAStaleValueIsReplaced()
        Dim strPurpose As String = NewKey("S")
        Dim objSeq As New TTSeqCreator.DAComCon_SeqCreator
        ' A new purpose has no TT_tSequence row, so GetNextValue answers an empty table.
        Assert.Equal(0, objTDll.FnXMLToDS(InAction(Function(id) objSeq.GetNextValue(id, strPurpose, "001"))).Tables(0).Rows.Count)
        ' With no row yet, SetNextValue inserts NextVal 5+1 = 6 and answers Changed "0". InAction
        ' commits, so the next read sees 6.
        Dim ds As DataSet = objTDll.FnXMLToDS(InAction(Function(id) objSeq.SetNextValue(id, "5", strPurpose, "", "001")))
        Assert.Equal("0", Cell(ds, "Table", "Changed"))
        Assert.Equal("6", Cell(objTDll.FnXMLToDS(InAction(Function(id) objSeq.GetNextValue(id, strPurpose, "001"))), "Table", "Value"))
        ' The stale "5" is passed again, and the stored 6 is greater. So 6 is taken instead,
        ' Changed is "1", and NextVal becomes 6+1 = 7.
        ds = objTDll.FnXMLToDS(InAction(Function(id) objSeq.SetNextValue(id, "5", strPurpose, "", "001")))
        Assert.Equal("1", Cell(ds, "Table", "Changed"))
        Assert.Equal("6", Cell(ds, "Table", "Value"))
        Assert.Equal("7", Scalar("SELECT NextVal FROM TT_tSequence WHERE Purpose = @p0", strPurpose))
    End Sub

    <Fact>
    Public Sub QueuedChangeUnderAnotherBranchAnswersSix()
        Dim objUna As New TTUnAuthorized.TTUnAuthorized
        Dim strKey As String = NewKey("K")
        ' The change is queued under branch 001. A fetch from 002 finds the menu and key but not
        ' the branch, so it gives "6". Another menu finds nothing, so "0". The update from 002
        ' matches no row, so "0".
        InAction(Function(id) objUna.FnInsertUnAuth(id, "MNU01", strKey, "001", "", "U1", "2026-12-15", "<X/>")(0))
        Assert.Equal("6", InAction(Function(id) objUna.FnFetchFrmUnAuth(id, "MNU01", strKey, "002")(0)))
        Assert.Equal("0", InAction(Function(id) objUna.FnFetchFrmUnAuth(id, "MNU02", strKey, "001")(0)))
        Assert.Equal("0", InAction(Function(id) objUna.FnUpdateUnAuth(id, "MNU01", strKey, "002", "", "<Y/>", "U2", "2026-12-15")(0)))
    End Sub

    <Fact>
    Public Sub ScreenXmlKeepsEventsTablesAndMessagesOnTheRoundTrip()
        Dim objMsg As New TTXMLMessage.clsXMLMessage
        Dim objGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
        Dim ColnEntVar() As Collection = Nothing
        Dim ds As New DataSet
        Dim strErr As String = ""
        ' "U&amp;1" is unescaped to "U&1" on reading and escaped again by FuncSetXMLString, so it
        ' survives the trip. Event names are matched whatever their case (EVBRID, evUsrId).
        objMsg.FuncGetXMLString(Req("N", "U&amp;1", "<T><A>1</A></T><E><B>x</B></E>"), ColnEntVar, ds, strErr)
        Assert.Equal("001", objGen.FnRtnEntColValue(ColnEntVar, "EVBRID"))
        ' Table E is emptied but kept. FnDSToXML writes the schema, so E comes back with no rows
        ' rather than missing.
        ds.Tables("E").Rows.Clear()
        strErr = objMsg.FuncAppendMessage(strErr, "V002", "VALIDATION", clsXMLMessageFill("Date"))
        ' FuncAppendMessage escapes the text, and strBack is the raw ERRMSG XML, hence the check
        ' for "a &lt; b".
        strErr = objMsg.FuncAppendMessage(strErr, "P001", "PROCESS", "a < b")
        Dim strXml As String = objMsg.FuncSetXMLString(ColnEntVar, ds, strErr)

        Dim dsBack As New DataSet
        Dim strBack As String = ""
        objMsg.FuncGetXMLString(strXml, ColnEntVar, dsBack, strBack)
        Assert.Equal("U&1", objGen.FnRtnEntColValue(ColnEntVar, "evUsrId"))
        Assert.Equal("1", Cell(dsBack, "T", "A"))
        Assert.Equal(0, dsBack.Tables("E").Rows.Count)
        Assert.Contains("Date", strBack)
        Assert.Contains("ID=""P001""", strBack)
        Assert.Contains("a &lt; b", strBack)
    End Sub

    ''' <summary>
    ''' Fills {0} of message V002 from the resource file; a code missing there comes back as the
    ''' code itself.
    ''' </summary>
    Private Function clsXMLMessageFill(ByVal strParam As String) As String
        Return TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strParam, objTDll.FNReadResource("V002", "en-US", "MSG"))
    End Function

    <Fact>
    Public Sub BusinessRulesOfTheMenuAndModeDecide()
        Dim strMnu As String = NewKey("M")
        ' One rule applies in every mode (Mode '') to T.A with REQ; the other applies only in mode
        ' NC, to T.B with '>' against 10.
        Sql("INSERT INTO BR_tRule (MnuID, Mode, TblName, FldName, Oprtr, Val, MsgID) VALUES (@p0, '', 'T', 'A', 'REQ', '', 'V002'), (@p0, 'NC', 'T', 'B', '>', '10', 'V002')", strMnu)
        Dim objBR As New WELNONO.BRValidation.ClsBRValidation
        Assert.Equal("-1", InAction(Function(id) objBR.FnBrValidation(strMnu, "<X><T><A>1</A><B>11</B></T></X>", "NC", id, "en-US")(0)))
        ' The test expects the NC rule to be ignored in mode MC, so B = 9 passes.
        Assert.Equal("-1", InAction(Function(id) objBR.FnBrValidation(strMnu, "<X><T><A>1</A><B>9</B></T></X>", "MC", id, "en-US")(0)))
        ' With A empty and B = 9 under NC, the test expects both rules to fail: the answer starts
        ' with "0" and holds two MSG elements.
        Dim strMsg As String = InAction(Function(id) String.Join("|", objBR.FnBrValidation(strMnu, "<X><T><A></A><B>9</B></T></X>", "NC", id, "en-US")))
        Assert.StartsWith("0|", strMsg)
        Assert.Equal(2, Split(strMsg, "<MSG ").Length - 1)
    End Sub

    <Fact>
    Public Sub ListItemsComeInTheirOrder()
        Dim strPurpose As String = NewKey("L")
        ' The rows are inserted against their SeqOrder, so the first row being A shows the list
        ' follows SeqOrder, not insertion order.
        Sql("INSERT INTO TT_tListItem (Purpose, ItemID, ItemDesc, SeqOrder) VALUES (@p0, 'B', 'Second', 2), (@p0, 'A', 'First', 1)", strPurpose)
        Dim ColnDescs As New Collection
        Dim ds As DataSet = New WELNONO.DAL_WELNONO.clsWELNONO().FnRtnListItem("", strPurpose, Nothing, ColnDescs)
        Assert.Equal("A", ds.Tables(0).Rows(0)("ItemID").ToString())
        ' Collection is 1-based, so item 2 is the second description in order.
        Assert.Equal("Second", ColnDescs(2).ToString())
    End Sub
End Class
