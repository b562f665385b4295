''' <summary>
''' VV服务器上的共享商品库(VW_SPXX)、排队的网络SQL和手机盘点数据(PDXX)。
''' 出错(包括未连接)时记录错误并返回 -1 (或传入的DataSet)。
''' </summary>
Public Class clsTGSpxx
    Public IsDbReady As Boolean
    ''' <summary>
    ''' Set by initGSpxx; until then GetDb throws, and each public method logs the error and returns
    ''' its error value.
    ''' </summary>
    Private sVVUser As clsTVVReg

    '可以重复调用
    Public Sub initGSpxx(ByVal oVVUser As clsTVVReg)
        sVVUser = oVVUser
    End Sub

    Private Function GetDb() As clsTSql
        Dim db As clsTSql = Nothing
        If sVVUser IsNot Nothing Then db = sVVUser.sDataVV
        ' Unlike clsTGCsb, this throws on a missing connection, so each caller's Catch records it
        ' and returns -1, Nothing or the passed-in DataSet.
        If db Is Nothing Then Throw New InvalidOperationException("VV服务器未连接")
        Return db
    End Function

    ''' <summary>
    ''' 把VW_SPXX中符合strWhere的商品填入ds并返回ds。iTop: 调用者总是传0, 即不限行数。
    ''' </summary>
    Public Function GetRemoteSpxx(ByVal ds As dsVwSpxx, ByVal strWhere As String, ByVal iTop As Integer) As dsVwSpxx
        Try
            ' strWhere is wrapped in parentheses, so a condition containing OR stays one group;
            ' iTop is not used in the statement.
            GetDb().FillDataSet(ds, "VW_SPXX", "select * from VW_SPXX where (" & strWhere & ")")
        Catch ex As Exception
            clsTTrace.TraceError(ex)
        End Try
        Return ds
    End Function

    Public Function GetRemoteSpxxCount(ByVal strWhere As String) As Integer
        Try
            ' The row count is returned as Integer; any failure, including no connection, gives -1
            ' rather than 0.
            Return CInt(GetDb().ExecuteScalar("select count(*) from VW_SPXX where (" & strWhere & ")"))
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' dsSptm.Tables(0)的每行是一个本地商品条码(列"商品条码"); 去掉共享商品库中已有的条码后返回dsSptm。
    ''' 出错时返回Nothing(什么都不上传)。
    ''' </summary>
    Public Function GetSptmNotInRemoteSpxx(ByVal dsSptm As DataSet, ByVal strVVId As String) As DataSet
        Try
            Dim db As clsTSql = GetDb()
            Dim dtSptm As DataTable = dsSptm.Tables(0)
            ' Looping from the last row down lets RemoveAt(i) run without moving rows not yet
            ' checked; a forward loop would skip the row after each removal.
            For i As Integer = dtSptm.Rows.Count - 1 To 0 Step -1
                ' Runs one count query per local barcode, so N rows cost N round trips.
                If CInt(db.ExecuteScalar("select count(*) from VW_SPXX where 商品条码=@p0", dtSptm.Rows(i)("商品条码"))) > 0 Then
                    dtSptm.Rows.RemoveAt(i)
                End If
            Next
            ' The same dsSptm is changed in place and returned; strVVId is not used.
            Return dsSptm
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' 把本地商品(libSpxx.dsSpxx的表"商品信息", 商品名称为明文)在一个事务中上传到共享商品库,
    ''' 只写两边都有的列。返回上传的行数, 出错时 -1。
    ''' </summary>
    Public Function InsertLocalSpxxToRemote(ByVal dsSpxx As DataSet) As Integer
        Try
            Dim dtLocal As DataTable = dsSpxx.Tables("商品信息")
            ' An empty table returns 0 before GetDb is called, so it gives 0 and not -1 even when
            ' there is no connection.
            If dtLocal.Rows.Count = 0 Then Return 0
            Dim db As clsTSql = GetDb()
            Dim lstCol As New List(Of String)
            ' "where 1=0" returns no rows but gives SPXX's column schema, so only columns present
            ' both there and locally are written.
            For Each col As DataColumn In db.GetDataTable("select * from SPXX where 1=0").Columns
                If dtLocal.Columns.Contains(col.ColumnName) Then lstCol.Add(col.ColumnName)
            Next
            ' Placeholders are numbered by position; columns A,B,C give "insert into SPXX (A,B,C)
            ' values (@p0,@p1,@p2)".
            Dim strSql As String = "insert into SPXX (" & String.Join(",", lstCol) & ") values (" & String.Join(",", lstCol.Select(Function(s, i) "@p" & i)) & ")"
            Dim lstSql As New List(Of String)
            Dim lstArgs As New List(Of Object())
            For Each row As DataRow In dtLocal.Rows
                lstSql.Add(strSql)
                ' Each argument array follows lstCol's order, so @pi always receives column i of
                ' this row.
                lstArgs.Add(lstCol.Select(Function(strCol) row(strCol)).ToArray())
            Next
            Return db.ExecuteSqlTran(lstSql, lstArgs)
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' 在VV服务器上逐条执行排队的SQL(libSpxx.GetDbSQLDs: Tables(0), 列"SQLTEXT")。
    ''' 执行失败的行从表中移除, 使UpdateDbSql_ExNetSql只标记已执行的行。
    ''' 返回执行的条数, 有失败(或未连接)时 -1。
    ''' </summary>
    Public Function ExecuteDbSql_Net(ByVal ds As DataSet) As Integer
        Dim dtSql As DataTable = ds.Tables(0)
        Dim lstFailed As New List(Of DataRow)
        ' GetDb is called for each row; without a connection every row fails and is removed,
        ' leaving an empty table and a result of -1.
        For Each row As DataRow In dtSql.Rows
            Try
                GetDb().ExecuteSql(CStr(row("SQLTEXT")))
            Catch ex As Exception
                clsTTrace.TraceError(ex)
                lstFailed.Add(row)
            End Try
        Next
        ' Rows are removed only after the loop, because removing them from Rows during the For
        ' Each would break the enumeration.
        For Each row As DataRow In lstFailed
            dtSql.Rows.Remove(row)
        Next
        ' One failure makes the result -1, yet the rows that did run stay in the table for
        ' UpdateDbSql_ExNetSql.
        If lstFailed.Count > 0 Then Return -1
        Return dtSql.Rows.Count
    End Function

    '手机盘点: 保存一条盘点数量, CZY为操作员的VV号
    Public Function InsertRemotePdxx(ByVal strSptm As String, ByVal iCount As Integer, ByVal strCoId As String, ByVal strVVId As String) As Integer
        Try
            ' PDDATE takes the local clock via Now; DelRemotePdxx has to pass this exact value
            ' back to delete the row.
            Return GetDb().ExecuteSql("insert into PDXX (CZY, SPTM, PDSL, PDDATE, CO_ID) values (@p0, @p1, @p2, @p3, @p4)", strVVId, strSptm, iCount, Now, strCoId)
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    '把该VV号的手机盘点数据填入ds的表PDXX并返回ds
    Public Function GetRemotePdxx(ByVal ds As DataSet, ByVal strVVId As String) As DataSet
        Try
            ' CO_ID is not selected, so the PDXX table in ds gets only these four columns from
            ' this query.
            GetDb().FillDataSet(ds, "PDXX", "select CZY, SPTM, PDSL, PDDATE from PDXX where CZY=@p0", strVVId)
        Catch ex As Exception
            clsTTrace.TraceError(ex)
        End Try
        Return ds
    End Function

    '删除四个值都相同的盘点数据
    Public Function DelRemotePdxx(ByVal strCzy As String, ByVal strSptm As String, ByVal dPdsl As Decimal, ByVal dtPddate As Date) As Integer
        Try
            ' All four values must match, so identical duplicate counts are deleted together; the
            ' affected row count is returned.
            Return GetDb().ExecuteSql("delete from PDXX where CZY=@p0 and SPTM=@p1 and PDSL=@p2 and PDDATE=@p3", strCzy, strSptm, dPdsl, dtPddate)
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function
End Class
