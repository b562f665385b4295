Namespace pub.Tools

    ''' <summary>
    ''' FTP设置: Init只保存服务器、目录、用户、密码和端口 (libUser的clsTUpdate下载时读取), 不连接.
    ''' </summary>
    Public Class clsTFtp
        ''' <summary>
        ''' Shared fields: Init on any instance changes what every reader of the properties sees.
        ''' Until Init runs, the strings are empty and the port is 21.
        ''' </summary>
        Private Shared mHost As String = ""
        Private Shared mRemoteDir As String = ""
        Private Shared mUser As String = ""
        Private Shared mPassword As String = ""
        Private Shared mPort As Integer = 21

        ''' <summary>
        ''' Stores the values as given, without checking them and without opening a connection.
        ''' </summary>
        Public Sub Init(ByVal strHost As String, ByVal strRemoteDir As String, ByVal strUser As String, ByVal strPassword As String, ByVal iPort As Integer)
            mHost = strHost
            mRemoteDir = strRemoteDir
            mUser = strUser
            mPassword = strPassword
            mPort = iPort
        End Sub

        ''' <summary>
        ''' Each property returns the value from the latest Init call.
        ''' </summary>
        Public Shared ReadOnly Property Host() As String
            Get
                Return mHost
            End Get
        End Property

        Public Shared ReadOnly Property RemoteDir() As String
            Get
                Return mRemoteDir
            End Get
        End Property

        Public Shared ReadOnly Property User() As String
            Get
                Return mUser
            End Get
        End Property

        Public Shared ReadOnly Property Password() As String
            Get
                Return mPassword
            End Get
        End Property

        Public Shared ReadOnly Property Port() As Integer
            Get
                Return mPort
            End Get
        End Property
    End Class

End Namespace
