' Stand-in for the Winsock-style TCP control for .NET that xapHTTPTray was written against, which
' cannot be had here. It holds only what Listen.vb, WinsockArray.vb and IP-RS232.vb use, and does
' the TCP work with System.Net.Sockets. SharedMethods and WinsockStates (IP-RS232.vb) belong to it.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Interface ISocket
    Sub OnErrorReceived(ByVal e As WinsockErrorReceivedEventArgs)
End Interface

Public Class Winsock
    Implements ISocket

    Public Event ConnectionRequest(ByVal sender As Object, ByVal e As WinsockConnectionRequestEventArgs)
    Public Event Connected(ByVal sender As Object, ByVal e As WinsockConnectedEventArgs)
    Public Event Disconnected(ByVal sender As Object, ByVal e As EventArgs)
    Public Event DataArrival(ByVal sender As Object, ByVal e As WinsockDataArrivalEventArgs)
    Public Event ReceiveProgress(ByVal sender As Object, ByVal e As WinsockReceiveProgressEventArgs)
    Public Event SendProgress(ByVal sender As Object, ByVal e As WinsockSendEventArgs)
    Public Event SendComplete(ByVal sender As Object, ByVal e As WinsockSendEventArgs)
    Public Event ErrorReceived(ByVal sender As Object, ByVal e As WinsockErrorReceivedEventArgs)
    Public Event StateChanged(ByVal sender As Object, ByVal e As WinsockStateChangedEventArgs)

    Public LocalPort As Integer
    Public RemoteHost As String
    Public RemotePort As Integer

    Private oSocket As Socket
    Private eState As WinsockStates = WinsockStates.Closed
    Private oReceived As New List(Of Byte)

    Public ReadOnly Property State() As WinsockStates
        Get
            Return eState
        End Get
    End Property

    Private Sub ChangeState(ByVal eNew As WinsockStates)
        Dim eOld As WinsockStates = eState
        If eOld = eNew Then Exit Sub
        eState = eNew
        RaiseEvent StateChanged(Me, New WinsockStateChangedEventArgs(eOld, eNew, 0))
    End Sub

    Public Sub OnErrorReceived(ByVal e As WinsockErrorReceivedEventArgs) Implements ISocket.OnErrorReceived
        RaiseEvent ErrorReceived(Me, e)
    End Sub

    Public Sub Listen()
        Dim s As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Try
            s.Bind(New IPEndPoint(IPAddress.Any, LocalPort))
            s.Listen(10)
        Catch ex As SocketException
            s.Close()
            SharedMethods.RaiseError(Me, ex.Message, ex.ToString(), ex.SocketErrorCode)
            Exit Sub
        End Try
        oSocket = s
        ChangeState(WinsockStates.Listening)
        StartThread(Sub() AcceptLoop(s))
    End Sub

    Public Sub ReListen()
        If eState <> WinsockStates.Listening Then Listen()
    End Sub

    Private Sub AcceptLoop(ByVal s As Socket)
        Dim client As Socket
        Do
            Try
                client = s.Accept()
            Catch ex As Exception
                Exit Do
            End Try
            RaiseEvent ConnectionRequest(Me, New WinsockConnectionRequestEventArgs(client))
        Loop
    End Sub

    ''' <summary>Takes over a connection that another instance's listener accepted.</summary>
    Public Sub Accept(ByVal client As Socket)
        Attach(client)
    End Sub

    Public Sub Connect()
        Dim s As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Dim sHost As String = RemoteHost
        Dim iPort As Integer = RemotePort
        oSocket = s
        ChangeState(WinsockStates.Connecting)
        StartThread(Sub()
                        Try
                            s.Connect(sHost, iPort)
                        Catch ex As SocketException
                            s.Close()
                            If s Is oSocket Then
                                oSocket = Nothing
                                ChangeState(WinsockStates.Closed)
                                SharedMethods.RaiseError(Me, ex.Message, ex.ToString(), ex.SocketErrorCode)
                            End If
                            Exit Sub
                        End Try
                        Attach(s)
                    End Sub)
    End Sub

    Private Sub Attach(ByVal s As Socket)
        Dim ep As IPEndPoint = CType(s.RemoteEndPoint, IPEndPoint)
        oSocket = s
        RemoteHost = ep.Address.ToString()
        RemotePort = ep.Port
        ChangeState(WinsockStates.Connected)
        RaiseEvent Connected(Me, New WinsockConnectedEventArgs())
        StartThread(Sub() ReceiveLoop(s))
    End Sub

    Private Sub ReceiveLoop(ByVal s As Socket)
        Dim buffer(8191) As Byte
        Dim n As Integer
        Do
            Try
                n = s.Receive(buffer)
            Catch ex As Exception
                n = 0
            End Try
            If n = 0 Then Exit Do
            SyncLock oReceived
                oReceived.AddRange(buffer.Take(n))
            End SyncLock
            RaiseEvent ReceiveProgress(Me, New WinsockReceiveProgressEventArgs())
            RaiseEvent DataArrival(Me, New WinsockDataArrivalEventArgs())
        Loop
        ' The peer closed the link; a Close of our own has already let go of this socket.
        If s Is oSocket Then Close()
    End Sub

    ''' <summary>Returns the bytes received since the last call.</summary>
    Public Function [Get]() As Byte()
        SyncLock oReceived
            [Get] = oReceived.ToArray()
            oReceived.Clear()
        End SyncLock
    End Function

    Public Sub Send(ByVal bytes() As Byte)
        Try
            oSocket.Send(bytes)
        Catch ex As Exception
            SharedMethods.RaiseError(Me, ex.Message)
            Exit Sub
        End Try
        RaiseEvent SendProgress(Me, New WinsockSendEventArgs())
        RaiseEvent SendComplete(Me, New WinsockSendEventArgs())
    End Sub

    Public Sub Close()
        Dim s As Socket = oSocket
        Dim bWasConnected As Boolean = (eState = WinsockStates.Connected)
        oSocket = Nothing
        If s IsNot Nothing Then s.Close()
        ChangeState(WinsockStates.Closed)
        If bWasConnected Then RaiseEvent Disconnected(Me, New EventArgs())
    End Sub

    Private Shared Sub StartThread(ByVal work As ThreadStart)
        Dim t As New Thread(work)
        t.IsBackground = True
        t.Start()
    End Sub
End Class

Public Class WinsockConnectedEventArgs
    Inherits EventArgs
End Class

Public Class WinsockConnectionRequestEventArgs
    Inherits EventArgs
    Public ReadOnly Client As Socket
    Public ReadOnly ClientIP As String

    Public Sub New(ByVal oClient As Socket)
        Client = oClient
        ClientIP = CType(oClient.RemoteEndPoint, IPEndPoint).Address.ToString()
    End Sub
End Class

Public Class WinsockDataArrivalEventArgs
    Inherits EventArgs
End Class

Public Class WinsockReceiveProgressEventArgs
    Inherits EventArgs
End Class

Public Class WinsockSendEventArgs
    Inherits EventArgs
End Class

Public Class WinsockErrorReceivedEventArgs
    Inherits EventArgs
    Public ReadOnly Message As String
    Public ReadOnly ErrorCode As SocketError

    ''' <summary>
    ''' errorLocation and sDetails are taken but dropped, so handlers see only Message and
    ''' ErrorCode; the library's error arguments keep the function name and the details as well.
    ''' </summary>
    Public Sub New(ByVal msg As String, ByVal errorLocation As String, Optional ByVal sDetails As String = "", Optional ByVal errCode As SocketError = SocketError.SocketError)
        Message = msg
        ErrorCode = errCode
    End Sub
End Class

Public Class WinsockStateChangedEventArgs
    Inherits EventArgs
    Public ReadOnly SocketState As WinsockStates

    ''' <summary>
    ''' Only newState is kept here; oldState and errCode are ignored, whereas the library's state
    ''' arguments expose the old state too.
    ''' </summary>
    Public Sub New(ByVal oldState As WinsockStates, ByVal newState As WinsockStates, ByVal errCode As Integer)
        SocketState = newState
    End Sub
End Class
