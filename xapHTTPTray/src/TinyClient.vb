''' <summary>
''' Listens on one bound UDP socket. Each receive thread handles one packet and then starts a new
''' thread for the next, until Stop is called.
''' </summary>
Class TinyClient
    Implements IDisposable

    Private disposed As Boolean = False

    Private _ThreadReceive As System.Threading.Thread
    Private _ClientPort As Integer = 0
    Private _ServerPort As Integer = 0
    Private _ServerAddress As System.Net.IPAddress = System.Net.IPAddress.Any
    Private _Message As String = ""
    Private _UDPClient As System.Net.Sockets.UdpClient
    Private _BytesReceived As Integer = 0

    ' Implement IDisposable
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        ' Check to see if Dispose has already been called. 
        If (Not Me.disposed) Then

            ' If we are being called by Dispose(), 
            ' Free any managed resources
            If (disposing) Then
            End If

        End If
        ' Nothing is released here; the socket and thread are freed only by Stop.
        disposed = True
    End Sub
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Call our helper method.  Specify TRUE to signify that this method was called from the IDisposable Interface
        Dispose(True)

        ' Since no finalizer was called the Garbage Collector does not need to call the object's finalizer method.
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Occurs after an event when the server sent a packet.
    ''' </summary>
    Public Event AfterReceive As EventHandler

    ''' <summary>
    ''' Indicates the number of bytes in the last packet received.
    ''' </summary>
    Public ReadOnly Property BytesReceived() As Integer
        Get
            Return _BytesReceived
        End Get
    End Property

    ''' <summary>
    ''' Specifies the message body UDP packets.
    ''' </summary>
    Public ReadOnly Property Message() As String
        Get
            Return _Message
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the server's address and port number.
    ''' </summary>
    Public Property Server() As System.Net.IPEndPoint
        Get
            ' A new endpoint is built on each read, so changing the returned object leaves the
            ' stored address and port alone.
            Return New System.Net.IPEndPoint(_ServerAddress, _ServerPort)
        End Get
        Set(ByVal value As System.Net.IPEndPoint)
            _ServerAddress = value.Address
            _ServerPort = value.Port
        End Set
    End Property

    ''' <summary>
    ''' Specifies the IP address of the server.
    ''' </summary>
    Property ServerAddress() As System.Net.IPAddress
        Get
            Return _ServerAddress
        End Get
        Set(ByVal value As System.Net.IPAddress)
            _ServerAddress = value
        End Set
    End Property

    ''' <summary>
    ''' Specifies the port of the server.
    ''' </summary>
    Property ServerPort() As Integer
        Get
            Return _ServerPort
        End Get
        Set(ByVal value As Integer)
            _ServerPort = value
        End Set
    End Property

    ''' <summary>
    ''' Specifies the port of the client.
    ''' </summary>
    Property ClientPort() As Integer
        Get
            Return _ClientPort
        End Get
        Set(ByVal value As Integer)
            _ClientPort = value
        End Set
    End Property

    ''' <summary>
    ''' Runs on its own thread, one packet per thread, and blocks until a datagram arrives.
    ''' </summary>
    Sub Receive()

        Dim IsClosed As Boolean
        Dim Received_Bytes() As Byte = Nothing
        Dim Client_EndPoint As System.Net.IPEndPoint

        Try
            ' Receive overwrites this local with the sender's endpoint; Server itself stays
            ' unchanged.
            Client_EndPoint = Server
            Received_Bytes = _UDPClient.Receive(Client_EndPoint)
            _BytesReceived = Received_Bytes.Length
        Catch ex As System.Threading.ThreadAbortException
            ' Stop aborts the thread; the flag keeps Finally from starting a replacement thread.
            IsClosed = True
            Exit Sub
        Catch ex As Exception
            Throw ex
        Finally
            ' This runs before decoding and raising the event, so the next listener is already
            ' running when AfterReceive fires.
            If Not IsClosed Then
                InitializeThread()
            End If
        End Try

        Try
            ' Bytes above 127 decode as '?'; an empty datagram gives "" with BytesReceived 0.
            _Message = System.Text.Encoding.ASCII.GetString(Received_Bytes)
            ' Handlers run on the receive thread, not the UI thread, and their exceptions are
            ' swallowed.
            RaiseEvent AfterReceive(Me, New EventArgs)
        Catch ex As Exception

        End Try


    End Sub

    Private Sub InitializeClient(ByVal IP_Listen As System.Net.IPEndPoint)

        Try

            ' The socket is created once; later Start calls reuse it and ignore the new endpoint.
            If _UDPClient Is Nothing Then
                _UDPClient = New System.Net.Sockets.UdpClient
                ' Requires a broadcast socket.
                _UDPClient.Client.SetSocketOption(System.Net.Sockets.SocketOptionLevel.Socket, System.Net.Sockets.SocketOptionName.Broadcast, 1)
                ' Must be set before Bind to let other sockets share the port.
                _UDPClient.Client.SetSocketOption(System.Net.Sockets.SocketOptionLevel.Socket, System.Net.Sockets.SocketOptionName.ReuseAddress, True)
                _UDPClient.Client.Bind(IP_Listen)
                ' When port 0 is passed, the system picks one; this reads the actual port, such as
                ' 50123.
                Dim IP_Current As System.Net.IPEndPoint = _UDPClient.Client.LocalEndPoint
                ClientPort = IP_Current.Port
                ' Replaces any earlier Server value with loopback on the bound port.
                Server = New System.Net.IPEndPoint(System.Net.IPAddress.Loopback, IP_Current.Port)
            End If
        Catch ex As Exception
            ' Failures are logged rather than raised.
            xapGlobal.hsWritelogEx(XapAppModule.PLUGIN_NAME, "InitializeClient " & IP_Listen.Address.ToString, ex.Message)
        End Try

    End Sub

    Private Sub InitializeThread()

        Try
            _ThreadReceive = New System.Threading.Thread(AddressOf Receive)
            _ThreadReceive.Start()
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    Sub Start(ByVal EndPoint_Receive As System.Net.IPEndPoint)

        InitializeClient(EndPoint_Receive)
        InitializeThread()

    End Sub

    Sub [Stop]()

        Try
            ' The abort surfaces in Receive as ThreadAbortException, which skips the restart.
            _ThreadReceive?.Abort()

            If Not _UDPClient Is Nothing Then
                ' Closing ends a receive blocked in the socket call, which an abort alone may not
                ' interrupt, so the Join below can return.
                _UDPClient.Close()
                _UDPClient = Nothing
            End If

            If Not _ThreadReceive Is Nothing Then
                _ThreadReceive.Join()
                _ThreadReceive = Nothing
            End If

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

End Class
