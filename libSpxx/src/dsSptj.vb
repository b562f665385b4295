''' <summary>
''' 类型化DataSet: 商品调价。列定义(Define)同时是本地数据库表的定义(见clsTSpxx.Schema.vb)。
''' </summary>
Public Class dsSptj
    Inherits DataSet

    Public Sub New()
        DataSetName = "dsSptj"
        ' This is the same single-table pattern: the name "商品调价" links the table's constructor and
        ' the property below.
        Tables.Add(New 商品调价DataTable)
    End Sub

    Public ReadOnly Property 商品调价() As 商品调价DataTable
        Get
            Return CType(Tables("商品调价"), 商品调价DataTable)
        End Get
    End Property

    Public Class 商品调价DataTable
        Inherits clsTDataTable(Of 商品调价Row)
        ''' <summary>
        ''' Define lists seven columns: the two prices are Decimal, 操作时间 is DateTime, and the rest
        ''' are untyped and read as strings.
        ''' </summary>
        Friend Const Define As String = "操作ID,门市编号,预设售价:Decimal,原先售价:Decimal,商品操作ID,商品条码,操作时间:DateTime"

        Public Sub New()
            MyBase.New("商品调价", Define)
        End Sub

        ''' <summary>
        ''' Returns a detached row. This table has no Add helper, so the row goes in through
        ''' 商品调价.Rows.Add.
        ''' </summary>
        Public Function New商品调价Row() As 商品调价Row
            Return CType(NewRow(), 商品调价Row)
        End Function
    End Class

    Public Class 商品调价Row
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

        Public Property 门市编号() As String
            Get
                Return Convert.ToString(Me("门市编号"))
            End Get
            Set(ByVal value As String)
                Me("门市编号") = value
            End Set
        End Property

        Public Property 预设售价() As Decimal
            Get
                ' 预设售价 and 原先售价 both cast straight to Decimal and throw InvalidCastException on
                ' DBNull. Nothing here computes one from the other or checks that they differ.
                Return CType(Me("预设售价"), Decimal)
            End Get
            Set(ByVal value As Decimal)
                Me("预设售价") = value
            End Set
        End Property

        Public Property 原先售价() As Decimal
            Get
                Return CType(Me("原先售价"), Decimal)
            End Get
            Set(ByVal value As Decimal)
                Me("原先售价") = value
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

        Public Property 商品条码() As String
            Get
                Return Convert.ToString(Me("商品条码"))
            End Get
            Set(ByVal value As String)
                Me("商品条码") = value
            End Set
        End Property

        Public Property 操作时间() As DateTime
            Get
                ' Like the prices, a DBNull 操作时间 throws when read, and this row class has no
                ' IsNull helper.
                Return CType(Me("操作时间"), DateTime)
            End Get
            Set(ByVal value As DateTime)
                Me("操作时间") = value
            End Set
        End Property
    End Class
End Class
