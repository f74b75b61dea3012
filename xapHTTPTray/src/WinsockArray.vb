' Handles one TCP connection for a small SMTP-style responder. It pairs a Winsock with an SMTP
' protocol object that turns each received text chunk into a reply line. Winsock events drive
' everything: Connected sends the greeting, DataArrival feeds text (or raw bytes once a MIME
' boundary has been seen) to the SMTP object, and DoSMTPResponse writes the reply. Closing is
' deferred: sends and errors call Close, which only restarts a five-second timer, and the timer's
' Elapsed handler does the real socket close. StateChanged keeps the shared open-socket count and
' resets the SMTP state when the socket closes.
Imports System.Net.Sockets
Imports System.Threading
Imports System.Text
Imports System.IO
Public Class WinsockArray
    ''' <summary>
    ''' Runs the deferred close. Close restarts it, and it is stopped when it elapses or when the
    ''' socket reports Closed.
    ''' </summary>
    Public WithEvents CloseTimer As Timers.Timer
    Public WithEvents Winsock As Winsock
    ''' <summary>
    ''' Position of this connection in the shared oSMTPSocket array; DoSMTPResponse reaches its own
    ''' socket through that slot.
    ''' </summary>
    Public iIndex As Short
    Public LastSocketState As WinsockStates
    Private oParent As Object
    Private oRequest As Request
    Private oSMTP As SMTP
    Private oStream As MemoryStream
    Private sRemoteIP As String
    Private sBlockedPage As String
    Private sItemData As String

    Private bOnConnectResponse As Boolean
    Private thdResponse As Thread
    ''' <summary>
    ''' Values stored in oSMTP.State. SMTP_NULL makes DoSMTPResponse close the connection, and
    ''' SMTP_MIME makes DataArrival append raw bytes to oSMTP.Stream instead of parsing text.
    ''' </summary>
    Private Const SMTP_NULL As Short = 0
    Private Const SMTP_HEADER As Short = 1
    Private Const SMTP_DATA As Short = 2
    Private Const SMTP_MIME As Short = 3


    Public Sub New(ByRef Parent As Object, ByVal Index As Short)
        CloseTimer = New Timers.Timer
        oParent = Parent
        iIndex = Index
        Winsock = New Winsock
        oSMTP = New SMTP
        LastSocketState = WinsockStates.Closed
        ' Zeroes the shared open-socket counter that StateChanged adjusts, so every new instance
        ' resets it.
        iNumberofOpenSMTPSockets = 0
    End Sub

    ''' <summary>
    ''' When True, the connect greeting is produced from the CONN command rather than SMTP.
    ''' </summary>
    Public Overloads Property OnConnectResponse() As Boolean
        Get
            Return bOnConnectResponse
        End Get
        Set(ByVal value As Boolean)
            bOnConnectResponse = value
        End Set
    End Property

    Private Sub Winsock_ErrorReceived(ByVal sender As Object, ByVal e As WinsockErrorReceivedEventArgs) Handles Winsock.ErrorReceived
        If bTCPDebug Then TCPtsoWriteLine("ErrorReceived: socket " & iIndex & ", LastState=" & LastSocketState & ", CurrentState=" & Winsock.State & ", " & e.Message)
        ' An error is handled like a finished send: it schedules the delayed close.
        SendComplete()
    End Sub

    Public Sub Winsock_ConnectionRequest(ByVal sender As Object, ByVal e As WinsockConnectionRequestEventArgs) Handles Winsock.ConnectionRequest
        If bTCPDebug Then TCPtsoWriteLine("ConnectionRequest: socket " & iIndex & ", LastState=" & LastSocketState & ", CurrentState=" & Winsock.State)
    End Sub

    Public Sub Winsock_Connected(ByVal sender As Object, ByVal e As WinsockConnectedEventArgs) Handles Winsock.Connected
        If bTCPDebug Then TCPtsoWriteLine("Connected: socket " & iIndex & ", LastState=" & LastSocketState & ", CurrentState=" & Winsock.State)
        If bOnConnectResponse Then
            DoSMTPResponse(oSMTP.DoIt("CONN", Winsock.RemoteHost))
        Else '  Assume SMTP based
            DoSMTPResponse(oSMTP.DoIt("SMTP", Winsock.RemoteHost))
        End If
     End Sub

    Public Sub Winsock_Disconnected(ByVal sender As Object, ByVal e As EventArgs) Handles Winsock.Disconnected
        If bTCPDebug Then TCPtsoWriteLine("Disconnected: socket " & iIndex & ", LastState=" & LastSocketState & ", CurrentState=" & Winsock.State)
        If Not oStream Is Nothing Then
        End If
    End Sub

    Private Sub Winsock_SendComplete(ByVal sender As Object, ByVal e As WinsockSendEventArgs) Handles Winsock.SendComplete
        SendComplete()
    End Sub

    Public Sub Winsock_ReceiveProgress(ByVal sender As Object, ByVal e As WinsockReceiveProgressEventArgs) Handles Winsock.ReceiveProgress
        If bTCPDebug Then TCPtsoWriteLine("ReceiveProgress: socket " & iIndex & ", LastState=" & LastSocketState & ", CurrentState=" & Winsock.State)
    End Sub

    Public Sub Winsock_SendProgress(ByVal sender As Object, ByVal e As WinsockSendEventArgs) Handles Winsock.SendProgress
        If bTCPDebug Then TCPtsoWriteLine("SendProgress: socket " & iIndex & ", LastState=" & LastSocketState & ", CurrentState=" & Winsock.State)
    End Sub

    Public Sub Winsock_StateChanged(ByVal sender As Object, ByVal e As WinsockStateChangedEventArgs) Handles Winsock.StateChanged
        ' Closed decrements the counter, resets the protocol to idle and stops any pending close.
        ' Connected increments the counter and drops any MIME stream left over from an earlier
        ' session.
        If Winsock.State = WinsockStates.Closed Then
            iNumberofOpenSMTPSockets -= 1
            oSMTP.State = SMTP_NULL
            If Not CloseTimer Is Nothing Then
                CloseTimer.Stop()
            End If
        ElseIf Winsock.State = WinsockStates.Connected Then
            iNumberofOpenSMTPSockets += 1
            oSMTP.Stream = Nothing
        End If

        If bTCPDebug Then TCPtsoWriteLine("StateChanged: socket " & iIndex & ", LastState=" & LastSocketState & ", CurrentState=" & Winsock.State & ",SocketState=" & e.SocketState)
        ' Recorded after logging so that debug lines show the previous state next to the current
        ' one.
        LastSocketState = Winsock.State
    End Sub
    ''' <summary>
    ''' Decodes ASCII and treats a zero byte as a terminator. If the last byte is non-zero, the
    ''' whole buffer is returned; otherwise text stops at the first zero at index 1 or later, e.g.
    ''' {72,73,0,0} gives "HI". An empty buffer, or a single zero byte, gives an empty string.
    ''' </summary>
    Private Function ByteArrayToString(ByVal ByteArray() As Byte) As String
        Dim ArrayLength As Integer = ByteArray.Length
        Dim i As Integer
        If ArrayLength = 0 Then Return ""
        If ByteArray(ArrayLength - 1) <> 0 Then
            Return System.Text.Encoding.ASCII.GetString(ByteArray)
        Else
            For i = 0 To ArrayLength - 1
                If ByteArray(i) = 0 Then
                    If i > 0 Then Return System.Text.Encoding.ASCII.GetString(ByteArray, 0, i)
                End If
            Next i
        End If
        Return ""
    End Function
    Private Sub Winsock_DataArrival(ByVal sender As Object, ByVal e As WinsockDataArrivalEventArgs) Handles Winsock.DataArrival
        Dim sResponse As String
        Dim oBuffer() As Byte
        Dim iStart As Integer
        Dim iEnd As Integer
        Try
            oBuffer = Winsock.Get
            sRemoteIP = Winsock.RemoteHost
            ' Once in MIME mode, every chunk is copied raw into the stream and is neither parsed
            ' nor answered here.
            If oSMTP.State = SMTP_MIME Then
                oSMTP.Stream.Write(oBuffer, 0, oBuffer.Length)
                Exit Sub
            Else
                sItemData = ByteArrayToString(oBuffer)
            End If

            ' Switching to MIME needs both the boundry=" marker (matched ignoring case) and a
            ' MIME-Version: header in the same chunk.
            iStart = InStr(sItemData, "boundry=""", CompareMethod.Text)
            If iStart > 0 AndAlso InStr(sItemData, "MIME-Version:") > 0 Then
                oSMTP.State = SMTP_MIME
                ' Worked example: if boundry=" starts at position 10, iStart becomes 19; with the
                ' closing quote at 22, Mid takes 3 characters, which is the text between the
                ' quotes.
                iStart = iStart + "boundry=""".Length
                iEnd = InStr(iStart, sItemData, """", CompareMethod.Binary)
                If iEnd > 0 Then
                    oSMTP.Boundry = Mid(sItemData, iStart, iEnd - iStart)
                    oSMTP.Stream = New MemoryStream()
                    ' The chunk that announced the boundary is the first thing stored in the
                    ' stream, and it is also still passed to DoIt below.
                    oSMTP.Stream.Write(oBuffer, 0, oBuffer.Length)
                End If
            End If


            If bTCPDebug Then
                TCPtsoWriteLine("DataArrival: for socket " & iIndex & " with status " & Winsock.State & " with data " & Replace(sItemData, vbCrLf, " | "))
            End If
            sResponse = oSMTP.DoIt(sItemData, Winsock.RemoteHost)
            DoSMTPResponse(sResponse)

        Catch ex As Exception
            ' Any failure while reading or handling a chunk is logged, and that chunk gets no
            ' reply.
            hsWritelogEx(XapAppModule.PLUGIN_DEBUG, "socket_DataArrival ", ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' An empty response sends nothing. A reply is sent with CRLF appended only while connected;
    ''' otherwise the protocol is reset to idle. An idle state after this step, whether set by DoIt
    ''' or here, triggers the deferred close.
    ''' </summary>
    Private Sub DoSMTPResponse(ByVal sResponse As String)
        If sResponse <> "" Then
            If oSMTPSocket(iIndex).Winsock.State = WinsockStates.Connected Then
                oSMTPSocket(iIndex).Winsock.Send(System.Text.Encoding.ASCII.GetBytes(sResponse & vbCrLf))
            Else
                oSMTP.State = SMTP_NULL
            End If
            If oSMTP.State = SMTP_NULL Then
                If oSMTPSocket(iIndex).Winsock.State <> WinsockStates.Closed Then oSMTPSocket(iIndex).Close()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Accepts either a bare Base64 token or a line whose text after the first space is Base64. It
    ''' compares the decoded text with the configured user:password pair, e.g. decoded "bob:pw"
    ''' matches only when the globals hold bob and pw.
    ''' </summary>
    Private Function ValidateLogin(ByRef sUserID As String) As Boolean
        Dim iStart As Short
        Dim sLogin As String

        iStart = InStr(sUserID, " ")
        If iStart > 0 Then
            sLogin = Enc64.Decode64(Mid(sUserID, iStart + 1))
        Else
            sLogin = Enc64.Decode64(sUserID)
        End If

        Return (sLogin = (gLoginUserName & ":" & gLoginPassword))

    End Function

    ''' <summary>
    ''' Called after each completed send and on errors; the actual close happens later through the
    ''' timer.
    ''' </summary>
    Public Sub SendComplete()
        Try
            If bTCPDebug Then
                TCPtsoWriteLine("SendComplete: for socket " & iIndex & ", LastState=" & LastSocketState & ", CurrentState=" & Winsock.State)
            End If
            Close()
        Catch ex As Exception
            hsWritelogEx(XapHTTPTray.XapAppModule.PLUGIN_DEBUG, "WinsockArray SendComplete", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Does not close the socket: it restarts the 5000 ms timer, so repeated calls push the close
    ''' back. The debug line says ReSent when a close was already pending.
    ''' </summary>
    Public Sub Close()
        If bTCPDebug Then
            If CloseTimer.Enabled Then
                TCPtsoWriteLine("CloseCommand ReSent: socket " & iIndex & ", LastState=" & LastSocketState & ", CurrentState=" & Winsock.State)
            Else
                TCPtsoWriteLine("CloseCommand Sent: socket " & iIndex & ", LastState=" & LastSocketState & ", CurrentState=" & Winsock.State)
            End If
        End If

        'Reset timer
        If Not CloseTimer Is Nothing Then
            With CloseTimer
                .Stop()
                .Interval = 5000
                .Start()
            End With
        End If

    End Sub
    ''' <summary>
    ''' Performs the real close, skipped when the socket is already Closed. Any exception is logged
    ''' rather than raised out of the timer callback.
    ''' </summary>
    Public Sub CloseDelayed()
        Try
            CloseTimer.Stop()
            If Winsock.State <> WinsockStates.Closed Then
                Winsock.Close()
            End If
        Catch ex As Exception
            hsWritelogEx(XapHTTPTray.XapAppModule.PLUGIN_DEBUG, "WinsockArray Close (" & iIndex & ")", ex.Message)
        End Try
    End Sub
    Private Sub CloseTimer_Tick(ByVal sender As Object, ByVal eventArgs As System.Timers.ElapsedEventArgs) Handles CloseTimer.Elapsed
        ' Stopped first so that each Close call leads to one close, since a System.Timers.Timer
        ' repeats by default.
        CloseTimer.Stop()
        If bTCPDebug Then
            TCPtsoWriteLine("CloseTimer: socket " & iIndex & ", LastState=" & LastSocketState & ", CurrentState=" & Winsock.State)
        End If
        CloseDelayed()
    End Sub
End Class
