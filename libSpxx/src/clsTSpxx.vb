''' <summary>
''' 商品信息及其相关数据(采购、库存、销售、盘点、会员、联系人)的本地数据层。
''' The members live in the partial files clsTSpxx.*.vb; this one holds the connection and the
''' helpers they share.
''' </summary>
Partial Public Class clsTSpxx
    Public gVvCoId As String = ""
    Public gVvUserId As String = ""
    ''' <summary>
    ''' Passed on to clsTCsb.init by InitTableData.
    ''' </summary>
    Private mDbType As EnumDbType
    ''' <summary>
    ''' The connection that every member in the partial files uses.
    ''' </summary>
    Private sData As clsTDb

    ''' <summary>
    ''' Must run before any member that touches sData.
    ''' </summary>
    Public Sub initSpxx(ByVal dbType As EnumDbType, ByVal dataMe As Object)
        mDbType = dbType
        ' TryCast leaves sData as Nothing when dataMe is not a clsTDb. Later calls then fail and
        ' their wrappers return -1.
        sData = TryCast(dataMe, clsTDb)
    End Sub

    '本地数据库是否为Access(SQLite)
    Private ReadOnly Property IsMdb() As Boolean
        Get
            ' With no connection, IsMdb is False and MariaDB types and syntax are chosen.
            Return sData IsNot Nothing AndAlso sData.IsMdb
        End Get
    End Property

    ''' <summary>
    ''' A where-fragment from the callers, with or without a leading "and", as a condition in
    ''' parentheses; "" gives one that is always true.
    ''' </summary>
    Private Shared Function WhereOf(ByVal strWhere As String) As String
        ' Worked example: " AND a=1 " becomes "(a=1)", and "and(x)" becomes "((x))". A name such
        ' as "andy=1" is kept whole, because a space or parenthesis must follow "and".
        If strWhere Is Nothing Then Return "(1=1)"
        strWhere = strWhere.Trim()
        If strWhere.StartsWith("and ", StringComparison.OrdinalIgnoreCase) OrElse strWhere.StartsWith("and(", StringComparison.OrdinalIgnoreCase) Then
            strWhere = strWhere.Substring(3).Trim()
        End If
        If strWhere.Length = 0 Then Return "(1=1)"
        Return "(" & strWhere & ")"
    End Function

    '清空表后把查询结果填入ds的表中, 返回ds
    Private Function FillTable(Of T As DataSet)(ByVal ds As T, ByVal strTable As String, ByVal strSql As String, ByVal ParamArray args() As Object) As T
        ' Clearing first keeps rows from an earlier fill from staying alongside the new ones. A
        ' table not yet in ds is left for FillDataSet to create.
        If ds.Tables.Contains(strTable) Then ds.Tables(strTable).Clear()
        sData.FillDataSet(ds, strTable, strSql, args)
        Return ds
    End Function

    '执行一条SQL, 返回影响的行数, 出错 -1
    Private Function RunSql(ByVal strSql As String, ByVal ParamArray args() As Object) As Integer
        Try
            ' The exception is traced and reported as -1, so callers cannot tell an error from its
            ' cause.
            Return sData.ExecuteSql(strSql, args)
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    '第一行第一列; 没有或为空时objNone, 出错时objError
    Private Function ScalarOf(ByVal objNone As Object, ByVal objError As Object, ByVal strSql As String, ByVal ParamArray args() As Object) As Object
        Try
            ' Only Nothing from ExecuteScalar is replaced by objNone.
            Return If(sData.ExecuteScalar(strSql, args), objNone)
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return objError
        End Try
    End Function

    '按列表的列插入一行(行中没有的列为NULL)
    Private Function InsertRow(ByVal strTable As String, ByVal strCols() As String, ByVal row As DataRow) As Integer
        Try
            ' Values are bound by position: @p i takes strCols(i).
            Return sData.ExecuteSql(InsertSqlOf(strTable, strCols), ValuesOf(row, strCols))
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    '类型化表的列定义("列:类型,…")中的列名
    Private Shared Function ColsOf(ByVal strDefine As String) As String()
        ' For example, "CS_ID:Decimal,CS_TypeCode" gives {"CS_ID","CS_TypeCode"}.
        Return strDefine.Split(","c).Select(Function(s) s.Split(":"c)(0).Trim()).ToArray()
    End Function

    Private Shared Function ValuesOf(ByVal row As DataRow, ByVal strCols() As String) As Object()
        ' Values keep the order of strCols. A column the row's table lacks becomes DBNull.
        Return strCols.Select(Function(s) If(row.Table.Columns.Contains(s), row(s), DBNull.Value)).ToArray()
    End Function

    Private Shared Function InsertSqlOf(ByVal strTable As String, ByVal strCols() As String) As String
        ' For example, ("DICTBUSI", {"BUSI_ID","BUSI_NAME"}) gives "insert into DICTBUSI
        ' (BUSI_ID,BUSI_NAME) values (@p0,@p1)". The table name is not quoted.
        Return "insert into " & strTable & " (" & String.Join(",", strCols) & ") values (" & String.Join(",", strCols.Select(Function(s, i) "@p" & i)) & ")"
    End Function

    Public Function IsNotNull(ByVal ds As DataSet) As Boolean
        ' True even when every table is empty; IsNotRowNull checks for rows.
        Return ds IsNot Nothing AndAlso ds.Tables.Count > 0
    End Function

    Public Function IsNotRowNull(ByVal ds As DataSet) As Boolean
        ' True as soon as any table has at least one row.
        If ds Is Nothing Then Return False
        For Each dt As DataTable In ds.Tables
            If dt.Rows.Count > 0 Then Return True
        Next
        Return False
    End Function

    Public Function GetCzID(ByVal strPrefix As String) As String
        Return New clsTComm().GetCZID(strPrefix)
    End Function
End Class
