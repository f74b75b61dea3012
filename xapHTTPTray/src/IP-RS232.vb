#Region " Imports "

Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.IO
Imports System.IO.Ports
Imports System.Net.Sockets
Imports System.Data
Imports System.ComponentModel
Imports System.Text
Imports System.Threading
Imports System.Diagnostics

#End Region


''' <summary>
''' Provides support for both RS232 and TCP/IP RS232
''' </summary>
''' <remarks>Untested and unverified code that has not been rolled into the main stream code code in
''' V1.40 of xapHTTPTray</remarks>
Public Class RS232
    Implements IRS232

    Public WithEvents RS232ConnectTimer As System.Timers.Timer
    Private WithEvents RS232Winsock As Winsock
    Private WithEvents Net_Port As SerialPort

    Private RS232ReceiveQueue As Queue(Of String)
    Private gConnectCountNet As Int16
    Private bTCPPortNet As Boolean
    Private sIPandPort As String
    Private gLastRS232Send() As Byte
    Private bRS232PortOpened As Boolean
    Private iBaud As String
    Private bShutdown As Boolean
    Private iConnectCountNet As Int16

    '' ChML Events 

    Public Event RS232DataArrival As IRS232.RS232DataArrivalEventHandler Implements IRS232.RS232DataArrival
    Public Event Connected As IRS232.ConnectedEventHandler Implements IRS232.Connected
    Public Event Disconnected As IRS232.DisconnectedEventHandler Implements IRS232.Disconnected
    Public Event ErrorReceived As IRS232.ErrorReceivedEventHandler Implements IRS232.ErrorReceived
    Public Event StateChanged As IRS232.StateChangedEventHandler Implements IRS232.StateChanged


    Sub New()
        RS232ConnectTimer = Nothing
        RS232Winsock = Nothing
        Net_Port = Nothing
        gLastRS232Send = Nothing
        bRS232PortOpened = False
        RS232ReceiveQueue = New Queue(Of String)()
        gConnectCountNet = 0
        bTCPPortNet = False
        iConnectCountNet = 0
    End Sub
#Region "General"

    ''' <summary>
    ''' Shutdown is for both Port and Socket support
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub ShutdownIO()
        ' Closes both the serial and the socket side whichever is in use. It does not set Shutdown
        ' itself.
        Shutdown_Port()
        Shutdown_Socket()
    End Sub

    ''' <summary>
    ''' open a TCP or serial port depending on sPort being an internet port or simply a number
    ''' </summary>
    ''' <param name="sPort">sPort will be a simple string number for a serial port
    ''' sPort will be a string of format sTCP:x for an internet TCP/IP reference</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function OpenRS232Port(ByRef sPort As String) As Boolean
        Try
            ' Kept so the socket error and disconnect handlers can reconnect to the same host and
            ' port without the caller.
            sIPandPort = sPort
            ' A colon anywhere in sPort selects the TCP bridge, so "host:4001" goes to the socket
            ' and "3" goes to serial port COM3. The flag set here routes every later send, close,
            ' DTR and RTS call until the next open.
            bTCPPortNet = InStr(sPort, ":") > 0
            OpenRS232Port = False
            If bTCPPortNet = False Then
                bRS232PortOpened = OpenRS232_Port(sPort)
            Else
                bRS232PortOpened = OpenRS232_Socket(sPort)
            End If
            OpenRS232Port = bRS232PortOpened
        Catch ex As Exception
            ' If opening throws, for example because the COM port is missing or in use, the error
            ' is only logged. The function returns False, no Disconnected event is raised, and
            ' bRS232PortOpened keeps its previous value.
            hsWritelogEx(PLUGIN_NAME, "OpenRS232Port " & sPort & " ", ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' retrun true if the port is already open
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function RS232PortIsOpen() As Boolean
        Try
            If bTCPPortNet = False Then
                RS232PortIsOpen = RS232PortIsOpen_Port()
            Else
                RS232PortIsOpen = RS232PortIsOpen_Socket()
            End If

        Catch ex As Exception
            ' After logging an exception the function returns False.
            hsWritelogEx(PLUGIN_NAME, "RS232PortIsOpen ", ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' if connection is open close the connection
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub CloseRS232Port()
        Try
            ' Cleared first, so that a later socket open waits for a fresh Connected event instead
            ' of returning at once on a stale True.
            bRS232PortOpened = False
            If bTCPPortNet = True Then
                CloseRS232_Socket()
            Else
                CloseRS232_Port()
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' send an arbitrary string to the socket assuming it is open
    ''' </summary>
    ''' <param name="sSend"></param>
    ''' <remarks></remarks>
    Public Overridable Sub RS232SendData(ByVal sSend As String)
        ' ASCIIEncoding sends any character above 127 as '?'.
        Dim bytes() As Byte
        Dim enc As New ASCIIEncoding()
        bytes = enc.GetBytes(sSend)

        ' The link must already be open. No check is made here, and any exception from the write,
        ' including a missing port or socket object, goes straight to the caller.
        If bTCPPortNet = True Then
            RS232SendData_Socket(bytes)
        Else
            RS232SendData_Port(bytes)
        End If
        enc = Nothing
        bytes = Nothing
    End Sub

    ''' <summary>
    ''' get/set the baud rate used for the serial port if TCP RS232 is not used
    ''' </summary>
    ''' <value>any standard baud rate in the intereger range</value>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Overridable Property Baud() As Integer
        Get
            Baud = iBaud
        End Get
        Set(ByVal value As Integer)
            ' Applied only when a closed serial port is opened, so set it before OpenRS232Port.
            iBaud = value
        End Set
    End Property

    ''' <summary>
    ''' set if when checking the baud rate that the class is shutting down
    ''' </summary>
    ''' <value>true to shutdown</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Property Shutdown() As Boolean
        Get
            Return bShutdown
        End Get
        Set(ByVal value As Boolean)
            ' Set to True before ShutdownIO or CloseRS232Port, or the socket error and disconnect
            ' handlers will open the connection again.
            bShutdown = value
        End Set
    End Property


    ''' <summary>
    ''' get/set DTR
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Property DTR() As Boolean
        Get
            ' On the TCP path DTR always reads True and writes are ignored. On the serial path the
            ' port object must exist, or a NullReferenceException results.
            If bTCPPortNet = True Then
                Return DTR_Socket
            Else
                Return DTR_Port
            End If
        End Get
        Set(ByVal value As Boolean)
            If bTCPPortNet = True Then
                DTR_Socket = value
            Else
                DTR_Port = value
            End If

        End Set
    End Property


    ''' <summary>
    ''' Get/Set RTS
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Property RTS() As Boolean
        Get
            ' Same rule as DTR: always True and ignored over TCP, and the serial port object is
            ' required otherwise.
            If bTCPPortNet = True Then
                Return RTS_Socket
            Else
                Return RTS_Port
            End If
        End Get
        Set(ByVal value As Boolean)

            If bTCPPortNet = True Then
                RTS_Socket = value
            Else
                RTS_Port = value
            End If

        End Set
    End Property

   
#End Region


#Region " Events "

    Private Sub RaiseEventSafe(ByVal ev As [Delegate], ByRef args() As Object)

        If Not ev Is Nothing Then

            ' Each handler is invoked on its own, so one that throws is logged and the remaining
            ' handlers still run.
            For Each d As [Delegate] In ev.GetInvocationList()

                Dim bBreak As Boolean = False

                Try

                    ' For some reason with the Queue Timer, it doesn't properly return the
                    ' result code.  It fires events after it says it's NOT OK.
                    If Not bBreak Then
                        d.DynamicInvoke(args)
                    End If

                Catch ex As Exception
                    hsWritelogEx(PLUGIN_NAME, "RaiseEvent " & ex.Message & " for " & ev.ToString, ex.Message)

                End Try
            Next
        End If

    End Sub

#Region "Port"

    Public Sub OnRS232DataArrival(ByVal e As RS232DataArrivalEventArgs) Implements IRS232.OnRS232DataArrival
        ' RS232DataArrivalEvent is the hidden backing field VB creates for the event. It is
        ' Nothing while nobody has subscribed, and then nothing is raised.
        RaiseEventSafe(RS232DataArrivalEvent, New Object() {Me, e})
    End Sub

#End Region

#Region "Socket"


    Public Sub OnConnected(ByVal e As WinsockConnectedEventArgs) Implements IRS232.OnConnected
        RaiseEventSafe(ConnectedEvent, New Object() {Me, e})
    End Sub

    Public Sub OnDisconnected() Implements IRS232.OnDisconnected
        RaiseEventSafe(DisconnectedEvent, New Object() {Me, New EventArgs()})
    End Sub

    Public Sub OnErrorReceived(ByVal e As WinsockErrorReceivedEventArgs) Implements IRS232.OnErrorReceived
        RaiseEventSafe(ErrorReceivedEvent, New Object() {Me, e})
    End Sub
    ''' <summary>
    ''' Handles OnStateChanged events.
    ''' Can be used when creating classes that implement this protocol.
    ''' </summary>
    ''' <param name="e">The EventArgs object for the event</param>
    ''' <remarks>Event handlers for OnStateChanged files call this method to raise the StateChanged event.</remarks>
    Private Sub OnStateChanged(ByVal e As WinsockStateChangedEventArgs)
        RaiseEventSafe(StateChangedEvent, New Object() {Me, e})
    End Sub

    Protected Friend Sub ChangeState(ByVal new_state As WinsockStates) Implements IRS232.ChangeState
        ' Subscribers always see Closed as the previous state; only new_state carries information.
        OnStateChanged(New WinsockStateChangedEventArgs(WinsockStates.Closed, new_state, 0))
    End Sub


#End Region

#End Region  ' Events Region

#Region " DataReceive "

    Public Sub ClearReceiveBuffer()

        RS232ReceiveQueue.Clear()

    End Sub


    ''' <summary>
    ''' Bytes are decoded with the system ANSI code page (Encoding.Default), not the UTF8 set on the
    ''' serial port. That port setting only affects SerialPort's own string methods, which are not
    ''' used here. Both receive paths pass status 2.
    ''' </summary>
    Public Sub ProcessCommData(ByVal bData() As Byte, ByVal iStatus As Int16)
        ' **************************************************************************************************
        '
        '   Event        : ProcessCommData
        '   Parameters(s): bData, byte array of data received/read
        '   Action       : raise the data events
        '   Remarks      :
        '
        ' **************************************************************************************************

        OnRS232DataArrival(New RS232DataArrivalEventArgs(System.Text.Encoding.Default.GetString(bData), iStatus))

    End Sub
#End Region

#Region "Sockets"

#Region "Port"
    ''' <summary>
    ''' close the the serial port if needed and release the resources
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Shutdown_Port()
        ' Disconnected is raised only when a port object exists. The field is cleared after the
        ' event so the next open builds a new SerialPort.
        If Net_Port Is Nothing = True Then Exit Sub

        Net_Port.Close()
        Net_Port.Dispose()

        OnDisconnected()

        Net_Port = Nothing

    End Sub

    ''' <summary>
    ''' open the TCP or serial port depending on sPort being an internet port or simply a number
    ''' </summary>
    ''' <param name="sPort">sPort will be a simple string number for a serial port</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OpenRS232_Port(ByVal sPort As String) As Boolean

        If Net_Port Is Nothing Then Net_Port = New SerialPort()

        ' make sure that the comm port retains the same configuration throughout the program
        If Net_Port.IsOpen Then
            ' An open port keeps its first settings: sPort and Baud are ignored until the port has
            ' been closed.
            OpenRS232_Port = True
        Else

            With Net_Port
                .PortName = "COM" & sPort
                .BaudRate = iBaud
                .Parity = IO.Ports.Parity.None
                .DataBits = 8
                .StopBits = IO.Ports.StopBits.One
                .DtrEnable = True
                .RtsEnable = True
                .Encoding = System.Text.Encoding.UTF8
                .Handshake = Handshake.None
                ' DataReceived fires as soon as a single byte arrives.
                .ReceivedBytesThreshold = 1

                .Open()


                OpenRS232_Port = .IsOpen
            End With
        End If

        If OpenRS232_Port Then
            ' On the serial path Connected is raised with Nothing as its event args, so handlers
            ' must accept a null e.
            OnConnected(Nothing)
        Else
            OnDisconnected()
        End If

    End Function


    ''' <summary>
    ''' return true if the serial connection has already been opened
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function RS232PortIsOpen_Port() As Boolean
        If Net_Port Is Nothing = True Then
            Return False
        Else
            Return Net_Port.IsOpen
        End If

    End Function

    ''' <summary>
    ''' close the serial port if open
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CloseRS232_Port()
        Try

            If Net_Port Is Nothing = False Then
                Net_Port.Close()
                Net_Port.Dispose()

                OnDisconnected()

            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' send a string to the serial port if it is open
    ''' </summary>
    ''' <param name="bBytes"></param>
    ''' <remarks></remarks>
    Private Sub RS232SendData_Port(ByVal bBytes() As Byte)

        Net_Port.Write(bBytes, 0, bBytes.Length)

    End Sub

    ''' <summary>
    ''' SerialPort raises DataReceived on a secondary thread, so RS232DataArrival handlers run off
    ''' the UI thread. Windows Forms code in them must marshal back to the UI thread.
    ''' </summary>
    Private Sub Net_Port_OnComm(ByVal sender As Object,
                     ByVal e As SerialDataReceivedEventArgs) Handles Net_Port.DataReceived
        ' *************************************************************************************************
        '
        '   Event        : Net_Port_OnComm
        '   Parameters(s): Change in port condition
        '   Action       : Reads all bytes waiting at the comm port and passes them on to ProcessCommData.
        '
        ' *************************************************************************************************


        Dim bBytesToRead As Int16
        Dim bBuffer() As Byte

        Try


            ' Get the number of bytes that are waiting to be processed
            bBytesToRead = Net_Port.BytesToRead

            ' When no bytes are waiting, ReDim with -1 gives an empty array, and an empty string
            ' is still passed on as data.
            ReDim bBuffer(bBytesToRead - 1)
            Net_Port.Read(bBuffer, 0, bBytesToRead)

            ProcessCommData(bBuffer, 2)


        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "Rain8 onCommERROR ", ex.Message)
        End Try


    End Sub

    Private Property DTR_Port() As Boolean
        Get
            Return Net_Port.DtrEnable
        End Get
        Set(ByVal value As Boolean)
            Net_Port.DtrEnable = value
        End Set
    End Property

    Private Property RTS_Port() As Boolean
        Get
            Return Net_Port.RtsEnable
        End Get
        Set(ByVal value As Boolean)
            Net_Port.RtsEnable = value
        End Set
    End Property

#End Region

#Region "Socket"

    ''' <summary>
    ''' close the Socket connection used for TCP
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Shutdown_Socket()
        If RS232Winsock Is Nothing = False Then
            If RS232Winsock.State <> WinsockStates.Closed Then
                RS232Winsock.Close()
                RS232Winsock = Nothing
            End If
        End If
        ' The timer is dropped here, and the next socket open creates a new one.
        RS232ConnectTimer = Nothing
    End Sub

    ''' <summary>
    ''' Open TCP serial socket for commands
    ''' </summary>
    ''' <param name="sPort"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Function OpenRS232_Socket(ByRef sPort As String) As Boolean
        Try
            OpenRS232_Socket = False

            With Me
                If Me.RS232ConnectTimer Is Nothing Then
                    Me.RS232ConnectTimer = New Timers.Timer
                End If

                If RS232Winsock Is Nothing Then
                    RS232Winsock = New Winsock()
                End If

                If DebugLog Then hsWritelogFile(PLUGIN_DEBUG, "OpenRS232_Socket State=" & RS232Winsock.State)
                ' Try up to 5 seconds to establish a connection
                With Me.RS232Winsock
                    If Not .State = WinsockStates.Connected Then
                        ' A flag left from a dropped connection must not count for this one.
                        bRS232PortOpened = False
                        .Close()

                        ' The socket is reconnected only once its state reaches Closed. If it is
                        ' still not Closed after 10 polls of 500 ms, Connect is never called, and
                        ' the wait below times out and returns False.
                        For i As Integer = 0 To 9

                            If .State = WinsockStates.Closed Then

                                ' i is reused to hold the colon position, which is safe only
                                ' because Exit For follows. Everything before the first colon is
                                ' the host and everything after it is the port: "host:4001" gives
                                ' RemoteHost "host" and RemotePort "4001".
                                i = InStr(sPort, ":")
                                .RemoteHost = Left(sPort, i - 1)
                                .RemotePort = Mid(sPort, i + 1)
                                .Connect()
                                Exit For
                            End If

                            Thread.Sleep(500)
                        Next  ' i

                        ' bRS232PortOpened is set by the Connected handler, not here. This loop
                        ' sleeps up to 10 x 1000 ms waiting for it, so with the loop above one
                        ' call can block the caller for about 15 seconds.
                        For i As Integer = 0 To 9

                            If bRS232PortOpened = True Then Exit For
                            Thread.Sleep(1000)

                        Next i

                        OpenRS232_Socket = bRS232PortOpened
                    Else
                        OpenRS232_Socket = True
                    End If
                End With
            End With


        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "OpenRS232_Socket " & sPort, ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' return true if the TCP port is already opened
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function RS232PortIsOpen_Socket() As Boolean
        If RS232Winsock Is Nothing = True Then
            Return False
        Else
            Return RS232Winsock.State = WinsockStates.Connected
        End If
    End Function



    ''' <summary>
    ''' close the TCP port if it is open
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CloseRS232_Socket()

        If RS232Winsock Is Nothing = False Then
            RS232Winsock.Close()
        End If


    End Sub

    ''' <summary>
    ''' send a string to the TCP port if it is open
    ''' </summary>
    ''' <param name="bBytes"></param>
    ''' <remarks></remarks>
    Private Sub RS232SendData_Socket(ByVal bBytes() As Byte)

        RS232Winsock.Send(bBytes)


    End Sub

    Private Sub RS232Winsock_ConnectEvent(ByVal eventSender As Object,
               ByVal e As WinsockConnectedEventArgs) Handles RS232Winsock.Connected

        If DebugLog Then hsWritelogFile(PLUGIN_DEBUG, "RS232_Socket Connect")
        Me.RS232ConnectTimer.Stop()

        bRS232PortOpened = True
        If iConnectCountNet >= 5 Then hsWritelog(PLUGIN_NAME, "RS232 TCP Connection has been reestablished")
        iConnectCountNet = 0

        OnConnected(e)
    End Sub

    Private Sub RS232Winsock_ErrorReceived(ByVal sender As Object,
               ByVal e As WinsockErrorReceivedEventArgs) Handles RS232Winsock.ErrorReceived
        ' ************************************************************************
        '
        '   Event        : RS232Winsock_ErrorReceived
        '   Parameters(s): Winsock class event
        '                  e.Message - textual description of the error
        '   Action       : unless the class is shutting down, closes the socket
        '                  and opens it again
        '
        ' ************************************************************************


        If bShutdown = False Then
            If DebugLog Then hsWritelogFile(PLUGIN_DEBUG, "RS232_Socket Error=" & e.Message)
            iConnectCountNet += 1
            RS232Winsock.Close()
            ' Reconnects on the thread that raised the error and blocks it for the whole connect
            ' wait. The error itself is not passed on through ErrorReceived.
            OpenRS232_Socket(sIPandPort)
        End If

    End Sub

    Private Sub RS232Winsock_Disconnected(ByVal sender As Object, ByVal e As EventArgs) Handles RS232Winsock.Disconnected
        ' ************************************************************************************************
        '
        '   Event        : Winsock_Close
        '   Parameters(s): 
        '   Action       : reopens the winsock control (provided that the shutdown flag is false)
        '
        ' ************************************************************************************************

        If bShutdown = False Then
            ' The reconnect attempt runs first, so subscribers receive Disconnected only after
            ' OpenRS232_Socket has returned.
            OpenRS232_Socket(sIPandPort)
        End If
        OnDisconnected()

    End Sub



    Private Sub RS232Winsock_OnSendComplete(ByVal eventSender As Object)
        ' *************************************************************************************************
        '
        '   Event        : RS232Winsock_SendComplete
        '   Parameters(s): Winsock event
        '   Action       : none
        '
        ' *************************************************************************************************
 
    End Sub

    Private Sub RS232Winsock_DataArrival(ByVal sender As Object, ByVal e As WinsockDataArrivalEventArgs) Handles RS232Winsock.DataArrival
        ' *************************************************************************************************
        '
        '   Event        : RS232Winsock_DataArrival
        '   Parameters(s): bTotalbytes, bytes arriving
        '   Action       : Sets the correct character count for block size and begins reading the socket
        '   Remarks      : 
        '
        ' *************************************************************************************************

        Dim bBuffer() As Byte

        Try
            If DebugLog Then hsWritelogFile(PLUGIN_DEBUG, "RS232_Socket DataArrival")
            ' fill the buffer
            bBuffer = RS232Winsock.Get()

            ProcessCommData(bBuffer, 2)


        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "RS232Winsock_DataArrival ", ex.Message)
        End Try


    End Sub


    Private Sub RS232Winsock_StateChanged(ByVal sender As Object, ByVal e As WinsockStateChangedEventArgs) Handles RS232Winsock.StateChanged
        ' *************************************************************************************************
        '
        '   Event        : RS232Winsock_StateChanged
        '   Remarks      :
        '
        ' *************************************************************************************************
        If DebugLog Then hsWritelogFile(PLUGIN_DEBUG, "RS232_Socket StateChangedTo " & RS232Winsock.State)
    End Sub

    Private Sub RS232ConnectTimer_Tick(ByVal sender As Object,
                                       ByVal eventArgs As System.Timers.ElapsedEventArgs) Handles RS232ConnectTimer.Elapsed
        ' *************************************************************************************************
        '
        '   Event        : RS232ConnectTimer_Tick
        '   Parameters(s): Timer event
        '   Action       : none
        '
        ' *************************************************************************************************

    End Sub

    Private Property DTR_Socket() As Boolean
        Get
            Return True
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    Private Property RTS_Socket() As Boolean
        Get
            Return True
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

#End Region

#End Region


End Class

''' <summary>
''' Provides common operations for sockets
''' </summary>
''' <remarks></remarks>
Public Class SharedMethods

    ''' <summary>
    ''' Raises the ErrorReceived event on the socket's parent.
    ''' </summary>
    ''' <param name="iParent">Parent Iwinsock object</param>
    ''' <param name="msg">The error message to pass to the event.</param>
    Protected Friend Shared Sub RaiseError(ByRef iParent As ISocket, ByVal msg As String)
        Dim errorLocation As String
        Dim className As String
        Dim methodName As String

        Dim method As New StackTrace()
        methodName = method.GetFrame(1).GetMethod().Name
        className = method.GetFrame(1).GetMethod().DeclaringType.ToString()

        ' Frame 1 is the method that called RaiseError. A normal method gives
        ' "Namespace.Class.Method". A constructor name already starts with ".", as in ".ctor", so
        ' no second dot is added.
        errorLocation = IIf(methodName.StartsWith("."), className & methodName, className & "." & methodName)
        Dim ea As New WinsockErrorReceivedEventArgs(msg, errorLocation)
        ' With no parent the error is dropped without any event.
        If Not iParent Is Nothing Then iParent.OnErrorReceived(ea)
    End Sub

    ''' <summary>
    ''' Raises the ErrorReceived event on the socket's parent.
    ''' </summary>
    ''' <param name="iParent">Parent Iwinsock object</param>
    ''' <param name="msg">The error message to pass to the event.</param>
    ''' <param name="details">More descriptive error details.</param>
    Protected Friend Shared Sub RaiseError(ByRef iParent As ISocket, ByVal msg As String, ByVal details As String)
        Dim errorLocation As String
        Dim className As String
        Dim methodName As String

        Dim method As New StackTrace()
        methodName = method.GetFrame(1).GetMethod().Name
        className = method.GetFrame(1).GetMethod().DeclaringType.ToString()

        errorLocation = IIf(methodName.StartsWith("."), className & methodName, className & "." & methodName)
        Dim ea As New WinsockErrorReceivedEventArgs(msg, errorLocation, details)
        If Not iParent Is Nothing Then iParent.OnErrorReceived(ea)
    End Sub

    ''' <summary>
    ''' Raises the ErrorReceived event on the socket's parent.
    ''' </summary>
    ''' <param name="iParent">Parent Iwinsock object</param>
    ''' <param name="msg">The error message to pass to the event.</param>
    ''' <param name="details">More descriptive error details.</param>
    ''' <param name="errCode">Winsock error code.</param>
    Protected Friend Shared Sub RaiseError(ByRef iParent As ISocket, ByVal msg As String, ByVal details As String, ByVal errCode As SocketError)
        Dim errorLocation As String
        Dim className As String
        Dim methodName As String

        Dim method As New StackTrace()
        methodName = method.GetFrame(1).GetMethod().Name
        className = method.GetFrame(1).GetMethod().DeclaringType.ToString()

        errorLocation = IIf(methodName.StartsWith("."), className & methodName, className & "." & methodName)
        Dim ea As New WinsockErrorReceivedEventArgs(msg, errorLocation, details, errCode)
        If Not iParent Is Nothing Then iParent.OnErrorReceived(ea)
    End Sub

    ''' <summary>
    ''' Returns the first desiredLengthToTrim elements and replaces arr with the rest. Example: with
    ''' 5 elements and 2, it returns {a0, a1} and arr becomes {a2, a3, a4}, length 4 - 2 + 1 = 3. A
    ''' value equal to arr.Length leaves arr empty and 0 returns an empty array. Values above
    ''' arr.Length make Array.Copy throw before arr is changed.
    ''' </summary>
    Protected Friend Shared Function ShrinkArray(Of arrayType)(ByRef arr As arrayType(), ByVal desiredLengthToTrim As Integer) As arrayType()
        ' This creates our return value, of length desiredLengthToTrim.
        Dim temp(0 To desiredLengthToTrim - 1) As arrayType
        ' Copy the first desriedLengthToTrim elements into this.
        Array.Copy(arr, 0, temp, 0, desiredLengthToTrim)
        ' The other array, containing the remaining elements, 
        ' will have length determined thusly:
        Dim arrayLength As Integer = arr.GetUpperBound(0) - desiredLengthToTrim + 1
        ' Zero-length when every element was trimmed; the upper bound is then -1.
        Dim otherArray(0 To arrayLength - 1) As arrayType
        ' Copy the remaining elements into otherArray.
        Array.Copy(arr, desiredLengthToTrim, otherArray, 0, arr.Length - desiredLengthToTrim)
        ' Set our input array to otherArray.
        arr = CType(otherArray.Clone(), arrayType())
        ' Return the resulting array.
        Return temp
    End Function
End Class
