''' <summary>
''' The relay window's jobs, each through its own fields and buttons as a user drives them.
''' </summary>
Public Class RelayTests

    <Fact>
    Public Sub StartRoutesByDirectoryAndThruKeepsTheServerInUse()
        Dim svA As New BackEnd("A")
        Dim svB As New BackEnd("B")
        ' Start's Trim check skips the blank line; /t is a THRU rule for B, yet its first request
        ' gets A, the server this connection already uses.
        Dim form As frmSVRMain = StartRelay(40, _
            "DEST,/a,localhost," & svA.Port & ",0,0,0", _
            "", _
            "THRU,/t,localhost," & svB.Port & ",0,0,0", _
            "DEST,/b,localhost," & svB.Port & ",0,0,0")

        Using wSock As Socket = Connect(form)
            Assert.EndsWith("<b>A</b>", Ask(wSock, "/a/index.html"))
            Assert.EndsWith("<b>A</b>", Ask(wSock, "/t/x"))
        End Using
        ' Waits until the closed connection's slot is handed back.
        WaitLog(form, "TRN OBJ RESET")
        ' The next connection takes the same slot, but has no server in use yet, so THRU takes
        ' the rule's server.
        Using wSock As Socket = Connect(form)
            Assert.EndsWith("<b>B</b>", Ask(wSock, "/t/x"))
            Assert.EndsWith("<b>B</b>", Ask(wSock, "/b"))
        End Using
        WaitLog(form, "TRN0271-I", 2)
    End Sub

    <Fact>
    Public Sub RulesOutOfTimeOrDayAndUnreachableServersAreRefused()
        Dim svA As New BackEnd("A")
        Dim wNow As Integer = CInt(DateTime.Now.TimeOfDay.TotalSeconds)
        ' Today's number is DayOfWeek + 1, with Sunday as 1, as /today uses; this gives the next
        ' day, wrapping: on Saturday (6) it yields (7 Mod 7) + 1 = 1, not 7.
        Dim wOtherDay As Integer = (DateTime.Now.DayOfWeek + 1) Mod 7 + 1
        ' The time fields are seconds since midnight; /early ends an hour ago but is kept at 1 or
        ' more, never 0 as in the open rules.
        Dim form As frmSVRMain = StartRelay(40, _
            "DEST,/late,localhost," & svA.Port & "," & (wNow + 3600) & ",0,0", _
            "DEST,/early,localhost," & svA.Port & ",0," & Math.Max(wNow - 3600, 1) & ",0", _
            "DEST,/day,localhost," & svA.Port & ",0,0," & wOtherDay, _
            "DEST,/down,localhost," & FreePort() & ",0,0,0", _
            "DEST,/noname,,80,0,0,0", _
            "DEST,/today,localhost," & svA.Port & "," & Math.Max(wNow - 3600, 0) & "," & (wNow + 3600) & "," & (DateTime.Now.DayOfWeek + 1))

        ' A refused request gets an empty answer: the relay closes the connection unanswered, so
        ' Ask ends on a zero-length read.
        For Each wPath As String In New String() {"/late", "/early", "/day", "/down", "/noname"}
            Using wSock As Socket = Connect(form)
                Assert.Equal("", Ask(wSock, wPath))
            End Using
        Next
        Using wSock As Socket = Connect(form)
            Assert.Equal("", Ask(wSock, "nopath"))
        End Using
        ' Six refusals, counting the path without a leading slash, split four and two between
        ' these IDs.
        WaitLog(form, "TRN0108-E", 4)
        WaitLog(form, "TRN0107-E", 2)

        Using wSock As Socket = Connect(form)
            Assert.EndsWith("<b>A</b>", Ask(wSock, "/today"))
        End Using
    End Sub

    <Fact>
    Public Sub ALaterRequestForAnotherServerSwitchesTheConnection()
        Dim svA As New BackEnd("A")
        Dim svB As New BackEnd("B")
        Dim form As frmSVRMain = StartRelay(40, _
            "DEST,/a,localhost," & svA.Port & ",0,0,0", _
            "DEST,/b,localhost," & svB.Port & ",0,0,0")

        Using wSock As Socket = Connect(form)
            Assert.EndsWith("<b>A</b>", Ask(wSock, "/a"))
            ' One client connection gets all three answers, so the relay must change back-end
            ' servers between requests.
            Assert.EndsWith("<b>B</b>", Ask(wSock, "/b"))
            Assert.EndsWith("<b>A</b>", Ask(wSock, "/a"))
        End Using
        WaitLog(form, "TRN0272-I")
        WaitLog(form, "TRN0275-I")
    End Sub

    <Fact>
    Public Sub StopEndsTheAcceptLoopAndStartCanBindTheSamePortAgain()
        Dim svA As New BackEnd("A")
        Dim form As frmSVRMain = StartRelay(40, "DEST,,localhost," & svA.Port & ",0,0,0")

        ' A second window on the same port fails to bind, and StartListening logs the
        ' SocketException as SVR0131-E.
        Dim other As New frmSVRMain
        other.Show()
        other.nudPort.Value = form.SyncSSPort
        other.btnStart.PerformClick()
        WaitLog(other, "SVR0131-E")

        form.btnStop.PerformClick()
        ' Stop's own connection is transaction 1; once it is handed on, the loop closes the
        ' listener and frees the port.
        WaitLog(form, "TRN0110-I 00000001 Disconnect Received")
        WaitLog(form, "SVR0102-I")
        form.btnStart.PerformClick()
        WaitLog(form, "SVR0101-I", 2)
        Using wSock As Socket = Connect(form)
            Assert.EndsWith("<b>A</b>", Ask(wSock, "/"))
        End Using
        form.btnStop.PerformClick()
        ' Start built a new SyncSvrSocket, and the count starts again: the client is 1 and Stop's
        ' connection is 2.
        WaitLog(form, "SVR0102-I 00000002")
    End Sub

    <Fact>
    Public Sub CountsAndCloseAllShowTheOpenConnections()
        Dim svA As New BackEnd("A")
        Dim form As frmSVRMain = StartRelay(40, "DEST,,localhost," & svA.Port & ",0,0,0")

        ' A client that resets before its first request gives its slot back.
        Using wReset As Socket = Connect(form)
            ' Linger on with a zero timeout makes the close send a reset.
            wReset.LingerState = New LingerOption(True, 0)
        End Using
        WaitLog(form, "TRN OBJ RESET")

        Using wRelayed As Socket = Connect(form), wIdle As Socket = Connect(form)
            Assert.EndsWith("<b>A</b>", Ask(wRelayed, "/"))
            form.btnConnectNum.PerformClick()
            ' The reset, relayed and idle clients are transactions 1 to 3, so each count line
            ' carries 00000003.
            WaitLog(form, "SVR1001-I 00000003 Connect Num=2/32000")
            form.btnOpnSockNum.PerformClick()
            ' Only the relayed client has opened a back-end socket.
            WaitLog(form, "SVR1101-I 00000003 SVR OpnSoc Num=1/1")
            WaitLog(form, "SVR1102-I 00000003 CLT OpnSoc Num=2/2")

            form.btnClsConnectAll.PerformClick()
            WaitLog(form, "SVR1201-I 00000003 SVR Soc Close No=0")
            WaitLog(form, "SVR1202-I 00000003 CLT Soc Close No=1")
            ' Zero-byte reads show the relay closed both clients; the ten-second receive timeout
            ' turns a hang into a failure.
            Assert.Equal(0, wRelayed.Receive(New Byte(9) {}))
            Assert.Equal(0, wIdle.Receive(New Byte(9) {}))
        End Using
    End Sub

    <Fact>
    Public Sub OnlyMessagesAtOrBelowTheLevelReachTheLogAndAChangeReachesLaterRelays()
        Dim svA As New BackEnd("A")
        Dim form As frmSVRMain = StartRelay(20, "DEST,/a,localhost," & svA.Port & ",0,0,0")

        Using wSock As Socket = Connect(form)
            Assert.EndsWith("<b>A</b>", Ask(wSock, "/a"))
        End Using
        Using wSock As Socket = Connect(form)
            Assert.Equal("", Ask(wSock, "/none"))
        End Using
        WaitLog(form, "TRN0108-E 00000002")
        Assert.DoesNotContain("TRN0111-I", form.txtLog.Text)

        ' ValueChanged stores the level in the field relay threads read through GetMSGLevel, so
        ' transaction 3 logs TRN0111-I but still not TRN0101-I.
        form.nudMSGLevel.Value = 30
        Using wSock As Socket = Connect(form)
            Assert.EndsWith("<b>A</b>", Ask(wSock, "/a"))
        End Using
        WaitLog(form, "TRN0111-I 00000003")
        Assert.DoesNotContain("TRN0101-I", form.txtLog.Text)
    End Sub

End Class
