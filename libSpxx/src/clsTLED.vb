''' <summary>
''' 顾客显示屏(串口, 2400 8N1)。每次调用向端口写一条命令(ASCII):
'''   Connect          ESC "@"                 初始化显示屏
'''   ShowLEDState(n)  ESC "s" n               点亮状态灯n (在线 = "2", 总计灯)
'''   ShowLEDCurry(x)  ESC "Q" "A" x CR        显示金额x, 如 ESC "QA12.50" CR
''' 端口名取wrich.config的键COMn, 没有时为"COMn"。串口打不开时(如socat的伪终端)按文件写入该路径。
''' 出错时不抛出异常: 记录错误, Init返回False, 其余返回-1。
''' </summary>
Public Class clsTLED
    ''' <summary>
    ''' Nothing in this class reads or sets bEnable.
    ''' </summary>
    Public bEnable As Boolean
    Private mPort As IO.Ports.SerialPort
    Private mStream As IO.Stream

    Public Enum LEDState
        在线 = 2
    End Enum

    '打开第iPort个显示屏端口, 成功返回True
    Public Function Init(ByVal iPort As Integer) As Boolean
        Try
            ' Closing whatever is open first lets Init be called again to switch ports without
            ' leaving the old handle open.
            If mPort IsNot Nothing Then mPort.Close()
            If mStream IsNot Nothing Then mStream.Close()
            mPort = Nothing
            mStream = Nothing
            ' For iPort 2 the config key is "COM2", and an empty value falls back to the port name
            ' "COM2".
            Dim strPort As String = New clsTConfig().GetConfigValue("COM" & iPort)
            If strPort.Length = 0 Then strPort = "COM" & iPort
            Try
                mPort = New IO.Ports.SerialPort(strPort, 2400, IO.Ports.Parity.None, 8, IO.Ports.StopBits.One)
                mPort.Open()
                mStream = mPort.BaseStream
            Catch exPort As Exception
                mPort = Nothing
                mStream = New IO.FileStream(strPort, IO.FileMode.Open, IO.FileAccess.Write, IO.FileShare.ReadWrite)
            End Try
            Return True
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return False
        End Try
    End Function

    Public Function Connect() As Integer
        ' Chr(27) is ESC.
        Return Send(Chr(27) & "@")
    End Function

    Public Function ShowLEDState(ByVal state As LEDState) As Integer
        ' The enum value is appended as text, so 在线 sends ESC, "s", "2".
        Return Send(Chr(27) & "s" & CInt(state))
    End Function

    Public Function ShowLEDCurry(ByVal strAmount As String) As Integer
        ' strAmount is sent exactly as given; characters outside ASCII become "?" during encoding.
        Return Send(Chr(27) & "QA" & strAmount & vbCr)
    End Function

    '写一条命令, 成功返回1
    Private Function Send(ByVal strCommand As String) As Integer
        Try
            Dim bytes() As Byte = Text.Encoding.ASCII.GetBytes(strCommand)
            ' Before a successful Init mStream is Nothing; the call throws, is logged, and returns
            ' -1.
            mStream.Write(bytes, 0, bytes.Length)
            mStream.Flush()
            Return 1
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function
End Class
