''' <summary>
''' Sends and receives xAP messages over UDP port 3639 and keeps a periodic heartbeat going. Callers
''' set BroadcastAddress, InterfaceAddress, XapSource and XapUID, then call Init to create the send
''' and receive sockets and finish the heartbeat text, then StartHeartbeat. Incoming datagrams
''' arrive through UDP_AfterReceive and are queued, then drained one at a time into
''' xAPModule.ReadMessage. Outgoing messages are built by SendXap with XapMessage, and every send
''' goes through SendToSocket. ShutdownXAP disposes the sockets and sets the queue and timers to
''' Nothing.
''' </summary>
Public Class xAP2
    ' Class to provide a means to send and receive xAP messages
    '================================================================================================
    '
    ' xAP addressing
    '
    ' ip host : port : subaddress
    ' :		   3639 (All by default)

    Private sHost As String
    Private sBroadcastAddress As String
    Private sInterfaceAddress As String
    ''' <summary>
    ''' First half of the heartbeat, ending at "interval="; rebuilt whenever XapSource, XapTarget or
    ''' XapUID is set.
    ''' </summary>
    Private sHBeat1 As String
    ''' <summary>
    ''' Second half of the heartbeat, carrying the receive port and the closing brace; built by Init
    ''' once the port is known.
    ''' </summary>
    Private sHBeat2 As String

    Private iUDPPort As Integer

    Private sMessage As String

    ''' <summary>
    ''' FIFO of received xAP texts waiting to be passed to xAPModule.ReadMessage.
    ''' </summary>
    Private ReceiveCollection As New Queue(Of String)
    Private oReceiveCallback As Object
    Private bFilterHeartbeats As Boolean

    Private sIP As String
    Private iHB As Short

    Private bManagingReceiveCollection As Boolean = False

    Private iReceiveMessagesCount As Long
    Private iProcessedMessagesCount As Long

    ''' <summary>
    ''' The early default date means the 30-second gap check in HeartbeatTimer_Elapsed passes if
    ''' StartHeartbeat has not set a real time.
    ''' </summary>
    Private dHeartbeatTime As Date = New Date(2000, 1, 1)

    Private xAP_Retry_Count As Short = 0

    Private bBusyWithReceivedMessage As Boolean = False

#Region "Timers"
    Public WithEvents BSCTimer As System.Timers.Timer
    Public WithEvents xAPResponseTimer As System.Timers.Timer
    Private WithEvents HeartbeatTimer As System.Timers.Timer
#End Region

    Private WithEvents UDP_Receive As TinyClient
    Private WithEvents UDP_Send As TinyServer

#Region "Initialization"
    Public Sub New()
        MyClass.oReceiveCallback = Nothing
        MyClass.bFilterHeartbeats = True

        BSCTimer = New System.Timers.Timer()
        BSCTimer.Stop()

        MyClass.iReceiveMessagesCount = 0
        MyClass.iProcessedMessagesCount = 0

        If Headers.DebugLog = True Then
            hsWritelog(PLUGIN_DEBUG, "xAP New")
        End If

        HeartbeatTimer = New System.Timers.Timer
        With HeartbeatTimer
            .Enabled = False
            .Interval = 60000
            ' AutoReset is off, so the Elapsed handler must restart the timer itself after each
            ' tick.
            .AutoReset = False
        End With

        xAPResponseTimer = New System.Timers.Timer
    End Sub


    Public Sub ShutdownXAP()
        Try
            ReceiveCollection = Nothing

            Me.UDP_Receive?.Dispose()
            Me.UDP_Send?.Dispose()

            gXAPLoaded = False

            BSCTimer = Nothing
            xAPResponseTimer = Nothing
            HeartbeatTimer = Nothing
            UDP_Send = Nothing
            UDP_Receive = Nothing

        Catch
        End Try
    End Sub

    Public Function Init() As Integer
        Dim iReturnPort As Integer = 0
        Try
            gXAPLoaded = True

            ' If InterfaceAddress was never set, LCase returns "" rather than "default", so sIP is
            ' left as Nothing.
            If LCase(sInterfaceAddress) = "default" Then
                sIP = GetIP()
            Else
                sIP = sInterfaceAddress
            End If

            ' With BroadcastAddress unset, sHost becomes Nothing, and IPAddress.Parse then throws;
            ' the Catch below logs it and Init returns 0.
            If LCase(sBroadcastAddress) = "default" Then
                Me.sHost = "255.255.255.255"
            Else
                Me.sHost = sBroadcastAddress
            End If

            UDP_Send = New TinyServer()
            UDP_Send.Client = New System.Net.IPEndPoint(System.Net.IPAddress.Parse(sHost), 3639)

            UDP_Receive = New TinyClient()
            With UDP_Receive

                ' With gPort3639 set to 1, the receiver starts on the same broadcast endpoint used
                ' for sending; otherwise it gets loopback with port 0, and the port actually used
                ' is read back from ClientPort.
                If gPort3639 = 1 Then
                    .Start(UDP_Send.Client)
                Else
                    .Start(New System.Net.IPEndPoint(System.Net.IPAddress.Loopback, 0))
                End If
                Me.iUDPPort = .ClientPort

            End With

            iReturnPort = iUDPPort

            ' The heartbeat advertises this port, so it must be built after the receiver has
            ' started.
            sHBeat2 = vbLf & "port=" & iUDPPort & vbLf & "}" & vbLf

            If bTCPDebug Then
                TCPtsoWriteLine("xAP Init Port=" & iUDPPort)
            End If

            If Headers.DebugLog = True Then
                hsWritelog(PLUGIN_DEBUG, "xAP Init Port=" & iUDPPort)
            End If

            Return iReturnPort
        Catch Ex As Exception
            ' A return of 0 means setup failed before the port was read.
            gXAPLoaded = False
            Call hsWritelogFileEx(PLUGIN_NAME, "xAP Init", Ex.Message)
            Return iReturnPort
        End Try
    End Function

    Public Function LANIP() As String
        Return sIP
    End Function

    Private Function GetIP() As String

        Dim ipadrlist() As System.Net.IPAddress
        Dim hostInfo As System.Net.IPHostEntry
        Dim strHostName As String
        Dim iEntry As Short
        Dim sAddress As String
        Dim ipLocalEndPoint As System.Net.IPEndPoint

        Dim sCheckIP As String
        Dim sIPv4() As String
        Dim iIPv4 As Short

        Try
            strHostName = System.Net.Dns.GetHostName()
            hostInfo = System.Net.Dns.GetHostEntry(strHostName)
            ipadrlist = hostInfo.AddressList

            sAddress = ""

            ' sIPv4(0) starts as "" and iIPv4 at -1, so the first IPv4 address found overwrites
            ' index 0; if none is found, "" is returned.
            ReDim sIPv4(0)
            sIPv4(0) = ""

            iIPv4 = -1

            For iEntry = 0 To ipadrlist.GetUpperBound(0)
                ipLocalEndPoint = New System.Net.IPEndPoint(ipadrlist(iEntry), 3639)

                sCheckIP = ipadrlist(iEntry).ToString

                If sCheckIP = sInterfaceAddress Then
                    sAddress = sInterfaceAddress
                    Exit For
                Else
                    If InStr(1, sCheckIP, ".") > 0 Then
                        ' Skip IPv6
                        If InStr(1, sCheckIP, ":") = 0 Then
                            iIPv4 += 1
                            ReDim Preserve sIPv4(iIPv4)
                            sIPv4(iIPv4) = sCheckIP
                        End If
                    End If
                End If

            Next

            If sAddress = "" Then
                sAddress = sIPv4(0)
            End If

            Return sAddress

        Catch err As Exception
            Call hsWritelogFileEx(PLUGIN_NAME, "GetIP", err.Message)
            Return ""
        End Try

    End Function
#End Region

    Private Sub BSCTimer_Tick(ByVal Sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles BSCTimer.Elapsed
    End Sub

#Region "Tick"
    Private Sub xAPResponseTimer_Tick(ByVal Sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles xAPResponseTimer.Elapsed
    End Sub

    Private Sub HeartbeatTimer_Elapsed(ByVal sender As Object, ByVal eventArgs As System.Timers.ElapsedEventArgs) Handles HeartbeatTimer.Elapsed
        ' Stopped during the work and restarted at the end, because AutoReset is off.
        Me.HeartbeatTimer.Stop()

        If Headers.DebugLog = True Then
            hsWritelogFile(PLUGIN_DEBUG, "HeartbeatTimer_Elapsed Last=" & dHeartbeatTime.ToString)
        End If

        ' A heartbeat goes out only if at least 30 seconds have passed since the last one. For
        ' example, StartHeartbeat sends at 0 s and this tick fires at 60 s, a gap of 60, so it
        ' sends again.
        If DateDiff("s", dHeartbeatTime, Now()) >= 30 Then
            dHeartbeatTime = Now()
            SendHeartbeat(CInt(Me.HeartbeatTimer.Interval / 1000))
        End If

        HeartbeatTimer.Start()
    End Sub

    Public Sub StartHeartbeat()

        ' Recording the time first keeps the next tick's 30-second check measured from this send.
        dHeartbeatTime = Now()
        HeartbeatTimer.Start()

        SendHeartbeat(60)

    End Sub
#End Region

#Region "Xap Message Handling"

    Private Sub UDP_AfterReceive(ByVal sender As Object, ByVal e As EventArgs) Handles UDP_Receive.AfterReceive
        Try
            Me.ProcessReceivedMessage(Me.UDP_Receive.Message)
        Catch
        End Try

    End Sub

    Private Sub ProcessReceivedMessage(ByVal sMessage As String)
        Dim sDone As String

        Try
            Me.iProcessedMessagesCount += 1

            ' Only texts whose first 8 characters are "xap-head" in any case are queued;
            ' heartbeats begin "xap-hbeat" and are dropped here.
            If LCase(Left(sMessage, 8)) = "xap-head" Then
                ReceiveCollection.Enqueue(sMessage)
                ' Re-entrancy guard: while one call is draining the queue, later arrivals are only
                ' enqueued, and the running loop picks them up before it clears the flag.
                If Me.bBusyWithReceivedMessage = False Then
                    Me.bBusyWithReceivedMessage = True
                    ' A non-empty seed so the loop body runs at least once; an empty result from
                    ' GetMessage ends the loop, and no real message can be empty because of the
                    ' "xap-head" check.
                    sDone = "x"
                    While sDone <> ""
                        sDone = Me.GetMessage
                        If sDone <> "" Then
                            xAPModule.ReadMessage(sDone)
                        End If
                    End While
                    Me.bBusyWithReceivedMessage = False
                End If
            End If

        Catch err As Exception
            Call hsWritelogFileEx(PLUGIN_NAME, "ProcessReceivedMessage", err.Message)
            ' The flag is cleared on error as well, so later messages can still start a drain.
            Me.bBusyWithReceivedMessage = False
        End Try
    End Sub

    ReadOnly Property GetMessage() As String
        Get
            ' Returns "" rather than throwing when the queue is empty; ProcessReceivedMessage
            ' depends on "" as its stop value.
            If ReceiveCollection.Count > 0 Then
                Return ReceiveCollection.Dequeue
            Else
                Return ""
            End If
        End Get
    End Property


    Public Property FilterHeartbeats() As Boolean
        Get
            Return Me.bFilterHeartbeats
        End Get
        Set(ByVal Value As Boolean)
            Me.bFilterHeartbeats = Value
        End Set
    End Property
#End Region


#Region "Events"

#Region "Properties"
    Public Property XapClass() As String
        Get
            Return sXapClass
        End Get
        Set(ByVal Value As String)
            sXapClass = Value
        End Set
    End Property

    Public Property BroadcastAddress() As String
        Get
            Return sBroadcastAddress
        End Get
        Set(ByVal Value As String)
            sBroadcastAddress = Value
        End Set
    End Property

    Public Property InterfaceAddress() As String
        Get
            Return sInterfaceAddress
        End Get
        Set(ByVal Value As String)
            sInterfaceAddress = Value
        End Set
    End Property

    Public Property XapSource() As String
        Get
            Return sXapSource
        End Get
        Set(ByVal Value As String)
            sXapSource = Value
            ' The pipe characters become line feeds, giving one xAP header line per field.
            sHBeat1 = Replace("xap-hbeat|{|v=13|hop=1|uid=" & sXapUID & "|class=" & "xap-hbeat.alive" & "|source=" & sXapSource & "|interval=", "|", vbLf)
        End Set
    End Property

    Public Property XapTarget() As String
        Get
            Return sXapTarget
        End Get
        Set(ByVal Value As String)
            sXapTarget = Value
            sHBeat1 = Replace("xap-hbeat|{|v=13|hop=1|uid=" & sXapUID & "|class=" & "xap-hbeat.alive" & "|source=" & sXapSource & "|interval=", "|", vbLf)
        End Set
    End Property

    Public Property XapUID() As String
        Get
            Return sXapUID
        End Get
        Set(ByVal Value As String)
            sXapUID = Value
            sHead1 = Replace("xap-header|{|v=13|hop=1|uid=", "|", vbLf)
            sHBeat1 = Replace("xap-hbeat|{|v=13|hop=1|uid=" & sXapUID & "|class=" & "xap-hbeat.alive" & "|source=" & sXapSource & "|interval=", "|", vbLf)
        End Set
    End Property


#End Region

    Public Sub SendHeartbeat(ByRef LongInterval As Integer)
        Try
            ' The heartbeat text is sHBeat1, then the interval value, then sHBeat2, so Init and
            ' the addressing properties must have run first.
            SendToSocket(Me.sHBeat1 & "60" & Me.sHBeat2)
            If Headers.DebugLog = True Then
                hsWritelogFile(PLUGIN_DEBUG, "SendHeartbeat")
            End If
        Catch err As Exception
            Call hsWritelogFileEx(PLUGIN_NAME, "SendHeartbeat", err.Message)
        End Try
    End Sub
#End Region

#Region "Send xAP Messages"


    Public Sub SendToSocket(ByVal sFormattedMessage As String)
        Try

            If Headers.DebugLog = True Then
                ' Only the first 100 characters are logged to keep debug lines short.
                hsWritelogFile(PLUGIN_DEBUG, "SendToSocket " & Left(sFormattedMessage, 100))
            End If
            ' Before Init, or after ShutdownXAP, UDP_Send is Nothing; the resulting exception is
            ' logged, not rethrown.
            With UDP_Send
                .SendMessage(sFormattedMessage)
            End With

        Catch err As Exception
            Call hsWritelogFileEx(PLUGIN_NAME, "SendToSocket", err.Message)
        End Try
    End Sub

    Public Function SendXap(ByRef sTarget As String, ByRef sClass As String, ByRef sSection As String, ByRef sData As String, Optional ByRef sSubaddress As String = "", Optional ByRef sUID As String = "") As String
        ' Returns empty ("") if OK or the error message ("something") if not.
        Try
            ' sData holds items separated by vbNullChar, each written as name, Chr(1), value.
            Dim Temp() As String = Split(sData, vbNullChar)
            Dim c As Short
            Dim iFound As Short
            Dim fXapMsg As XapMessage = New XapMessage

            fXapMsg.MsgClass = sClass

            If sSubaddress <> "" Then
                ' A subaddress is appended to the source after a colon, as in source:sub.
                fXapMsg.MsgSource = sXapSource & ":" & sSubaddress
            Else
                fXapMsg.MsgSource = sXapSource
            End If

            If sTarget <> "" Then
                fXapMsg.MsgTarget = sTarget
            Else
                fXapMsg.MsgTarget = ""
            End If

            If sUID <> "" Then
                fXapMsg.MsgUID = sUID
            Else
                fXapMsg.MsgUID = sXapUID
            End If

            ' Add the Header
            fXapMsg.AddHeader()

            ' Add the section name
            fXapMsg.AddSection(sSection)

            For c = 0 To UBound(Temp)
                ' The item is split at the first Chr(1), so a value may itself contain Chr(1);
                ' items without one are skipped. For example,
                ' "state"+Chr(1)+"on"+vbNullChar+"level"+Chr(1)+"50" adds state=on and level=50.
                iFound = InStr(Temp(c), Chr(1))
                If iFound > 0 Then
                    fXapMsg.AddItem(sSection, Left(Temp(c), iFound - 1), Mid(Temp(c), iFound + 1))
                End If
            Next

            If LCase(sClass) = "xapbsc.cmd" Then

                fXapMsg.AddSection("Checksum")

                ' The four-character placeholder has the same length as the four-digit value that
                ' replaces it, so the measured length stays correct after the swap.
                fXapMsg.AddItem("Checksum", "Length", "~~~~")

                Dim sXapText As String
                Dim sLength As String
                sXapText = fXapMsg.ToXap()

                ' Pads to four digits: a 187-character text gives "0187". Right keeps only the
                ' last four digits, so 12345 would give "2345".
                sLength = Right("0000" & Len(sXapText), 4)

                sXapText = Replace(sXapText, "~~~~", sLength)

                SendToSocket(sXapText)

            Else
                SendToSocket(fXapMsg.ToXap)
            End If

            fXapMsg = Nothing

            Return ""
        Catch err As Exception
            ' Errors are returned as text instead of being thrown, so callers must check for a
            ' non-empty result.
            Return err.Message
        End Try
    End Function

#End Region

End Class
