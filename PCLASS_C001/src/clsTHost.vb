Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets

Namespace pub

    '本机信息
    Public Class clsTHost

        '本机IPv4地址, 找不到时为127.0.0.1, 不抛出异常
        Public Function LocalIp() As String
            ' Returns the first IPv4 address of the first interface that is up and not loopback,
            ' in the order the system lists them.
            Try
                For Each nic As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
                    If nic.OperationalStatus = OperationalStatus.Up AndAlso nic.NetworkInterfaceType <> NetworkInterfaceType.Loopback Then
                        For Each addr As UnicastIPAddressInformation In nic.GetIPProperties().UnicastAddresses
                            If addr.Address.AddressFamily = AddressFamily.InterNetwork AndAlso Not IPAddress.IsLoopback(addr.Address) Then
                                Return addr.Address.ToString
                            End If
                        Next
                    End If
                Next
            Catch ex As Exception
            End Try
            ' Reached when no such address exists or when the enumeration throws.
            Return "127.0.0.1"
        End Function
    End Class

End Namespace
