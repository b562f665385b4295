''' <summary>
''' The VV server: accounts and sign-in, user details, DMail, talk and questions, SMS, spends and
''' golds (VV币), prepaid cards and registration records. The connection (sDataVV) is opened on
''' first use with wrich.config key VVConnectionString; without it every member answers its
''' failure value at once. libGSpxx uses sDataVV for its own SQL.
''' </summary>
Public Class clsTVVReg

    ''' <summary>
    ''' The values are stored in DMAIL.DTYPE through CInt(iType): SendDMail writes them and GetDMail
    ''' filters on them. Rows already stored keep these numbers, so the numbers must not change.
    ''' </summary>
    Public Enum DMailType
        SpxxData = 1
        SpxsData = 2
    End Enum

    '注册码的内容
    Public Structure struZCM
        ''' <summary>
        ''' GetRegZcmInfo fills these fields from the decrypted code in this order: part 0 is the
        ''' name, 1 the end date, 2 the version and 3 the machine part. When the code cannot be
        ''' read, every field stays "".
        ''' </summary>
        Public strAppName As String
        Public strEndDate As String
        Public strVerType As String
        Public strSnCode As String
    End Structure

    ''' <summary>
    ''' sDataVV and isDbConnected both take this lock around mDataVV and mbConnTried, so only one
    ''' thread runs ConnectVV at a time.
    ''' </summary>
    Private ReadOnly mLock As New Object
    Private mDataVV As clsTSql
    ''' <summary>
    ''' Once this is set, sDataVV does not try again. After a failed connect, Exec, Scalar, Fill and
    ''' AddSpend answer their failure values at once. Only isDbConnected tries to connect again.
    ''' </summary>
    Private mbConnTried As Boolean
    ''' <summary>
    ''' isDbConnected raises this count in its Finally block; the property reads it with
    ''' Volatile.Read and without the lock.
    ''' </summary>
    Private mIsDbReadyCount As Integer

#Region "连接和地址"
    'VV服务器的连接, 第一次使用时打开; 连不上时为Nothing
    Public ReadOnly Property sDataVV() As clsTSql
        Get
            SyncLock mLock
                ' The test runs inside the lock, so a second caller waits for the first attempt
                ' instead of opening a second connection.
                If mDataVV Is Nothing AndAlso Not mbConnTried Then ConnectVV()
                Return mDataVV
            End SyncLock
        End Get
    End Property

    Private Sub ConnectVV()
        ' The flag is set before anything can fail, so an empty setting or an exception still
        ' counts as a finished attempt.
        mbConnTried = True
        Try
            Dim strConn As String = New clsTConfig().GetConfigValue("VVConnectionString")
            ' With no setting, mDataVV stays Nothing and every SQL helper returns its failure
            ' value.
            If strConn.Length = 0 Then Return
            Dim db As New clsTSql
            ' GetDbDns swaps the server name for its IPv4 address before the connection opens.
            db.ConnToSQLServer(GetDbDns(strConn))
            ' mDataVV is assigned only after ConnToSQLServer returns, so a throw leaves it Nothing
            ' rather than holding an unopened object.
            mDataVV = db
        Catch ex As Exception
            clsTTrace.TraceError(ex)
        End Try
    End Sub

    '已完成的isDbConnected检查次数
    Public ReadOnly Property IsDbReadyCount() As Integer
        Get
            Return Volatile.Read(mIsDbReadyCount)
        End Get
    End Property

    Public Function isDbConnected() As Boolean
        Try
            SyncLock mLock
                ' This ignores mbConnTried, so each check retries a connection that failed before.
                ' If the retry succeeds, later sDataVV callers use the new connection.
                If mDataVV Is Nothing Then ConnectVV()
            End SyncLock
            If mDataVV Is Nothing Then Return False
            ' A round trip proves the connection still answers; any exception turns the result
            ' into False.
            mDataVV.ExecuteScalar("select 1")
            Return True
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return False
        Finally
            ' Finally runs on every exit, including the early False. For example, three calls with
            ' no setting leave the count at 3.
            Interlocked.Increment(mIsDbReadyCount)
        End Try
    End Function

    'VV服务器的地址, 没有设置时""
    Public Function GetServerIp() As String
        ' The first part with a server key wins. For example, "Server=vvhost;Database=vv" returns
        ' the IPv4 address of vvhost, or "vvhost" itself when it cannot be resolved. A string with
        ' no server part gives "".
        For Each strPart As String In GetDbDns(New clsTConfig().GetConfigValue("VVConnectionString")).Split(";"c)
            Dim strServer As String = GetServerPart(strPart)
            If strServer IsNot Nothing Then Return strServer
        Next
        Return ""
    End Function

    '连接字符串中的服务器名换成它的地址; 解析不了时不变
    Public Function GetDbDns(ByVal strConn As String) As String
        ' The string is split on every ';'. Parts that are not a server are joined back unchanged,
        ' empty parts included.
        Dim lstPart() As String = strConn.Split(";"c)
        For i As Integer = 0 To lstPart.Length - 1
            Dim strServer As String = GetServerPart(lstPart(i))
            If strServer IsNot Nothing Then
                ' The key text is kept exactly as written, up to and including '='; only the value
                ' after it is replaced. For example, " Data Source = vvhost" becomes " Data Source
                ' =" followed by the address.
                lstPart(i) = lstPart(i).Substring(0, lstPart(i).IndexOf("="c) + 1) & GetWwwDns(strServer)
            End If
        Next
        Return String.Join(";", lstPart)
    End Function

    '主机名的IPv4地址; 解析不了时返回主机名
    Public Function GetWwwDns(ByVal strHost As String) As String
        ' An empty host is returned as it is, without a DNS lookup.
        If strHost.Length = 0 Then Return strHost
        Try
            ' Only an InterNetwork (IPv4) address is taken. A host that resolves only to IPv6
            ' falls through and is returned by name.
            For Each ip As IPAddress In Dns.GetHostAddresses(strHost)
                If ip.AddressFamily = Sockets.AddressFamily.InterNetwork Then Return ip.ToString
            Next
        Catch ex As Exception
            ' A failed lookup is logged, and the host name is returned unchanged.
            clsTTrace.TraceError(ex)
        End Try
        Return strHost
    End Function

    '连接字符串的一项是服务器时返回服务器名, 否则Nothing
    Private Shared Function GetServerPart(ByVal strPart As String) As String
        Dim iEq As Integer = strPart.IndexOf("="c)
        ' A result below 1 rules out both a missing '=' (-1) and an empty key (0).
        If iEq < 1 Then Return Nothing
        ' The key is trimmed and lower-cased, so " SERVER" and "Data Source" both match.
        Select Case strPart.Substring(0, iEq).Trim.ToLower
            Case "server", "data source", "host"
                ' The value is trimmed. For "server=" it is "", which GetWwwDns passes back
                ' unchanged.
                Return strPart.Substring(iEq + 1).Trim
        End Select
        Return Nothing
    End Function
#End Region

#Region "SQL (失败时记录错误并返回失败值)"
    ''' <summary>
    ''' Returns the row count from ExecuteSql, or -1 when there is no connection or the call throws.
    ''' Callers therefore tell "no matching row" (0) from "failed" (-1).
    ''' </summary>
    Private Function Exec(ByVal strSql As String, ByVal ParamArray args() As Object) As Integer
        Try
            Dim db As clsTSql = sDataVV
            If db Is Nothing Then Return -1
            Return db.ExecuteSql(strSql, args)
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing on failure. In VB, CLng(Nothing) and CInt(Nothing) are 0, so callers that
    ''' convert the result read a failure as 0.
    ''' </summary>
    Private Function Scalar(ByVal strSql As String, ByVal ParamArray args() As Object) As Object
        Try
            Dim db As clsTSql = sDataVV
            If db Is Nothing Then Return Nothing
            Return db.ExecuteScalar(strSql, args)
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Callers treat a result below 1 as "no row" and a result below 0 as "failed".
    ''' </summary>
    Private Function Fill(ByVal ds As DataSet, ByVal strTable As String, ByVal strSql As String, ByVal ParamArray args() As Object) As Integer
        Try
            Dim db As clsTSql = sDataVV
            If db Is Nothing Then Return -1
            Return db.FillDataSet(ds, strTable, strSql, args)
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    '表的列名, 用逗号分开
    Private Shared Function GetColumnList(ByVal dt As DataTable) As String
        ' Selecting by the typed table's own columns fetches only what the dataset defines, in the
        ' order it defines.
        Return String.Join(",", (From col As DataColumn In dt.Columns Select col.ColumnName).ToArray)
    End Function

    '把行中不为空的列写成insert语句, 值放在args中
    Private Shared Function GetInsertSql(ByVal strTable As String, ByVal row As DataRow, ByRef args() As Object) As String
        ' Null columns are left out of the insert, so the database's defaults apply to them.
        Dim lstCol As New List(Of String)
        Dim lstArg As New List(Of Object)
        For Each col As DataColumn In row.Table.Columns
            If Not row.IsNull(col) Then
                lstCol.Add(col.ColumnName)
                lstArg.Add(row(col))
            End If
        Next
        ' args(i) pairs with @pi in column order. For example, a row with only CZ_ID and VV_NAME
        ' set gives "insert into VVUSERS (CZ_ID,VV_NAME) values (@p0,@p1)".
        args = lstArg.ToArray
        Return "insert into " & strTable & " (" & String.Join(",", lstCol) & ") values (" & _
            String.Join(",", lstCol.Select(Function(s, i) "@p" & i)) & ")"
    End Function

    Private Function InsertRow(ByVal strTable As String, ByVal row As DataRow) As Integer
        ' GetInsertSql fills args through ByRef before Exec uses them.
        Dim args() As Object = Nothing
        Dim strSql As String = GetInsertSql(strTable, row, args)
        Return Exec(strSql, args)
    End Function

    '把同名的列复制到调用者的行中
    Private Shared Sub CopyRow(ByVal rowFrom As DataRow, ByVal rowTo As DataRow)
        ' Only columns that both tables share are copied, DBNull included. Other columns of rowTo
        ' keep their values.
        For Each col As DataColumn In rowFrom.Table.Columns
            If rowTo.Table.Columns.Contains(col.ColumnName) Then rowTo(col.ColumnName) = rowFrom(col)
        Next
    End Sub
#End Region

#Region "用户和登录"
    '插入新用户, 返回服务器分配的VV号; 不成功时抛出异常
    Public Function InsertVVUser(ByVal row As dsVVUser.VVUSERSRow) As String
        ' Unlike the other members, this throws when there is no connection, and it lets
        ' exceptions from ExecuteSql and ExecuteScalar through.
        Dim db As clsTSql = sDataVV
        If db Is Nothing Then Throw New InvalidOperationException("无法连接VV服务器")
        Dim args() As Object = Nothing
        db.ExecuteSql(GetInsertSql("VVUSERS", row, args), args)
        ' The new VV_ID is found through the row's CZ_ID, so CZ_ID must be set and must identify
        ' the new user.
        Return CStr(db.ExecuteScalar("select VV_ID from VVUSERS where CZ_ID=@p0", row.CZ_ID))
    End Function

    '密码正确时把用户的数据填入row
    Public Function CheckPassAndGetUserInfo(ByVal row As dsVVUser.VVUSERSRow, ByVal strUser As String, ByVal strPwd As String) As Boolean
        ' An empty group list skips the group test, so any user whose password matches passes.
        Return CheckUser(row, strUser, strPwd, "")
    End Function

    Public Function CheckWPosUserPass(ByVal row As dsVVUser.VVUSERSRow, ByVal strUser As String, ByVal strPwd As String) As Boolean
        Return CheckUser(row, strUser, strPwd, "wpos")
    End Function

    Public Function CheckAdminPass(ByVal row As dsVVUser.VVUSERSRow, ByVal strUser As String, ByVal strPwd As String) As Boolean
        ' Either group passes, since the list is comma-separated.
        Return CheckUser(row, strUser, strPwd, "admin,suadmin")
    End Function

    Public Function CheckSuAdminPass(ByVal row As dsVVUser.VVUSERSRow, ByVal strUser As String, ByVal strPwd As String) As Boolean
        Return CheckUser(row, strUser, strPwd, "suadmin")
    End Function

    'strGroups: 用户组必须在其中 (逗号分开), ""时不检查
    Private Function CheckUser(ByVal row As dsVVUser.VVUSERSRow, ByVal strUser As String, ByVal strPwd As String, ByVal strGroups As String) As Boolean
        ' A Nothing user returns False without a query.
        If strUser Is Nothing Then Return False
        Dim ds As New dsVVUser
        Dim strSql As String = "select " & GetColumnList(ds.VVUSERS) & " from VVUSERS where VV_ID=@p0 and VV_PWD=@p1"
        ' find_in_set is true when USERGROUP is one item of the list; for example, "admin" matches
        ' "admin,suadmin". Without a group list, @p2 is still passed but the SQL does not use it.
        If strGroups.Length > 0 Then strSql &= " and find_in_set(USERGROUP,@p2)"
        ' A result below 1 covers both no match (0) and failure (-1).
        If Fill(ds, "VVUSERS", strSql, strUser.Trim, strPwd, strGroups) < 1 Then Return False
        ' The first matching row is copied into the caller's row.
        CopyRow(ds.VVUSERS(0), row)
        Return True
    End Function

    Public Function PassChg(ByVal strVVId As String, ByVal strPwd As String) As Integer
        ' Returns the rows changed: 0 when there is no such VV_ID, -1 on failure.
        Return Exec("update VVUSERS set VV_PWD=@p1 where VV_ID=@p0", strVVId.Trim, strPwd)
    End Function

    '查询密码
    Public Function PassQryChg(ByVal strVVId As String, ByVal strQryPwd As String) As Integer
        Return Exec("update VVUSERS set VV_QRYPWD=@p1 where VV_ID=@p0", strVVId.Trim, strQryPwd)
    End Function

    Public Function IsExistByEMail(ByVal strEmail As String) As Boolean
        ' A failed query gives CLng(Nothing) = 0 and reads as "not found".
        Return CLng(Scalar("select count(*) from VVUSERS where VV_MAIL=@p0", strEmail)) > 0
    End Function

    Public Function IsExistByPhone(ByVal strMobile As String) As Boolean
        Return CLng(Scalar("select count(*) from VVUSERS where VV_MOBILE=@p0", strMobile)) > 0
    End Function

    Public Function GetUserProp(ByVal ds As dsVVUser, ByVal strVVId As String) As dsVVUser
        Return FillUsers(ds, "VV_ID", strVVId)
    End Function

    Public Function GetUserPropByEmail(ByVal ds As dsVVUser, ByVal strEmail As String) As dsVVUser
        Return FillUsers(ds, "VV_MAIL", strEmail)
    End Function

    Public Function GetUserPropByMobile(ByVal ds As dsVVUser, ByVal strMobile As String) As dsVVUser
        Return FillUsers(ds, "VV_MOBILE", strMobile)
    End Function

    Private Function FillUsers(ByVal ds As dsVVUser, ByVal strColumn As String, ByVal strValue As String) As dsVVUser
        ' The table is cleared first, so after a failed fill ds holds no users rather than older
        ' ones.
        ds.VVUSERS.Clear()
        ' The column name comes from the three callers' fixed names; the value is passed as a
        ' parameter.
        Fill(ds, "VVUSERS", "select " & GetColumnList(ds.VVUSERS) & " from VVUSERS where " & strColumn & "=@p0", strValue)
        Return ds
    End Function

    '一个VV号的用户, 详细信息和商家信息; 填入ds (先清空) 并返回ds
    Public Function GetVVUserInfoByVVId(ByVal ds As dsVVUserInfo, ByVal strVVId As String) As dsVVUserInfo
        ' ds.Clear empties all three tables. Each Fill below stands alone, so a failed one leaves
        ' only its own table empty.
        ds.Clear()
        Fill(ds, "VVUSERS", "select VV_ID,VV_NAME,VV_MAIL,VV_MOBILE,VV_TEL,CONT,GOLDS from VVUSERS where VV_ID=@p0", strVVId)
        Fill(ds, "VVUSERINFO", "select * from VVUSERINFO where VV_ID=@p0", strVVId)
        Fill(ds, "VVCOINFO", "select * from VVCOINFO where VV_ID=@p0", strVVId)
        Return ds
    End Function

    '执行调用者的查询, 结果放在ds的strTable表中
    Public Function GetVVUserLimitInfo(ByVal ds As DataSet, ByVal strSql As String, ByVal strTable As String) As DataSet
        ' The caller's SQL runs with no parameters. A failure returns Nothing, while zero rows
        ' still returns ds.
        If Fill(ds, strTable, strSql) < 0 Then Return Nothing
        Return ds
    End Function

    Public Function SetVVUserLogInfo(ByVal strVVId As String, ByVal strLocalIp As String, ByVal strAppVer As String) As Integer
        ' LogTime is stored as Now.ToString, so its text follows the current culture.
        Return Exec("update VVUSERS set LogIp=@p1,LogVer=@p2,LogTime=@p3 where VV_ID=@p0", strVVId, strLocalIp, strAppVer, Now.ToString)
    End Function

    Public Function SetVVUserWorkGroup(ByVal strVVId As String, ByVal strCoId As String) As Integer
        Return Exec("update VVUSERS set WORKGROUP=@p1 where VV_ID=@p0", strVVId, strCoId)
    End Function

    '用户行写成字符串 (列名=值;…, 值经过URL编码, 空值不写), 供本地保存
    Public Function GetUserPropStr(ByVal row As dsVVUser.VVUSERSRow) As String
        Dim lstPart As New List(Of String)
        For Each col As DataColumn In row.Table.Columns
            If Not row.IsNull(col) Then
                ' Values are written with the invariant culture and URL-escaped, so ';' and '='
                ' inside a value cannot break parsing. For example, VV_NAME "a;b" is written as
                ' "VV_NAME=a%3Bb".
                lstPart.Add(col.ColumnName & "=" & Uri.EscapeDataString(Convert.ToString(row(col), Globalization.CultureInfo.InvariantCulture)))
            End If
        Next
        Return String.Join(";", lstPart)
    End Function

    '由GetUserPropStr的字符串填入row并返回row; VV_PWD和VV_MAIL至少为""
    Public Function GetUserPropRow(ByVal strProps As String, ByVal row As dsVVUser.VVUSERSRow) As dsVVUser.VVUSERSRow
        Try
            ' Parts without '=', or with a key that is not a column, are skipped.
            For Each strPart As String In strProps.Split(";"c)
                Dim iEq As Integer = strPart.IndexOf("="c)
                If iEq > 0 AndAlso row.Table.Columns.Contains(strPart.Substring(0, iEq)) Then
                    ' Each value is unescaped and converted to the column's type with the
                    ' invariant culture, matching how GetUserPropStr wrote it.
                    row(strPart.Substring(0, iEq)) = Convert.ChangeType(Uri.UnescapeDataString(strPart.Substring(iEq + 1)), row.Table.Columns(strPart.Substring(0, iEq)).DataType, Globalization.CultureInfo.InvariantCulture)
                End If
            Next
        Catch ex As Exception
            ' A value that fails to convert ends the loop; parts set before it keep their values.
            clsTTrace.TraceError(ex)
        End Try
        ' These defaults are applied even after an exception in the loop.
        If row.IsNull("VV_PWD") Then row.VV_PWD = ""
        If row.IsNull("VV_MAIL") Then row.VV_MAIL = ""
        Return row
    End Function
#End Region

#Region "DMail"
    '把DataSet (XML和它的类型名) 发给另一个VV用户; 没有该用户时返回0
    Public Function SendDMail(ByVal strFromVV As String, ByVal strToVV As String, ByVal dsData As DataSet, ByVal iType As DMailType, ByVal strMemo As String) As Integer
        Dim sw As New StringWriter
        ' The schema is written with the data so that GetDMailContent can rebuild the tables from
        ' the XML alone.
        dsData.WriteXml(sw, XmlWriteMode.WriteSchema)
        ' The full type name plus the assembly's simple name lets Type.GetType in GetDMailContent
        ' create the same DataSet class.
        Dim strType As String = dsData.GetType.FullName & ", " & dsData.GetType.Assembly.GetName.Name
        ' insert…select takes TOVV from VVUSERS, so a recipient who does not exist inserts nothing
        ' and the result is 0. CZID comes from GetCZID("DML").
        Return Exec("insert into DMAIL (CZID,FROMVV,TOVV,DTYPE,MEMO,DATATYPE,CONTENT) select @p0,@p1,VV_ID,@p3,@p4,@p5,@p6 from VVUSERS where VV_ID=@p2", _
                    New clsTComm().GetCZID("DML"), strFromVV, strToVV.Trim, CInt(iType), strMemo, strType, sw.ToString)
    End Function

    '发给该用户的该类型DMail, 填入ds并返回ds
    Public Function GetDMail(ByVal ds As dsDmail, ByVal strVVId As String, ByVal iType As DMailType) As dsDmail
        ds.DMAIL.Clear()
        ' CONTENT is left out of the list; the newest mail comes first.
        Fill(ds, "DMAIL", "select CZID,FROMVV,TOVV,DTYPE,MEMO,CRDATE from DMAIL where TOVV=@p0 and DTYPE=@p1 order by CRDATE desc", strVVId, CInt(iType))
        Return ds
    End Function

    '按保存的类型名新建DataSet并读入内容; 没有时Nothing
    Public Function GetDMailContent(ByVal strCzid As String) As DataSet
        Dim dsMail As New DataSet
        ' A result below 1 means no such mail or a failed query.
        If Fill(dsMail, "DMAIL", "select DATATYPE,CONTENT from DMAIL where CZID=@p0", strCzid) < 1 Then Return Nothing
        Try
            Dim row As DataRow = dsMail.Tables("DMAIL").Rows(0)
            ' With throwOnError True, an unknown type name throws into the Catch block, and
            ' Nothing is returned.
            Dim ds As DataSet = CType(Activator.CreateInstance(Type.GetType(CStr(row("DATATYPE")), True)), DataSet)
            ' ReadSchema uses the schema that SendDMail wrote with the data.
            ds.ReadXml(New StringReader(CStr(row("CONTENT"))), XmlReadMode.ReadSchema)
            Return ds
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return Nothing
        End Try
    End Function

    Public Function DelDMail(ByVal strCzid As String) As Integer
        Return Exec("delete from DMAIL where CZID=@p0", strCzid)
    End Function

    '待收的DMail数写入iCount
    Public Function GetDMailCount(ByVal strVVId As String, ByRef iCount As Integer) As Integer
        Return GetCount(iCount, "select count(*) from DMAIL where TOVV=@p0", strVVId)
    End Function

    '查询的数写入iCount并返回; 出错时-1
    Private Function GetCount(ByRef iCount As Integer, ByVal strSql As String, ByVal ParamArray args() As Object) As Integer
        ' On failure this returns -1 and leaves iCount unchanged.
        Dim o As Object = Scalar(strSql, args)
        If o Is Nothing Then Return -1
        ' For example, 5 waiting rows set iCount to 5 and return 5.
        iCount = CInt(o)
        Return iCount
    End Function
#End Region

#Region "消息和疑问 (文档信息)"
    Public Function InsertQry(ByVal row As dsWdxx.文档信息Row) As Integer
        ' Only the non-null columns of the row are inserted.
        Return InsertRow("文档信息", row)
    End Function

    '消息 (父节点ID 1611) 的前iTop条
    Public Function GetVVTalkList(ByVal ds As DataSet, ByVal iTop As Integer, ByVal strWhere As String, ByVal strOrder As String) As DataSet
        ' strWhere and strOrder go into the SQL as text. The parentheses keep an OR inside the
        ' caller's condition from escaping the 父节点ID filter. Only iTop is passed as a parameter.
        Fill(ds, "文档信息", "select 操作ID,操作时间,修改人员,内容,操作员 from 文档信息 where 父节点ID='1611' and (" & strWhere & ") order by " & strOrder & " limit @p0", iTop)
        Return ds
    End Function

    '发给该用户的未处理消息数写入iCount
    Public Function GetTlkCount(ByVal strVVId As String, ByRef iCount As Integer) As Integer
        ' The pattern matches 操作员 values that end with a comma, the VV number and a comma; for
        ' example, ",100,200," matches 200.
        Return GetCount(iCount, "select count(*) from 文档信息 where 父节点ID='1611' and 处理状态=0 and 操作员 like concat('%,',@p0,',')", strVVId)
    End Function

    Public Function IsNotRowNull(ByVal ds As DataSet) As Boolean
        ' Only the first table is looked at.
        Return ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0
    End Function
#End Region

#Region "短信"
    '以该用户的身份把短信放入发件箱; 失败时的回答含"出错"
    Public Function SendSms(ByVal strContent As String, ByVal strMobile As String, ByVal strVVId As String, ByVal strPwd As String) As String
        ' The user and password are checked in the same statement that inserts the message, so 0
        ' rows means the pair does not match.
        Select Case Exec("insert into SMSOUTBOX (VV_ID,MOBILE,CONTENT) select VV_ID,@p1,@p0 from VVUSERS where VV_ID=@p2 and VV_PWD=@p3", strContent, strMobile, strVVId, strPwd)
            ' More than 0 rows means submitted, 0 means a wrong user or password, and -1 means no
            ' connection or a failure.
            Case Is > 0
                Return "短信已提交:" & strMobile
            Case 0
                Return "出错:用户或密码不对"
            Case Else
                Return "出错:无法连接VV服务器"
        End Select
    End Function
#End Region

#Region "消费和VV币 (每条商品或DMail 1个VV币)"
    Public Function checkUserGolds(ByVal row As dsVVUser.VVUSERSRow, ByVal iCount As Integer) As String
        ' A null GOLDS counts as 0. The row's value is used, not a fresh value from the server.
        Dim iGolds As Integer = If(row.IsNull("GOLDS"), 0, row.GOLDS)
        ' Equal is enough. For example, 3 golds and iCount 5 give "…需要5个VV币,余额3".
        If iGolds >= iCount Then Return ""
        Return "VV币不足:下载" & iCount & "条商品需要" & iCount & "个VV币,余额" & iGolds
    End Function

    Public Function AddSpends_DownSpxxOne(ByVal strVVId As String, ByVal strSptm As String) As Integer
        Return AddSpend(strVVId, "DownSpxxOne", strSptm, 1, 1)
    End Function

    Public Function AddSpends_DownSpxxAny(ByVal strVVId As String, ByVal iCount As Integer) As Integer
        Return AddSpend(strVVId, "DownSpxxAny", "", iCount, iCount)
    End Function

    Public Function AddSpends_DMailSpxx(ByVal strFromVV As String, ByVal strToVV As String) As Integer
        Return AddSpend(strFromVV, "DMailSpxx", "TO " & strToVV, 1, 1)
    End Function

    Public Function AddSpends_DMailGetSpxxAny(ByVal strVVId As String, ByVal iCount As Integer) As Integer
        Return AddSpend(strVVId, "DMailGetSpxxAny", "", iCount, iCount)
    End Function

    Public Function AddSpends_SoftReg(ByVal strVVId As String, ByVal iPay As Integer, ByVal strSoft As String, ByVal iMonth As Integer) As Integer
        ' iMonth is recorded as SPCOUNT and iPay as the golds charged.
        Return AddSpend(strVVId, "SoftReg", strSoft, iMonth, iPay)
    End Function

    '扣除VV币并记录消费; VV币不够时不扣不记, 返回0
    Private Function AddSpend(ByVal strVVId As String, ByVal strType As String, ByVal strMemo As String, ByVal iCount As Integer, ByVal iGolds As Integer) As Integer
        Try
            Dim db As clsTSql = sDataVV
            If db Is Nothing Then Return -1
            ' Both statements share one array: @p0 is the VV number, @p1 the golds, @p2 the type,
            ' @p3 the memo and @p4 the count.
            Dim args() As Object = {strVVId, iGolds, strType, strMemo, iCount}
            ' The update deducts only when GOLDS is at least the cost. row_count() in the insert
            ' sees the update's result, so a spend is recorded only after a deduction, within one
            ' ExecuteSqlTran call. For example, GOLDS 2 and cost 3 change nothing.
            Dim lstSql As New List(Of String) From {
                "update VVUSERS set GOLDS=GOLDS-@p1 where VV_ID=@p0 and GOLDS>=@p1",
                "insert into VVSPENDS (VV_ID,SPTYPE,SPMEMO,SPCOUNT,GOLDS) select @p0,@p2,@p3,@p4,@p1 from dual where row_count()>0"}
            ' Any result above 0 from ExecuteSqlTran is reported as 1; anything else as 0.
            If db.ExecuteSqlTran(lstSql, New List(Of Object()) From {args, args}) > 0 Then Return 1
            Return 0
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    '视图VW_VVSPENDS中符合条件的消费, 填入ds并返回ds
    Public Function GetVVSpend(ByVal ds As dsVVSpend, ByVal strWhere As String) As dsVVSpend
        ' strWhere goes into the SQL as text, as the caller wrote it.
        Fill(ds, "VW_VVSPENDS", "select * from VW_VVSPENDS where " & strWhere)
        Return ds
    End Function

    '卡号和密码正确且未用时, 把卡的数据填入row
    Public Function CheckCardPass(ByVal row As dsCardInfo.CARDINFORow, ByVal strCard As String, ByVal strPwd As String) As Boolean
        Dim ds As New dsCardInfo
        ' STATE=0 limits the match to unused cards.
        If Fill(ds, "CARDINFO", "select CARDNO,CardValue from CARDINFO where CARDNO=@p0 and CARDPWD=@p1 and STATE=0", strCard, strPwd) < 1 Then Return False
        CopyRow(ds.CARDINFO(0), row)
        Return True
    End Function

    '卡值加入用户的VV币, 卡标为已用 (一条语句, 只成功一次)
    Public Function FillCard(ByVal row As dsCardInfo.CARDINFORow, ByVal strVVId As String) As Boolean
        ' One update both adds the card's value and marks the card used. Using the same card again
        ' finds STATE=1, changes 0 rows and returns False; an unknown VV number also joins no row.
        Return Exec("update CARDINFO c join VVUSERS u on u.VV_ID=@p1 set u.GOLDS=u.GOLDS+c.CardValue,c.STATE=1,c.USEVVID=u.VV_ID,c.USEDATE=now() where c.CARDNO=@p0 and c.STATE=0", row("CARDNO"), strVVId) > 0
    End Function
#End Region

#Region "软件注册 (注册码和试用期由VV服务器检查)"
    Public Function getSQMName(ByVal strApp As String, ByVal strVer As String) As String
        ' For example, ("WR","2") gives "WR_2_SQM".
        Return strApp & "_" & strVer & "_SQM"
    End Function

    Public Function GetZCMName(ByVal strApp As String, ByVal strVer As String) As String
        Return strApp & "_" & strVer & "_ZCM"
    End Function

    '本机该程序的申请码
    Public Function GetSQMV2(ByVal strApp As String) As String
        ' The MD5 of machine name plus program name, as 32 upper-case hex digits, so the same
        ' machine and program always give the same code.
        Return GetMd5Hex(Environment.MachineName & "_" & strApp)
    End Function

    '注册码中的本机部分
    Public Function EnRegCodeV2(ByVal strSqm As String) As String
        ' The hash of the request code, in the same 32-digit hex form.
        Return GetMd5Hex(strSqm)
    End Function

    Private Shared Function GetMd5Hex(ByVal strText As String) As String
        Using md5 As MD5 = MD5.Create()
            Return BitConverter.ToString(md5.ComputeHash(Text.Encoding.UTF8.GetBytes(strText))).Replace("-", "")
        End Using
    End Function

    '申请码: 加密的 申请码 / 版本 / 程序名 / 截止日期, 用vbCrLf分开
    Public Function GetSQMByDate(ByVal strApp As String, ByVal strVer As String, ByVal strEndDate As String) As String
        ' The parts run in this order: machine code, version, program, end date.
        Return New clsTCryptStr().EncryptString(GetSQMV2(strApp) & vbCrLf & strVer & vbCrLf & strApp & vbCrLf & strEndDate)
    End Function

    '注册码的内容: 程序名 / 截止日期 / 版本 / 本机部分; 不能解开时各项为""
    Public Function GetRegZcmInfo(ByVal strZcm As String) As struZCM
        Dim stru As New struZCM
        stru.strAppName = "" : stru.strEndDate = "" : stru.strVerType = "" : stru.strSnCode = ""
        Try
            ' VB's Split breaks the decrypted text on vbCrLf.
            Dim lstPart() As String = Split(New clsTCryptStr().DecryptString(strZcm), vbCrLf)
            ' With fewer than four parts, every field stays ""; parts after the fourth are
            ' ignored.
            If lstPart.Length >= 4 Then
                stru.strAppName = lstPart(0).Trim
                stru.strEndDate = lstPart(1).Trim
                stru.strVerType = lstPart(2).Trim
                stru.strSnCode = lstPart(3).Trim
            End If
        Catch ex As Exception
            clsTTrace.TraceError(ex)
        End Try
        Return stru
    End Function

    '该用户该版本的注册记录
    Public Function GetRegSerialNumberV2(ByVal strApp As String, ByVal ds As dsSoftRegV2, ByVal strVVId As String, ByVal strVer As String) As dsSoftRegV2
        ds.SOFTREG.Clear()
        ' A failed query returns Nothing; zero rows returns ds with an empty table.
        If Fill(ds, "SOFTREG", "select " & GetColumnList(ds.SOFTREG) & " from SOFTREG where USERVVID=@p0 and VERTYPE=@p1", strVVId, strVer) < 0 Then Return Nothing
        Return ds
    End Function

    Public Function InsertSoftRegV2(ByVal row As dsSoftRegV2.SOFTREGRow) As Integer
        Return InsertRow("SOFTREG", row)
    End Function

    '注册码是否有效 (VV服务器回答; 连不上时无效)
    Public Function IsSoftRegByZcmV2(ByVal strApp As String, ByVal strVer As String, ByVal strZcm As String) As Boolean
        ' With no connection, CInt(Nothing) is 0, so the answer is False.
        Return CInt(Scalar("select FN_ISSOFTREG(@p0,@p1,@p2)", strApp, strVer, strZcm)) = 1
    End Function

    '试用期: VV服务器回答下一个试用值, 以十五个0开头表示已到期; 连不上时已到期
    Public Function DescRegNumV2(ByVal strValue As String) As String
        Dim o As Object = Scalar("select FN_DESCREGNUM(@p0)", strValue)
        ' No answer gives the same fifteen zeros as an expired trial.
        If o Is Nothing Then Return "000000000000000"
        Return CStr(o)
    End Function
#End Region

End Class
