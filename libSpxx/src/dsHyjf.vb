''' <summary>
''' 类型化DataSet: 会员积分。列定义(Define)同时是本地数据库表的定义(见clsTSpxx.Schema.vb)。
''' </summary>
Public Class dsHyjf
    Inherits DataSet

    Public Sub New()
        DataSetName = "dsHyjf"
        Tables.Add(New HYJFDataTable)
    End Sub

    Public ReadOnly Property HYJF() As HYJFDataTable
        Get
            Return CType(Tables("HYJF"), HYJFDataTable)
        End Get
    End Property

    Public Class HYJFDataTable
        Inherits clsTDataTable(Of HYJFRow)
        ''' <summary>
        ''' MEMOINFO is in LONG_TEXT_COLUMNS, so MariaDB stores it as TEXT. USEDSCORE does not end
        ''' with "_ID", so it becomes DECIMAL(18,2). HYJF has no primary key and is indexed on HYID.
        ''' </summary>
        Friend Const Define As String = "CZY,CRDATE:DateTime,HYID,MEMOINFO,USEDSCORE:Decimal"

        Public Sub New()
            MyBase.New("HYJF", Define)
        End Sub

        Public Function NewHYJFRow() As HYJFRow
            Return CType(NewRow(), HYJFRow)
        End Function
    End Class

    Public Class HYJFRow
        Inherits DataRow

        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub

        Public Property CZY() As String
            Get
                Return Convert.ToString(Me("CZY"))
            End Get
            Set(ByVal value As String)
                Me("CZY") = value
            End Set
        End Property

        Public Property CRDATE() As DateTime
            Get
                ' CType throws on a DBNull CRDATE, and the USEDSCORE getter does the same. The
                ' String getters return "" instead.
                Return CType(Me("CRDATE"), DateTime)
            End Get
            Set(ByVal value As DateTime)
                Me("CRDATE") = value
            End Set
        End Property

        Public Property HYID() As String
            Get
                Return Convert.ToString(Me("HYID"))
            End Get
            Set(ByVal value As String)
                Me("HYID") = value
            End Set
        End Property

        Public Property MEMOINFO() As String
            Get
                Return Convert.ToString(Me("MEMOINFO"))
            End Get
            Set(ByVal value As String)
                Me("MEMOINFO") = value
            End Set
        End Property

        Public Property USEDSCORE() As Decimal
            Get
                Return CType(Me("USEDSCORE"), Decimal)
            End Get
            Set(ByVal value As Decimal)
                Me("USEDSCORE") = value
            End Set
        End Property
    End Class
End Class
