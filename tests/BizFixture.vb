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

    'VV服务器的替代库 (tests/run.sh 载入 stubs/vvserver.sql)
    Public Function VVServer() As clsTSql
        Dim db As New clsTSql
        db.ConnToSQLServer(MariaDbConnString("vvserver"))
        Return db
    End Function

    Public Sub SetVVConnection()
        Call New clsTConfig().SetConfigValue("VVConnectionString", MariaDbConnString("vvserver", "shopnet.example"))
    End Sub

    Private Function StartBiz(ByVal dbType As EnumDbType) As clsTBizSpxx
        SetVVConnection()
        Dim sEncry As New PCLASS_C001.pub.clsTCryptStr
        Select Case dbType
            Case EnumDbType.DbTypeAccess
                File.WriteAllBytes(Path.Combine(BinDir, "ydsale.mdb"), New Byte() {})
            Case EnumDbType.DbTypeSqlServer
                CreateDatabase("ssm")
                Call New clsTConfig().SetConfigValue("NConnectionString", sEncry.EncryptString(MariaDbConnString("ssm", "shopnet.example")))
            Case EnumDbType.DbTypeWserver
                CreateDatabase("wssm")
                VVServer().ExecuteSql("replace into DBCONNECTDEFINE (NAME, VALUE) values ('WSSMDB', @p0)", sEncry.EncryptString(MariaDbConnString("wssm", "shopnet.example")))
        End Select
        Dim biz As New clsTBizSpxx(dbType)
        biz.IsTesting = True
        biz.bizDbDataCreateDb()
        Return biz
    End Function
End Module

<CollectionDefinition("biz", DisableParallelization:=True)>
Public Class BizCollection
End Class
