''' <summary>What the fixtures that start a stand-in server on 127.0.0.1 share.</summary>
Friend Module LocalServers
    ''' <summary>A port on 127.0.0.1 that nothing listens on now.</summary>
    Public Function FreePort() As Integer
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
    End Function

    ''' <summary>Whether a server accepts connections on the port within 10 s.</summary>
    Public Function WaitForListener(piPort As Integer) As Boolean
        For i = 1 To 100
            Try
                Using client As New Net.Sockets.TcpClient("127.0.0.1", piPort)
                    Return True
                End Using
            Catch ex As Net.Sockets.SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        Return False
    End Function
End Module
