Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Starts a server program for the tests on a free 127.0.0.1 port and waits until the port takes
''' connections. A server that does not listen within the timeout is killed and the start fails.
''' </summary>
Public Module LocalServer

    Public Function Start(fileName As String, arguments As Func(Of Integer, String), timeout As TimeSpan) As (Server As Process, Port As Integer)
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Dim server = Process.Start(New ProcessStartInfo(fileName, arguments(port)) With {.UseShellExecute = False, .RedirectStandardError = True})
        server.BeginErrorReadLine()
        Dim sw = Stopwatch.StartNew
        Do
            Try
                Using client As New TcpClient("127.0.0.1", port)
                    Return (server, port)
                End Using
            Catch ex As SocketException
                If sw.Elapsed > timeout OrElse server.HasExited Then
                    If Not server.HasExited Then server.Kill()
                    Throw New TimeoutException($"{fileName} did not listen on port {port}.", ex)
                End If
                Threading.Thread.Sleep(100)
            End Try
        Loop
    End Function

End Module
