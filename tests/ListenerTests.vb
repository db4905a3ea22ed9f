''' <summary>
''' Starts the test listener on a background thread with console output captured, waits up to ten
''' seconds for its ready line, then runs the client against port 11000 and checks the captured
''' output for the Disconnect text.
''' </summary>
Public Class ListenerTests

    ''' <summary>
    ''' mySocket sends &lt;Disconnect&gt; to the test back end and reads its page to the end.
    ''' </summary>
    <Fact>
    Public Sub TestClientReachesTheTestListener()
        Dim wOut As New System.IO.StringWriter
        Dim wOld As System.IO.TextWriter = Console.Out
        ' Output is redirected before the listener thread starts so its ready line is not missed.
        Console.SetOut(wOut)
        Try
            Dim wThread As New System.Threading.Thread(AddressOf SynchronousSocketListener.StartListening)
            wThread.IsBackground = True
            wThread.Start()
            Dim wUntil As DateTime = DateTime.Now.AddSeconds(10)
            Do Until wOut.ToString.Contains("Waiting for a connection") Or DateTime.Now > wUntil
                System.Threading.Thread.Sleep(10)
            Loop
            Call New mySocket().main2(Dns.GetHostName(), 11000)
        Finally
            ' The console is restored even when the client throws.
            Console.SetOut(wOld)
        End Try
        Assert.Contains("Text received : <Disconnect>", wOut.ToString)
    End Sub

End Class
