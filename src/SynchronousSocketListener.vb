' A standalone test server that binds TCP port 11000 on the first address resolved for this host
' and serves one connection at a time. For each client it takes a single receive, prints it,
' replies with a fixed HTML page and closes the connection. The accept loop leaves only through an
' exception, after which the listener is closed and the program waits for a key.
Imports System
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Class SynchronousSocketListener

    ' Incoming data from the client.
    Public Shared data As String = Nothing

    Public Shared Sub StartListening()
		' New Byte(1024) allocates 1025 bytes, indexes 0 to 1024.
		Dim bytes As Byte() = New Byte(1024) {}

        ' Establish the local endpoint for the socket.
        Dim ipHostInfo As IPHostEntry = Dns.Resolve(Dns.GetHostName())
        ' The socket below is InterNetwork, so Bind expects this first address to be IPv4.
        Dim ipAddress As IPAddress = ipHostInfo.AddressList(0)
        Dim localEndPoint As IPEndPoint = New IPEndPoint(ipAddress, 11000)

        ' Create a TCP/IP socket.
        Dim listener As Socket = New Socket(AddressFamily.InterNetwork, _
            SocketType.Stream, ProtocolType.Tcp)

		Console.WriteLine( _
		"I just set the following properties of socket: " & _
		"Address Family = " & listener.AddressFamily.ToString() & vbCr & _
		"SocketType = " & listener.SocketType.ToString() & vbCr & _
		"ProtocolType = " & listener.ProtocolType.ToString())

        ' Bind the socket to the local endpoint and listen for incoming connections.
        Try
            listener.Bind(localEndPoint)
            ' Up to 10 pending connections can queue while one client is being served.
            listener.Listen(10)

            While True
                ' Start listening for connections.
                Console.WriteLine("Waiting for a connection...")
                Dim handler As Socket = listener.Accept()

                ' A client that drops its connection ends only its own exchange.
                Try
                    ' Incoming data from the client.
                    data = Nothing

					bytes = New Byte(1024) {}
                    ' Only one Receive call is made, so data holds just what arrived in that call,
                    ' at most 1025 bytes.
                    Dim bytesRec As Integer = handler.Receive(bytes)
                    data = data + Encoding.ASCII.GetString(bytes, 0, bytesRec)
                    Console.WriteLine("Text received : {0}", data)

                    ' Send HTML to client
                    data = "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD " & _
                   "HTML 4.0 Transitional//EN"" > " & vbCr & _
                   "<HTML><HEAD>" & vbCr & _
                   "<META http-equiv=Content-Type content=""text/html; " & _
                   "charset=shift_jis"">" & _
                   "</HEAD>" & vbCr & "<BODY>abcdef</BODY></HTML>"

					bytes = Encoding.ASCII.GetBytes(data)
                    handler.Send(bytes)
                    ' Shutting down both directions before Close lets the queued reply finish
                    ' before the socket is released.
                    handler.Shutdown(SocketShutdown.Both)
                    handler.Close()
                Catch e As SocketException
                    Console.WriteLine(e.ToString())
                    handler.Close()
                End Try
            End While

        Catch e As Exception
            Console.WriteLine(e.ToString())
        End Try
        ' Reached only after an exception leaves the endless accept loop.
        listener.Close()

        Console.WriteLine(vbCr & "Press ENTER to continue...")
        ' Blocks until input arrives, so Main2 returns 0 and Main sets the exit code only after
        ' that.
        Console.Read()

    End Sub 'StartListening

    Public Shared Sub Main()
        Environment.ExitCode = Main2(Environment.GetCommandLineArgs())
    End Sub

    Public Shared Function Main2(ByVal args As String()) As Integer
        StartListening()
        Return 0
    End Function
End Class
