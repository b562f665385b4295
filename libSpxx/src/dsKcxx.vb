''' <summary>
''' 类型化DataSet: 库存信息。列定义(Define)同时是本地数据库表的定义(见clsTSpxx.Schema.vb)。
''' </summary>
Public Class dsKcxx
    Inherits DataSet

    Public Sub New()
        DataSetName = "dsKcxx"
        Tables.Add(New 库存信息DataTable)
    End Sub

    Public ReadOnly Property 库存信息() As 库存信息DataTable
        Get
            Return CType(Tables("库存信息"), 库存信息DataTable)
        End Get
    End Property

    ''' <summary>
    ''' This table has no typed row factory, and 库存信息Row exposes no column properties. Rows are
    ''' therefore read and written through the DataRow indexer, e.g. row("库存数量") as a Decimal.
    ''' </summary>
    Public Class 库存信息DataTable
        Inherits clsTDataTable(Of 库存信息Row)
        Friend Const Define As String = "商品操作ID,库存数量:Decimal,操作时间:DateTime"

        Public Sub New()
            MyBase.New("库存信息", Define)
        End Sub
    End Class

    Public Class 库存信息Row
        Inherits DataRow

        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub
    End Class
End Class
