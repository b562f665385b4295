''' <summary>
''' 商品信息及其相关数据(采购、库存、销售、盘点、会员、联系人)的本地数据层。
''' The members live in the partial files clsTSpxx.*.vb; this one holds the connection and the
''' helpers they share.
''' </summary>
Partial Public Class clsTSpxx
    Public gVvCoId As String = ""
    Public gVvUserId As String = ""
    Private mDbType As EnumDbType
    Private sData As clsTDb
    Private sEncry As New PCLASS_C001.pub.clsTCryptStr

    Public Sub initSpxx(ByVal dbType As EnumDbType, ByVal dataMe As Object)
        mDbType = dbType
        sData = TryCast(dataMe, clsTDb)
    End Sub

    '本地数据库是否为Access(SQLite)
    Private ReadOnly Property IsMdb() As Boolean
        Get
            Return sData IsNot Nothing AndAlso sData.IsMdb
        End Get
    End Property

    ''' <summary>
    ''' A where-fragment from the callers, with or without a leading "and", as a condition in
    ''' parentheses; "" gives one that is always true.
    ''' </summary>
    Private Shared Function WhereOf(ByVal strWhere As String) As String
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
        If ds.Tables.Contains(strTable) Then ds.Tables(strTable).Clear()
        sData.FillDataSet(ds, strTable, strSql, args)
        Return ds
    End Function

    '商品信息.商品名称存的是加密后的文字, 读出时还原
    Private Sub DecryptSpmc(ByVal dt As DataTable)
        If dt Is Nothing OrElse Not dt.Columns.Contains("商品名称") Then Return
        For Each row As DataRow In dt.Rows
            If Not row.IsNull("商品名称") Then row("商品名称") = sEncry.DecryptString(CStr(row("商品名称")))
        Next
        dt.AcceptChanges()
    End Sub

    Public Function IsNotNull(ByVal ds As DataSet) As Boolean
        Return ds IsNot Nothing AndAlso ds.Tables.Count > 0
    End Function

    Public Function IsNotRowNull(ByVal ds As DataSet) As Boolean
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
