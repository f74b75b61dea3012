Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

Public Class SmtpTests
    Private ReadOnly host As LibraryHost = LibraryHost.Instance

    ''' <summary>
    ''' A line-based client; the 10-second receive timeout makes a missing reply fail the test
    ''' instead of hanging it.
    ''' </summary>
    Private Class Client
        Implements IDisposable
        Private ReadOnly c As New TcpClient()
        Private ReadOnly r As StreamReader
        Private ReadOnly w As StreamWriter

        Public Sub New(ByVal port As Integer)
            c.Connect("127.0.0.1", port)
            c.ReceiveTimeout = 10000
            r = New StreamReader(c.GetStream())
            w = New StreamWriter(c.GetStream()) With {.AutoFlush = True, .NewLine = vbCrLf}
        End Sub

        Public Function Reply() As String
            Return r.ReadLine()
        End Function

        Public Function Say(ByVal s As String) As String
            w.Write(s & vbCrLf)
            Return r.ReadLine()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            c.Close()
        End Sub
    End Class

    <Fact>
    Public Sub MailDialogHandsTheBodyToTheHost()
        Using c As New Client(host.SmtpPort)
            ' The server greets before any command is sent.
            Assert.Equal("220 Ready", c.Reply())
            Assert.Equal("250 Hello 127.0.0.1", c.Say("HELO tester"))
            Assert.Equal("250 Ok", c.Say("MAIL FROM:<a@b.c>"))
            Assert.Equal("250 Ok", c.Say("RCPT TO:<d@e.f>"))
            Assert.Equal("354 End data with <CR><LF>.<CR><LF>", c.Say("DATA"))
            ' The headers, the body and the closing "." go in one write. The host later receives
            ' all of it, including the "." line.
            Assert.Equal("250 Ok", c.Say("Subject: t" & vbCrLf & vbCrLf & "mail body 9" & vbCrLf & "."))
            Assert.Equal("221 Closing", c.Say("QUIT"))
        End Using
        Assert.Contains("127.0.0.1|Subject: t" & vbCrLf & vbCrLf & "mail body 9" & vbCrLf & "." & vbCrLf, host.Mails)

        ' A second client after the first gets through too; unknown commands are refused.
        Using c As New Client(host.SmtpPort)
            Assert.Equal("220 Ready", c.Reply())
            ' EHLO gets "550", while other unknown commands such as NOOP get "500".
            Assert.Equal("550", c.Say("EHLO tester"))
            Assert.Equal("500", c.Say("NOOP"))
        End Using
    End Sub

    <Fact>
    Public Sub OnConnectResponseAnswersAConnect()
        For i As Integer = 1 To 10
            ' Sockets 1 to 10 are all switched, so whichever one takes the connection answers at
            ' once; the Finally block switches them back so the other test still gets the normal
            ' dialog.
            xapHTTPTray.TCPServerModule.oSMTPSocket(i).OnConnectResponse = True
        Next
        Try
            Using c As New Client(host.SmtpPort)
                Assert.Equal("434", c.Reply())
            End Using
            ' On connect, the host receives "CONN" as the body.
            Assert.Contains("127.0.0.1|CONN", host.Mails)
        Finally
            For i As Integer = 1 To 10
                xapHTTPTray.TCPServerModule.oSMTPSocket(i).OnConnectResponse = False
            Next
        End Try
    End Sub
End Class

Public Class RS232Tests
    Private ReadOnly host As LibraryHost = LibraryHost.Instance

    <Fact>
    Public Sub TcpBridgeSendsReceivesAndReconnects()
        ' Port 0 lets the system pick a free port; the "host:port" form makes RS232 use TCP.
        Dim bridge As New TcpListener(IPAddress.Loopback, 0)
        bridge.Start()
        Dim sPort As String = "127.0.0.1:" & CType(bridge.LocalEndpoint, IPEndPoint).Port
        Dim rs As New xapHTTPTray.RS232()
        Dim bConnected As Boolean
        Dim received As New Concurrent.ConcurrentQueue(Of String)
        AddHandler rs.Connected, Sub(s, e) bConnected = True
        AddHandler rs.RS232DataArrival, Sub(s, e) received.Enqueue(e.Data)

        Assert.True(rs.OpenRS232Port(sPort))
        Assert.True(WaitUntil(Function() bConnected))
        Dim peer As Socket = bridge.AcceptSocket()
        peer.ReceiveTimeout = 10000

        rs.RS232SendData("to device")
        ' A single Receive into a 100-byte buffer is expected to hold the whole short string.
        Dim buffer(99) As Byte
        Assert.Equal("to device", Text.Encoding.ASCII.GetString(buffer, 0, peer.Receive(buffer)))
        peer.Send(Text.Encoding.ASCII.GetBytes("from device"))
        Assert.True(WaitUntil(Function() received.Contains("from device")))

        ' A dropped link is opened again.
        peer.Close()
        Assert.True(WaitUntil(Function() bridge.Pending()))
        peer = bridge.AcceptSocket()
        peer.ReceiveTimeout = 10000
        Assert.True(WaitUntil(Function() rs.RS232PortIsOpen()))

        ' Once Shutdown is set, closing the port leaves it closed.
        rs.Shutdown = True
        rs.CloseRS232Port()
        Assert.Equal(0, peer.Receive(buffer))
        Threading.Thread.Sleep(1500)
        Assert.False(bridge.Pending())
        Assert.False(rs.RS232PortIsOpen())

        ' A link the bridge dropped is not taken as open when the port is opened again.
        Assert.True(rs.OpenRS232Port(sPort))
        ' The bridge accepts and drops at once; the open call returned True, but the port must
        ' then report closed.
        bridge.AcceptSocket().Close()
        Assert.True(WaitUntil(Function() Not rs.RS232PortIsOpen()))
        bridge.Stop()
        ' With no listener, opening fails and returns False.
        Assert.False(rs.OpenRS232Port(sPort))
    End Sub
End Class
