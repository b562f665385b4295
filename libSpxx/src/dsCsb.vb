''' <summary>
''' 类型化DataSet: 参数表(代码表)。列定义(Define)同时是本地数据库表的定义(见clsTSpxx.Schema.vb)。
''' </summary>
Public Class dsCsb
    Inherits DataSet

    Public Sub New()
        DataSetName = "dsCsb"
        Tables.Add(New 参数表DataTable)
    End Sub

    Public ReadOnly Property 参数表() As 参数表DataTable
        Get
            Return CType(Tables("参数表"), 参数表DataTable)
        End Get
    End Property

    Public Class 参数表DataTable
        Inherits clsTDataTable(Of 参数表Row)
        ''' <summary>
        ''' CS_ID is Decimal and ends with "_ID", so it is stored as INTEGER on SQLite and BIGINT on
        ''' MariaDB. 参数表 has no primary key in mTableDefines.
        ''' </summary>
        Friend Const Define As String = "CS_ID:Decimal,CS_TypeCode,CS_TypeName,CS_ParaCode,CS_ParaName"

        Public Sub New()
            MyBase.New("参数表", Define)
        End Sub

        Public Function New参数表Row() As 参数表Row
            ' The cast holds because clsTDataTable is given 参数表Row as its row type.
            Return CType(NewRow(), 参数表Row)
        End Function

        Public Sub Add参数表Row(ByVal row As 参数表Row)
            Rows.Add(row)
        End Sub
    End Class

    Public Class 参数表Row
        Inherits DataRow

        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub

        Public Property CS_ID() As Decimal
            Get
                ' CType throws when CS_ID is DBNull. The String getters below use
                ' Convert.ToString, which turns DBNull into "".
                Return CType(Me("CS_ID"), Decimal)
            End Get
            Set(ByVal value As Decimal)
                Me("CS_ID") = value
            End Set
        End Property

        Public Property CS_TypeCode() As String
            Get
                Return Convert.ToString(Me("CS_TypeCode"))
            End Get
            Set(ByVal value As String)
                Me("CS_TypeCode") = value
            End Set
        End Property

        Public Property CS_TypeName() As String
            Get
                Return Convert.ToString(Me("CS_TypeName"))
            End Get
            Set(ByVal value As String)
                Me("CS_TypeName") = value
            End Set
        End Property

        Public Property CS_ParaCode() As String
            Get
                Return Convert.ToString(Me("CS_ParaCode"))
            End Get
            Set(ByVal value As String)
                Me("CS_ParaCode") = value
            End Set
        End Property

        Public Property CS_ParaName() As String
            Get
                Return Convert.ToString(Me("CS_ParaName"))
            End Get
            Set(ByVal value As String)
                Me("CS_ParaName") = value
            End Set
        End Property
    End Class
End Class
