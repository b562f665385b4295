''' <summary>
''' 类型化DataSet: 行业字典。列定义(Define)同时是本地数据库表的定义(见clsTSpxx.Schema.vb)。
''' </summary>
Public Class dsDictBusi
    Inherits DataSet

    Public Sub New()
        DataSetName = "dsDictBusi"
        Tables.Add(New DICTBUSIDataTable)
    End Sub

    Public Class DICTBUSIDataTable
        Inherits clsTDataTable(Of DICTBUSIRow)
        ''' <summary>
        ''' Both columns are text, so codes such as "01" keep their leading zero.
        ''' </summary>
        Friend Const Define As String = "BUSI_ID,BUSI_NAME"

        Public Sub New()
            MyBase.New("DICTBUSI", Define)
        End Sub
    End Class

    Public Class DICTBUSIRow
        Inherits DataRow

        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub
    End Class
End Class
