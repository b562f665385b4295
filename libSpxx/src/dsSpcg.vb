''' <summary>
''' 类型化DataSet: 商品采购。列定义(Define)同时是本地数据库表的定义(见clsTSpxx.Schema.vb)。
''' </summary>
Public Class dsSpcg
    Inherits DataSet

    Public Sub New()
        DataSetName = "dsSpcg"
        ' The table is looked up later by its name "商品采购", so the name given in its constructor
        ' and the name used in the property must agree.
        Tables.Add(New 商品采购DataTable)
    End Sub

    Public ReadOnly Property 商品采购() As 商品采购DataTable
        Get
            Return CType(Tables("商品采购"), 商品采购DataTable)
        End Get
    End Property

    Public Class 商品采购DataTable
        Inherits clsTDataTable(Of 商品采购Row)
        ''' <summary>
        ''' Define lists eleven columns. 数量 is Int32 while both prices are Decimal, 操作时间 is
        ''' DateTime, and the untyped rest, including 进货单操作ID and CO_ID, are read as strings.
        ''' </summary>
        Friend Const Define As String = "操作ID,门市编号,参考进价:Decimal,上次进价:Decimal,商品条码,商品操作ID,数量:Int32,操作员,操作时间:DateTime,进货单操作ID,CO_ID"

        Public Sub New()
            MyBase.New("商品采购", Define)
        End Sub

        ''' <summary>
        ''' Returns a detached row; it joins the table only after Add商品采购Row.
        ''' </summary>
        Public Function New商品采购Row() As 商品采购Row
            Return CType(NewRow(), 商品采购Row)
        End Function

        Public Sub Add商品采购Row(ByVal row As 商品采购Row)
            ' Rows.Add throws ArgumentException if the row already belongs to this or another
            ' table, so each row from New商品采购Row can be added only once.
            Rows.Add(row)
        End Sub
    End Class

    Public Class 商品采购Row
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

        Public Property 参考进价() As Decimal
            Get
                ' 参考进价 and 上次进价 are separate Decimal cells. Each getter throws on DBNull, and
                ' nothing here copies one into the other.
                Return CType(Me("参考进价"), Decimal)
            End Get
            Set(ByVal value As Decimal)
                Me("参考进价") = value
            End Set
        End Property

        Public Property 上次进价() As Decimal
            Get
                Return CType(Me("上次进价"), Decimal)
            End Get
            Set(ByVal value As Decimal)
                Me("上次进价") = value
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

        Public Property 商品操作ID() As String
            Get
                Return Convert.ToString(Me("商品操作ID"))
            End Get
            Set(ByVal value As String)
                Me("商品操作ID") = value
            End Set
        End Property

        Public Property 数量() As Integer
            Get
                ' 数量 is an Integer, so fractional quantities cannot be stored. With Option Strict
                ' Off, a caller passing 2.5 gets VB's narrowing conversion, which rounds half to
                ' even and gives 2.
                Return CType(Me("数量"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("数量") = value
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

        Public Property 进货单操作ID() As String
            Get
                Return Convert.ToString(Me("进货单操作ID"))
            End Get
            Set(ByVal value As String)
                Me("进货单操作ID") = value
            End Set
        End Property

        Public Property CO_ID() As String
            Get
                ' CO_ID, like every text getter here, returns "" rather than throwing when the
                ' cell is null.
                Return Convert.ToString(Me("CO_ID"))
            End Get
            Set(ByVal value As String)
                Me("CO_ID") = value
            End Set
        End Property
    End Class
End Class
