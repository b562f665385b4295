''' <summary>
''' 类型化DataSet: POS销售单及其销售商品。列定义(Define)同时是本地数据库表的定义(见clsTSpxx.Schema.vb)。
''' </summary>
Public Class dsSpxs
    Inherits DataSet

    ''' <summary>
    ''' Two tables are registered, each under the name its own constructor passes to the base class,
    ''' and the two properties look them up by those same names. The constructor adds no
    ''' DataRelation between the tables.
    ''' </summary>
    Public Sub New()
        DataSetName = "dsSpxs"
        Tables.Add(New POS销售单DataTable)
        Tables.Add(New POS销售商品DataTable)
    End Sub

    Public ReadOnly Property POS销售单() As POS销售单DataTable
        Get
            ' This returns Nothing if the name does not match the table's, because Tables(name)
            ' yields Nothing for an unknown name.
            Return CType(Tables("POS销售单"), POS销售单DataTable)
        End Get
    End Property

    Public Class POS销售单DataTable
        Inherits clsTDataTable(Of POS销售单Row)
        ''' <summary>
        ''' Define lists eleven columns: the amounts are Decimal, both dates are DateTime, 删除标志 is
        ''' Int32, and the untyped rest are read back as strings.
        ''' </summary>
        Friend Const Define As String = "操作ID,应付金额:Decimal,实付金额:Decimal,会员操作ID,备注,操作时间:DateTime,销售日期:DateTime,删除标志:Int32,操作员,CO_ID,VV_ID"

        Public Sub New()
            ' Of all tables in these files, only this one passes a third argument to the base
            ' constructor, the column name 操作ID. The others pass just a name and Define.
            MyBase.New("POS销售单", Define, "操作ID")
        End Sub

        Public Function NewPOS销售单Row() As POS销售单Row
            Return CType(NewRow(), POS销售单Row)
        End Function

        ''' <summary>
        ''' Rows.Add throws ArgumentException for a row that is already in a table, and it also
        ''' throws if the row breaks any constraint the table carries.
        ''' </summary>
        Public Sub AddPOS销售单Row(ByVal row As POS销售单Row)
            Rows.Add(row)
        End Sub
    End Class

    Public Class POS销售单Row
        Inherits DataRow

        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub

        Public Property 操作ID() As String
            Get
                Return Convert.ToString(Me("操作ID"))
            End Get
            Set(ByVal value As String)
                Me("操作ID") = value
            End Set
        End Property

        Public Property 应付金额() As Decimal
            Get
                ' Each Decimal getter throws InvalidCastException on DBNull, so 应付金额 and 实付金额 must
                ' hold a value when read. Nothing here keeps them equal.
                Return CType(Me("应付金额"), Decimal)
            End Get
            Set(ByVal value As Decimal)
                Me("应付金额") = value
            End Set
        End Property

        Public Property 实付金额() As Decimal
            Get
                Return CType(Me("实付金额"), Decimal)
            End Get
            Set(ByVal value As Decimal)
                Me("实付金额") = value
            End Set
        End Property

        Public Property 会员操作ID() As String
            Get
                ' A row whose 会员操作ID cell is DBNull reads back as "" through this getter, not as
                ' Nothing.
                Return Convert.ToString(Me("会员操作ID"))
            End Get
            Set(ByVal value As String)
                Me("会员操作ID") = value
            End Set
        End Property

        Public Property 备注() As String
            Get
                Return Convert.ToString(Me("备注"))
            End Get
            Set(ByVal value As String)
                Me("备注") = value
            End Set
        End Property

        Public Property 操作时间() As DateTime
            Get
                Return CType(Me("操作时间"), DateTime)
            End Get
            Set(ByVal value As DateTime)
                Me("操作时间") = value
            End Set
        End Property

        Public Property 销售日期() As DateTime
            Get
                Return CType(Me("销售日期"), DateTime)
            End Get
            Set(ByVal value As DateTime)
                Me("销售日期") = value
            End Set
        End Property

        ''' <summary>
        ''' 删除标志 is an Integer, not a Boolean, and this class does not define which values it may
        ''' take.
        ''' </summary>
        Public Property 删除标志() As Integer
            Get
                Return CType(Me("删除标志"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("删除标志") = value
            End Set
        End Property

        Public Property 操作员() As String
            Get
                Return Convert.ToString(Me("操作员"))
            End Get
            Set(ByVal value As String)
                Me("操作员") = value
            End Set
        End Property

        Public Property CO_ID() As String
            Get
                Return Convert.ToString(Me("CO_ID"))
            End Get
            Set(ByVal value As String)
                Me("CO_ID") = value
            End Set
        End Property

        Public Property VV_ID() As String
            Get
                Return Convert.ToString(Me("VV_ID"))
            End Get
            Set(ByVal value As String)
                Me("VV_ID") = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' This looks up the second table by the name "POS销售商品" that its constructor passes; a mismatch
    ''' returns Nothing.
    ''' </summary>
    Public ReadOnly Property POS销售商品() As POS销售商品DataTable
        Get
            Return CType(Tables("POS销售商品"), POS销售商品DataTable)
        End Get
    End Property

    Public Class POS销售商品DataTable
        Inherits clsTDataTable(Of POS销售商品Row)
        ''' <summary>
        ''' Define lists fourteen columns. 销售数量 is Double while the prices and amounts are Decimal,
        ''' and 是否不积分 is Boolean.
        ''' </summary>
        Friend Const Define As String = "操作ID,商品操作ID,商品名称,销售单价:Decimal,打折率:Decimal,折后金额:Decimal,销售数量:Double,销售总金额:Decimal,销售操作ID,操作员,操作时间:DateTime,CO_ID,VV_ID,是否不积分:Boolean"

        Public Sub New()
            MyBase.New("POS销售商品", Define)
        End Sub

        Public Function NewPOS销售商品Row() As POS销售商品Row
            Return CType(NewRow(), POS销售商品Row)
        End Function

        ''' <summary>
        ''' Adds a row from NewPOS销售商品Row. Like AddPOS销售单Row, it throws ArgumentException if the row
        ''' is already in a table.
        ''' </summary>
        Public Sub AddPOS销售商品Row(ByVal row As POS销售商品Row)
            Rows.Add(row)
        End Sub
    End Class

    Public Class POS销售商品Row
        Inherits DataRow

        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub

        Public Property 操作ID() As String
            Get
                Return Convert.ToString(Me("操作ID"))
            End Get
            Set(ByVal value As String)
                Me("操作ID") = value
            End Set
        End Property

        Public Property 商品操作ID() As String
            Get
                Return Convert.ToString(Me("商品操作ID"))
            End Get
            Set(ByVal value As String)
                Me("商品操作ID") = value
            End Set
        End Property

        Public Property 商品名称() As String
            Get
                Return Convert.ToString(Me("商品名称"))
            End Get
            Set(ByVal value As String)
                Me("商品名称") = value
            End Set
        End Property

        Public Property 销售单价() As Decimal
            Get
                Return CType(Me("销售单价"), Decimal)
            End Get
            Set(ByVal value As Decimal)
                Me("销售单价") = value
            End Set
        End Property

        Public Property 打折率() As Decimal
            Get
                ' 打折率 and 折后金额 are stored independently; nothing here derives 折后金额 from 销售单价 and
                ' 打折率.
                Return CType(Me("打折率"), Decimal)
            End Get
            Set(ByVal value As Decimal)
                Me("打折率") = value
            End Set
        End Property

        Public Property 折后金额() As Decimal
            Get
                Return CType(Me("折后金额"), Decimal)
            End Get
            Set(ByVal value As Decimal)
                Me("折后金额") = value
            End Set
        End Property

        Public Property 销售数量() As Double
            Get
                ' 销售数量 is Double, and in VB a Decimal times a Double gives a Double. For example,
                ' 4.5D * 2.0 gives 9.0 as a Double, so under Option Strict On the product must be
                ' converted before it is passed to a Decimal setter such as 销售总金额.
                Return CType(Me("销售数量"), Double)
            End Get
            Set(ByVal value As Double)
                Me("销售数量") = value
            End Set
        End Property

        Public Property 销售总金额() As Decimal
            Get
                Return CType(Me("销售总金额"), Decimal)
            End Get
            Set(ByVal value As Decimal)
                Me("销售总金额") = value
            End Set
        End Property

        Public Property 销售操作ID() As String
            Get
                ' No constraint in this set ties 销售操作ID to any column of POS销售单; it is just a
                ' string cell.
                Return Convert.ToString(Me("销售操作ID"))
            End Get
            Set(ByVal value As String)
                Me("销售操作ID") = value
            End Set
        End Property

        Public Property 操作员() As String
            Get
                Return Convert.ToString(Me("操作员"))
            End Get
            Set(ByVal value As String)
                Me("操作员") = value
            End Set
        End Property

        Public Property 操作时间() As DateTime
            Get
                Return CType(Me("操作时间"), DateTime)
            End Get
            Set(ByVal value As DateTime)
                Me("操作时间") = value
            End Set
        End Property

        Public Property CO_ID() As String
            Get
                Return Convert.ToString(Me("CO_ID"))
            End Get
            Set(ByVal value As String)
                Me("CO_ID") = value
            End Set
        End Property

        Public Property VV_ID() As String
            Get
                Return Convert.ToString(Me("VV_ID"))
            End Get
            Set(ByVal value As String)
                Me("VV_ID") = value
            End Set
        End Property

        Public Property 是否不积分() As Boolean
            Get
                ' Reading this Boolean throws InvalidCastException when the cell is DBNull, so
                ' call Is是否不积分Null first when the value may be absent.
                Return CType(Me("是否不积分"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("是否不积分") = value
            End Set
        End Property

        Public Function Is是否不积分Null() As Boolean
            ' DataRow.IsNull returns True only for DBNull. A row fresh from NewPOS销售商品Row with
            ' nothing assigned here therefore reports True unless the column supplies a default.
            Return IsNull("是否不积分")
        End Function
    End Class
End Class
