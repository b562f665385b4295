''' <summary>
''' 类型化DataSet: 进货单。列定义(Define)同时是本地数据库表的定义(见clsTSpxx.Schema.vb)。
''' </summary>
Public Class dsJhd
    Inherits DataSet

    Public Sub New()
        DataSetName = "dsJhd"
        Tables.Add(New 进货单DataTable)
    End Sub

    Public ReadOnly Property 进货单() As 进货单DataTable
        Get
            ' This looks the table up by the name "进货单" that 进货单DataTable passes to its base
            ' constructor, so the two names must stay equal or this returns Nothing.
            Return CType(Tables("进货单"), 进货单DataTable)
        End Get
    End Property

    Public Class 进货单DataTable
        Inherits clsTDataTable(Of 进货单Row)
        ''' <summary>
        ''' Define lists ten columns: 进货日期 and 操作时间 are DateTime, 经办人ID and 删除标志 are Int32, the two
        ''' amounts are Decimal, and the untyped rest are read back as strings by the row class.
        ''' </summary>
        Friend Const Define As String = "操作ID,供货商操作ID,进货日期:DateTime,经办人ID:Int32,原始单据号,操作员,操作时间:DateTime,删除标志:Int32,实付金额:Decimal,应付金额:Decimal"

        Public Sub New()
            MyBase.New("进货单", Define)
        End Sub

        ''' <summary>
        ''' Returns a detached row. This table has no Add helper, so callers put the row in with
        ''' 进货单.Rows.Add.
        ''' </summary>
        Public Function New进货单Row() As 进货单Row
            Return CType(NewRow(), 进货单Row)
        End Function
    End Class

    Public Class 进货单Row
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

        Public Property 供货商操作ID() As String
            Get
                Return Convert.ToString(Me("供货商操作ID"))
            End Get
            Set(ByVal value As String)
                Me("供货商操作ID") = value
            End Set
        End Property

        Public Property 进货日期() As DateTime
            Get
                ' The DateTime cast throws InvalidCastException on a DBNull cell, and this class
                ' has no IsNull helper, so test IsNull("进货日期") first when the cell may be empty.
                Return CType(Me("进货日期"), DateTime)
            End Get
            Set(ByVal value As DateTime)
                Me("进货日期") = value
            End Set
        End Property

        Public Property 经办人ID() As Integer
            Get
                ' 经办人ID is Int32 while 操作ID and 供货商操作ID are strings, so the IDs in this row are
                ' not all of one type.
                Return CType(Me("经办人ID"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("经办人ID") = value
            End Set
        End Property

        Public Property 原始单据号() As String
            Get
                Return Convert.ToString(Me("原始单据号"))
            End Get
            Set(ByVal value As String)
                Me("原始单据号") = value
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

        Public Property 删除标志() As Integer
            Get
                Return CType(Me("删除标志"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("删除标志") = value
            End Set
        End Property

        Public Property 实付金额() As Decimal
            Get
                ' 实付金额 and 应付金额 are stored independently; nothing here links or compares them.
                Return CType(Me("实付金额"), Decimal)
            End Get
            Set(ByVal value As Decimal)
                Me("实付金额") = value
            End Set
        End Property

        Public Property 应付金额() As Decimal
            Get
                Return CType(Me("应付金额"), Decimal)
            End Get
            Set(ByVal value As Decimal)
                Me("应付金额") = value
            End Set
        End Property
    End Class
End Class
