''' <summary>
''' 类型化DataSet: 城市字典。列定义(Define)同时是本地数据库表的定义(见clsTSpxx.Schema.vb)。
''' </summary>
Public Class dsCnCity
    Inherits DataSet

    Public Sub New()
        DataSetName = "dsCnCity"
        Tables.Add(New CNCITYDataTable)
    End Sub

    Public Class CNCITYDataTable
        Inherits clsTDataTable(Of CNCITYRow)
        ''' <summary>
        ''' No column carries a type suffix, so all are text. CITY_ID is the key in mTableDefines
        ''' and the first value of each CNCITY dictionary row.
        ''' </summary>
        Friend Const Define As String = "CITY_ID,COUNTRY,PROVINCE,CITY"

        Public Sub New()
            MyBase.New("CNCITY", Define)
        End Sub
    End Class

    Public Class CNCITYRow
        Inherits DataRow

        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub
    End Class
End Class
