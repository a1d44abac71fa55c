Namespace Global.TTDataAccess.FRW.TTDataAccess
    ''' <summary>
    ''' The connection registry. A screen builds a unique ID for one action and every call made for
    ''' that action passes it: FuncCreateConnection opens a connection under the ID, the transaction
    ''' calls act on it, and every DAL member runs its SQL on that connection and its open
    ''' transaction. The registry is shared by all instances, so a DAL class reaches the connection
    ''' that the screen opened.
    ''' </summary>
    Public Class DAComCon
        Public Enum UdtTransactionLevel
            ReadCommitted = IsolationLevel.ReadCommitted
            levelReadCommitted = IsolationLevel.ReadCommitted
            IsolationLevel_ReadCommitted = IsolationLevel.ReadCommitted
            TRANSACTION_DIRTY_COMMITED_ONLY = IsolationLevel.ReadCommitted
            BeginTran = IsolationLevel.ReadCommitted
            TTBCRU = IsolationLevel.ReadCommitted
            RepeatableRead = IsolationLevel.RepeatableRead
            RepeatRead = IsolationLevel.RepeatableRead
            ReadUncommitted = IsolationLevel.ReadUncommitted
            utl_ReadUnCommitted = IsolationLevel.ReadUncommitted
            CP_READ_UNCOMMITTED = IsolationLevel.ReadUncommitted
            TTReadUncommitted = IsolationLevel.ReadUncommitted
            Serializable = IsolationLevel.Serializable
        End Enum

        Private Shared ReadOnly ColnConn As New Dictionary(Of String, MySqlConnection)
        Private Shared ReadOnly ColnTxn As New Dictionary(Of String, MySqlTransaction)

        ''' <summary>Opens a connection under strUnqID; an ID that is already open keeps its connection. No ID opens none.</summary>
        Public Function FuncCreateConnection(ByVal strUnqID As String, ByVal strConn As String) As Boolean
            If strUnqID Is Nothing Then Return False
            SyncLock ColnConn
                If ColnConn.ContainsKey(strUnqID) Then Return True
                Dim objConn As New MySqlConnection(strConn)
                objConn.Open()
                ColnConn(strUnqID) = objConn
                Return True
            End SyncLock
        End Function

        Public Function FuncBeginTransaction(ByVal strUnqID As String, Optional ByVal udtLevel As UdtTransactionLevel = UdtTransactionLevel.ReadCommitted) As Boolean
            SyncLock ColnConn
                If ColnTxn.ContainsKey(strUnqID) Then Return True
                ColnTxn(strUnqID) = ColnConn(strUnqID).BeginTransaction(CType(udtLevel, IsolationLevel))
                Return True
            End SyncLock
        End Function

        Public Function FuncCommitTransaction(ByVal strUnqID As String) As Boolean
            Dim objTxn As MySqlTransaction = FnTakeTxn(strUnqID)
            If objTxn Is Nothing Then Return False
            objTxn.Commit()
            Return True
        End Function

        Public Function FuncRollbackTransaction(ByVal strUnqID As String) As Boolean
            Dim objTxn As MySqlTransaction = FnTakeTxn(strUnqID)
            If objTxn Is Nothing Then Return False
            objTxn.Rollback()
            Return True
        End Function

        ''' <summary>Closes the connection of strUnqID; a transaction still open is rolled back.</summary>
        Public Function FuncCloseConnection(ByVal strUnqID As String) As Boolean
            If strUnqID Is Nothing Then Return False
            FuncRollbackTransaction(strUnqID)
            SyncLock ColnConn
                If Not ColnConn.ContainsKey(strUnqID) Then Return False
                ColnConn(strUnqID).Dispose()
                ColnConn.Remove(strUnqID)
                Return True
            End SyncLock
        End Function

        Private Shared Function FnTakeTxn(ByVal strUnqID As String) As MySqlTransaction
            SyncLock ColnConn
                If strUnqID Is Nothing OrElse Not ColnTxn.ContainsKey(strUnqID) Then Return Nothing
                Dim objTxn As MySqlTransaction = ColnTxn(strUnqID)
                ColnTxn.Remove(strUnqID)
                Return objTxn
            End SyncLock
        End Function

        ''' <summary>
        ''' A command on the connection and open transaction of strUnqID. The values are bound in
        ''' order to @p0, @p1, ...
        ''' </summary>
        Private Shared Function FnCommand(ByVal strUnqID As String, ByVal strSql As String, ByVal arrParam() As Object) As MySqlCommand
            Dim objCmd As MySqlCommand
            SyncLock ColnConn
                objCmd = New MySqlCommand(strSql, ColnConn(strUnqID))
                If ColnTxn.ContainsKey(strUnqID) Then objCmd.Transaction = ColnTxn(strUnqID)
            End SyncLock
            For IT As Integer = 0 To arrParam.Length - 1
                objCmd.Parameters.AddWithValue("@p" & IT, If(arrParam(IT) Is Nothing, DBNull.Value, arrParam(IT)))
            Next
            Return objCmd
        End Function

        ''' <summary>
        ''' Runs a query and answers its rows as a DataSet of string columns, with NULL read as "",
        ''' so that the XML made of it keeps every column.
        ''' </summary>
        Public Function FuncExecDataset(ByVal strUnqID As String, ByVal strSql As String, ByVal ParamArray arrParam() As Object) As DataSet
            Dim dsRtn As New DataSet
            Using objCmd As MySqlCommand = FnCommand(strUnqID, strSql, arrParam), objRdr As MySqlDataReader = objCmd.ExecuteReader()
                Do
                    Dim dtRtn As New DataTable("Table" & If(dsRtn.Tables.Count = 0, "", dsRtn.Tables.Count.ToString()))
                    For IT As Integer = 0 To objRdr.FieldCount - 1
                        dtRtn.Columns.Add(objRdr.GetName(IT), GetType(String))
                    Next
                    While objRdr.Read()
                        Dim drRow As DataRow = dtRtn.NewRow()
                        For IT As Integer = 0 To objRdr.FieldCount - 1
                            drRow(IT) = FnToStr(objRdr.GetValue(IT))
                        Next
                        dtRtn.Rows.Add(drRow)
                    End While
                    dsRtn.Tables.Add(dtRtn)
                Loop While objRdr.NextResult()
            End Using
            Return dsRtn
        End Function

        Public Function FuncExecNonQuery(ByVal strUnqID As String, ByVal strSql As String, ByVal ParamArray arrParam() As Object) As Integer
            Using objCmd As MySqlCommand = FnCommand(strUnqID, strSql, arrParam)
                Return objCmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>The first column of the first row as a string, or "" when there is none.</summary>
        Public Function FuncExecScalar(ByVal strUnqID As String, ByVal strSql As String, ByVal ParamArray arrParam() As Object) As String
            Using objCmd As MySqlCommand = FnCommand(strUnqID, strSql, arrParam)
                Return FnToStr(objCmd.ExecuteScalar())
            End Using
        End Function

        Private Shared Function FnToStr(ByVal objVal As Object) As String
            If objVal Is Nothing OrElse IsDBNull(objVal) Then Return ""
            If TypeOf objVal Is DateTime Then Return CType(objVal, DateTime).ToString("yyyy-MM-dd HH:mm:ss")
            If TypeOf objVal Is Decimal Then Return CType(objVal, Decimal).ToString(Globalization.CultureInfo.InvariantCulture)
            Return Convert.ToString(objVal, Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class
End Namespace
