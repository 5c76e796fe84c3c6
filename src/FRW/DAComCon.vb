Imports Microsoft.Data.Sqlite

Namespace Global.TTDataAccess.FRW.TTDataAccess
    ''' <summary>
    ''' Data access of the framework on the SQLite stand-in for the product database. Every
    ''' connection and transaction is addressed by the caller's unique id, so the screen, its
    ''' DAL and BL classes share one connection and one transaction per request.
    ''' </summary>
    Public Class DAComCon

        ''' <summary>
        ''' FuncBeginTransaction checks only for ReadUnCommitted. Every other member of this enum,
        ''' including ACID and LockTransactions, begins a Serializable transaction.
        ''' </summary>
        Public Enum UdtTransactionLevel
            ReadUnCommitted
            ReadCommitted
            cXActLvlReadCommitted
            RepeatableRead
            LockTransactions
            ACID
            tClsLevel
        End Enum

        ''' <summary>
        ''' One per unique id. Transaction is Nothing while no transaction is open, and NewCommand
        ''' copies it onto each command so that command joins the open transaction.
        ''' </summary>
        Private Class Session
            Public Connection As SqliteConnection
            Public Transaction As SqliteTransaction
        End Class

        ''' <summary>
        ''' These fields are Shared, so every DAComCon instance sees the same sessions. Lock guards
        ''' both collections.
        ''' </summary>
        Private Shared ReadOnly Sessions As New Dictionary(Of String, Session)
        ''' <summary>
        ''' Holds the connection strings whose schema check has already run in this process, so the
        ''' check runs at most once for each string.
        ''' </summary>
        Private Shared ReadOnly SchemaApplied As New HashSet(Of String)
        Private Shared ReadOnly Lock As New Object

        ''' <summary>
        ''' A second call with an id that already has a session keeps the first connection and
        ''' ignores strConn. Errors from opening the connection propagate; otherwise it returns
        ''' "-1".
        ''' </summary>
        Public Function FuncCreateConnection(ByVal strUnqID As String, ByVal strConn As String) As String
            SyncLock Lock
                If Not Sessions.ContainsKey(strUnqID) Then
                    Sessions(strUnqID) = New Session With {.Connection = OpenConnection(strConn)}
                End If
            End SyncLock
            Return "-1"
        End Function

        Public Function FuncCloseConnection(ByVal strUnqID As String) As String
            Dim objSes As Session = Nothing
            SyncLock Lock
                ' The session is removed under the lock but disposed outside it, so other ids are
                ' not held up. An unknown id does nothing.
                If Sessions.TryGetValue(strUnqID, objSes) Then Sessions.Remove(strUnqID)
            End SyncLock
            If objSes IsNot Nothing Then
                ' A transaction still open here is rolled back, so a request that never committed
                ' leaves no changes.
                If objSes.Transaction IsNot Nothing Then objSes.Transaction.Rollback()
                objSes.Connection.Dispose()
            End If
            Return "-1"
        End Function

        ''' <summary>
        ''' SQLite serialises writers, so every level runs as one transaction; the levels that let
        ''' a reader see uncommitted rows map onto ReadUncommitted, the rest onto Serializable.
        ''' </summary>
        Public Function FuncBeginTransaction(ByVal strUnqID As String, ByVal TxnLevel As UdtTransactionLevel) As String
            ' GetSession throws when the id has no connection, so FuncCreateConnection must run
            ' first.
            Dim objSes As Session = GetSession(strUnqID)
            ' A begin while a transaction is already open is ignored, and the first transaction's
            ' level stays.
            If objSes.Transaction Is Nothing Then
                Dim Isolation As IsolationLevel = If(TxnLevel = UdtTransactionLevel.ReadUnCommitted, IsolationLevel.ReadUncommitted, IsolationLevel.Serializable)
                objSes.Transaction = objSes.Connection.BeginTransaction(Isolation)
            End If
            Return "-1"
        End Function

        Public Function FuncCommitTransaction(ByVal strUnqID As String) As String
            Return EndTransaction(strUnqID, True)
        End Function

        Public Function FuncRollbackTransaction(ByVal strUnqID As String) As String
            Return EndTransaction(strUnqID, False)
        End Function

        ''' <summary>
        ''' Clearing Transaction lets the next FuncBeginTransaction start a new one. A missing
        ''' session or transaction makes this a no-op that still returns "-1".
        ''' </summary>
        Private Shared Function EndTransaction(ByVal strUnqID As String, ByVal blnCommit As Boolean) As String
            Dim objSes As Session = FindSession(strUnqID)
            If objSes IsNot Nothing AndAlso objSes.Transaction IsNot Nothing Then
                If blnCommit Then objSes.Transaction.Commit() Else objSes.Transaction.Rollback()
                objSes.Transaction = Nothing
            End If
            Return "-1"
        End Function

        ''' <summary>
        ''' Runs a query on the connection of strUnqID; each result set becomes a table named
        ''' Table, Table1, Table2 ... with string columns. Values are bound to @p0, @p1 ...
        ''' </summary>
        Public Shared Function FnGetDS(ByVal strUnqID As String, ByVal strSql As String, ByVal ParamArray Args() As Object) As DataSet
            Dim ds As New DataSet
            Using cmd = NewCommand(strUnqID, strSql, Args)
                Try
                    Using rdr = cmd.ExecuteReader()
                        Do
                            ' The name comes from the table count at the moment of adding: 0 gives
                            ' "Table", 1 gives "Table1", 2 gives "Table2".
                            Dim dt As DataTable = ds.Tables.Add(If(ds.Tables.Count = 0, "Table", "Table" & ds.Tables.Count))
                            For i As Integer = 0 To rdr.FieldCount - 1
                                ' Duplicate result column names are renamed, so a second Amt
                                ' column becomes Amt1.
                                dt.Columns.Add(UniqueName(dt, rdr.GetName(i)), GetType(String))
                            Next
                            While rdr.Read()
                                Dim dr As DataRow = dt.NewRow
                                For i As Integer = 0 To rdr.FieldCount - 1
                                    ' SQL NULL stays DBNull; every other value is stored as
                                    ' invariant-culture text.
                                    dr(i) = If(rdr.IsDBNull(i), DBNull.Value, CObj(ToText(rdr.GetValue(i))))
                                Next
                                dt.Rows.Add(dr)
                            End While
                        Loop While rdr.NextResult()
                    End Using
                Finally
                    ' Runs even when the reader throws, so a command's private connection is
                    ' always disposed.
                    ReleaseCommand(strUnqID, cmd)
                End Try
            End Using
            Return ds
        End Function

        Public Shared Function FnExecute(ByVal strUnqID As String, ByVal strSql As String, ByVal ParamArray Args() As Object) As Integer
            Using cmd = NewCommand(strUnqID, strSql, Args)
                Try
                    ' The count of changed rows; FuncCUS_sUpdEnt reads a value above zero as
                    ' success.
                    Return cmd.ExecuteNonQuery()
                Finally
                    ReleaseCommand(strUnqID, cmd)
                End Try
            End Using
        End Function

        Public Shared Function FnScalar(ByVal strUnqID As String, ByVal strSql As String, ByVal ParamArray Args() As Object) As Object
            Using cmd = NewCommand(strUnqID, strSql, Args)
                Try
                    Dim objVal As Object = cmd.ExecuteScalar()
                    ' No row and a NULL value both give Nothing, which is why callers such as
                    ' FuncBRS_sClrStatus test for Nothing. A COUNT(*) comes back as text such as
                    ' "3", which CInt parses.
                    If objVal Is Nothing OrElse IsDBNull(objVal) Then Return Nothing
                    Return ToText(objVal)
                Finally
                    ReleaseCommand(strUnqID, cmd)
                End Try
            End Using
        End Function

        Private Shared Function NewCommand(ByVal strUnqID As String, ByVal strSql As String, ByVal Args() As Object) As SqliteCommand
            Dim objSes As Session = FindSession(strUnqID)
            Dim cmd As SqliteCommand
            ' With no session for the id, including a Nothing id, the command gets its own
            ' connection on the configured string and runs outside any transaction.
            If objSes Is Nothing Then
                cmd = OpenConnection(WELNONOFRW.FRW.CBS_Config.CBS_Config.GetCnStr()).CreateCommand()
            Else
                cmd = objSes.Connection.CreateCommand()
                cmd.Transaction = objSes.Transaction
            End If
            cmd.CommandText = strSql
            For i As Integer = 0 To Args.Length - 1
                ' Arguments are bound by position, so Args(0) becomes @p0 and Args(1) becomes @p1;
                ' a Nothing argument is bound as DBNull.
                cmd.Parameters.AddWithValue("@p" & i, If(Args(i), DBNull.Value))
            Next
            Return cmd
        End Function

        Private Shared Sub ReleaseCommand(ByVal strUnqID As String, ByVal cmd As SqliteCommand)
            ' A session connection stays open for later calls; only a connection made for this one
            ' command is disposed here.
            If FindSession(strUnqID) Is Nothing Then cmd.Connection.Dispose()
        End Sub

        Private Shared Function OpenConnection(ByVal strConn As String) As SqliteConnection
            Dim cn As New SqliteConnection(strConn)
            cn.Open()
            SyncLock Lock
                ' HashSet.Add returns False for a string it already holds. Because this runs
                ' inside the lock, two first openings of the same string cannot both run the
                ' script.
                If SchemaApplied.Add(strConn) Then
                    Using cmd = cn.CreateCommand()
                        cmd.CommandText = "SELECT COUNT(*) FROM sqlite_master WHERE type = 'table'"
                        ' The script runs only on a database with no tables; a database that has
                        ' any table is left as it is.
                        If CLng(cmd.ExecuteScalar()) = 0 Then
                            ' The whole embedded script is read and sent as a single command text.
                            Using rdr As New IO.StreamReader(GetType(DAComCon).Assembly.GetManifestResourceStream("WELNONO.Schema.sql"))
                                cmd.CommandText = rdr.ReadToEnd()
                            End Using
                            cmd.ExecuteNonQuery()
                        End If
                    End Using
                End If
            End SyncLock
            Return cn
        End Function

        Private Shared Function FindSession(ByVal strUnqID As String) As Session
            Dim objSes As Session = Nothing
            SyncLock Lock
                ' A Nothing id gives Nothing instead of the exception the Dictionary would throw
                ' for a null key.
                If strUnqID IsNot Nothing Then Sessions.TryGetValue(strUnqID, objSes)
            End SyncLock
            Return objSes
        End Function

        Private Shared Function GetSession(ByVal strUnqID As String) As Session
            Dim objSes As Session = FindSession(strUnqID)
            If objSes Is Nothing Then Throw New InvalidOperationException("No connection is open for " & strUnqID)
            Return objSes
        End Function

        Private Shared Function ToText(ByVal objVal As Object) As String
            ' A Double always gets a period decimal separator, so 1234.5 becomes "1234.5" whatever
            ' the thread culture.
            If TypeOf objVal Is Double Then Return CDbl(objVal).ToString(Globalization.CultureInfo.InvariantCulture)
            Return Convert.ToString(objVal, Globalization.CultureInfo.InvariantCulture)
        End Function

        Private Shared Function UniqueName(ByVal dt As DataTable, ByVal strName As String) As String
            Dim strNew As String = strName
            Dim i As Integer = 1
            ' Numbers are tried in order, so a third Amt column becomes Amt2.
            While dt.Columns.Contains(strNew)
                strNew = strName & i
                i += 1
            End While
            Return strNew
        End Function

    End Class
End Namespace
