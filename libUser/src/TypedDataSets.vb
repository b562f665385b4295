' The typed DataSets of libUser, on PCLASS_B001.pub.clsTDataTable: each table lists its columns, each row
' has typed properties only for the columns the callers use.

'VV用户
Public Class dsVVUser
    Inherits DataSet

    ''' <summary>
    ''' A public ReadOnly field rather than a name lookup: the reference cannot be reassigned, and
    ''' its initializer runs before the constructor body, so the table already exists when New adds
    ''' it.
    ''' </summary>
    Public ReadOnly VVUSERS As New VVUSERSDataTable

    Public Sub New()
        DataSetName = "dsVVUser"
        ' Tables.Add stores this same object, so rows added through the VVUSERS field are the
        ' DataSet's rows.
        Tables.Add(VVUSERS)
    End Sub

    Public Class VVUSERSDataTable
        Inherits clsTDataTable(Of VVUSERSRow)

        Public Sub New()
            ' Twenty-eight columns, and the row class below has a property for each of them;
            ' STATE, GRADE, REMAIN and GOLDS are Int32, VV_ID is Decimal, and the rest, LogTime
            ' included, have no type suffix and are read as String.
            MyBase.New("VVUSERS", "VV_ID:Decimal,CZ_ID,VV_NAME,VV_PWD,VV_MOBILE,VV_MAIL,VV_TEL,ADDR1,ADDR2,ADDR3,ADDR4,ADDR5,CONT,ASK1,ANS1,ASK2,ANS2,ASK3,ANS3,STATE:Int32,GRADE:Int32,REMAIN:Int32,GOLDS:Int32,USERGROUP,WORKGROUP,LogIp,LogVer,LogTime")
        End Sub

        Public Function NewVVUSERSRow() As VVUSERSRow
            ' Returns a detached row; it joins the table only when a caller passes it to Rows.Add,
            ' which this table does not wrap.
            Return CType(NewRow(), VVUSERSRow)
        End Function
    End Class

    Public Class VVUSERSRow
        Inherits DataRow

        Friend Sub New(ByVal rb As DataRowBuilder)
            ' Rows come only from the table's builder; the Friend constructor keeps other
            ' assemblies from creating them.
            MyBase.New(rb)
        End Sub

        '未登陆的用户为0
        Public Property VV_ID() As Decimal
            Get
                ' The only null guard in this class: a missing id reads as 0, so 0 stands for both
                ' a stored value and an empty cell, and callers cannot tell them apart through
                ' this property.
                If IsNull("VV_ID") Then Return 0
                Return CType(Me("VV_ID"), Decimal)
            End Get
            Set(ByVal value As Decimal)
                Me("VV_ID") = value
            End Set
        End Property

        Public Property CZ_ID() As String
            Get
                ' Every string getter from here on uses CType, which throws InvalidCastException
                ' on DBNull, unlike the Convert.ToString getters in libSpxx; a row holding a null
                ' CZ_ID fails when read, not when loaded.
                Return CType(Me("CZ_ID"), String)
            End Get
            Set(ByVal value As String)
                Me("CZ_ID") = value
            End Set
        End Property

        Public Property VV_NAME() As String
            Get
                Return CType(Me("VV_NAME"), String)
            End Get
            Set(ByVal value As String)
                Me("VV_NAME") = value
            End Set
        End Property

        Public Property VV_PWD() As String
            Get
                Return CType(Me("VV_PWD"), String)
            End Get
            Set(ByVal value As String)
                Me("VV_PWD") = value
            End Set
        End Property

        Public Property VV_MOBILE() As String
            Get
                Return CType(Me("VV_MOBILE"), String)
            End Get
            Set(ByVal value As String)
                Me("VV_MOBILE") = value
            End Set
        End Property

        Public Property VV_MAIL() As String
            Get
                Return CType(Me("VV_MAIL"), String)
            End Get
            Set(ByVal value As String)
                Me("VV_MAIL") = value
            End Set
        End Property

        Public Property VV_TEL() As String
            Get
                Return CType(Me("VV_TEL"), String)
            End Get
            Set(ByVal value As String)
                Me("VV_TEL") = value
            End Set
        End Property

        ''' <summary>
        ''' ADDR1 to ADDR5 are five independent columns; nothing here fills them in order or
        ''' requires earlier ones to be set.
        ''' </summary>
        Public Property ADDR1() As String
            Get
                Return CType(Me("ADDR1"), String)
            End Get
            Set(ByVal value As String)
                Me("ADDR1") = value
            End Set
        End Property

        Public Property ADDR2() As String
            Get
                Return CType(Me("ADDR2"), String)
            End Get
            Set(ByVal value As String)
                Me("ADDR2") = value
            End Set
        End Property

        Public Property ADDR3() As String
            Get
                Return CType(Me("ADDR3"), String)
            End Get
            Set(ByVal value As String)
                Me("ADDR3") = value
            End Set
        End Property

        Public Property ADDR4() As String
            Get
                Return CType(Me("ADDR4"), String)
            End Get
            Set(ByVal value As String)
                Me("ADDR4") = value
            End Set
        End Property

        Public Property ADDR5() As String
            Get
                Return CType(Me("ADDR5"), String)
            End Get
            Set(ByVal value As String)
                Me("ADDR5") = value
            End Set
        End Property

        Public Property CONT() As String
            Get
                Return CType(Me("CONT"), String)
            End Get
            Set(ByVal value As String)
                Me("CONT") = value
            End Set
        End Property

        ''' <summary>
        ''' Each ASK column pairs with the ANS column of the same digit by name only; the class
        ''' keeps no link between them, so setting one leaves the other as it was.
        ''' </summary>
        Public Property ASK1() As String
            Get
                Return CType(Me("ASK1"), String)
            End Get
            Set(ByVal value As String)
                Me("ASK1") = value
            End Set
        End Property

        Public Property ANS1() As String
            Get
                Return CType(Me("ANS1"), String)
            End Get
            Set(ByVal value As String)
                Me("ANS1") = value
            End Set
        End Property

        Public Property ASK2() As String
            Get
                Return CType(Me("ASK2"), String)
            End Get
            Set(ByVal value As String)
                Me("ASK2") = value
            End Set
        End Property

        Public Property ANS2() As String
            Get
                Return CType(Me("ANS2"), String)
            End Get
            Set(ByVal value As String)
                Me("ANS2") = value
            End Set
        End Property

        Public Property ASK3() As String
            Get
                Return CType(Me("ASK3"), String)
            End Get
            Set(ByVal value As String)
                Me("ASK3") = value
            End Set
        End Property

        Public Property ANS3() As String
            Get
                Return CType(Me("ANS3"), String)
            End Get
            Set(ByVal value As String)
                Me("ANS3") = value
            End Set
        End Property

        Public Property STATE() As Integer
            Get
                ' The four Int32 getters from here to GOLDS throw on DBNull as the strings do, and
                ' CType also converts any other numeric type found in the cell, failing with an
                ' overflow if it exceeds Integer range.
                Return CType(Me("STATE"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("STATE") = value
            End Set
        End Property

        Public Property GRADE() As Integer
            Get
                Return CType(Me("GRADE"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("GRADE") = value
            End Set
        End Property

        Public Property REMAIN() As Integer
            Get
                Return CType(Me("REMAIN"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("REMAIN") = value
            End Set
        End Property

        Public Property GOLDS() As Integer
            Get
                Return CType(Me("GOLDS"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("GOLDS") = value
            End Set
        End Property

        Public Property USERGROUP() As String
            Get
                Return CType(Me("USERGROUP"), String)
            End Get
            Set(ByVal value As String)
                Me("USERGROUP") = value
            End Set
        End Property

        Public Property WORKGROUP() As String
            Get
                Return CType(Me("WORKGROUP"), String)
            End Get
            Set(ByVal value As String)
                Me("WORKGROUP") = value
            End Set
        End Property

        Public Property LogIp() As String
            Get
                ' LogIp, LogVer and LogTime are all plain strings; LogTime is not parsed, so
                ' comparing or sorting it goes by text, not by time.
                Return CType(Me("LogIp"), String)
            End Get
            Set(ByVal value As String)
                Me("LogIp") = value
            End Set
        End Property

        Public Property LogVer() As String
            Get
                Return CType(Me("LogVer"), String)
            End Get
            Set(ByVal value As String)
                Me("LogVer") = value
            End Set
        End Property

        Public Property LogTime() As String
            Get
                Return CType(Me("LogTime"), String)
            End Get
            Set(ByVal value As String)
                Me("LogTime") = value
            End Set
        End Property
    End Class
End Class

'VV用户和商家详细信息 (VVUSERS与dsVVUser同一结构)
Public Class dsVVUserInfo
    Inherits DataSet

    ''' <summary>
    ''' A separate instance of dsVVUser's table type, with the same columns and row class; it cannot
    ''' be dsVVUser's own table, since Tables.Add rejects a table already owned by another DataSet.
    ''' </summary>
    Public ReadOnly VVUSERS As New dsVVUser.VVUSERSDataTable
    ''' <summary>
    ''' VVUSERINFO and VVCOINFO each carry VV_ID as Decimal like VVUSERS, but no key or DataRelation
    ''' is declared here, so matching rows across the three tables by VV_ID is left to callers.
    ''' </summary>
    Public ReadOnly VVUSERINFO As New VVUSERINFODataTable
    Public ReadOnly VVCOINFO As New VVCOINFODataTable

    Public Sub New()
        DataSetName = "dsVVUserInfo"
        Tables.Add(VVUSERS)
        Tables.Add(VVUSERINFO)
        ' The order of adding fixes each table's index in Tables: 0 VVUSERS, 1 VVUSERINFO, 2
        ' VVCOINFO, for any code that reads by position.
        Tables.Add(VVCOINFO)
    End Sub

    Public Class VVUSERINFODataTable
        Inherits clsTDataTable(Of VVUSERINFORow)

        Public Sub New()
            ' Two columns only; VV_PROTECT has no default in this list, so check IsVV_PROTECTNull
            ' before reading it.
            MyBase.New("VVUSERINFO", "VV_ID:Decimal,VV_PROTECT:Int32")
        End Sub

        Public Function NewVVUSERINFORow() As VVUSERINFORow
            Return CType(NewRow(), VVUSERINFORow)
        End Function

        Public Sub AddVVUSERINFORow(ByVal row As VVUSERINFORow)
            ' Rows.Add throws if the row was made by another table or is already in this one, so
            ' pass rows from NewVVUSERINFORow that have not been added yet.
            Rows.Add(row)
        End Sub
    End Class

    Public Class VVUSERINFORow
        Inherits DataRow

        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub

        Public Property VV_ID() As Decimal
            Get
                Return CType(Me("VV_ID"), Decimal)
            End Get
            Set(ByVal value As Decimal)
                Me("VV_ID") = value
            End Set
        End Property

        Public Property VV_PROTECT() As Integer
            Get
                ' Throws InvalidCastException when the cell is DBNull; IsVV_PROTECTNull below is
                ' the way to test first.
                Return CType(Me("VV_PROTECT"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("VV_PROTECT") = value
            End Set
        End Property

        Public Function IsVV_PROTECTNull() As Boolean
            ' IsNull looks the column up by name; the name must match the column list exactly or
            ' the lookup throws.
            Return IsNull("VV_PROTECT")
        End Function
    End Class

    Public Class VVCOINFODataTable
        Inherits clsTDataTable(Of VVCOINFORow)

        Public Sub New()
            ' Eleven columns: VV_ID plus the company fields that dsVVInfo's VVINFO also carries,
            ' here without the extra ':0' part its IS_ entries have.
            MyBase.New("VVCOINFO", "VV_ID:Decimal,CO_NAME,CO_ADDR,CO_WEB,CO_BANK,CO_BANKACCOUNT,CO_BUSI,CO_DUTY,IS_STORE:Int32,IS_PRODUCER:Int32,IS_SUPPLIER:Int32")
        End Sub

        Public Function NewVVCOINFORow() As VVCOINFORow
            Return CType(NewRow(), VVCOINFORow)
        End Function

        Public Sub AddVVCOINFORow(ByVal row As VVCOINFORow)
            ' Same Rows.Add rules as AddVVUSERINFORow: a row from another table or one already
            ' added throws.
            Rows.Add(row)
        End Sub
    End Class

    Public Class VVCOINFORow
        Inherits DataRow

        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub

        Public Property VV_ID() As Decimal
            Get
                Return CType(Me("VV_ID"), Decimal)
            End Get
            Set(ByVal value As Decimal)
                Me("VV_ID") = value
            End Set
        End Property

        Public Property CO_NAME() As String
            Get
                ' Casts with CType like the rest of this class, so a null CO_NAME throws here; use
                ' IsCO_NAMENull first.
                Return CType(Me("CO_NAME"), String)
            End Get
            Set(ByVal value As String)
                Me("CO_NAME") = value
            End Set
        End Property

        Public Property CO_ADDR() As String
            Get
                Return CType(Me("CO_ADDR"), String)
            End Get
            Set(ByVal value As String)
                Me("CO_ADDR") = value
            End Set
        End Property

        Public Property CO_WEB() As String
            Get
                Return CType(Me("CO_WEB"), String)
            End Get
            Set(ByVal value As String)
                Me("CO_WEB") = value
            End Set
        End Property

        Public Property CO_BANK() As String
            Get
                Return CType(Me("CO_BANK"), String)
            End Get
            Set(ByVal value As String)
                Me("CO_BANK") = value
            End Set
        End Property

        Public Property CO_BANKACCOUNT() As String
            Get
                Return CType(Me("CO_BANKACCOUNT"), String)
            End Get
            Set(ByVal value As String)
                Me("CO_BANKACCOUNT") = value
            End Set
        End Property

        Public Property CO_BUSI() As String
            Get
                Return CType(Me("CO_BUSI"), String)
            End Get
            Set(ByVal value As String)
                Me("CO_BUSI") = value
            End Set
        End Property

        Public Property CO_DUTY() As String
            Get
                Return CType(Me("CO_DUTY"), String)
            End Get
            Set(ByVal value As String)
                Me("CO_DUTY") = value
            End Set
        End Property

        Public Property IS_STORE() As Integer
            Get
                ' The three IS_ getters cast to Integer with no null test; a row whose cells hold
                ' DBNull throws on read.
                Return CType(Me("IS_STORE"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("IS_STORE") = value
            End Set
        End Property

        Public Property IS_PRODUCER() As Integer
            Get
                Return CType(Me("IS_PRODUCER"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("IS_PRODUCER") = value
            End Set
        End Property

        Public Property IS_SUPPLIER() As Integer
            Get
                Return CType(Me("IS_SUPPLIER"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("IS_SUPPLIER") = value
            End Set
        End Property

        Public Function IsCO_NAMENull() As Boolean
            ' CO_NAME is the only column of this row with a null test; other columns must be known
            ' to be set before their getters are used.
            Return IsNull("CO_NAME")
        End Function
    End Class
End Class

'DMail列表 (内容不在列表中, 由GetDMailContent取得)
Public Class dsDmail
    Inherits DataSet

    ''' <summary>
    ''' Code can reach the rows through this field or through the DataSet's Tables collection; both
    ''' hold the same object after New runs.
    ''' </summary>
    Public ReadOnly DMAIL As New DMAILDataTable

    Public Sub New()
        DataSetName = "dsDmail"
        Tables.Add(DMAIL)
    End Sub

    Public Class DMAILDataTable
        Inherits clsTDataTable(Of DMAILRow)

        Public Sub New()
            ' Six columns: FROMVV and TOVV are Decimal like the VV_ID columns elsewhere, DTYPE is
            ' Int32 and CRDATE DateTime, while CZID and MEMO have no type suffix.
            MyBase.New("DMAIL", "CZID,FROMVV:Decimal,TOVV:Decimal,DTYPE:Int32,MEMO,CRDATE:DateTime")
        End Sub
    End Class

    ''' <summary>
    ''' No column properties: rows are read and written only through the indexer, e.g.
    ''' row("FROMVV"), and the cast to Decimal is up to the caller.
    ''' </summary>
    Public Class DMAILRow
        Inherits DataRow

        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub

    End Class
End Class

'文档信息: 疑问和消息
Public Class dsWdxx
    Inherits DataSet

    ''' <summary>
    ''' The field carries the same name that is passed to the base constructor, and the object added
    ''' in New is this one, so field and collection share one table.
    ''' </summary>
    Public ReadOnly 文档信息 As New 文档信息DataTable

    Public Sub New()
        DataSetName = "dsWdxx"
        Tables.Add(文档信息)
    End Sub

    Public Class 文档信息DataTable
        Inherits clsTDataTable(Of 文档信息Row)

        Public Sub New()
            ' Thirteen columns, each with a property below; 删除 is Boolean, 节点类型, 共享等级 and 处理状态 are
            ' Int32, 操作时间 is DateTime, and 修改时间 has no type suffix, so it is exposed as String.
            MyBase.New("文档信息", "操作ID,父节点ID,节点类型:Int32,共享等级:Int32,删除:Boolean,标题,内容,所有人,操作员,操作时间:DateTime,修改人员,修改时间,处理状态:Int32")
        End Sub

        Public Function New文档信息Row() As 文档信息Row
            Return CType(NewRow(), 文档信息Row)
        End Function

        Public Sub Add文档信息Row(ByVal row As 文档信息Row)
            ' Rows.Add rejects a row from another table or one already present; build the row with
            ' New文档信息Row first.
            Rows.Add(row)
        End Sub
    End Class

    Public Class 文档信息Row
        Inherits DataRow

        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub

        Public Property 操作ID() As String
            Get
                Return CType(Me("操作ID"), String)
            End Get
            Set(ByVal value As String)
                Me("操作ID") = value
            End Set
        End Property

        Public Property 父节点ID() As String
            Get
                ' Plain string with no check: nothing here verifies that the value matches the
                ' 操作ID of another row.
                Return CType(Me("父节点ID"), String)
            End Get
            Set(ByVal value As String)
                Me("父节点ID") = value
            End Set
        End Property

        Public Property 节点类型() As Integer
            Get
                Return CType(Me("节点类型"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("节点类型") = value
            End Set
        End Property

        Public Property 共享等级() As Integer
            Get
                ' 节点类型, 共享等级 and 处理状态 are bare Integers; this class defines no named values for
                ' them.
                Return CType(Me("共享等级"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("共享等级") = value
            End Set
        End Property

        Public Property 删除() As Boolean
            Get
                ' CType to Boolean throws on DBNull, so a row with 删除 unset cannot be tested
                ' through this property.
                Return CType(Me("删除"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("删除") = value
            End Set
        End Property

        Public Property 标题() As String
            Get
                Return CType(Me("标题"), String)
            End Get
            Set(ByVal value As String)
                Me("标题") = value
            End Set
        End Property

        Public Property 内容() As String
            Get
                Return CType(Me("内容"), String)
            End Get
            Set(ByVal value As String)
                Me("内容") = value
            End Set
        End Property

        Public Property 所有人() As String
            Get
                Return CType(Me("所有人"), String)
            End Get
            Set(ByVal value As String)
                Me("所有人") = value
            End Set
        End Property

        Public Property 操作员() As String
            Get
                Return CType(Me("操作员"), String)
            End Get
            Set(ByVal value As String)
                Me("操作员") = value
            End Set
        End Property

        Public Property 操作时间() As Date
            Get
                ' Typed as Date, the same type as DateTime, while 修改时间 below is a String, so only
                ' 操作时间 can be used in date arithmetic without parsing.
                Return CType(Me("操作时间"), Date)
            End Get
            Set(ByVal value As Date)
                Me("操作时间") = value
            End Set
        End Property

        Public Property 修改人员() As String
            Get
                Return CType(Me("修改人员"), String)
            End Get
            Set(ByVal value As String)
                Me("修改人员") = value
            End Set
        End Property

        Public Property 修改时间() As String
            Get
                ' Read with CType to String; a caller needing a date must parse this text itself.
                Return CType(Me("修改时间"), String)
            End Get
            Set(ByVal value As String)
                Me("修改时间") = value
            End Set
        End Property

        Public Property 处理状态() As Integer
            Get
                Return CType(Me("处理状态"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("处理状态") = value
            End Set
        End Property
    End Class
End Class

'消费流水 (视图VW_VVSPENDS)
Public Class dsVVSpend
    Inherits DataSet

    ''' <summary>
    ''' A plain clsTDataTable of DataRow, with no row subclass: all eight columns are read by name
    ''' through the indexer, e.g. CType(row("GOLDS"), Integer); ID is Int64, the only such column in
    ''' this file.
    ''' </summary>
    Public ReadOnly VW_VVSPENDS As New clsTDataTable(Of DataRow)("VW_VVSPENDS", "ID:Int64,VV_ID:Decimal,VV_NAME,SPTYPE,SPMEMO,SPCOUNT:Int32,GOLDS:Int32,CrDate:DateTime")

    Public Sub New()
        DataSetName = "dsVVSpend"
        ' The field is created by its initializer before this body runs, so the table added here
        ' is never Nothing.
        Tables.Add(VW_VVSPENDS)
    End Sub
End Class

'充值卡
Public Class dsCardInfo
    Inherits DataSet

    Public ReadOnly CARDINFO As New CARDINFODataTable

    Public Sub New()
        DataSetName = "dsCardInfo"
        Tables.Add(CARDINFO)
    End Sub

    Public Class CARDINFODataTable
        Inherits clsTDataTable(Of CARDINFORow)

        Public Sub New()
            ' Two columns; only CardValue has a property, and CARDNO is read through the indexer.
            MyBase.New("CARDINFO", "CARDNO,CardValue:Int32")
        End Sub

        Public Function NewCARDINFORow() As CARDINFORow
            Return CType(NewRow(), CARDINFORow)
        End Function
    End Class

    Public Class CARDINFORow
        Inherits DataRow

        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub

        Public Property CardValue() As Integer
            Get
                ' CType to Integer throws on DBNull or on a value outside Integer range.
                Return CType(Me("CardValue"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("CardValue") = value
            End Set
        End Property
    End Class
End Class

'软件注册记录
Public Class dsSoftRegV2
    Inherits DataSet

    Public ReadOnly SOFTREG As New SOFTREGDataTable

    Public Sub New()
        DataSetName = "dsSoftRegV2"
        Tables.Add(SOFTREG)
    End Sub

    Public Class SOFTREGDataTable
        Inherits clsTDataTable(Of SOFTREGRow)

        Public Sub New()
            ' Thirteen columns, each with a property below: four DateTime, three Decimal
            ' (USERVVID, PAYMONEY, REGMONTH), REGYEAR as Int32 and five strings.
            MyBase.New("SOFTREG", "SNCODE,PAYMEMO,REGCODE,REGDATE:DateTime,USERVVID:Decimal,PAYTYPE,PAYDATE:DateTime,VERTYPE,STARTDATE:DateTime,PAYMONEY:Decimal,REGMONTH:Decimal,REGYEAR:Int32,ENDDATE:DateTime")
        End Sub

        Public Function NewSOFTREGRow() As SOFTREGRow
            ' Returns a detached row; no Add method is offered, so callers put it into the table
            ' with Rows.Add.
            Return CType(NewRow(), SOFTREGRow)
        End Function
    End Class

    Public Class SOFTREGRow
        Inherits DataRow

        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub

        Public Property SNCODE() As String
            Get
                Return CType(Me("SNCODE"), String)
            End Get
            Set(ByVal value As String)
                Me("SNCODE") = value
            End Set
        End Property

        Public Property PAYMEMO() As String
            Get
                Return CType(Me("PAYMEMO"), String)
            End Get
            Set(ByVal value As String)
                Me("PAYMEMO") = value
            End Set
        End Property

        Public Property REGCODE() As String
            Get
                Return CType(Me("REGCODE"), String)
            End Get
            Set(ByVal value As String)
                Me("REGCODE") = value
            End Set
        End Property

        Public Property REGDATE() As Date
            Get
                Return CType(Me("REGDATE"), Date)
            End Get
            Set(ByVal value As Date)
                Me("REGDATE") = value
            End Set
        End Property

        Public Property USERVVID() As Decimal
            Get
                ' USERVVID is Decimal like VV_ID in the user tables, so the two can be compared
                ' without conversion.
                Return CType(Me("USERVVID"), Decimal)
            End Get
            Set(ByVal value As Decimal)
                Me("USERVVID") = value
            End Set
        End Property

        Public Property PAYTYPE() As String
            Get
                Return CType(Me("PAYTYPE"), String)
            End Get
            Set(ByVal value As String)
                Me("PAYTYPE") = value
            End Set
        End Property

        Public Property PAYDATE() As Date
            Get
                ' PAYDATE and REGDATE are separate columns; neither is derived from the other
                ' here.
                Return CType(Me("PAYDATE"), Date)
            End Get
            Set(ByVal value As Date)
                Me("PAYDATE") = value
            End Set
        End Property

        Public Property VERTYPE() As String
            Get
                Return CType(Me("VERTYPE"), String)
            End Get
            Set(ByVal value As String)
                Me("VERTYPE") = value
            End Set
        End Property

        Public Property STARTDATE() As Date
            Get
                Return CType(Me("STARTDATE"), Date)
            End Get
            Set(ByVal value As Date)
                Me("STARTDATE") = value
            End Set
        End Property

        Public Property PAYMONEY() As Decimal
            Get
                Return CType(Me("PAYMONEY"), Decimal)
            End Get
            Set(ByVal value As Decimal)
                Me("PAYMONEY") = value
            End Set
        End Property

        Public Property REGMONTH() As Decimal
            Get
                ' REGMONTH is Decimal while REGYEAR is Int32; the getters cast to those types and
                ' throw on DBNull, as every getter in this class does.
                Return CType(Me("REGMONTH"), Decimal)
            End Get
            Set(ByVal value As Decimal)
                Me("REGMONTH") = value
            End Set
        End Property

        Public Property REGYEAR() As Integer
            Get
                Return CType(Me("REGYEAR"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("REGYEAR") = value
            End Set
        End Property

        Public Property ENDDATE() As Date
            Get
                ' No ordering between STARTDATE and ENDDATE is checked here; the setters accept
                ' any two dates.
                Return CType(Me("ENDDATE"), Date)
            End Get
            Set(ByVal value As Date)
                Me("ENDDATE") = value
            End Set
        End Property
    End Class
End Class
