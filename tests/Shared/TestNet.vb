Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>Loopback helpers shared by the test projects: free ports, raw HTTP and an xAP peer.</summary>
Public Module TestNet
    ''' <summary>
    ''' Code page 28591 maps every byte to the character of the same code, so HTTP bytes and strings
    ''' convert both ways unchanged.
    ''' </summary>
    Public ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)

    Public Function FreePort() As Integer
        ' Port 0 lets the system pick a free port, which is read and then released for the test to
        ' use.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    Public Class HttpReply
        Public Status As Integer
        Public Headers As String
        Public Body As String
    End Class

    ''' <summary>One HTTP/1.0 request from 127.0.0.1 to sServer:port.</summary>
    Public Function Http(ByVal port As Integer, ByVal sPath As String, Optional ByVal sAuth As String = Nothing,
                         Optional ByVal sServer As String = "127.0.0.1", Optional ByVal sPost As String = Nothing) As HttpReply
        Using c As New TcpClient(New IPEndPoint(IPAddress.Loopback, 0))
            c.Connect(sServer, port)
            c.ReceiveTimeout = 30000
            Dim s As New StringBuilder
            ' HTTP/1.0 with no keep-alive has the server close after replying, which is what lets
            ' ReadToEnd below finish.
            s.Append(If(sPost Is Nothing, "GET ", "POST ") & sPath & " HTTP/1.0" & vbCrLf & "Host: " & sServer & ":" & port & vbCrLf)
            If sAuth IsNot Nothing Then s.Append("Authorization: Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(sAuth)) & vbCrLf)
            ' Content-Length counts characters, which equals bytes since Latin1 writes one byte
            ' per character.
            If sPost IsNot Nothing Then s.Append("Content-Type: application/x-www-form-urlencoded" & vbCrLf & "Content-Length: " & sPost.Length & vbCrLf)
            ' With no post body Nothing appends nothing, leaving just the blank line that ends the
            ' headers.
            s.Append(vbCrLf & sPost)
            Dim stream As NetworkStream = c.GetStream()
            Dim bytes() As Byte = Latin1.GetBytes(s.ToString())
            stream.Write(bytes, 0, bytes.Length)
            Dim sReply As String = New IO.StreamReader(stream, Latin1).ReadToEnd()
            Dim i As Integer = sReply.IndexOf(vbCrLf & vbCrLf)
            ' "HTTP/1.0 200 OK" has the status code at characters 9 to 11; the headers end at the
            ' first blank line, and the body starts 4 characters after it.
            Return New HttpReply With {.Status = CInt(sReply.Substring(9, 3)), .Headers = sReply.Substring(0, i), .Body = sReply.Substring(i + 4)}
        End Using
    End Function

    ''' <summary>Waits until f is true or the time is up.</summary>
    Public Function WaitUntil(ByVal f As Func(Of Boolean), Optional ByVal iMilliseconds As Integer = 10000) As Boolean
        ' The condition is checked every 100 ms, and once more after the deadline, so a condition
        ' that turns true at the last moment still counts.
        Dim t As Date = Now.AddMilliseconds(iMilliseconds)
        Do
            If f() Then Return True
            Thread.Sleep(100)
        Loop While Now < t
        Return f()
    End Function

    ''' <summary>An xAP text message with LF line ends.</summary>
    Public Function XapText(ByVal sClass As String, ByVal sBlock As String, ParamArray items() As String) As String
        Return XapFrom("test.peer.host:a.b", sClass, sBlock, items)
    End Function

    Public Function XapFrom(ByVal sSource As String, ByVal sClass As String, ByVal sBlock As String, ParamArray items() As String) As String
        ' The header is fixed apart from class and source; tests look for uid FF.9999:01 on the
        ' pages the program serves.
        Return "xap-header" & vbLf & "{" & vbLf & "v=12" & vbLf & "hop=1" & vbLf & "uid=FF.9999:01" & vbLf & "class=" & sClass & vbLf &
               "source=" & sSource & vbLf & "}" & vbLf & sBlock & vbLf & "{" & vbLf & String.Join(vbLf, items) & vbLf & "}" & vbLf
    End Function
End Module

''' <summary>The xAP network on loopback: receives what is sent to 127.0.0.1:3639.</summary>
Public Class XapPeer
    Implements IDisposable
    Private ReadOnly oUdp As UdpClient
    Private ReadOnly oReceived As New List(Of String)

    Public Sub New()
        oUdp = New UdpClient()
        ' The option is set before binding so that port 3639 can be shared with other sockets that
        ' set it too.
        oUdp.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        oUdp.Client.Bind(New IPEndPoint(IPAddress.Loopback, 3639))
        Dim t As New Thread(AddressOf ReceiveLoop) With {.IsBackground = True}
        t.Start()
    End Sub

    ''' <summary>
    ''' The loop ends when Dispose closes the socket and Receive throws; that exception is
    ''' swallowed.
    ''' </summary>
    Private Sub ReceiveLoop()
        Dim ep As New IPEndPoint(IPAddress.Any, 0)
        Try
            Do
                Dim s As String = Encoding.ASCII.GetString(oUdp.Receive(ep))
                SyncLock oReceived
                    oReceived.Add(s)
                End SyncLock
            Loop
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Every message received so far that contains all the given texts.</summary>
    Public Function Matching(ParamArray texts() As String) As List(Of String)
        SyncLock oReceived
            ' The lock guards against the receive thread adding meanwhile; a new list is returned.
            Return oReceived.Where(Function(m) texts.All(Function(t) m.Contains(t))).ToList()
        End SyncLock
    End Function

    ''' <summary>The first message that contains all the given texts, or Nothing after 10 s.</summary>
    Public Function WaitFor(ParamArray texts() As String) As String
        ' WaitUntil's default gives the 10 s limit.
        WaitUntil(Function() Matching(texts).Count > 0)
        Return Matching(texts).FirstOrDefault()
    End Function

    Public Sub Send(ByVal port As Integer, ByVal sMessage As String)
        Dim b() As Byte = Encoding.ASCII.GetBytes(sMessage)
        Using u As New UdpClient()
            ' Each send uses a new client on a port the system picks.
            u.Send(b, b.Length, New IPEndPoint(IPAddress.Loopback, port))
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        oUdp.Close()
    End Sub
End Class
