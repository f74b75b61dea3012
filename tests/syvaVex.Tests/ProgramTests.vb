Imports Xunit

Public Class StartAndXapTests
    <Fact>
    Public Sub StartsLogsItsPortAndBeats()
        Using run As New SyvaVexRun()
            Assert.True(run.XapPort > 0)
            ' The trailing LF keeps a port that is a prefix of another, such as 80 in 8011, from
            ' matching.
            Dim sBeat As String = SyvaVexRun.Peer.WaitFor("xap-hbeat", "port=" & run.XapPort & vbLf)
            Assert.Contains("source=branelor.Database." & Net.Dns.GetHostName() & vbLf, sBeat)
            Assert.Contains("uid=FF.7777:00" & vbLf, sBeat)
            Assert.Contains("xAP Message Reject / Accept / Rename", run.Page("/stat"))
        End Using
    End Sub

    <Fact>
    Public Sub AnswersQueriesAndTakesConfigAndTime()
        Using run As New SyvaVexRun()
            Dim peer As XapPeer = SyvaVexRun.Peer
            peer.Send(run.XapPort, XapText("Homeseer.Role", "Role.Query", "Role=application"))
            ' The answer must carry the HTTP port as well as the role.
            Assert.NotNull(peer.WaitFor("Role.Notification", "Role=Application", "Port=" & run.HttpPort))
            peer.Send(run.XapPort, XapText("WDT.Echo", "Echo.Query", "Query=syva5"))
            Assert.NotNull(peer.WaitFor("Echo.Response", "Response=syva5"))

            peer.Send(run.XapPort, XapText("Config.Set", "Config.Group", "Group=DataCollection", "Key=Background", "Value=Navy", "File=syvaVex.ini"))
            peer.Send(run.XapPort, XapText("Config.Set", "Config.Group", "Group=Interface", "Key=BroadcastAddress", "Value=127.0.0.9", "File=branelorXap.ini"))
            ' Asked again until the answer comes: the two messages may be handled on two threads.
            Assert.True(WaitUntil(Function()
                                      peer.Send(run.XapPort, XapText("Config.Query", "Config.Group", "Group=DataCollection", "Key=Background", "File=syvaVex.ini"))
                                      Return peer.Matching("Config.Notification", "Key=Background", "Value=Navy").Count > 0
                                  End Function))
            peer.Send(run.XapPort, XapText("Config.Query", "Config.Group", "Group=Interface", "Key=BroadcastAddress", "File=branelorXap.ini"))
            Assert.NotNull(peer.WaitFor("Config.Notification", "Key=BroadcastAddress", "Value=127.0.0.1"))

            peer.Send(run.XapPort, XapText("Time.Today", "Time.Today", "Sunrise=06:54", "Sunset=17:21"))
            ' The page is polled until the sunrise from Time.Today shows.
            Assert.True(WaitUntil(Function() run.Page("/stat").Contains("<b>Sunrise:</b> 06:54")))
        End Using
    End Sub
End Class

Public Class ReportTests
    <Fact>
    Public Sub BscReportsBecomeRows()
        Using run As New SyvaVexRun()
            run.Report("acme.therm.host1:1wire.10AA.temperature.lounge", "xAPBSC.event", "21.5")
            Dim sPage As String = run.Report("other.sw.host2:x.20BB.level.hall", "xAPBSC.info", "73")
            ' The source is shown split at the colon, with the subaddress on an indented second
            ' line.
            Assert.Contains("acme.therm.host1:1wire.<br>&nbsp;&nbsp;10AA.temperature.lounge", sPage)
            Assert.Contains(">FF.9999:01</td>", sPage)
            Assert.Contains(">21.5</td>", sPage)
            Assert.Contains(">73</td>", sPage)
            ' The detected date is shown in year-month-day form.
            Assert.Contains(">" & Now.ToString("yyyy-MM-dd"), sPage)

            sPage = run.Report("acme.therm.host1:1wire.10AA.temperature.lounge", "xAPBSC.event", "22.25")
            ' A new value for the same source replaces the old one instead of adding a row.
            Assert.DoesNotContain(">21.5</td>", sPage)
        End Using
    End Sub
End Class

Public Class PagesTests
    <Fact>
    Public Sub MessagesTrayAndStaticFiles()
        Using run As New SyvaVexRun()
            Dim sMess As String = run.Page("/mess")
            Assert.Contains("<pre>", sMess)
            Assert.Contains("Using xAP port", sMess)
            Assert.Contains(":" & run.HttpPort & "/mess""", sMess)
            ' The tray page must match this text exactly, line by line.
            Assert.Equal("Next=" & vbCrLf & "Status=on" & vbCrLf & "Zone=" & vbCrLf & "Message=", run.Page("/tray"))
            Assert.Contains(".TABLEHEADER", run.Page("/StyleNoBody.css"))
            ' Files under /syvaVex/ are served as they are.
            Assert.Equal(200, Http(run.HttpPort, "/syvaVex/clock.gif").Status)
        End Using
    End Sub
End Class
