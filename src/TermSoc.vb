' Sends a disconnect request to a relay listener and logs through the main form, filtered by the
' form's message level. main connects to the given host and port, writes "<Disconnect>", waits for
' one read and closes. TRNSCont.TRNStart treats that text as a disconnect request when it is a
' connection's first message.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Class TermSoc
    Public CfrmSVRMain As frmSVRMain
    ''' <summary>
    ''' Read once from the form when the object is built.
    ''' </summary>
    Public MSGLevel As Short
    ''' <summary>
    ''' Prefixes each message with the transaction number padded to eight digits, because Right
    ''' keeps the last eight characters. For example, 123 becomes "0000000123" and then "00000123",
    ''' and numbers longer than eight digits lose their leading digits.
    ''' </summary>
    Public Sub ConsMsgOut(ByVal Level As Short, ByVal Transaction As Long, _
                          ByVal msgID As String, ByVal msg As String)
        If MSGLevel >= Level Then
            CfrmSVRMain.ConsMsgOut(Level, msgID, _
                Right("0000000" & Transaction.ToString, 8) & " " & msg)
        End If
    End Sub
    ''' <summary>
    ''' Tries each DNS address in order and returns the first connected socket, or Nothing when none
    ''' connects; errors are logged instead of thrown.
    ''' </summary>
    Private Function connectSocket(ByVal server As String, ByVal port As Integer) As Socket
        Dim s As Socket = Nothing
        Dim iphe As IPHostEntry = Nothing
        Dim tmpS As Socket = Nothing
        Try
            ' Look up server using DNS
            iphe = Dns.Resolve(server)

            ' Attempt to connect to each address returned by DNS call

            Dim address As IPAddress
            For Each address In iphe.AddressList
                ConsMsgOut(30, 0, "TRM0101-I", _
                    "SVR Connection Established Address/Port = " & address.ToString & " / " & port.ToString)


                Dim endPoint As New IPEndPoint(address, port)
                tmpS = New Socket(endPoint.AddressFamily, _
                                    SocketType.Stream, ProtocolType.Tcp)
                tmpS.Connect(endPoint)

                If tmpS.Connected Then
                    ' If connection is successful, use the socket 
                    s = tmpS
                    ConsMsgOut(20, 0, "TRM0103-I", "Terminate connect established")
                    Exit For
                End If
            Next address
        Catch ex As SocketException
            ConsMsgOut(60, 0, "TRM0131-W", "SocketException caught!!!")
            ConsMsgOut(60, 0, "TRM0132-W", "Source : " & ex.Source)
            ConsMsgOut(60, 0, "TRM0133-W", "Message : " & ex.Message)
        Catch ex As Exception
            ConsMsgOut(60, 0, "TRM0141-W", "Exception caught!!!")
            ConsMsgOut(60, 0, "TRM0142-W", "Source : " & ex.Source)
            ConsMsgOut(60, 0, "TRM0143-W", "Message : " & ex.Message)
        Finally
            ' Closes the unused socket when no connection was kept.
            If s Is Nothing And Not (tmpS Is Nothing) Then tmpS.Close()
        End Try

        Return s
    End Function
    ''' <summary>
    ''' Connects, writes the disconnect text and waits for a single read, which returns once the
    ''' peer replies or closes. The socket is closed in Finally on every path, including the early
    ''' failure return.
    ''' </summary>
    Private Function socketSendReceive(ByVal server As String, _
                                       ByVal port As Integer) As String
        Dim enc As Encoding = Encoding.ASCII
        Dim str As String = "<Disconnect>"
        Dim msg As Byte() = enc.GetBytes(str)
        Dim rbuff(255) As Byte
        Dim rstr As String = Nothing
        Dim s As Socket = Nothing

        Try
            ' Connect using a TCP connection
            s = connectSocket(server, port)

            ' Make sure the connection was made successfully
            If s Is Nothing Then
                ConsMsgOut(10, 0, "TRM0201-E", "Terminate Connect failure!")
                Return "Connection failed"
            End If
            ConsMsgOut(10, 0, "TRM0202-I", "Disconnect MSG Send")

            ' Send request to the server
            s.Send(msg, msg.Length, SocketFlags.None)
            ' Receive the server reply
            s.Receive(rbuff, rbuff.Length, SocketFlags.None)
        Catch ex As SocketException
            ConsMsgOut(60, 0, "TRM0231-W", "SocketException caught!!!")
            ConsMsgOut(60, 0, "TRM0232-W", "Source : " & ex.Source)
            ConsMsgOut(60, 0, "TRM0233-W", "Message : " & ex.Message)
        Catch ex As Exception
            ConsMsgOut(60, 0, "TRM0241-W", "Exception caught!!!")
            ConsMsgOut(60, 0, "TRM0242-W", "Source : " & ex.Source)
            ConsMsgOut(60, 0, "TRM0243-W", "Message : " & ex.Message)
        Finally
            If Not (s Is Nothing) Then s.Close()
        End Try

        Return rstr
    End Function

    ''' <summary>
    ''' The string returned by socketSendReceive is discarded.
    ''' </summary>
    Public Sub main(ByVal host As String, ByVal port As Integer)
        socketSendReceive(host, port)
    End Sub
    Public Sub New(ByVal frmMain As frmSVRMain)
        CfrmSVRMain = frmMain
        MSGLevel = CfrmSVRMain.GetMSGLevel
    End Sub

End Class
