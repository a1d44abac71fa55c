' The tests share one database, and test classes run at once meet in its locks (deadlocks): run them one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives a screen as the host does, and reads and writes the test's own rows. Each test uses
''' keys of its own, so tests share the database without meeting.
''' </summary>
Public Module Screen
    Private ReadOnly objDA As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private intSeq As Integer

    Sub New()
        ' Every ledger posting of branch 001 takes its group from sequence IGRP.
        Sql("INSERT IGNORE INTO TT_tSequence (Purpose, BrID, NextVal) VALUES ('IGRP', '001', 1)")
    End Sub

    ''' <summary>A request: the event values with tag, user and branch, and the screen's tables.</summary>
    Public Function Req(ByVal strTag As String, ByVal strUsr As String, ByVal strTables As String, Optional ByVal strMnu As String = "MNU01") As String
        Dim intNo As Integer = Threading.Interlocked.Increment(intSeq)
        Return "<SCREEN><EVENT evScrId=""" & strMnu & """ evMnuId=""" & strMnu & """ evUsrId=""" & strUsr & """ evOprtnTag=""" & strTag & """ evBrId=""001"" evLogDt=""2026-12-15"" evBusnsDt=""2026-12-15"" evDateTime=""" & Now.Ticks & "-" & intNo & """ evUsrBrwLang=""en-US"" /><DETAIL>" & strTables & "</DETAIL></SCREEN>"
    End Function

    ''' <summary>A request as Req makes it, with evLogTime besides (the screens that read it).</summary>
    Public Function ReqLog(ByVal strTag As String, ByVal strUsr As String, ByVal strTables As String, Optional ByVal strMnu As String = "MNU01") As String
        Return Req(strTag, strUsr, strTables, strMnu).Replace(" evLogDt=", " evLogTime=""10:00:" & Threading.Interlocked.Increment(intSeq) & """ evLogDt=")
    End Function

    ''' <summary>A fresh key for a test's rows.</summary>
    Public Function NewKey(ByVal strPrefix As String) As String
        Return strPrefix & Guid.NewGuid().ToString("N").Substring(0, 8).ToUpper()
    End Function

    ''' <summary>Runs SQL on a connection of its own; values bind to @p0, @p1, ...</summary>
    Public Function Sql(ByVal strSql As String, ByVal ParamArray arrParam() As Object) As DataTable
        Dim strID As String = "TEST" & Guid.NewGuid().ToString("N")
        objDA.FuncCreateConnection(strID, New WELNONOFRW.FRW.CBS_Config.CBS_Config().GetCnStr())
        Try
            Return objDA.FuncExecDataset(strID, strSql, arrParam).Tables(0)
        Finally
            objDA.FuncCloseConnection(strID)
        End Try
    End Function

    Public Function Scalar(ByVal strSql As String, ByVal ParamArray arrParam() As Object) As String
        Dim dtRtn As DataTable = Sql(strSql, arrParam)
        Return If(dtRtn.Rows.Count = 0, "", dtRtn.Rows(0)(0))
    End Function

    ''' <summary>The reply's DataSet, events and messages.</summary>
    Public Function Reply(ByVal strXml As String, Optional ByRef ColnEntVar() As Collection = Nothing) As DataSet
        Dim ds As New DataSet
        Dim strMsg As String = ""
        Call New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage().FuncGetXMLString(strXml, ColnEntVar, ds, strMsg)
        Return ds
    End Function

    ''' <summary>Row 0 of a table's column as a string.</summary>
    Public Function Cell(ByVal ds As DataSet, ByVal strTable As String, ByVal strCol As String) As String
        Return CStr(ds.Tables(strTable).Rows(0)(strCol))
    End Function
End Module
