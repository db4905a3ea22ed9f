' Relays one client connection to a back-end server picked from the routing table held by the
' SyncSvrSocket, for one transaction slot whose object is reused across transactions. SetTRNInfo
' and SetCltSocket prepare the slot, then TRNStart reads the client's first message, picks the
' server with FindSVRName, connects through connectSocket, forwards the message and starts two
' threads. SendToSvr copies client bytes to the server and may switch servers mid-session, while
' SendToClt copies server bytes back. The threads share CSvrSocket, CSVRChgFlg and the shared Cmut
' mutex to hand over a switched socket. Each thread calls ClrConnetFLG for its own direction, so
' the slot is released once both have ended.
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Class TRNSCont
    Public CSSSocket As SyncSvrSocket
    Public CCltSocket As Socket
    Public CSvrSocket As Socket
    ''' <summary>
    ''' Slot number passed to CSSSocket when the server socket is registered and when the slot is
    ''' released.
    ''' </summary>
    Public CTRNSNo As Short
    ''' <summary>
    ''' CCLTFlg belongs to the client-bound relay (SendToClt) and CSVRFlg to the server-bound relay
    ''' (SendToSvr); each stays True until that relay ends.
    ''' </summary>
    Public CCLTFlg As Boolean
    Public CSVRFlg As Boolean
    Public CTransactionNo As Long
    ''' <summary>
    ''' Threshold for ConsMsgOut: a message is written only when its level is at most this value, so
    ''' level 0 errors appear at any non-negative setting.
    ''' </summary>
    Public MSGLevel As Short
    ''' <summary>
    ''' True only during a SendToSvr pass that is replacing the server socket; while SendToClt sees
    ''' True it waits on Cmut.
    ''' </summary>
    Private CSVRChgFlg As Boolean
    ''' <summary>
    ''' Server name and port this transaction currently uses. A Nothing name means none has been
    ''' chosen yet, which makes a matching THRU entry take its table server.
    ''' </summary>
    Private CSVRName As String
    Private CSVRPort As Integer
    Private CSVRDir As String
    ''' <summary>
    ''' Shared by every instance, so server switches in all transactions run one at a time;
    ''' SendToSvr holds it across a switch and SendToClt waits on it.
    ''' </summary>
    Private Shared Cmut As Mutex = New Mutex
    ''' <summary>
    ''' Shared by every instance, so console messages from all relay threads reach CSSSocket one at
    ''' a time.
    ''' </summary>
    Private Shared CMSGmut As Mutex = New Mutex
    ''' <summary>
    ''' Takes the initial message level from the owning socket; TRNStart reads it again before each
    ''' transaction.
    ''' </summary>
    Public Sub New(ByVal SSSocket As SyncSvrSocket)
        CSSSocket = SSSocket
        MSGLevel = CSSSocket.GetMSGLevel
    End Sub
    ''' <summary>
    ''' Writes through CSSSocket only when Level is at most MSGLevel. For example, with MSGLevel 40
    ''' the level 30 and 40 messages appear, while the level 50 and 70 traces are dropped.
    ''' </summary>
    Public Sub ConsMsgOut(ByVal Level As Short, ByVal Transaction As Long, _
                          ByVal msgID As String, ByVal msg As String)
        CMSGmut.WaitOne()
        If MSGLevel >= Level Then
            CSSSocket.ConsMsgOutT(Level, Transaction, msgID, msg)
        End If
        CMSGmut.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' Both flags start True; each direction clears its own flag when it ends. The slot's object is
    ''' reused, so the server of its previous transaction is forgotten here.
    ''' </summary>
    Public Sub SetTRNInfo(ByVal TRNSNo As Short, ByVal TransactionNo As Long)
        CTRNSNo = TRNSNo
        CTransactionNo = TransactionNo
        CCLTFlg = True
        CSVRFlg = True
        ' As a result, a THRU entry matched by the new transaction's first message takes its
        ' server from the table.
        CSVRName = Nothing
    End Sub
    ''' <summary>
    ''' SVRflg True marks the server-bound side as done, False the client-bound side. The slot is
    ''' released by the call that finds the other flag already False; the lock lets only one
    ''' of two calls ending together find it.
    ''' </summary>
    Public Sub ClrConnetFLG(ByVal SVRflg As Boolean)
        SyncLock Me
            ' Example: after SetTRNInfo both flags are True. ClrConnetFLG(True) clears CSVRFlg and
            ' finds CCLTFlg still True, so nothing is released. The following ClrConnetFLG(False)
            ' clears CCLTFlg, finds CSVRFlg False and releases the slot, once.
            If SVRflg Then
                CSVRFlg = False
                If CCLTFlg = False Then
                    ConsMsgOut(40, CTransactionNo, "TRN0501-I", _
                         "TRN OBJ RESET(SVR) " & CTRNSNo.ToString)
                    CSSSocket.ClrTRNSockUseFlg(CTRNSNo)
                End If
            Else
                CCLTFlg = False
                If CSVRFlg = False Then
                    ConsMsgOut(40, CTransactionNo, "TRN0502-I", _
                         "TRN OBJ RESET(CLT) " & CTRNSNo.ToString)
                    CSSSocket.ClrTRNSockUseFlg(CTRNSNo)
                End If
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Stores the accepted client socket; it has to be set before TRNStart, which reads from it
    ''' first.
    ''' </summary>
    Public Sub SetCltSocket(ByRef CLTSocket As Socket)
        CCltSocket = CLTSocket
    End Sub
    ''' <summary>
    ''' Also registers the socket with CSSSocket under this slot number. TRNStart calls this even
    ''' when the connection failed, passing Nothing.
    ''' </summary>
    Public Sub SetSvrSocket(ByRef SvrSocket As Socket)
        CSvrSocket = SvrSocket
        CSSSocket.SetSVRSocket(SvrSocket, CTRNSNo)
    End Sub
    ''' <summary>
    ''' Picks the server for a request by scanning the routing entries of CSSSocket in order and
    ''' taking the first DEST or THRU entry whose directory, start time, end time and weekday all
    ''' match; entries with other commands are ignored. The directory is the second token of RCVData
    ''' split on spaces and carriage returns, e.g. "A /dir/x B" gives "/dir/x". When nothing
    ''' matches, the function returns False and leaves SVRName and SVRPort untouched.
    ''' </summary>
    Private Function FindSVRName(ByVal RCVData As String, _
                        ByRef SVRName As String, ByRef SVRPort As Integer, _
                        ByRef SVRDir As String) As Boolean
        Dim sp As String = " " & vbCr
        Dim okflg As Boolean

        Dim sptitle() As Char = sp.ToCharArray
        Dim splitbuf() As String = RCVData.Split(sptitle)
        Dim foundflg As Boolean = False
        Dim SVRNo As Short = 0
        Dim iDateTime As DateTime
        Dim curstm As Integer
        Dim timeflg As Boolean
        Dim endflg As Boolean
        Dim weekflg As Boolean

        iDateTime = DateTime.Now
        ' Seconds since midnight, compared with the entries' start and end times; e.g. 13:05:30
        ' gives 13*3600+5*60+30 = 47130.
        curstm = iDateTime.Hour * 3600 + iDateTime.Minute * 60 + iDateTime.Second

        'DEST/THRU ﾃﾞｨﾚｸﾄﾘ取り出し

        If splitbuf.Length < 2 Then
            SVRDir = ""
            Return False
        End If
        SVRDir = splitbuf(1)

        For SVRNo = 0 To CSSSocket.SVRDestLstLNo - 1
            '{"DEST","THRU"}
            If CSSSocket.SVRDefCMD(SVRNo) = "DEST" Or _
               CSSSocket.SVRDefCMD(SVRNo) = "THRU" Then
                'ﾃﾞｨﾚｸﾄﾘチェック
                okflg = False
                timeflg = False
                endflg = False
                weekflg = False
                ' An empty entry directory matches any request. Otherwise the entry's directory
                ' has to be a prefix of the request's, e.g. entry "/dir" matches "/dir/x".
                If CSSSocket.SVRDir(SVRNo) = "" Then
                    okflg = True
                Else
                    If CSSSocket.SVRDir(SVRNo) = Left(splitbuf(1), _
                            CSSSocket.SVRDir(SVRNo).Length) Then
                        okflg = True
                    Else
                        okflg = False
                    End If
                End If
                '開始時間
                If CSSSocket.SVRSTTime(SVRNo) = 0 Then
                    timeflg = True
                Else
                    If CSSSocket.SVRSTTime(SVRNo) <= curstm Then
                        timeflg = True
                    Else
                        timeflg = False
                    End If
                End If
                '終了時間
                If CSSSocket.SVREDTime(SVRNo) = 0 Then
                    endflg = True
                Else
                    If CSSSocket.SVREDTime(SVRNo) > curstm Then
                        endflg = True
                    Else
                        endflg = False
                    End If
                End If
                '曜日
                If CSSSocket.SVRWeek(SVRNo) = 0 Then
                    weekflg = True
                Else
                    If CSSSocket.SVRWeek(SVRNo) = iDateTime.DayOfWeek + 1 Then
                        weekflg = True
                    Else
                        weekflg = False
                    End If
                End If

                If okflg = True And timeflg = True And _
                    endflg = True And weekflg = True Then
                    ' A DEST entry always supplies its own server.
                    If CSSSocket.SVRDefCMD(SVRNo) = "DEST" Then
                        foundflg = True
                        SVRName = CSSSocket.SVRName(SVRNo)
                        SVRPort = CSSSocket.SVRPort(SVRNo)
                        Exit For
                    End If
                    ' A THRU entry keeps the server this transaction already uses, so a later
                    ' request that matches it causes no switch in SendToSvr. It supplies its table
                    ' server only before any server has been chosen.
                    If CSSSocket.SVRDefCMD(SVRNo) = "THRU" Then
                        foundflg = True
                        If CSVRName Is Nothing Then
                            SVRName = CSSSocket.SVRName(SVRNo)
                            SVRPort = CSSSocket.SVRPort(SVRNo)
                        Else
                            SVRName = CSVRName
                            SVRPort = CSVRPort
                        End If
                        Exit For
                    End If
                End If
            End If
        Next

        Return foundflg


    End Function

    ''' <summary>
    ''' Resolves the name with DNS and tries the returned addresses in order, returning the first
    ''' connected socket or Nothing. Failures are logged as warnings rather than thrown, so callers
    ''' test the result for Nothing.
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
            Dim endPoint As IPEndPoint
            ' An empty server name yields Nothing without any connect attempt.
            If server <> "" Then
                For Each address In iphe.AddressList
                    ConsMsgOut(40, CTransactionNo, "TRN0401-I", _
                        "Try to SVR Connect IPad=" & address.ToString & " Port=" & port.ToString)

                    endPoint = New IPEndPoint(address, port)
                    tmpS = New Socket(endPoint.AddressFamily, _
                                        SocketType.Stream, ProtocolType.Tcp)
                    ' A failing Connect throws, which leaves the loop through the handlers below
                    ' with s still Nothing.
                    tmpS.Connect(endPoint)

                    If tmpS.Connected Then
                        ' If connection is successful, use the socket 
                        s = tmpS
                        ConsMsgOut(40, CTransactionNo, "TRN0402-I", "SVR Connect Sucsess!")
                        Exit For
                    End If
                Next address
            End If
        Catch ex As SocketException
            ConsMsgOut(60, CTransactionNo, "TRN0431-W", "SocketException caught!!!")
            ConsMsgOut(60, CTransactionNo, "TRN0432-W", "Source : " & ex.Source)
            ConsMsgOut(60, CTransactionNo, "TRN0433-W", "Message : " & ex.Message)

        Catch ex As Exception
            ConsMsgOut(60, CTransactionNo, "TRN0441-W", "Exception caught!!!")
            ConsMsgOut(60, CTransactionNo, "TRN0442-W", "Source : " & ex.Source)
            ConsMsgOut(60, CTransactionNo, "TRN0443-W", "Message : " & ex.Message)

        Finally
            ' Closes the last socket created when none was kept; a connected socket is handed to
            ' the caller instead.
            If s Is Nothing And Not (tmpS Is Nothing) Then tmpS.Close()
        End Try

        Return s
    End Function

    ''' <summary>
    ''' Runs a transaction after SetTRNInfo and SetCltSocket. It reads the client's first message,
    ''' which is either a disconnect request or a request to route; on success it starts the two
    ''' relay threads and returns. Every path that does not start them closes the client socket and
    ''' clears both directions, so the slot is released.
    ''' </summary>
    Public Sub TRNStart()
        ' An upper bound of 1024 gives a 1025-byte buffer. The first message is taken from a
        ' single Receive of at most that many bytes, and the same bytes are later forwarded
        ' unchanged.
        Dim buffer(1024) As [Byte]
        Dim RCVStr As String
        Dim STRemPort As Integer

        Dim rlen As Integer
        Dim csSock As Socket
        Dim STSVRName As String
        Dim STSVRDir As String

        ' The object is reused, so the level is refreshed for each transaction.
        MSGLevel = CSSSocket.GetMSGLevel
        Try
            'クライアントのデータ受信

            rlen = CCltSocket.Receive(buffer)
            RCVStr = Encoding.ASCII.GetString(buffer, 0, rlen)

            ConsMsgOut(50, CTransactionNo, "TRN0109-I", _
                    "CLT AVAIL=" & CCltSocket.Available.ToString)

            'Disconect有
            If RCVStr = "<Disconnect>" Then
                ConsMsgOut(10, CTransactionNo, "TRN0110-I", _
                    "Disconnect Received")
                CCltSocket.Close()

                ' No relay thread was started, so clearing both directions in this order releases
                ' the slot on the second call.
                ClrConnetFLG(True)
                ClrConnetFLG(False)
            Else
                STSVRName = ""
                STSVRDir = ""
                If FindSVRName(RCVStr, STSVRName, STRemPort, STSVRDir) Then
                    ConsMsgOut(30, CTransactionNo, "TRN0111-I", _
                            "Target SVR Name=" & STSVRName & _
                            " Port=" & STRemPort.ToString & _
                            " Dir=" & STSVRDir)
                    'SVRへのソケットをコネクト
                    csSock = connectSocket(STSVRName, STRemPort)
                    ' Stored before the Nothing check, so on the failure path CSvrSocket is
                    ' Nothing and the handlers below skip closing it.
                    SetSvrSocket(csSock)
                    If csSock Is Nothing Then
                        ConsMsgOut(0, CTransactionNo, "TRN0107-E", _
                                "SVR connection skipped")
                        CCltSocket.Close()

                        ClrConnetFLG(True)
                        ClrConnetFLG(False)
                    Else
                        ' Recorded before the relay threads start, because SendToSvr compares
                        ' later requests with these values to decide whether to switch servers.
                        CSVRName = STSVRName
                        CSVRPort = STRemPort
                        CSVRDir = STSVRDir

                        ConsMsgOut(40, CTransactionNo, "TRN0101-I", _
                                "SVR connection established")
                        ConsMsgOut(50, CTransactionNo, "TRN0102-I", _
                                "Address Family = " & csSock.AddressFamily.ToString)
                        ConsMsgOut(50, CTransactionNo, "TRN0103-I", _
                                "SocketType     = " & csSock.SocketType.ToString)
                        ConsMsgOut(50, CTransactionNo, "TRN0104-I", _
                                "ProtocolType   = " & csSock.ProtocolType.ToString)
                        Dim RemoteAdr As IPEndPoint
                        RemoteAdr = CType(csSock.RemoteEndPoint, IPEndPoint)
                        ConsMsgOut(30, CTransactionNo, "TRN0105-I", _
                            "SVR Connection Established Address/Port = " & RemoteAdr.Address.ToString & " / " & RemoteAdr.Port.ToString)

                        ' The first message is forwarded on this thread before either relay thread
                        ' starts, so it reaches the server ahead of any later client bytes.
                        CSvrSocket.Send(buffer, rlen, SocketFlags.None)

                        ConsMsgOut(70, CTransactionNo, "TRN0161-I", _
                                        "MSG to SVR:" & RCVStr)
                        'SVR送信threadの起動
                        Dim threadSVR As New Thread( _
                                    New ThreadStart( _
                                            AddressOf SendToSvr))
                        threadSVR.Name = "SendToSVR"
                        threadSVR.Start()
                        ConsMsgOut(40, CTransactionNo, "TRN0120-I", _
                                "Send to SVR Thread start")
                        'クライアント送信threadの起動
                        Dim threadClt As New Thread( _
                                            New ThreadStart( _
                                                    AddressOf SendToClt))
                        threadClt.Name = "SendToCLT"
                        threadClt.Start()
                        ConsMsgOut(40, CTransactionNo, "TRN0121-I", _
                                "Send to CLT Thread start")
                    End If
                Else
                    'SVR Name not found
                    ConsMsgOut(0, CTransactionNo, "TRN0108-E", _
                            "SVR not found!")
                    CCltSocket.Close()

                    ClrConnetFLG(True)
                    ClrConnetFLG(False)
                End If
            End If
        Catch ex As SocketException
            ConsMsgOut(60, CTransactionNo, "TRN0131-W", "SocketException caught!!!")
            ConsMsgOut(60, CTransactionNo, "TRN0132-W", "Source : " & ex.Source)
            ConsMsgOut(60, CTransactionNo, "TRN0133-W", "Message : " & ex.Message)
            ' Closes whichever sockets exist and clears both directions, releasing the slot as the
            ' other failure paths do.
            CCltSocket.Close()
            If Not (CSvrSocket Is Nothing) Then CSvrSocket.Close()
            ClrConnetFLG(True)
            ClrConnetFLG(False)

        Catch ex As Exception
            ConsMsgOut(60, CTransactionNo, "TRN0141-W", "Exception caught!!!")
            ConsMsgOut(60, CTransactionNo, "TRN0142-W", "Source : " & ex.Source)
            ConsMsgOut(60, CTransactionNo, "TRN0143-W", "Message : " & ex.Message)
            CCltSocket.Close()
            If Not (CSvrSocket Is Nothing) Then CSvrSocket.Close()
            ClrConnetFLG(True)
            ClrConnetFLG(False)

        End Try

    End Sub
    ''' <summary>
    ''' Copies client bytes to the current server until the client closes or a socket error occurs.
    ''' A read that starts while nothing is queued is treated as a new request and routed again with
    ''' FindSVRName. If that request maps to a different server, the old server's send side is shut
    ''' down, a new connection replaces CSvrSocket under Cmut, and the request goes to the new
    ''' server. The thread ends by closing the server socket and clearing the server-bound flag.
    ''' </summary>
    Private Sub SendToSvr()
        'ソケットがコネクトされている間繰り返し受信
        Dim buffer(10240) As [Byte]
        Dim SVRPort1 As Integer
        Dim rlen As Integer
        Dim avail As Integer
        Dim flg0len As Boolean = False
        Dim csSock As Socket
        Dim loopflg As Boolean
        Dim RCVMSG As String

        ' Both sockets have to be connected on entry; otherwise the loop is skipped and only the
        ' closing steps run.
        If CCltSocket.Connected And CSvrSocket.Connected Then
            loopflg = True
        Else
            loopflg = False
        End If

        Do While loopflg
            Try
                ' Reset on each pass, so SendToClt sees True only while this pass is switching
                ' servers.
                CSVRChgFlg = False
                avail = CCltSocket.Available
                ' Queued bytes mean the read continues the previous message, and an empty queue
                ' means it starts a new one. For example, Available 300 forwards the data as it
                ' is, while Available 0 routes it first.
                If avail = 0 Then
                    flg0len = True
                Else
                    flg0len = False
                End If

                ConsMsgOut(50, CTransactionNo, "TRN0201-I", _
                        "CLT AVAIL=" & avail.ToString)
                rlen = CCltSocket.Receive(buffer)
                RCVMSG = Encoding.ASCII.GetString(buffer, 0, rlen)
                ' Zero bytes means the client closed its side.
                If rlen <> 0 Then
                    'クライアントから受信があれば
                    If flg0len = True Then
                        'メッセージがあれば
                        Dim SVRName1 As String = ""
                        Dim SVRDir1 As String = ""
                        If FindSVRName(RCVMSG, SVRName1, SVRPort1, SVRDir1) Then
                            If CSVRName = SVRName1 And CSVRPort = SVRPort1 Then
                                ConsMsgOut(40, CTransactionNo, "TRN0271-I", _
                                    "Same SVR Adrs Dir=" & SVRDir1)
                            Else
                                ' Set before taking Cmut, so when SendToClt sees the old server
                                ' end it waits for the new socket instead of ending the relay.
                                CSVRChgFlg = True
                                CSVRName = SVRName1
                                CSVRPort = SVRPort1
                                CSVRDir = SVRDir1
                                ConsMsgOut(40, CTransactionNo, "TRN0272-I", _
                                        "SVR Change Prosess start")

                                '処理の始まったソケットをシャットダウンする。
                                Cmut.WaitOne()
                                ' Cmut stays held until the new socket is stored, which keeps
                                ' SendToClt in its wait; it is released even when this throws.
                                Try
                                    ' Only the send side is shut down, so the old server can still
                                    ' finish its reply, which SendToClt keeps reading until it
                                    ' ends.
                                    Me.CSvrSocket.Shutdown(SocketShutdown.Send)
                                    ConsMsgOut(40, CTransactionNo, "TRN0273-I", _
                                            "SVR Socket Shutdown")
                                    ConsMsgOut(30, CTransactionNo, "TRN0274-I", _
                                            "Target SVR Name=" & SVRName1 & _
                                            " Port=" & SVRPort1.ToString & _
                                            " Dir=" & SVRDir1)
                                    csSock = connectSocket(SVRName1, SVRPort1)
                                    ConsMsgOut(40, CTransactionNo, "TRN0275-I", _
                                            "SVR New Socket Connect!")
                                    SetSvrSocket(csSock)
                                Finally
                                    Cmut.ReleaseMutex()
                                End Try
                                ConsMsgOut(40, CTransactionNo, "TRN0272-I", _
                                        "SVR Change Prosess end")

                            End If
                            CSvrSocket.Send(buffer, rlen, SocketFlags.None)
                            ConsMsgOut(70, CTransactionNo, "TRN0261-I", _
                                        "MSG to SVR:" & RCVMSG)
                        Else
                            ' No matching route: the data goes to the current server unchanged.
                            CSvrSocket.Send(buffer, rlen, SocketFlags.None)
                            ConsMsgOut(70, CTransactionNo, "TRN0262-I", _
                                            "MSG to SVR:" & RCVMSG)
                        End If
                    Else
                        CSvrSocket.Send(buffer, rlen, SocketFlags.None)
                        ConsMsgOut(70, CTransactionNo, "TRN0263-I", _
                                        "MSG to SVR:" & RCVMSG)


                    End If
                Else
                    'クライアントからのメッセージがない場合のシャットダウン
                    CSvrSocket.Shutdown(SocketShutdown.Send)
                    ConsMsgOut(50, CTransactionNo, "TRN0203-I", _
                        "SVR Socket Shutdown")
                    loopflg = False
                End If
            Catch ex As SocketException
                ConsMsgOut(60, CTransactionNo, "TRN0231-W", "SocketException caught!!!")
                ConsMsgOut(60, CTransactionNo, "TRN0232-W", "Source : " & ex.Source)
                ConsMsgOut(60, CTransactionNo, "TRN0233-W", "Message : " & ex.Message)
                loopflg = False
            Catch ex As Exception
                ConsMsgOut(60, CTransactionNo, "TRN0241-W", "Exception caught!!!")
                ConsMsgOut(60, CTransactionNo, "TRN0242-W", "Source : " & ex.Source)
                ConsMsgOut(60, CTransactionNo, "TRN0243-W", "Message : " & ex.Message)
                loopflg = False
            End Try
        Loop

        ' If the client is already gone, the server socket is closed here with a note; otherwise
        ' the check below closes it.
        If CCltSocket.Connected = False Then
            If CSvrSocket.Connected = True Then
                CSvrSocket.Close()
                ConsMsgOut(40, CTransactionNo, "TRN0251-I", _
                       "SVR Socket Close(Clt Already Closed)")
            End If
        End If

        If Not (CSvrSocket Is Nothing) Then
            If CSvrSocket.Connected = True Then
                CSvrSocket.Close()
                ConsMsgOut(40, CTransactionNo, "TRN0252-I", _
                       "SVR Socket Close")
            End If
        Else
            ConsMsgOut(40, CTransactionNo, "TRN0253-I", _
                        "SVR Socket is not exist")
        End If
        ' Marks the server-bound direction done; if SendToClt has already ended, this call
        ' releases the slot.
        ClrConnetFLG(True)
        ConsMsgOut(40, CTransactionNo, "TRN0254-I", _
                "Send To SVR Thread end ")

    End Sub

    ''' <summary>
    ''' Copies server bytes back to the client until the server closes or an error occurs.
    ''' CSvrSocket is read afresh on each pass, so after a switch by SendToSvr the new socket is
    ''' used. While CSVRChgFlg is set, the thread waits on Cmut until the switch is finished. It
    ''' ends by closing the client socket and clearing the client-bound flag.
    ''' </summary>
    Private Sub SendToClt()
        'ソケットがコネクトされている間繰り返し受信
        Dim buffer(10240) As [Byte]
        Dim rlen As Integer
        Dim avail As Integer
        Dim loopflg As Boolean
        Dim RCVMSG As String
        Dim RCVSock As Socket

        If CCltSocket.Connected And CSvrSocket.Connected Then
            loopflg = True
        Else
            loopflg = False
        End If

        Do While loopflg
            Try
                avail = CSvrSocket.Available
                ConsMsgOut(50, CTransactionNo, "TRN0301-I", _
                        "SVR AVAIL=" & avail.ToString)
                ' Kept in a local so the checks below can tell whether SendToSvr replaced
                ' CSvrSocket during this Receive.
                RCVSock = CSvrSocket
                rlen = RCVSock.Receive(buffer)
                RCVMSG = Encoding.ASCII.GetString(buffer, 0, rlen)

                If rlen <> 0 Then
                    CCltSocket.Send(buffer, rlen, SocketFlags.None)
                    ConsMsgOut(70, CTransactionNo, "TRN0361-I", _
                                "MSG to CLT:" & RCVMSG)
                Else
                    ' Zero bytes from the server end the relay unless a switch is in progress (the
                    ' new socket is awaited below) or has already replaced the socket read from.
                    If CSVRChgFlg = False And RCVSock Is CSvrSocket Then
                        CCltSocket.Shutdown(SocketShutdown.Send)
                        ConsMsgOut(50, CTransactionNo, "TRN0303-I", _
                                    "CLT Socket Shutdown")
                        loopflg = False
                    Else
                        ConsMsgOut(40, CTransactionNo, "TRN0304-W", _
                                    "Server Change Detect")
                    End If
                End If
                If CSVRChgFlg = True Then
                    ConsMsgOut(40, CTransactionNo, "TRN0371-I", _
                            "CLT Send Pending")
                    ' Taking Cmut and releasing it at once blocks until SendToSvr has stored the
                    ' new socket. The loop then resumes, even if this pass had decided to stop.
                    Cmut.WaitOne()
                    Cmut.ReleaseMutex()
                    ConsMsgOut(40, CTransactionNo, "TRN0372-I", _
                            "CLT Send Restart")
                    loopflg = True
                End If
                ' A replaced server socket that has ended is no longer read by either thread.
                If rlen = 0 And Not (RCVSock Is CSvrSocket) Then RCVSock.Close()
            Catch ex As SocketException
                ConsMsgOut(60, CTransactionNo, "TRN0331-W", "SocketException caught!!!")
                ConsMsgOut(60, CTransactionNo, "TRN0332-W", "Source : " & ex.Source)
                ConsMsgOut(60, CTransactionNo, "TRN0333-W", "Message : " & ex.Message)
                loopflg = False
            Catch ex As Exception
                ConsMsgOut(60, CTransactionNo, "TRN0341-W", "Exception caught!!!")
                ConsMsgOut(60, CTransactionNo, "TRN0342-W", "Source : " & ex.Source)
                ConsMsgOut(60, CTransactionNo, "TRN0343-W", "Message : " & ex.Message)
                loopflg = False
            End Try
        Loop
        ' When the server side has closed or was never set, the client is closed here with a note;
        ' otherwise the check below closes it.
        If Not (CSvrSocket Is Nothing) Then
            If CSvrSocket.Connected = False Then
                If CCltSocket.Connected = True Then
                    CCltSocket.Close()
                    ConsMsgOut(40, CTransactionNo, "TRN0351-I", _
                           "CLT Socket Close(Svr Already Closed)")
                End If
            End If
        Else
            If CCltSocket.Connected = True Then
                CCltSocket.Close()
                ConsMsgOut(40, CTransactionNo, "TRN0352-I", _
                       "CLT Socket Close(Svr is not exist)")
            End If
        End If

        If CCltSocket.Connected = True Then
            CCltSocket.Close()
            ConsMsgOut(40, CTransactionNo, "TRN0353-I", _
                   "CLT Socket Close")
        End If

        ' Marks the client-bound direction done; whichever relay thread gets here second releases
        ' the slot.
        ClrConnetFLG(False)
        ConsMsgOut(40, CTransactionNo, "TRN0354-I", _
                "Send To CLT Thread end ")


    End Sub

End Class
