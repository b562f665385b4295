Imports System.Windows.Forms
Imports bizSpxx.pub
Imports PCLASS_B001.pub

''' <summary>
''' The business layer started once for each database kind, as the program starts it (starting
''' one takes seconds): the Access file ydsale.mdb beside the libraries, MariaDB as the SQL Server
''' from the encrypted NConnectionString, and the internet kind from the WSSMDB define of the VV
''' server's replacement. Each database is created by bizDbDataCreateDb. Job tests share them in
''' the collection "biz", one test at a time.
''' </summary>
Public Module BizFixture
    ''' <summary>
    ''' Each Lazy runs StartBiz on the first read of its property and then returns that same
    ''' instance on every later read. With the default thread-safety mode, an exception thrown by
    ''' StartBiz is cached and rethrown on every later read, so one failed start fails every test of
    ''' that database kind.
    ''' </summary>
    Private ReadOnly mAccess As New Lazy(Of clsTBizSpxx)(Function() StartBiz(EnumDbType.DbTypeAccess))
    Private ReadOnly mSqlServer As New Lazy(Of clsTBizSpxx)(Function() StartBiz(EnumDbType.DbTypeSqlServer))
    Private ReadOnly mInternet As New Lazy(Of clsTBizSpxx)(Function() StartBiz(EnumDbType.DbTypeWserver))

    Public ReadOnly Property BizAccess() As clsTBizSpxx
        Get
            Return mAccess.Value
        End Get
    End Property

    Public ReadOnly Property BizSqlServer() As clsTBizSpxx
        Get
            Return mSqlServer.Value
        End Get
    End Property

    Public ReadOnly Property BizInternet() As clsTBizSpxx
        Get
            Return mInternet.Value
        End Get
    End Property

    '按数据库类型取业务层
    Public Function Biz(ByVal dbType As EnumDbType) As clsTBizSpxx
        ' Any kind other than Access and SQL Server, DbTypeWserver included, gets the internet
        ' instance.
        Select Case dbType
            Case EnumDbType.DbTypeAccess
                Return BizAccess
            Case EnumDbType.DbTypeSqlServer
                Return BizSqlServer
            Case Else
                Return BizInternet
        End Select
    End Function

    '业务层的本地数据库: Access的ydsale.mdb, 或SQL Server类型的MariaDB库ssm
    Public Function LocalDb(Optional ByVal dbType As EnumDbType = EnumDbType.DbTypeAccess) As clsTDb
        ' Only the SQL Server kind gets its own connection to database ssm. Every other kind, the
        ' internet one included, opens the Access file. Each call creates a new connection object.
        If dbType = EnumDbType.DbTypeSqlServer Then
            Dim sql As New clsTSql
            sql.ConnToSQLServer(MariaDbConnString("ssm"))
            Return sql
        End If
        Dim mdb As New clsTMdb
        mdb.ConnToAccess(Path.Combine(BinDir, "ydsale.mdb"), "", "")
        Return mdb
    End Function

    'VV服务器的替代库 (tests/run.sh 载入 stubs/vvserver.sql)
    Public Function VVServer() As clsTSql
        Dim db As New clsTSql
        db.ConnToSQLServer(MariaDbConnString("vvserver"))
        Return db
    End Function

    'VV服务器上的全局定义: 名称, 值, 名称, 值 …
    Public Sub Define(ByVal ParamArray strNameValues() As String)
        ' Names and values come in pairs, so the argument count must be even. Because the
        ' statement is replace into, setting a name that already exists overwrites its value, so a
        ' test can redefine a name.
        For i As Integer = 0 To strNameValues.Length - 1 Step 2
            VVServer().ExecuteSql("replace into GLOBALDEFINE (NAME, VALUE) values (@p0, @p1)", strNameValues(i), strNameValues(i + 1))
        Next
    End Sub

    ''' <summary>
    ''' Reads the balance straight from VVUSERS rather than through the business layer, so tests can
    ''' check what a send or download cost.
    ''' </summary>
    Public Function Golds(ByVal strVVId As String) As Integer
        Return CInt(VVServer().ExecuteScalar("select GOLDS from VVUSERS where VV_ID=@p0", strVVId))
    End Function

    Public Sub SetVVConnection()
        ' Writes the VV server connection into the program's config. StartBiz calls this first for
        ' every database kind.
        Call New clsTConfig().SetConfigValue("VVConnectionString", MariaDbConnString("vvserver", "shopnet.example"))
    End Sub

    Private Function StartBiz(ByVal dbType As EnumDbType) As clsTBizSpxx
        ' The VV connection and the kind's own database setting are both written before
        ' clsTBizSpxx is constructed, so they are already in place when the business layer is
        ' created and its database built.
        SetVVConnection()
        Dim sEncry As New PCLASS_C001.pub.clsTCryptStr
        Select Case dbType
            Case EnumDbType.DbTypeAccess
                ' Truncates ydsale.mdb to zero bytes, so the Access kind starts from an empty file
                ' rather than from data left by an earlier run.
                File.WriteAllBytes(Path.Combine(BinDir, "ydsale.mdb"), New Byte() {})
            Case EnumDbType.DbTypeSqlServer
                CreateDatabase("ssm")
                ' The connection string is stored encrypted with clsTCryptStr, the form in which
                ' NConnectionString is kept.
                Call New clsTConfig().SetConfigValue("NConnectionString", sEncry.EncryptString(MariaDbConnString("ssm", "shopnet.example")))
            Case EnumDbType.DbTypeWserver
                CreateDatabase("wssm")
                ' The internet kind has no local setting here; its database is named by the WSSMDB
                ' row on the VV server, also encrypted.
                VVServer().ExecuteSql("replace into DBCONNECTDEFINE (NAME, VALUE) values ('WSSMDB', @p0)", sEncry.EncryptString(MariaDbConnString("wssm", "shopnet.example")))
        End Select
        Dim biz As New clsTBizSpxx(dbType)
        ' IsTesting is set before bizDbDataCreateDb, the last step, so database creation already
        ' runs in test mode.
        biz.IsTesting = True
        biz.bizDbDataCreateDb()
        Return biz
    End Function

    '测试自己在VV服务器上建的用户 (密码123456), 返回VV号
    Public Function NewVVUser(Optional ByVal iGolds As Integer = 0, Optional ByVal strMail As String = "", Optional ByVal strMobile As String = "") As String
        Dim db As clsTSql = VVServer()
        ' The CZ_ID from GetCZID("TST") is also used as the user name and is the key by which the
        ' new VV_ID is read back, so it must differ on every call.
        Dim strCzid As String = New clsTComm().GetCZID("TST")
        db.ExecuteSql("insert into VVUSERS (CZ_ID, VV_NAME, VV_PWD, VV_MAIL, VV_MOBILE, GOLDS) values (@p0, @p0, @p1, @p2, @p3, @p4)", strCzid, New clsTSafe().EnCrypt("123456"), strMail, strMobile, iGolds)
        Return CStr(db.ExecuteScalar("select VV_ID from VVUSERS where CZ_ID=@p0", strCzid))
    End Function

    '新的VV用户登陆, 返回VV号
    Public Function SignedIn(ByVal sBiz As clsTBizSpxx, Optional ByVal iGolds As Integer = 0) As String
        Dim strVVId As String = NewVVUser(iGolds)
        ' A failed sign-in stops the calling test here, before any job runs.
        Assert.Equal(DialogResult.OK, SignIn(sBiz, strVVId))
        Return strVVId
    End Function

    '如登陆窗口: 后台普通登陆
    Public Function SignIn(ByVal sBiz As clsTBizSpxx, ByVal strVVId As String, Optional ByVal strPwd As String = "123456") As DialogResult
        ' IsDbReady is refreshed from the live VV connection before the password check, as the
        ' sign-in window does; the VV id is passed twice.
        sBiz.IsDbReady = sBiz.sUserMod.sVVUser.isDbConnected()
        Return sBiz.bizUserIsPwdChkPassed(Nothing, Nothing, strVVId, strVVId, strPwd, False, False, True, False, 0, "1.0.0.0")
    End Function

    '窗体上绑定的表格 (勾选列colSelect, 选中的行)
    Public Function GridOf(ByVal dt As DataTable, Optional ByVal bCheck As Boolean = False, Optional ByVal iSelect As Integer = -1) As DataGridView
        ' The grid sits on a shown form because a DataGridView builds rows from its data source
        ' only once it has a handle and a binding context.
        Dim f As New Form
        ' Without the blank new-user row, RowCount equals the table's row count; DMail tests rely
        ' on this.
        Dim grid As New DataGridView With {.SelectionMode = DataGridViewSelectionMode.FullRowSelect, .AllowUserToAddRows = False}
        f.Controls.Add(grid)
        ' The check column is unbound and added before DataSource, so checked values live in the
        ' grid, not in the table.
        If bCheck Then grid.Columns.Add(New DataGridViewCheckBoxColumn With {.Name = "colSelect"})
        grid.DataSource = dt
        f.Show()
        ' Showing the form selects the first row. Clearing first leaves only the row chosen by
        ' iSelect selected; -1 means none.
        grid.ClearSelection()
        If iSelect >= 0 Then grid.Rows(iSelect).Selected = True
        Return grid
    End Function
End Module

''' <summary>
''' An SMTP server (Debian's python3-aiosmtpd) on port 25 of shopnet.example for one test; the
''' mails it receives are the files of a maildir. Tests that use it join the collection "biz".
''' </summary>
Public Class SmtpServer
    Implements IDisposable
    ''' <summary>
    ''' A new temp directory per server keeps each test's mails apart. Field initializers run in
    ''' order, so mDir is set before StartServer receives it.
    ''' </summary>
    Private ReadOnly mDir As String = Path.Combine(Path.GetTempPath(), "smtp-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly mProcess As Process = StartServer("-m aiosmtpd -n -u -l 127.0.0.1:25 -c aiosmtpd.handlers.Mailbox " & mDir, 25)

    '收到的邮件原文
    Public Function Mails() As String()
        Dim strNew As String = Path.Combine(mDir, "new")
        ' New mails are filed under new. Before the first mail arrives the folder may not exist,
        ' which gives an empty array rather than an exception.
        If Not Directory.Exists(strNew) Then Return New String() {}
        Return Directory.GetFiles(strNew).Select(Function(f) File.ReadAllText(f)).ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Waiting after Kill ensures the process has ended before the next test starts another
        ' server on the same port.
        If Not mProcess.HasExited Then mProcess.Kill()
        mProcess.WaitForExit()
    End Sub
End Class

''' <summary>
''' DisableParallelization stops this collection from running alongside any other, so the shared
''' business layers and the single SMTP port are never used by two tests at once.
''' </summary>
<CollectionDefinition("biz", DisableParallelization:=True)>
Public Class BizCollection
End Class
