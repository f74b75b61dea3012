Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Each send opens and closes its own UdpClient; no socket is kept between sends.
''' </summary>
Public Class TinyServer : Implements IDisposable


    Private disposed As Boolean = False

    ''' <summary>
    ''' Sends go to Any:3639 until Client, ClientAddress or ClientPort is set.
    ''' </summary>
    Private _ClientAddress As System.Net.IPAddress = System.Net.IPAddress.Any
    Private _ClientPort As Integer = 3639
    Private _LocalPort As Integer = 0
    Private _data As Byte() = New Byte() {}

    ' Implement IDisposable
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        ' Check to see if Dispose has already been called. 
        If (Not Me.disposed) Then

            ' If we are being called by Dispose(), 
            ' Free any managed resources
            If (disposing) Then

            End If

        End If
        disposed = True
    End Sub
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Call our helper method.  Specify TRUE to signify that this method was called from the IDisposable Interface
        Dispose(True)

        ' Since no finalizer was called the Garbage Collector does not need to call the object's finalizer method.
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Specifies the local UDP port. 
    ''' </summary>
    Property LocalPort() As Integer
        Get
            Return _LocalPort
        End Get

        Set(ByVal value As Integer)
            _LocalPort = value
        End Set
    End Property

    ''' <summary>
    ''' Specifies the client's IPEndPoint
    ''' </summary>
    Property Client() As System.Net.IPEndPoint
        Get
            ' A new endpoint is built on each read; changing it does not change the stored target.
            Return New System.Net.IPEndPoint(_ClientAddress, _ClientPort)
        End Get

        Set(ByVal value As System.Net.IPEndPoint)
            ' A Nothing value throws here and leaves both fields unchanged.
            _ClientAddress = value.Address
            _ClientPort = value.Port
        End Set
    End Property

    ''' <summary>
    ''' Specifies the client's address
    ''' </summary>
    Property ClientAddress() As System.Net.IPAddress
        Get
            Return _ClientAddress
        End Get
        Set(ByVal value As System.Net.IPAddress)
            _ClientAddress = value
        End Set
    End Property

    ''' <summary>
    ''' Specifies the client's port.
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
    ''' Sends the message body.
    ''' </summary>
    Sub SendMessage(ByVal message As String)

        Try
            ' One byte per character; non-ASCII characters become '?', so "héllo" sends 5 bytes. A
            ' Nothing message throws ArgumentNullException.
            _data = System.Text.Encoding.ASCII.GetBytes(message)
            SendUDPMessage(_data)
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Sends single message body.
    ''' </summary>
    Private Function SendUDPMessage(ByVal _data As Byte()) As Integer

        Dim sRes As Integer
        Dim _UDPClient As UdpClient = Nothing

        Try

            ' Client syntax.
            ' 1. Instantiate a new UdpClient().
            ' 2. Send a message.
            ' 3. Close the UDP connection.

            _UDPClient = New UdpClient
            sRes = 0

            With _UDPClient.Client
                ' Requires broadcast socket.
                .SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Broadcast, 1)
                .SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            End With

            ' The datagram is sent whole or the call throws.
            sRes = _UDPClient.Send(_data, _data.Length, Client)

        Catch ex As Exception
            Throw ex
        Finally
            ' Closes the socket even when Send throws.
            If Not _UDPClient Is Nothing Then _UDPClient.Close()
        End Try

        ' Byte count sent; SendMessage discards it.
        Return sRes

    End Function


End Class
