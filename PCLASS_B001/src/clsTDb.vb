Imports System.Data.Common
Imports System.Text.RegularExpressions

Namespace pub

    ''' <summary>
    ''' What clsTMdb and clsTSql offer the libraries: a query into a DataSet table, an execute, a
    ''' scalar and a transaction. New SQL passes its values as @p0, @p1 … parameters; the given
    ''' SQL of the callers is adapted to the engine that runs here (AdaptSql). Access is serialised.
    ''' </summary>
    Public MustInherit Class clsTDb
        ''' <summary>
        ''' Per instance; each public method holds it from opening the connection until
        ''' CloseConnection, so one database object runs one command at a time.
        ''' </summary>
        Protected ReadOnly mLock As New Object

        '本地Access文件(SQLite)为True, SQL Server(MariaDB)为False
        Public MustOverride ReadOnly Property IsMdb() As Boolean
        Public MustOverride Function AdaptSql(ByVal strSql As String) As String
        Protected MustOverride Function OpenConnection() As DbConnection
        Protected MustOverride Sub CloseConnection(ByVal conn As DbConnection)
        Protected MustOverride Function NewAdapter() As DbDataAdapter

        ''' <summary>
        ''' Providers need DBNull.Value for SQL NULL, so Nothing arguments are converted; clsTMdb
        ''' extends this to turn dates into text.
        ''' </summary>
        Protected Overridable Function ParamValue(ByVal value As Object) As Object
            If value Is Nothing Then Return DBNull.Value
            Return value
        End Function

        Private Function NewCommand(ByVal conn As DbConnection, ByVal strSql As String, ByVal args() As Object) As DbCommand
            Dim cmd As DbCommand = conn.CreateCommand()
            cmd.CommandText = AdaptSql(strSql)
            If args IsNot Nothing Then
                For i As Integer = 0 To args.Length - 1
                    Dim p As DbParameter = cmd.CreateParameter()
                    p.ParameterName = "@p" & i
                    p.Value = ParamValue(args(i))
                    cmd.Parameters.Add(p)
                Next
            End If
            Return cmd
        End Function

        '查询到DataSet的表中, 返回行数
        Public Function FillDataSet(ByVal ds As DataSet, ByVal strTable As String, ByVal strSql As String, ByVal ParamArray args() As Object) As Integer
            ' Fill adds rows to the named table, creating the table if it is absent, and returns
            ' how many rows it added.
            SyncLock mLock
                Dim conn As DbConnection = OpenConnection()
                Try
                    Using cmd As DbCommand = NewCommand(conn, strSql, args)
                        Dim da As DbDataAdapter = NewAdapter()
                        da.SelectCommand = cmd
                        Return da.Fill(ds, strTable)
                    End Using
                Finally
                    ' In a Finally so the connection is released even when the query throws; the
                    ' subclass decides what releasing means.
                    CloseConnection(conn)
                End Try
            End SyncLock
        End Function

        Public Function GetDataTable(ByVal strSql As String, ByVal ParamArray args() As Object) As DataTable
            Dim ds As New DataSet
            ' An Object() passed to a ParamArray is used as the array itself, so the caller's
            ' arguments are forwarded unchanged.
            FillDataSet(ds, "Table", strSql, args)
            Return ds.Tables("Table")
        End Function

        '执行SQL, 返回影响的行数
        Public Function ExecuteSql(ByVal strSql As String, ByVal ParamArray args() As Object) As Integer
            SyncLock mLock
                Dim conn As DbConnection = OpenConnection()
                Try
                    Using cmd As DbCommand = NewCommand(conn, strSql, args)
                        Return cmd.ExecuteNonQuery()
                    End Using
                Finally
                    CloseConnection(conn)
                End Try
            End SyncLock
        End Function

        '返回第一行第一列, 没有或为空时返回Nothing
        Public Function ExecuteScalar(ByVal strSql As String, ByVal ParamArray args() As Object) As Object
            SyncLock mLock
                Dim conn As DbConnection = OpenConnection()
                Try
                    Using cmd As DbCommand = NewCommand(conn, strSql, args)
                        Dim o As Object = cmd.ExecuteScalar()
                        ' A query that returns no row also yields Nothing, because ExecuteScalar
                        ' returns null in that case.
                        If IsDBNull(o) Then Return Nothing
                        Return o
                    End Using
                Finally
                    CloseConnection(conn)
                End Try
            End SyncLock
        End Function

        '在一个事务中执行全部SQL, 出错时全部回滚并抛出异常
        Public Function ExecuteSqlTran(ByVal lstSql As List(Of String), ByVal lstArgs As List(Of Object())) As Integer
            ' lstArgs must have at least as many entries as lstSql and is paired with it by index;
            ' an entry of Nothing means no parameters. The result is the sum of affected rows over
            ' all statements.
            SyncLock mLock
                Dim conn As DbConnection = OpenConnection()
                Try
                    Dim iRows As Integer = 0
                    Using tran As DbTransaction = conn.BeginTransaction()
                        Try
                            For i As Integer = 0 To lstSql.Count - 1
                                Using cmd As DbCommand = NewCommand(conn, lstSql(i), lstArgs(i))
                                    cmd.Transaction = tran
                                    iRows += cmd.ExecuteNonQuery()
                                End Using
                            Next
                            tran.Commit()
                        Catch
                            ' The rollback runs before the rethrow, so no statement of the batch
                            ' persists; the Finally still releases the connection.
                            tran.Rollback()
                            Throw
                        End Try
                    End Using
                    Return iRows
                Finally
                    CloseConnection(conn)
                End Try
            End SyncLock
        End Function

        'select top N … → … limit N
        Protected Shared Function TopToLimit(ByVal strSql As String) As String
            ' Anchored at the start, so only a leading select top is rewritten, not one inside a
            ' subquery.
            Dim m As Match = Regex.Match(strSql, "^\s*select\s+top\s+(\d+)\s+", RegexOptions.IgnoreCase)
            If m.Success Then
                ' Example: "select top 5 * from t;" becomes "select * from t limit 5"; the
                ' trailing semicolon is dropped so that limit ends the statement.
                strSql = "select " & strSql.Substring(m.Length).TrimEnd().TrimEnd(";"c) & " limit " & m.Groups(1).Value
            End If
            Return strSql
        End Function
    End Class

End Namespace
