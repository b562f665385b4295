''' <summary>
''' 类型化DataSet: 商品信息。列定义(Define)同时是本地数据库表的定义(见clsTSpxx.Schema.vb)。
''' </summary>
Public Class dsSpxx
    Inherits DataSet

    Public Sub New()
        DataSetName = "dsSpxx"
        Tables.Add(New 商品信息DataTable)
    End Sub

    Public ReadOnly Property 商品信息() As 商品信息DataTable
        Get
            ' This looks up the table by the name "商品信息" that its constructor passes, so both
            ' sides must use the same name or the property returns Nothing.
            Return CType(Tables("商品信息"), 商品信息DataTable)
        End Get
    End Property

    Public Class 商品信息DataTable
        Inherits clsTDataTable(Of 商品信息Row)
        ''' <summary>
        ''' Define lists eighteen columns: the two prices are Decimal, 是否不积分 and 是否使用 are Boolean,
        ''' 库存下限 is Int32, 操作时间 is DateTime, and the rest are untyped. CO_ID and VV_ID are in this
        ''' list, but 商品信息Row has no properties for them, so they are reached through the indexer,
        ''' e.g. row("CO_ID").
        ''' </summary>
        Friend Const Define As String = "操作ID,所属类别,商品条码,商品名称,商品简码,规格型号,商品单位,预设售价:Decimal,预设进价:Decimal,商品颜色,生产厂商,是否不积分:Boolean,库存下限:Int32,是否使用:Boolean,操作时间:DateTime,操作员,CO_ID,VV_ID"

        Public Sub New()
            MyBase.New("商品信息", Define)
        End Sub

        ''' <summary>
        ''' Returns a detached row; it becomes part of the table only after Add商品信息Row.
        ''' </summary>
        Public Function New商品信息Row() As 商品信息Row
            Return CType(NewRow(), 商品信息Row)
        End Function

        Public Sub Add商品信息Row(ByVal row As 商品信息Row)
            ' Rows.Add throws ArgumentException if the row is already in this or another table,
            ' and it throws if the row breaks a constraint the table carries.
            Rows.Add(row)
        End Sub
    End Class

    Public Class 商品信息Row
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

        Public Property 所属类别() As String
            Get
                Return Convert.ToString(Me("所属类别"))
            End Get
            Set(ByVal value As String)
                Me("所属类别") = value
            End Set
        End Property

        Public Property 商品条码() As String
            Get
                ' Text getters return "" for a null cell, so Is商品条码Null is the way to tell a
                ' missing 商品条码 from an empty one.
                Return Convert.ToString(Me("商品条码"))
            End Get
            Set(ByVal value As String)
                Me("商品条码") = value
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

        Public Property 商品简码() As String
            Get
                Return Convert.ToString(Me("商品简码"))
            End Get
            Set(ByVal value As String)
                Me("商品简码") = value
            End Set
        End Property

        Public Property 规格型号() As String
            Get
                Return Convert.ToString(Me("规格型号"))
            End Get
            Set(ByVal value As String)
                Me("规格型号") = value
            End Set
        End Property

        Public Property 商品单位() As String
            Get
                Return Convert.ToString(Me("商品单位"))
            End Get
            Set(ByVal value As String)
                Me("商品单位") = value
            End Set
        End Property

        Public Property 预设售价() As Decimal
            Get
                ' This throws InvalidCastException on DBNull, and Is预设售价Null lets callers check
                ' first. 预设进价 has no such helper, so it needs row.IsNull("预设进价").
                Return CType(Me("预设售价"), Decimal)
            End Get
            Set(ByVal value As Decimal)
                Me("预设售价") = value
            End Set
        End Property

        Public Property 预设进价() As Decimal
            Get
                Return CType(Me("预设进价"), Decimal)
            End Get
            Set(ByVal value As Decimal)
                Me("预设进价") = value
            End Set
        End Property

        Public Property 商品颜色() As String
            Get
                Return Convert.ToString(Me("商品颜色"))
            End Get
            Set(ByVal value As String)
                Me("商品颜色") = value
            End Set
        End Property

        Public Property 生产厂商() As String
            Get
                Return Convert.ToString(Me("生产厂商"))
            End Get
            Set(ByVal value As String)
                Me("生产厂商") = value
            End Set
        End Property

        Public Property 是否不积分() As Boolean
            Get
                ' 是否不积分 and 是否使用 cast directly and throw on DBNull, and this class has no named
                ' null check for either.
                Return CType(Me("是否不积分"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("是否不积分") = value
            End Set
        End Property

        Public Property 库存下限() As Integer
            Get
                ' 库存下限 is Int32, and nothing in this class compares it with any quantity.
                Return CType(Me("库存下限"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("库存下限") = value
            End Set
        End Property

        Public Property 是否使用() As Boolean
            Get
                Return CType(Me("是否使用"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("是否使用") = value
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

        Public Property 操作员() As String
            Get
                Return Convert.ToString(Me("操作员"))
            End Get
            Set(ByVal value As String)
                Me("操作员") = value
            End Set
        End Property

        ''' <summary>
        ''' Each Is...Null helper wraps DataRow.IsNull by column name, which is True only for
        ''' DBNull. Helpers exist for six columns: 商品条码, 商品名称, 商品简码, 商品单位, 预设售价 and 生产厂商.
        ''' </summary>
        Public Function Is商品条码Null() As Boolean
            Return IsNull("商品条码")
        End Function

        Public Function Is商品名称Null() As Boolean
            Return IsNull("商品名称")
        End Function

        Public Function Is商品简码Null() As Boolean
            Return IsNull("商品简码")
        End Function

        Public Function Is商品单位Null() As Boolean
            Return IsNull("商品单位")
        End Function

        Public Function Is预设售价Null() As Boolean
            ' 预设售价 is the only typed column here with a named null check; the other typed columns
            ' need IsNull called with the column name.
            Return IsNull("预设售价")
        End Function

        Public Function Is生产厂商Null() As Boolean
            Return IsNull("生产厂商")
        End Function
    End Class
End Class
