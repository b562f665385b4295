Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports MySqlConnector

Namespace pub

    ''' <summary>
    ''' A SQL Server database, opened here on MariaDB: in the given SQL len( becomes char_length(,
    ''' select top N becomes limit N, getdate()-N becomes now() - interval N day and
    ''' execute NAME a,b becomes call NAME(a,b).
    ''' </summary>
    Public Class clsTSql
        Inherits clsTDb
        ''' <summary>
        ''' Empty until ConnToSQLServer succeeds; OpenConnection refuses to run before that.
        ''' </summary>
        Private mConnString As String = ""

        Public Overrides ReadOnly Property IsMdb() As Boolean
            Get
                Return False
            End Get
        End Property

        '连接失败时抛出异常
        Public Function ConnToSQLServer(ByVal strConn As String) As Integer
            Dim builder As New MySqlConnectionStringBuilder(strConn)
            ' The character set is always forced to utf8mb4, whatever the given string says.
            builder.CharacterSet = "utf8mb4"
            ' A test open: a failure throws here and leaves the previous connection string in
            ' place.
            Using conn As New MySqlConnection(builder.ConnectionString)
                conn.Open()
            End Using
            SyncLock mLock
                mConnString = builder.ConnectionString
            End SyncLock
            Return 1
        End Function

        Public Overrides Function AdaptSql(ByVal strSql As String) As String
            strSql = Regex.Replace(strSql, "\blen\s*\(", "char_length(", RegexOptions.IgnoreCase)
            ' Must run before the bare getdate() rule: "getdate()-7" becomes "now() - interval 7
            ' day", and any getdate() left over becomes now().
            strSql = Regex.Replace(strSql, "\bgetdate\(\)\s*-\s*(\d+)", "now() - interval $1 day", RegexOptions.IgnoreCase)
            strSql = Regex.Replace(strSql, "\bgetdate\(\)", "now()", RegexOptions.IgnoreCase)
            ' Matches only a whole statement that starts with exec or execute: "exec p_name 1,'a'"
            ' becomes "call p_name(1,'a')", and "exec p" becomes "call p()"; Singleline lets the
            ' arguments span lines.
            Dim m As Match = Regex.Match(strSql, "^\s*exec(?:ute)?\s+(\w+)\s*(.*?)\s*;?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If m.Success Then strSql = "call " & m.Groups(1).Value & "(" & m.Groups(2).Value & ")"
            Return TopToLimit(strSql)
        End Function

        Protected Overrides Function OpenConnection() As DbConnection
            If mConnString.Length = 0 Then Throw New InvalidOperationException("ConnToSQLServer has not run")
            ' A new connection for each call; CloseConnection disposes it after the call.
            Dim conn As New MySqlConnection(mConnString)
            conn.Open()
            Return conn
        End Function

        Protected Overrides Sub CloseConnection(ByVal conn As DbConnection)
            conn.Dispose()
        End Sub

        Protected Overrides Function NewAdapter() As DbDataAdapter
            Return New MySqlDataAdapter()
        End Function
    End Class

End Namespace
