''' <summary>
''' 网上共享商品库VW_SPXX的查询结果(clsTGSpxx.GetRemoteSpxx填入)。
''' </summary>
Public Class dsVwSpxx
    Inherits DataSet

    ''' <summary>
    ''' Adding the typed table here lets the VW_SPXX property find it by name right after
    ''' construction.
    ''' </summary>
    Public Sub New()
        DataSetName = "dsVwSpxx"
        Tables.Add(New VW_SPXXDataTable)
    End Sub

    Public ReadOnly Property VW_SPXX() As VW_SPXXDataTable
        Get
            ' Looks the table up by name and casts it, so the typed property works only while a
            ' table named "VW_SPXX" of this type is in Tables.
            Return CType(Tables("VW_SPXX"), VW_SPXXDataTable)
        End Get
    End Property

    Public Class VW_SPXXDataTable
        Inherits clsTDataTable(Of VW_SPXXRow)

        Public Sub New()
            ' The column names in this list must match the strings that the row properties below
            ' index by.
            MyBase.New("VW_SPXX", "操作ID,商品条码,商品名称,生产厂商", "操作ID")
        End Sub
    End Class

    Public Class VW_SPXXRow
        Inherits DataRow

        ''' <summary>
        ''' Friend: rows are created by the table through its DataRowBuilder, not by code outside
        ''' this assembly.
        ''' </summary>
        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub

        Public ReadOnly Property 操作ID() As String
            Get
                ' CStr on a DBNull value throws, so test with the Is...Null methods first; 操作ID
                ' has no such method.
                Return CStr(Me("操作ID"))
            End Get
        End Property

        Public ReadOnly Property 商品条码() As String
            Get
                Return CStr(Me("商品条码"))
            End Get
        End Property

        Public ReadOnly Property 商品名称() As String
            Get
                Return CStr(Me("商品名称"))
            End Get
        End Property

        Public Property 生产厂商() As String
            Get
                Return CStr(Me("生产厂商"))
            End Get
            Set(ByVal value As String)
                ' The new value is a pending change on the row until AcceptChanges is called.
                Me("生产厂商") = value
            End Set
        End Property

        Public Function Is商品条码Null() As Boolean
            Return IsNull("商品条码")
        End Function

        Public Function Is商品名称Null() As Boolean
            Return IsNull("商品名称")
        End Function

        Public Function Is生产厂商Null() As Boolean
            Return IsNull("生产厂商")
        End Function
    End Class

End Class
