''' <summary>
''' The relay's window: port and message level fields, the log, and the buttons that drive
''' SyncSvrSocket. Every message of SyncSvrSocket, TRNSCont and TermSoc ends in ConsMsgOut.
''' </summary>
Public Class frmSVRMain
    Public SyncSSPort As Integer
    Private MSGLevel As Short
    Private SSSocket As SyncSvrSocket

    ''' <summary>
    ''' Kept in a field so relay threads read it without touching the control.
    ''' </summary>
    Public Function GetMSGLevel() As Short
        Return MSGLevel
    End Function

    ''' <summary>
    ''' Callable from any thread; a call from a relay thread is posted to the window's thread.
    ''' </summary>
    Public Sub ConsMsgOut(ByVal Level As Short, ByVal msgID As String, ByVal msg As String)
        If txtLog.InvokeRequired Then
            txtLog.BeginInvoke(New Action(Of Short, String, String)(AddressOf ConsMsgOut), Level, msgID, msg)
        Else
            txtLog.AppendText(msgID & " " & msg & vbCrLf)
        End If
    End Sub

    Private Sub nudMSGLevel_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles nudMSGLevel.ValueChanged
        MSGLevel = CShort(nudMSGLevel.Value)
    End Sub

    ''' <summary>
    ''' SVRDestLst.txt: one rule per line, the seven fields of SetSVRTbl comma separated.
    ''' </summary>
    Private Sub btnStart_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnStart.Click
        Dim wLine As String
        Dim wItem() As String

        SyncSSPort = CInt(nudPort.Value)
        SSSocket = New SyncSvrSocket(Me)
        For Each wLine In System.IO.File.ReadAllLines( _
                System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SVRDestLst.txt"))
            If wLine.Trim <> "" Then
                wItem = wLine.Split(","c)
                SSSocket.SetSVRTbl(wItem(0).Trim, wItem(1).Trim, wItem(2).Trim, CInt(wItem(3)), _
                                   CInt(wItem(4)), CInt(wItem(5)), CShort(wItem(6)))
            End If
        Next
        Dim threadSVR As New System.Threading.Thread(AddressOf SSSocket.SVRStart)
        threadSVR.IsBackground = True
        threadSVR.Start()
        ' One accept loop at a time: Stop can end only the loop of the SyncSvrSocket it holds.
        btnStart.Enabled = False
    End Sub

    ''' <summary>
    ''' The accept loop ends on the connection that carries this &lt;Disconnect&gt;.
    ''' </summary>
    Private Sub btnStop_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnStop.Click
        If SSSocket Is Nothing Then Exit Sub
        SSSocket.SVRStopFlg = True
        Dim wTermSoc As New TermSoc(Me)
        wTermSoc.main("localhost", SyncSSPort)
        btnStart.Enabled = True
    End Sub

    Private Sub btnConnectNum_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnConnectNum.Click
        If SSSocket Is Nothing Then Exit Sub
        SSSocket.DspConnectNum()
    End Sub

    Private Sub btnOpnSockNum_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOpnSockNum.Click
        If SSSocket Is Nothing Then Exit Sub
        SSSocket.DspOpnSockNum()
    End Sub

    Private Sub btnClsConnectAll_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnClsConnectAll.Click
        If SSSocket Is Nothing Then Exit Sub
        SSSocket.ClsConnectAll()
    End Sub
End Class
