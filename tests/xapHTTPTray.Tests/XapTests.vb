Imports System.IO
Imports Xunit

Public Class XapTests
    Private ReadOnly host As LibraryHost = LibraryHost.Instance

    <Fact>
    Public Sub HeartbeatAnnouncesTheReceivePort()
        ' The source is matched with a trailing dot; the uid comes from GetProperty, and the port
        ' must equal the one parsed from the log.
        Dim sBeat As String = host.Peer.WaitFor("xap-hbeat", "source=test.lib.")
        Assert.NotNull(sBeat)
        Assert.Contains("class=xap-hbeat.alive", sBeat)
        Assert.Contains("uid=FF.1234:00", sBeat)
        Assert.Contains("port=" & host.XapPort & vbLf, sBeat)
    End Sub

    <Fact>
    Public Sub QueriesAreAnsweredByTheLibrary()
        ' The role is answered from the host's "role" property.
        host.Peer.Send(host.XapPort, XapText("Homeseer.Role", "Role.Query", "Role=any"))
        Assert.NotNull(host.Peer.WaitFor("class=Homeseer.Role", "Role.Notification", "Role=Application"))

        host.Peer.Send(host.XapPort, XapText("WDT.Echo", "Echo.Query", "Query=ping42"))
        ' The echo is addressed back to the sender and repeats the query text.
        Assert.NotNull(host.Peer.WaitFor("class=WDT.Echo", "target=test.peer.host:a.b", "Response=ping42"))

        host.Peer.Send(host.XapPort, XapText("Config.Query", "Config.Group", "Group=Interface", "Key=BroadcastAddress", "File=branelorXap.ini"))
        ' The value is read from the branelorXap.ini that LibraryHost wrote.
        Assert.NotNull(host.Peer.WaitFor("class=Config.Notification", "Key=BroadcastAddress", "Value=127.0.0.1"))
    End Sub

    <Fact>
    Public Sub OtherClassesReachTheHost()
        ' The library does not answer this class, so it reaches the host's xAPMessage and is
        ' queued there.
        host.Peer.Send(host.XapPort, XapText("xAPBSC.info", "input.state", "state=on", "text=host77"))
        Dim oMessage As xapHTTPTray.XapMessage = Nothing
        Assert.True(WaitUntil(Function() host.Messages.Any(Function(m) m.GetItem("input.state", "text") = "host77")))
        oMessage = host.Messages.First(Function(m) m.GetItem("input.state", "text") = "host77")
        Assert.Equal("xAPBSC.info", oMessage.MsgClass)
        Assert.Equal("test.peer.host:a.b", oMessage.MsgSource)
    End Sub

    <Fact>
    Public Sub SendingApi()
        ' The two messages the host sent before Startup go out ahead of the next one, in order.
        host.App.SendXap("", "test.queue", "queue.block", "n" & Chr(1) & "3")
        ' Matching returns every message received for the class, so the count of three relies on
        ' no other test sending test.queue.
        host.Peer.WaitFor("class=test.queue", "n=3")
        Dim sQueue As List(Of String) = host.Peer.Matching("class=test.queue")
        Assert.Equal(3, sQueue.Count)
        For i As Integer = 0 To 2
            Assert.Contains("n=" & (i + 1), sQueue(i))
        Next

        Directory.CreateDirectory(Path.Combine(host.Folder, "xAP"))
        File.WriteAllText(Path.Combine(host.Folder, "xAP", "file.xap"), "xap-header" & vbCrLf & "{" & vbCrLf & "class=from.file" & vbCrLf & "}" & vbCrLf)
        host.App.SendXapFile("file.xap")
        ' The file's CRLF line ends go out as LF.
        Assert.Equal("xap-header" & vbLf & "{" & vbLf & "class=from.file" & vbLf & "}" & vbLf, host.Peer.WaitFor("class=from.file"))

        host.App.SendXapMessage("xap-header" & vbCrLf & "class=raw.message" & vbCrLf)
        ' A raw message is sent as given, with its CRLF turned into LF and no braces added.
        Assert.Equal("xap-header" & vbLf & "class=raw.message" & vbLf, host.Peer.WaitFor("class=raw.message"))
    End Sub

    <Fact>
    Public Sub BscCommandsCarryTheirLength()
        ' vbNullChar separates the pairs and Chr(1) splits each key from its value.
        xapHTTPTray.Headers.oXap.SendXap("test.peer.host", "xAPBSC.cmd", "output.state.1", "ID" & Chr(1) & "01" & vbNullChar & "State" & Chr(1) & "on")
        Dim sCmd As String = host.Peer.WaitFor("class=xAPBSC.cmd")
        Assert.Contains("output.state.1" & vbLf & "{" & vbLf & "ID=01" & vbLf & "State=on" & vbLf & "}" & vbLf & "Checksum" & vbLf, sCmd)
        ' Length holds the full message length in four digits; a 180-character message, for
        ' example, carries Length=0180.
        Assert.Contains("Length=" & Format(sCmd.Length, "0000") & vbLf, sCmd)
    End Sub
End Class
