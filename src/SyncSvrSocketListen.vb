Partial Public Class SyncSvrSocket

    ''' <summary>
    ''' Set by the window's Stop before it sends &lt;Disconnect&gt;; the accept loop ends after
    ''' handing on the connection that woke it.
    ''' </summary>
    Public SVRStopFlg As Boolean

    ''' <summary>
    ''' Accept loop: each client gets a slot and its TRNSCont runs TRNStart on a thread of its own.
    ''' </summary>
    Public Sub StartListening(ByVal port As Integer)
        Dim listener As System.Net.Sockets.Socket = Nothing
        Dim client As System.Net.Sockets.Socket
        Dim wTRNSNo As Short

        SVRStopFlg = False
        Try
            listener = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, _
                System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)
            listener.Bind(New System.Net.IPEndPoint(System.Net.IPAddress.Any, port))
            listener.Listen(100)
            ConsMsgOut(10, TransactionNo, "SVR0101-I", "Listen Start Port=" + port.ToString)

            Do While SVRStopFlg = False
                client = listener.Accept()
                TransactionNo = TransactionNo + 1
                wTRNSNo = ResurveTRNSock()
                If wTRNSNo = MAXTRNSNo Then
                    ConsMsgOut(0, TransactionNo, "SVR0103-E", "TRN Socket Full")
                    client.Close()
                Else
                    CltSocket(wTRNSNo) = client
                    TRNSCNT(wTRNSNo).SetTRNInfo(wTRNSNo, TransactionNo)
                    TRNSCNT(wTRNSNo).SetCltSocket(client)
                    Dim threadTRN As New System.Threading.Thread(AddressOf TRNSCNT(wTRNSNo).TRNStart)
                    threadTRN.Name = "TRNStart"
                    threadTRN.Start()
                End If
            Loop
        Catch ex As System.Net.Sockets.SocketException
            ConsMsgOut(0, TransactionNo, "SVR0131-E", "SocketException caught!!!")
            ConsMsgOut(0, TransactionNo, "SVR0132-E", "Source : " + ex.Source)
            ConsMsgOut(0, TransactionNo, "SVR0133-E", "Message : " + ex.Message)
        End Try

        If Not (listener Is Nothing) Then
            listener.Close()
        End If
        ConsMsgOut(10, TransactionNo, "SVR0102-I", "Listen End")
    End Sub

End Class
