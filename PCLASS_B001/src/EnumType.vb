Namespace pub

    '数据库类型: names that denote the same kind share a value
    Public Enum EnumDbType
        ''' <summary>
        ''' Names in one group share a number, so any of them compares equal to the others; ToString
        ''' and parsing see only the value, not which alias was meant.
        ''' </summary>
        DbTypeAccess = 1
        LocalDb = 1
        OleDB = 1
        Mdb = 1
        Pos = 1
        DbTypeSqlServer = 2
        LocalNetDb = 2
        SqlServer = 2
        LocalSql = 2
        Csb = 2
        ''' <summary>
        ''' DbTypeWserver, InternetDb, Center and both MySql names are all 3, so a test for one
        ''' matches the rest.
        ''' </summary>
        DbTypeWserver = 3
        InternetDb = 3
        Center = 3
        DbTypeMySql = 3
        MySql = 3
    End Enum

    '程序类型
    Public Enum EnumAppType
        SSSM = 1
        SpxxNLoginBack = 1
        StandAlone = 1
        Client = 1
        SSSMVIP = 2
        SpxxVipBack = 2
        SSSMFRE = 3
        SpxxFastBack = 3
        SPOS = 4
        SpxxNLoginFron = 4
        NSSM = 5
        acProvider = 5
        NetServer = 5
        Server = 5
        NPOS = 6
        acCustomer = 6
        WSSM = 7
        sslProvider = 7
        WPOS = 8
        sslCustomer = 8
        VVAD = 9
        SpxxWLoginFron = 9
        WSAD = 10
        SpxxSLoginFron = 10
    End Enum

    '库存变动类型
    Public Enum EnumKcbdType
        ''' <summary>
        ''' 0 is what an unset field of this type holds; 入库 and 采购入库 below are both 1.
        ''' </summary>
        DefaultValue = 0
        入库 = 1
        采购入库 = 1
        采购退货 = 2
        盘点调库 = 3
        盘点调整 = 4
    End Enum

End Namespace
