Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace pub

    ''' <summary>
    ''' The local Access file ydsale.mdb, opened here with SQLite: Jet's #date# literals become
    ''' quoted text, select top N becomes limit N, and len() is registered.
    ''' </summary>
    Public Class clsTMdb
        Inherits clsTDb
        ''' <summary>
        ''' One connection per instance, opened by ConnToAccess and kept open; every base-class call
        ''' reuses it under mLock.
        ''' </summary>
        Private mConn As SqliteConnection

        ''' <summary>
        ''' SQLite has no len(), so given SQL that uses it would fail without this registration.
        ''' </summary>
        <SqliteFunction(Name:="len", Arguments:=1, FuncType:=FunctionType.Scalar)>
        Private Class clsTLenFunction
            Inherits SqliteFunction
            Public Overrides Function Invoke(ByVal args() As Object) As Object
                ' NULL in gives NULL out; any other value is measured by the length of its string
                ' form.
                If args(0) Is Nothing OrElse IsDBNull(args(0)) Then Return DBNull.Value
                Return Convert.ToString(args(0)).Length
            End Function
        End Class

        ''' <summary>
        ''' Runs once before the class is first used, so the function exists before any connection
        ''' here opens.
        ''' </summary>
        Shared Sub New()
            SqliteFunction.RegisterFunction(GetType(clsTLenFunction))
        End Sub

        Public Overrides ReadOnly Property IsMdb() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Function ConnToAccess(ByVal strFile As String, ByVal strUser As String, ByVal strPassword As String) As Integer
            strFile = strFile.Replace("\", IO.Path.DirectorySeparatorChar)
            SyncLock mLock
                ' Reconnecting closes the previous connection first.
                If mConn IsNot Nothing Then mConn.Close()
                mConn = New SqliteConnection("Data Source=" & strFile & ";Version=3;Pooling=False;DateTimeFormat=ISO8601;")
                mConn.Open()
                Using cmd As DbCommand = mConn.CreateCommand()
                    ' Waits up to 10000 ms for a lock held by another connection before failing as
                    ' busy.
                    cmd.CommandText = "PRAGMA busy_timeout=10000"
                    cmd.ExecuteNonQuery()
                End Using
            End SyncLock
            ' Always returns 1; a failure to open throws instead.
            Return 1
        End Function

        Public Overrides Function AdaptSql(ByVal strSql As String) As String
            ' Only #…# literals that begin with a four-digit year, a month and a day are
            ' rewritten, with any time inside them; other # text stays.
            strSql = Regex.Replace(strSql, "#(\d{4}-\d{1,2}-\d{1,2}[^#']*)#", "'$1'")
            Return TopToLimit(strSql)
        End Function

        Protected Overrides Function ParamValue(ByVal value As Object) As Object
            ' Dates are bound as yyyy-MM-dd HH:mm:ss text, the same form as the rewritten
            ' literals, so they compare as text with stored values.
            If TypeOf value Is Date Then Return CDate(value).ToString("yyyy-MM-dd HH:mm:ss")
            Return MyBase.ParamValue(value)
        End Function

        Protected Overrides Function OpenConnection() As DbConnection
            ' There is no connection to run on before ConnToAccess.
            If mConn Is Nothing Then Throw New InvalidOperationException("ConnToAccess has not run")
            Return mConn
        End Function

        ''' <summary>
        ''' Empty, so the shared connection stays open between calls.
        ''' </summary>
        Protected Overrides Sub CloseConnection(ByVal conn As DbConnection)
        End Sub

        Protected Overrides Function NewAdapter() As DbDataAdapter
            Return New SqliteDataAdapter()
        End Function
    End Class

End Namespace
