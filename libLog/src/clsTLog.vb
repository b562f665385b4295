'操作日志: init 记下数据库类型和数据对象
Public Class clsTLog
    Private mDbType As EnumDbType
    ''' <summary>
    ''' Kept untyped; init can be called again and replaces both fields.
    ''' </summary>
    Private mDataMe As Object

    Public Sub New()
    End Sub

    Public Sub init(ByVal dbType As EnumDbType, ByVal dataMe As Object)
        mDbType = dbType
        mDataMe = dataMe
    End Sub
End Class
