''' <summary>
''' 类型化DataSet: 盘点信息。列定义(Define)同时是本地数据库表的定义(见clsTSpxx.Schema.vb)。
''' </summary>
Public Class dsPdxx
    Inherits DataSet

    Public Sub New()
        DataSetName = "dsPdxx"
        ' The PDXX property finds this table by the name "PDXX" passed in its constructor; a
        ' mismatch makes the property return Nothing.
        Tables.Add(New PDXXDataTable)
    End Sub

    Public ReadOnly Property PDXX() As PDXXDataTable
        Get
            Return CType(Tables("PDXX"), PDXXDataTable)
        End Get
    End Property

    Public Class PDXXDataTable
        Inherits clsTDataTable(Of PDXXRow)
        ''' <summary>
        ''' Define lists four columns: CZY and SPTM are untyped and read as strings, PDSL is Decimal
        ''' and PDDATE is DateTime.
        ''' </summary>
        Friend Const Define As String = "CZY,SPTM,PDSL:Decimal,PDDATE:DateTime"

        Public Sub New()
            MyBase.New("PDXX", Define)
        End Sub

        ''' <summary>
        ''' Returns a detached row. This table has no Add helper, so the row goes in through
        ''' PDXX.Rows.Add.
        ''' </summary>
        Public Function NewPDXXRow() As PDXXRow
            Return CType(NewRow(), PDXXRow)
        End Function
    End Class

    Public Class PDXXRow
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

        Public Property SPTM() As String
            Get
                Return Convert.ToString(Me("SPTM"))
            End Get
            Set(ByVal value As String)
                Me("SPTM") = value
            End Set
        End Property

        Public Property PDSL() As Decimal
            Get
                ' This throws InvalidCastException if PDSL is DBNull, whereas CZY and SPTM return
                ' "" for a null cell.
                Return CType(Me("PDSL"), Decimal)
            End Get
            Set(ByVal value As Decimal)
                Me("PDSL") = value
            End Set
        End Property

        Public Property PDDATE() As DateTime
            Get
                ' PDDATE behaves the same way on DBNull, and this class has no IsNull helper for
                ' it.
                Return CType(Me("PDDATE"), DateTime)
            End Get
            Set(ByVal value As DateTime)
                Me("PDDATE") = value
            End Set
        End Property
    End Class
End Class
