Imports System
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Test client that connects to a host, sends a disconnect message and logs whatever comes back.
''' </summary>
Public Class mySocket
	Public CfrmSVRMain As frmSVRMain

    ' ***********************************************************
    ' Establishes a socket connection of the given type and 
    ' protocol to the given server computer at the given port 
    ' number.
    ' ***********************************************************
    Private Shared Function connectSocket(ByVal server As String, _
            ByVal port As Integer) As Socket
        Dim s As Socket = Nothing
        Dim hostEntry As IPHostEntry = Nothing
        Dim tempSocket As Socket = Nothing

        Try
            ' Get host related information.
            hostEntry = Dns.Resolve(server)

		    ' Loop through the AddressList to obtain the supported 
		    ' AddressFamily. This is to avoid an exception that 
		    ' occurs when the host IP Address is not compatible 
		    ' with the address family 
		    ' (typical in the IPv6 case). 
		    Dim address As IPAddress
		    ' Addresses are tried in resolver order and the first connected socket is kept. A
		    ' failed Connect throws, which jumps to the handlers below, so later addresses are not
		    ' tried.
		    For Each address In hostEntry.AddressList
			    Debug.WriteLine("ipad=" & address.ToString())
			    Dim ipe As IPEndPoint = New _
				    IPEndPoint(address, port)
			    tempSocket = New Socket(ipe.AddressFamily, _
				    SocketType.Stream, ProtocolType.Tcp)

			    tempSocket.Connect(ipe)

			    If tempSocket.Connected Then
				    s = tempSocket
				    Debug.WriteLine("Client connect")
				    Exit For
			    End If
		    Next address
        Catch e As SocketException
            Console.WriteLine("SocketException caught!!!")
            Console.WriteLine("Source : " + e.Source)
            Console.WriteLine("Message : " + e.Message)
        Catch e As Exception
            Console.WriteLine("Exception caught!!!")
            Console.WriteLine("Source : " + e.Source)
            Console.WriteLine("Message : " + e.Message)
        Finally
            If s Is Nothing And Not (tempSocket Is Nothing) Then tempSocket.Close()
        End Try

		' This is Nothing when no address connected or when any exception was caught, so callers
		' must check for it.
		Return s
	End Function 'connectSocket

    ' ***********************************************************
    ' This method sends a disconnect message to the specified
    ' server and reads its reply.
    ' ***********************************************************
    Private Shared Function socketSendReceive(ByVal server As String, _
            ByVal port As Integer) As String
	    Dim ASCII As Encoding = Encoding.ASCII
        Dim msg As String = "<Disconnect>"
        Dim sendBytes As [Byte]() = ASCII.GetBytes(msg)
        ' New Byte(255) holds 256 bytes, so each Receive reads at most 256.
        Dim rcvBytes As [Byte]() = New [Byte](255) {}
        Dim s As Socket = Nothing
        Dim page As String = Nothing
        Dim bytes As Integer

        s = connectSocket(server, port)
        If s Is Nothing Then
            Return "Connection failed"
        End If
        Debug.WriteLine("Connect Successful")

        ' Send request to the server.
        s.Send(sendBytes, sendBytes.Length, SocketFlags.None)

        ' Receive the server text stream.
        bytes = 1
        ' This reads until the peer closes its side and Receive returns 0. Each chunk is only
        ' written to the debug output.
        Do While bytes > 0
            bytes = s.Receive(rcvBytes, rcvBytes.Length, SocketFlags.None)
            Debug.WriteLine("CL RCV1=" & ASCII.GetString(rcvBytes, 0, bytes))
        Loop
        s.Close()
        Return page
    End Function 'socketSendReceive 


    Public Shared Overloads Sub Main1()
        Main1(Environment.GetCommandLineArgs)
    End Sub

    Private Shared Overloads Sub Main1(ByVal args() As String)
        Dim server As String
        ' This is the same fixed port that SynchronousSocketListener binds to.
        Dim port As Integer = 11000
        ' GetCommandLineArgs puts the program path at index 0, so a length of 1 means no argument
        ' was given and the local host is used.
        If args.Length = 1 Then
            server = Dns.GetHostName()
        Else
            server = args(1)
        End If

        Debug.WriteLine("host=" & server)

        Dim reply As String = socketSendReceive(server, port)
        Console.WriteLine(reply)

    End Sub 'Main


     Public Sub main2(ByVal host As String, ByVal port As Integer)
        socketSendReceive(host, port)

    End Sub 'Main

End Class
