' Keeps a fixed pool of transaction slots, each tying a TRNSCont object, a use flag and a client
' and server socket to one index, plus a table of destination servers with permitted times and
' weekdays. ResurveTRNSock hands out free slots in rotation and ClrTRNSockUseFlg hands them back.
' SetSVRTbl fills the destination table in call order. Log lines go through the form and are
' filtered by the level read at construction. The remaining methods count used slots and open
' sockets, or close every connected socket.
Imports System
Imports System.Net.Sockets

Partial Public Class SyncSvrSocket

	Public CfrmSVRMain As frmSVRMain
	
	''' <summary>
	''' Arrays declared (MAXTRNSNo) have one element more, so index MAXTRNSNo is also valid. That value is
	''' what ResurveTRNSock returns when every slot is taken.
	''' </summary>
	Private TRNSCNT(MAXTRNSNo) As TRNSCont
	''' <summary>
	''' True from the moment ResurveTRNSock hands out a slot until ClrTRNSockUseFlg releases it.
	''' </summary>
	Private TRNSockUseFlg(MAXTRNSNo) As Boolean
	''' <summary>
	''' Index where the next free-slot search starts. It persists between calls, so slots are handed
	''' out in rotation rather than always taking the lowest free index.
	''' </summary>
	Private TRNSockPtr As Short

	Private CltSocket(MAXTRNSNo) As System.Net.Sockets.Socket
	Private SvrSocket(MAXTRNSNo) As System.Net.Sockets.Socket

    Private TransactionNo As Long
	'-- SVR TABLE --
	Public SVRDefCMD(MAXSVRDestLst) As String		  '  HTTP Command(ex. GET /index.html HTTP/1.1)
	Public SVRDir(MAXSVRDestLst) As String		  '  Request URL Top(ex. GET /index.html HTTP/1.1)
	Public SVRName(MAXSVRDestLst) As String			  '  HTTP Server:dell.example.com:443 
	Public SVRPort(MAXSVRDestLst) As Integer				' HTTP Server Port:dell.example.com:443 (must be no use)
	Public SVRSTTime(MAXSVRDestLst) As Integer        		' HTTP Server Permit  StartTime(00000000-2190000) : AM/PM = 0:00-23:00    
	Public SVREDTime(MAXSVRDestLst) As Integer        		' HTTP Server Permit  EndTime(00000000-2190000) : AM/PM = 0:00-23:00    
	Public SVRWeek(MAXSVRDestLst) As Short         		' HTTP Server Permit  Week: 1234567:Mon/Tues/Wed/Thu/Fri/Sat/Sun 
    ''' <summary>
    ''' Number of table entries filled so far, which is also the index SetSVRTbl writes next.
    ''' </summary>
    Public SVRDestLstLNo As Short                
	Public Const MAXTRNSNo As Short = 32000
	Public Const MAXSVRDestLst As Short = 1000

	Public MSGLevel As Short

	Public Shared data As String = Nothing


    Public Sub New(ByVal frmMain As frmSVRMain)
        Dim wTRNSNo As Short

		CfrmSVRMain = frmMain
        ' Only indexes 0 to MAXTRNSNo-1 are set up. Index MAXTRNSNo serves only as the "none free"
        ' result.
        For wTRNSNo = 0 To MAXTRNSNo - 1
			TRNSCNT(wTRNSNo) = New TRNSCont(Me)
            TRNSockUseFlg(wTRNSNo) = False
        Next

        TransactionNo = 0
		SVRDestLstLNo = 0
        TRNSockPtr = 0
		' Cached once, so ConsMsgOut keeps filtering by this value even if the form's level
		' changes later. GetMSGLevel reads the current value instead.
		MSGLevel = CfrmSVRMain.GetMSGLevel()

	End Sub

    Public Function GetMSGLevel() As Short
        Return CfrmSVRMain.GetMSGLevel()
    End Function

    Public Sub SetSVRTbl(ByVal svDefCMD As String, ByVal svDir As String, ByVal svName As String, ByVal svPort As Integer, _
			ByVal svSTTime As Integer, ByVal svEDTime As Integer, ByVal svWeek As Short)
		SVRDefCMD(SVRDestLstLNo) = svDefCMD
		SVRDir(SVRDestLstLNo) = svDir
		SVRName(SVRDestLstLNo) = svName
		SVRPort(SVRDestLstLNo) = svPort
		SVRSTTime(SVRDestLstLNo) = svSTTime
		SVREDTime(SVRDestLstLNo) = svEDTime
		SVRWeek(SVRDestLstLNo) = svWeek
		SVRDestLstLNo = SVRDestLstLNo + 1
        ' Once full, the count stays at MAXSVRDestLst, so every later call overwrites element
        ' 1000. For example, the 1001st call writes index 1000 and leaves the count at 1000.
        if SVRDestLstLNo > MAXSVRDestLst then
            SVRDestLstLNo = MAXSVRDestLst
        End If
    End Sub

	''' <summary>
	''' Drops the socket references without closing them.
	''' </summary>
	Public Sub ClrTRNSockUseFlg(ByVal TRNSNo As Short)
		TRNSockUseFlg(TRNSNo) = false
		CltSocket(TRNSNo) = Nothing
		SvrSocket(TRNSNo) = Nothing
	End Sub

	Public Sub SetSVRSocket(ByVal SVRSock As System.Net.Sockets.Socket, ByVal TRNSNo As Short)
        SvrSocket(TRNSNo) = SVRSock
    End Sub

	''' <summary>
	''' Makes at most MAXTRNSNo probes, starting at TRNSockPtr, and marks the first free slot as
	''' used. For example, with the pointer at 5, slots 5 and 6 taken and 7 free, it returns 7 and
	''' leaves the pointer at 7. If every slot is taken, it returns 32000 and the pointer ends where
	''' it started.
	''' </summary>
	Public Function ResurveTRNSock() As Short

		Dim i As Short
		Dim TRNSock As Short = MAXTRNSNo

        For i = 0 To MAXTRNSNo - 1
            If TRNSockUseFlg(TRNSockPtr) = false Then
				TRNSock  = TRNSockPtr
                TRNSockUseFlg(TRNSockPtr) = True
                Exit For
            End If
            TRNSockPtr = TRNSockPtr + 1
            If TRNSockPtr >= MAXTRNSNo Then
                TRNSockPtr = 0
            End If
        Next

        Return TRNSock
    End Function


    ''' <summary>
    ''' Logs only when Level is no higher than the cached MSGLevel. The transaction number is padded
    ''' to eight digits, so 42 becomes "00000042", and longer numbers keep only their last eight
    ''' digits.
    ''' </summary>
    Public Overloads Sub ConsMsgOut(ByVal Level As Short, ByVal Transaction As Long, ByVal msgID As String, ByVal msg As String)

        if (MSGLevel >= Level) then
			CfrmSVRMain.ConsMsgOut(Level, msgId,  Right("0000000" + Transaction.ToString, 8) + " " + msg)
	    End If
    End Sub

    ''' <summary>
    ''' Same formatting as ConsMsgOut, but without level filtering.
    ''' </summary>
    Public Overloads Sub ConsMsgOutT(ByVal Level As Short, ByVal Transaction As Long, ByVal msgID As String, ByVal msg As String)
		CfrmSVRMain.ConsMsgOut(Level, msgId, Right("0000000" + Transaction.ToString, 8) + " " + msg)
    End Sub

    Public Sub SVRStart()

        StartListening(CfrmSVRMain.SyncSSPort)

    End Sub

	Public Sub DspConnectNum()
		Dim ConNum As Short = 0
		Dim i As Short
		For i = 0 To MAXTRNSNo - 1
			If TRNSockUseFlg(i) Then
				ConNum += 1
			End If
		Next
        ConsMsgOut(10, TransactionNo, "SVR1001-I", "Connect Num=" + ConNum.ToString + "/" + MAXTRNSNo.ToString)
	End Sub

	''' <summary>
	''' For each side, reports how many sockets are connected out of how many are non-null.
	''' </summary>
	Public Sub DspOpnSockNum()
		Dim CLTOpnNum As Short = 0
		Dim NowCLTOpnNum As Short = 0
		Dim SVROpnNum As Short = 0
		Dim NowSVROpnNum As Short = 0
		Dim i As Short
		For i = 0 To MAXTRNSNo - 1
			If SvrSocket(i) Is Nothing Then
			Else
				If SvrSocket(i).Connected Then
					NowSVROpnNum += 1
				End If
				SVROpnNum += 1
			End If

			If CltSocket(i) Is Nothing Then
			Else
				If CltSocket(i).Connected Then
					NowCLTOpnNum += 1
				End If
				CLTOpnNum += 1
			End If
		Next
		ConsMsgOut(10, TransactionNo, "SVR1101-I", "SVR OpnSoc Num=" + NowSVROpnNum.ToString() + "/" + SVROpnNum.ToString)
		ConsMsgOut(10, TransactionNo, "SVR1102-I", "CLT OpnSoc Num=" + NowCLTOpnNum.ToString() + "/" + CLTOpnNum.ToString)
	End Sub

	Public Sub ClsConnectAll()
		Dim i As Short
		' Read once: closing the server socket lets the relay's threads clear this slot meanwhile.
		Dim wCltSocket As System.Net.Sockets.Socket
		For i = 0 To MAXTRNSNo - 1
			If SvrSocket(i) Is Nothing Then
			Else
				' Only connected sockets are closed, and their references remain in the arrays.
				If SvrSocket(i).Connected Then
                    ConsMsgOut(10, TransactionNo, "SVR1201-I", "SVR Soc Close No=" + i.ToString())
                    SvrSocket(i).Close()
				End If
			End If

			wCltSocket = CltSocket(i)
			If wCltSocket Is Nothing Then
			Else
				If wCltSocket.Connected Then
                    ConsMsgOut(10, TransactionNo, "SVR1202-I", "CLT Soc Close No=" + i.ToString())
                    wCltSocket.Close()
				End If
			End If
		Next
	End Sub

End Class
