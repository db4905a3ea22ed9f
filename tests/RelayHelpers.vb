''' <summary>
''' Drives the relay window as a user does: the destination list file, the window's fields and
''' buttons, and plain sockets to the relay's port.
''' </summary>
Public Module RelayHelpers

    Public Function FreePort() As Integer
        Dim wListener As New TcpListener(IPAddress.Loopback, 0)
        wListener.Start()
        FreePort = CType(wListener.LocalEndpoint, IPEndPoint).Port
        wListener.Stop()
    End Function

    ''' <summary>
    ''' Writes SVRDestLst.txt beside the program, opens the window and clicks Start on a free port.
    ''' </summary>
    Public Function StartRelay(ByVal level As Short, ByVal ParamArray rules() As String) As frmSVRMain
        System.IO.File.WriteAllLines(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SVRDestLst.txt"), rules)
        Dim form As New frmSVRMain
        form.Show()
        form.nudMSGLevel.Value = level
        form.nudPort.Value = FreePort()
        form.btnStart.PerformClick()
        WaitLog(form, "SVR0101-I")
        Return form
    End Function

    ''' <summary>
    ''' Pumps the window's messages until its log holds text the given number of times; fails
    ''' after ten seconds.
    ''' </summary>
    Public Sub WaitLog(ByVal form As frmSVRMain, ByVal text As String, Optional ByVal times As Integer = 1)
        Dim wUntil As DateTime = DateTime.Now.AddSeconds(10)
        Do Until form.txtLog.Text.Split(New String() {text}, StringSplitOptions.None).Length > times
            Assert.True(DateTime.Now < wUntil, "not in the log: " & text & vbCrLf & form.txtLog.Text)
            Application.DoEvents()
            System.Threading.Thread.Sleep(10)
        Loop
    End Sub

    Public Function Connect(ByVal form As frmSVRMain) As Socket
        Dim wSock As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        wSock.ReceiveTimeout = 10000
        wSock.Connect("localhost", form.SyncSSPort)
        Return wSock
    End Function

    ''' <summary>
    ''' Sends one GET on the connection and reads until a BackEnd's whole answer or the end of the
    ''' stream.
    ''' </summary>
    Public Function Ask(ByVal sock As Socket, ByVal path As String) As String
        Dim wBuf(4095) As Byte
        Dim wText As String = ""
        Dim wLen As Integer
        sock.Send(Encoding.ASCII.GetBytes("GET " & path & " HTTP/1.1" & vbCrLf & "Host: relay" & vbCrLf & vbCrLf))
        Do
            wLen = sock.Receive(wBuf)
            wText &= Encoding.ASCII.GetString(wBuf, 0, wLen)
        Loop Until wLen = 0 Or wText.EndsWith("</b>")
        Return wText
    End Function

End Module

''' <summary>
''' A back-end HTTP server on loopback: answers every request on a kept-alive connection with
''' &lt;b&gt;Name&lt;/b&gt; and closes when the other side does.
''' </summary>
Public Class BackEnd
    Public ReadOnly Port As Integer
    Private ReadOnly Name As String
    Private ReadOnly Listener As TcpListener

    Public Sub New(ByVal svName As String)
        Name = svName
        Listener = New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Port = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Dim wThread As New System.Threading.Thread(AddressOf AcceptLoop)
        wThread.IsBackground = True
        wThread.Start()
    End Sub

    Private Sub AcceptLoop()
        Do
            Dim wThread As New System.Threading.Thread(AddressOf Answer)
            wThread.IsBackground = True
            wThread.Start(Listener.AcceptSocket())
        Loop
    End Sub

    Private Sub Answer(ByVal state As Object)
        Dim wSock As Socket = CType(state, Socket)
        Dim wBuf(4095) As Byte
        Dim wBody As String = "<b>" & Name & "</b>"
        Try
            Do While wSock.Receive(wBuf) > 0
                wSock.Send(Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Length: " & wBody.Length & vbCrLf & vbCrLf & wBody))
            Loop
        Catch ex As SocketException
        End Try
        wSock.Close()
    End Sub
End Class
