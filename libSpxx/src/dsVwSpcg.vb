''' <summary>
''' 类型化DataSet: 视图VW_SPXX_SPCG(商品采购及其商品信息)。列定义(Define)是该视图查询的列(视图见clsTSpxx.Schema.vb)。
''' </summary>
Public Class dsVwSpcg
    Inherits DataSet

    Public Sub New()
        DataSetName = "dsVwSpcg"
        Tables.Add(New VW_SPXX_SPCGDataTable)
    End Sub

    Public ReadOnly Property VW_SPXX_SPCG() As VW_SPXX_SPCGDataTable
        Get
            Return CType(Tables("VW_SPXX_SPCG"), VW_SPXX_SPCGDataTable)
        End Get
    End Property

    Public Class VW_SPXX_SPCGDataTable
        Inherits clsTDataTable(Of VW_SPXX_SPCGRow)
        ''' <summary>
        ''' Eight columns are listed but the row class exposes only six; 商品条码 and 上次进价 are reached
        ''' through the row indexer by name.
        ''' </summary>
        Friend Const Define As String = "商品条码,操作ID,商品名称,参考进价:Decimal,数量:Int32,上次进价:Decimal,VV_ID:Decimal,商品操作ID"

        Public Sub New()
            ' The name given here is the key that the VW_SPXX_SPCG property looks up in Tables.
            MyBase.New("VW_SPXX_SPCG", Define)
        End Sub

        Public Sub RemoveVW_SPXX_SPCGRow(ByVal row As VW_SPXX_SPCGRow)
            ' Unlike the VVINFO table, no typed row factory is offered; Rows.Remove drops the row
            ' and accepts the change at once, so no deletion is left pending.
            Rows.Remove(row)
        End Sub
    End Class

    Public Class VW_SPXX_SPCGRow
        Inherits DataRow

        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub

        Public Property 商品名称() As String
            Get
                Return Convert.ToString(Me("商品名称"))
            End Get
            Set(ByVal value As String)
                Me("商品名称") = value
            End Set
        End Property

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

        Public Property VV_ID() As Decimal
            Get
                ' VV_ID is Decimal here as in dsVVInfo, so values from the two tables compare
                ' without conversion.
                Return CType(Me("VV_ID"), Decimal)
            End Get
            Set(ByVal value As Decimal)
                Me("VV_ID") = value
            End Set
        End Property

        Public Property 数量() As Integer
            Get
                ' 数量 and 参考进价 cast without a DBNull test and throw on a null cell, while the text
                ' properties above return an empty string for it.
                Return CType(Me("数量"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("数量") = value
            End Set
        End Property

        Public Property 参考进价() As Decimal
            Get
                Return CType(Me("参考进价"), Decimal)
            End Get
            Set(ByVal value As Decimal)
                Me("参考进价") = value
            End Set
        End Property
    End Class
End Class
