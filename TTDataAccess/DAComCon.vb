Imports System.IO
Imports Mono.Data.Sqlite

Namespace TTDataAccess.FRW.TTDataAccess
    ''' <summary>
    ''' Connection and transaction holder of the data layer. One SQLite connection, with its
    ''' transaction, is kept per caller key (the key an OM class builds from user, menu and date),
    ''' across calls and across objects: the OM opens it, and every DAL and framework object that
    ''' is handed the same key works inside it. A database that lacks the schema (Schema.sql beside
    ''' the program) gets it when it is first opened.
    ''' </summary>
    Partial Public Class DAComCon
        ''' <summary>Transaction levels as the screens name them, valued as IsolationLevel.</summary>
        Public Enum UdtTransactionLevel
            UserDefined = IsolationLevel.Unspecified
            AllowDirtyRead = IsolationLevel.ReadUncommitted
            ReadCommitted = IsolationLevel.ReadCommitted
            ReadCommit = IsolationLevel.ReadCommitted
            DBTxn_ReadCommitted = IsolationLevel.ReadCommitted
            dataReadCommitted = IsolationLevel.ReadCommitted
            tlReadCommitted = IsolationLevel.ReadCommitted
            udtReadCommitted = IsolationLevel.ReadCommitted
            REPEATABLEREAD = IsolationLevel.RepeatableRead
            tvRepeatableRead = IsolationLevel.RepeatableRead
            Serializable = IsolationLevel.Serializable
            Serializable_ = IsolationLevel.Serializable
            SingleTransaction = IsolationLevel.Snapshot
        End Enum

        Private Class KeyedConnection
            Public Cn As SqliteConnection
            Public Txn As SqliteTransaction
        End Class

        Private Shared ReadOnly Connections As New Dictionary(Of String, KeyedConnection)
        Private Shared ReadOnly TableColumns As New Dictionary(Of String, DataTable)
        Private Shared LastConnectionString As String

        ''' <summary>Opens the key's connection: True; False when one is open for it already.</summary>
        Public Function FuncCreateConnection(ByVal strKey As String, ByVal strConn As String) As Boolean
            SyncLock Connections
                If Connections.ContainsKey(strKey) Then Return False
                Dim cn As New SqliteConnection(strConn)
                cn.Open()
                FnApplySchema(cn)
                Connections(strKey) = New KeyedConnection With {.Cn = cn}
                LastConnectionString = strConn
            End SyncLock
            Return True
        End Function

        ''' <summary>Begins the key's transaction; SQLite serialises writers, so the level is not used.</summary>
        Public Function FuncBeginTransaction(ByVal strKey As String, ByVal Level As UdtTransactionLevel) As Boolean
            Dim kc As KeyedConnection = FnGet(strKey)
            If kc Is Nothing Then Throw New InvalidOperationException("No connection is open for " & strKey)
            If kc.Txn Is Nothing Then kc.Txn = kc.Cn.BeginTransaction()
            Return True
        End Function

        Public Function FuncCommitTransaction(ByVal strKey As String) As Boolean
            Dim kc As KeyedConnection = FnGet(strKey)
            If kc Is Nothing OrElse kc.Txn Is Nothing Then Return False
            kc.Txn.Commit()
            kc.Txn = Nothing
            Return True
        End Function

        ''' <summary>Rolls back the key's transaction; nothing happens when none is open.</summary>
        Public Function FuncRollbackTransaction(ByVal strKey As String) As Boolean
            Dim kc As KeyedConnection = FnGet(strKey)
            If kc Is Nothing OrElse kc.Txn Is Nothing Then Return False
            kc.Txn.Rollback()
            kc.Txn = Nothing
            Return True
        End Function

        ''' <summary>Closes the key's connection, rolling back a transaction left open. Safe to repeat, and with no key.</summary>
        Public Function FuncCloseConnection(ByVal strKey As String) As Boolean
            Dim kc As KeyedConnection
            If strKey Is Nothing Then Return False
            SyncLock Connections
                If Not Connections.TryGetValue(strKey, kc) Then Return False
                Connections.Remove(strKey)
            End SyncLock
            If kc.Txn IsNot Nothing Then kc.Txn.Rollback()
            kc.Cn.Close()
            Return True
        End Function

        ''' <summary>Rows of a SELECT, in a table named strTable of dsTarget (a new DataSet when Nothing).</summary>
        Public Function FnFillTable(ByVal strKey As String, ByVal dsTarget As DataSet, ByVal strTable As String, ByVal strSql As String, ByVal ParamArray Values() As Object) As DataSet
            If dsTarget Is Nothing Then dsTarget = New DataSet
            FnRun(strKey, strSql, Values, Function(cmd)
                                               Using da As New SqliteDataAdapter(cmd)
                                                   da.Fill(dsTarget, strTable)
                                               End Using
                                               If Not dsTarget.Tables.Contains(strTable) Then dsTarget.Tables.Add(strTable)
                                               Return Nothing
                                           End Function)
            Return dsTarget
        End Function

        Public Function FnExecQuery(ByVal strKey As String, ByVal strSql As String, ByVal ParamArray Values() As Object) As DataSet
            Return FnFillTable(strKey, Nothing, "Table", strSql, Values)
        End Function

        ''' <summary>Rows of a SELECT whose parameters are named (Names(i) bound to Values(i); "@" is put before a bare name).</summary>
        Public Function FnExecQueryNamed(ByVal strKey As String, ByVal strTable As String, ByVal strSql As String, ByVal Names As IList(Of String), ByVal Values As IList(Of Object)) As DataSet
            Dim ds As New DataSet
            Dim prms As New List(Of KeyValuePair(Of String, Object))
            For i As Integer = 0 To Names.Count - 1
                prms.Add(New KeyValuePair(Of String, Object)(If(Names(i).StartsWith("@"), Names(i), "@" & Names(i)), Values(i)))
            Next
            FnRun(strKey, strSql, prms, Function(cmd)
                                            Using da As New SqliteDataAdapter(cmd)
                                                da.Fill(ds, strTable)
                                            End Using
                                            Return Nothing
                                        End Function)
            If Not ds.Tables.Contains(strTable) Then ds.Tables.Add(strTable)
            Return ds
        End Function

        Public Function FnExecNonQuery(ByVal strKey As String, ByVal strSql As String, ByVal ParamArray Values() As Object) As Integer
            Return FnRun(strKey, strSql, Values, Function(cmd) cmd.ExecuteNonQuery())
        End Function

        ''' <summary>First cell of a SELECT, or Nothing when it returns no row or NULL.</summary>
        Public Function FnExecScalar(ByVal strKey As String, ByVal strSql As String, ByVal ParamArray Values() As Object) As Object
            Dim obj As Object = FnRun(strKey, strSql, Values, Function(cmd) cmd.ExecuteScalar())
            If IsDBNull(obj) Then Return Nothing
            Return obj
        End Function

        ''' <summary>
        ''' Inserts a screen row into a table: the row's columns that the table has (names matched
        ''' without regard to case, the last of two such columns winning) plus the extra name/value
        ''' pairs given, which win over the row's. Returns the new rowid.
        ''' </summary>
        Public Function FnInsertRow(ByVal strKey As String, ByVal strTable As String, ByVal dr As DataRow, ByVal ParamArray NameValues() As Object) As Long
            Dim vals As Dictionary(Of String, Object) = FnRowValues(strKey, strTable, dr, NameValues)
            Dim names As New List(Of String)(vals.Keys)
            Dim marks As New List(Of String)
            For i As Integer = 0 To names.Count - 1
                marks.Add("@p" & i)
            Next
            Dim sql As String = "INSERT INTO " & strTable & " (" & String.Join(",", names) & ") VALUES (" & String.Join(",", marks) & ")"
            FnExecNonQuery(strKey, sql, New List(Of Object)(vals.Values).ToArray())
            Return CLng(FnExecScalar(strKey, "SELECT last_insert_rowid()"))
        End Function

        ''' <summary>
        ''' Updates the table's row(s) whose key columns equal the row's values; the columns set are
        ''' chosen as in FnInsertRow, key columns left out. Returns the number of rows changed.
        ''' </summary>
        Public Function FnUpdateRow(ByVal strKey As String, ByVal strTable As String, ByVal dr As DataRow, ByVal KeyCols() As String, ByVal ParamArray NameValues() As Object) As Integer
            Dim vals As Dictionary(Of String, Object) = FnRowValues(strKey, strTable, dr, NameValues)
            Dim sets As New List(Of String), wheres As New List(Of String), args As New List(Of Object)
            For Each kv As KeyValuePair(Of String, Object) In vals
                If Array.Exists(KeyCols, Function(k) String.Equals(k, kv.Key, StringComparison.OrdinalIgnoreCase)) Then Continue For
                sets.Add(kv.Key & "=@p" & args.Count)
                args.Add(kv.Value)
            Next
            For Each k As String In KeyCols
                wheres.Add(k & "=@p" & args.Count)
                args.Add(If(vals.ContainsKey(k), vals(k), FnCellValue(dr, k)))
            Next
            If sets.Count = 0 Then Return 0
            Return FnExecNonQuery(strKey, "UPDATE " & strTable & " SET " & String.Join(",", sets) & " WHERE " & String.Join(" AND ", wheres), args.ToArray())
        End Function

        ''' <summary>
        ''' Copies the rows a WHERE clause picks into the table's history table (strTable &amp; "_H"),
        ''' with LnkID set on the copies. Returns the id of the last history row written.
        ''' </summary>
        Public Function FnCopyToHist(ByVal strKey As String, ByVal strTable As String, ByVal strLnkID As String, ByVal strWhere As String, ByVal ParamArray Values() As Object) As Long
            Dim hist As DataTable = FnColumns(strKey, strTable & "_H")
            Dim cols As New List(Of String)
            For Each r As DataRow In FnColumns(strKey, strTable).Rows
                If hist.Select("name='" & r("name") & "'").Length > 0 AndAlso Not String.Equals(r("name"), "LnkID", StringComparison.OrdinalIgnoreCase) Then cols.Add(r("name"))
            Next
            Dim args As New List(Of Object)(Values)
            args.Add(strLnkID)
            FnExecNonQuery(strKey, "INSERT INTO " & strTable & "_H (" & String.Join(",", cols) & ",LnkID) SELECT " & String.Join(",", cols) & ",@p" & Values.Length & " FROM " & strTable & " WHERE " & strWhere, args.ToArray())
            Return CLng(FnExecScalar(strKey, "SELECT last_insert_rowid()"))
        End Function

        Private Function FnRowValues(ByVal strKey As String, ByVal strTable As String, ByVal dr As DataRow, ByVal NameValues() As Object) As Dictionary(Of String, Object)
            Dim cols As DataTable = FnColumns(strKey, strTable)
            Dim vals As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            Dim pairs As New List(Of KeyValuePair(Of String, Object))
            If dr IsNot Nothing Then
                For Each dc As DataColumn In dr.Table.Columns
                    pairs.Add(New KeyValuePair(Of String, Object)(dc.ColumnName, dr(dc)))
                Next
            End If
            For i As Integer = 0 To NameValues.Length - 2 Step 2
                pairs.Add(New KeyValuePair(Of String, Object)(CStr(NameValues(i)), NameValues(i + 1)))
            Next
            For Each kv As KeyValuePair(Of String, Object) In pairs
                Dim found() As DataRow = cols.Select("name='" & kv.Key.Replace("'", "''") & "'")
                If found.Length = 0 Then Continue For
                Dim v As Object = kv.Value
                If v Is Nothing OrElse (TypeOf v Is String AndAlso CStr(v) = "" AndAlso UCase(found(0)("type")) <> "TEXT") Then v = DBNull.Value
                vals(CStr(found(0)("name"))) = v
            Next
            Return vals
        End Function

        Private Shared Function FnCellValue(ByVal dr As DataRow, ByVal strCol As String) As Object
            If dr Is Nothing OrElse Not dr.Table.Columns.Contains(strCol) Then Return DBNull.Value
            Return dr(strCol)
        End Function

        ''' <summary>The table's columns (name, type), read once per table.</summary>
        Private Function FnColumns(ByVal strKey As String, ByVal strTable As String) As DataTable
            SyncLock TableColumns
                If TableColumns.ContainsKey(strTable) Then Return TableColumns(strTable)
            End SyncLock
            Dim dt As DataTable = FnExecQuery(strKey, "PRAGMA table_info(" & strTable & ")").Tables(0)
            If dt.Rows.Count = 0 Then Throw New ArgumentException("No table " & strTable)
            dt.CaseSensitive = False
            SyncLock TableColumns
                TableColumns(strTable) = dt
            End SyncLock
            Return dt
        End Function

        Private Function FnGet(ByVal strKey As String) As KeyedConnection
            SyncLock Connections
                Dim kc As KeyedConnection = Nothing
                Connections.TryGetValue(strKey, kc)
                Return kc
            End SyncLock
        End Function

        ''' <summary>
        ''' Runs a command on the key's connection and transaction; with no connection open for the
        ''' key, on a connection of its own opened for this command only.
        ''' </summary>
        Private Function FnRun(ByVal strKey As String, ByVal strSql As String, ByVal Values() As Object, ByVal Work As Func(Of SqliteCommand, Object)) As Object
            Dim prms As New List(Of KeyValuePair(Of String, Object))
            For i As Integer = 0 To Values.Length - 1
                prms.Add(New KeyValuePair(Of String, Object)("@p" & i, Values(i)))
            Next
            Return FnRun(strKey, strSql, prms, Work)
        End Function

        Private Function FnRun(ByVal strKey As String, ByVal strSql As String, ByVal Params As List(Of KeyValuePair(Of String, Object)), ByVal Work As Func(Of SqliteCommand, Object)) As Object
            Dim kc As KeyedConnection = FnGet(strKey)
            Dim own As Boolean = kc Is Nothing
            If own Then
                If LastConnectionString Is Nothing Then Throw New InvalidOperationException("No connection is open for " & strKey)
                FuncCreateConnection(strKey, LastConnectionString)
                kc = FnGet(strKey)
            End If
            Try
                Using cmd As SqliteCommand = kc.Cn.CreateCommand()
                    cmd.CommandText = strSql
                    cmd.Transaction = kc.Txn
                    If CmdTimeout > 0 Then cmd.CommandTimeout = CmdTimeout
                    For Each prm As KeyValuePair(Of String, Object) In Params
                        cmd.Parameters.Add(New SqliteParameter(prm.Key, If(prm.Value, DBNull.Value)))
                    Next
                    Return Work(cmd)
                End Using
            Finally
                If own Then FuncCloseConnection(strKey)
            End Try
        End Function

        ''' <summary>Runs Schema.sql (idempotent statements) when the database's user_version is not its stamp.</summary>
        Private Shared Sub FnApplySchema(ByVal cn As SqliteConnection)
            Dim path As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schema.sql")
            Dim sql As String = File.ReadAllText(path)
            Dim stamp As Integer = 17
            For Each c As Char In sql
                stamp = (stamp * 31 + AscW(c)) And &HFFFFFF
            Next
            Using cmd As SqliteCommand = cn.CreateCommand()
                cmd.CommandText = "PRAGMA busy_timeout=10000"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "PRAGMA user_version"
                If CInt(cmd.ExecuteScalar()) = stamp Then Return
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
                cmd.CommandText = "PRAGMA user_version=" & stamp
                cmd.ExecuteNonQuery()
            End Using
            SyncLock TableColumns
                TableColumns.Clear()
            End SyncLock
        End Sub
    End Class
End Namespace
