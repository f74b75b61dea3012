Imports System.IO
Imports Xunit

Public Class IniCacheTests
    ''' <summary>
    ''' Reading Instance makes sure Startup has run before App is used.
    ''' </summary>
    Private ReadOnly host As LibraryHost = LibraryHost.Instance

    <Fact>
    Public Sub SettingsReachTheFileOnlyAtFlush()
        Dim sFile As String = Path.Combine(host.Folder, "Config", "cache.ini")
        ' The file is rewritten at each run, so the cache starts from known contents.
        File.WriteAllText(sFile, "[Main]" & vbCrLf & "a=1" & vbCrLf & "b=2" & vbCrLf & "[Other]" & vbCrLf & "c=3" & vbCrLf)

        Assert.Equal("1", host.App.GetIniSetting("Main", "a", "x", "cache.ini"))
        Assert.Equal("x", host.App.GetIniSetting("Main", "missing", "x", "cache.ini"))
        ' Section names match case-insensitively, pairs come back joined by Chr(0), and a missing
        ' section gives an empty string.
        Assert.Equal("a=1" & Chr(0) & "b=2", host.App.GetINISection("main", "cache.ini"))
        Assert.Equal("", host.App.GetINISection("none", "cache.ini"))

        host.App.SaveINISetting("Main", "d", "4", "cache.ini")
        host.App.ClearIniSection("Other", "cache.ini")
        Assert.Equal("4", host.App.GetIniSetting("Main", "d", "", "cache.ini"))
        ' The save and the clear only reach the cache, so the file still lacks d=4.
        Assert.DoesNotContain("d=4", File.ReadAllText(sFile))
        ' A cached file that is no longer on disk keeps its own cache entry.
        host.App.SaveINISetting("Main", "e", "5", "new.ini")
        File.Delete(Path.Combine(host.Folder, "Config", "new.ini"))
        Assert.Equal("5", host.App.GetIniSetting("Main", "e", "", "new.ini"))

        ' The flush writes d=4 after the existing keys and drops the cleared [Other] section
        ' entirely.
        host.App.FlushIniCache()
        Assert.Equal("[Main]" & vbCrLf & "a=1" & vbCrLf & "b=2" & vbCrLf & "d=4" & vbCrLf, File.ReadAllText(sFile))
        ' Items are counted from 1; index 4 of three items gives an empty string.
        Assert.Equal("b", host.App.StringItem("a;b;c", 2, ";"))
        Assert.Equal("", host.App.StringItem("a;b;c", 4, ";"))
    End Sub
End Class

Public Class XapMessageTests
    Private ReadOnly host As LibraryHost = LibraryHost.Instance

    <Fact>
    Public Sub BuildsAndParsesMessages()
        Dim m As New xapHTTPTray.XapMessage
        m.Init("")
        m.MsgUID = "FF.1:00"
        m.MsgClass = "a.b"
        m.MsgSource = "s.o.u"
        m.MsgTarget = ""
        ' The header holds v=13, hop=1, uid, class and source; the empty target adds no line.
        ' Lines end with line feeds.
        m.AddHeader()
        m.AddSection("one")
        m.AddItem("one", "k", "v")
        ' A section with no items is still written with its braces.
        m.AddSection("two")
        Dim sText As String = m.ToXap()
        Assert.Equal("xap-header" & vbLf & "{" & vbLf & "v=13" & vbLf & "hop=1" & vbLf & "uid=FF.1:00" & vbLf & "class=a.b" & vbLf &
                     "source=s.o.u" & vbLf & "}" & vbLf & "one" & vbLf & "{" & vbLf & "k=v" & vbLf & "}" & vbLf & "two" & vbLf & "{" & vbLf & "}" & vbLf, sText)

        Dim p As New xapHTTPTray.XapMessage
        ' Lookups below match the block and key case-insensitively and trim the spaces around "=".
        ' A missing block or key gives "Unknown", and spaces and hyphens in the source become
        ' underscores.
        p.FromXap(XapFrom("My Dev-1.x:sub", "c.d", "Block.One", "Key = value 1"))
        Assert.Equal("value 1", p.GetItem("block.one", "key"))
        Assert.Equal("Unknown", p.GetItem("block.one", "other"))
        Assert.Equal("Unknown", p.GetItem("nothing", "key"))
        Assert.Equal("My_Dev_1.x:sub", p.MsgSource)
        Assert.True(p.CompareClass("C.D"))
    End Sub

    <Fact>
    Public Sub AddressesMatchWithWildcards()
        Dim m As New xapHTTPTray.XapMessage
        ' Matching ignores case and the ":x" subaddress. "*" stands for one segment, and ">" for
        ' all remaining ones, on either side. Without a wildcard the segment counts must agree,
        ' and an empty address matches nothing.
        Assert.True(m.CompareAddress("a.b.c", "A.B.C:x"))
        Assert.True(m.CompareAddress("a.*.c", "a.b.c"))
        Assert.True(m.CompareAddress("a.>", "a.b.c"))
        Assert.True(m.CompareAddress("a.b.c", "a.>"))
        Assert.False(m.CompareAddress("a.b", "a.b.c"))
        Assert.False(m.CompareAddress("a.b.c", "a.b"))
        Assert.False(m.CompareAddress("a.x.c", "a.b.c"))
        Assert.False(m.CompareAddress("", "a"))
    End Sub
End Class

Public Class RequestTests
    Private ReadOnly host As LibraryHost = LibraryHost.Instance

    <Fact>
    Public Sub ParsesRawRequests()
        Dim r As New xapHTTPTray.Request(0)
        ' Returns True for a complete request. %41 in the path decodes to A and "+" to a space,
        ' and %C2%B0 is read as UTF-8 for "°". For c, %2541 becomes "%41" and stays that way, as
        ' values are decoded only once.
        Assert.True(r.DoIt("GET /stat%41?a=1&b=x%41+y&c=%26%3D%2541&d=%C2%B0C HTTP/1.1" & vbCrLf & "Host: here:81" & vbCrLf & vbCrLf))
        Assert.Equal("GET", r.Method)
        Assert.Equal("/statA", r.page)
        Assert.Equal("1", r.QueryString("a"))
        Assert.Equal("xA y", r.QueryString("b"))
        Assert.Equal("&=%41", r.QueryString("c"))
        Assert.Equal("°C", r.QueryString("d"))

        ' The protocol is the last "HTTP" on the line, and values are decoded once.
        Dim m As New xapHTTPTray.SMTPRequest(0)
        ' An encoded URL value comes back whole, and %2B becomes "+" rather than a space.
        Assert.True(m.DoIt("GET /tray?u=http%3A%2F%2Fh%2Fa%3Fb%3D1%26c%3D2&p=1%2B1 HTTP/1.1" & vbCrLf & vbCrLf))
        Assert.Equal("/tray", m.Page)
        Assert.Equal("http://h/a?b=1&c=2", m.QueryString("u"))
        Assert.Equal("1+1", m.QueryString("p"))

        Dim p As New xapHTTPTray.Request(0)
        ' Content-Length says 12 bytes but only 6 arrive, so DoIt returns False. The next 6 bytes
        ' complete the body, and b=22 is joined across the two chunks.
        Assert.False(p.DoIt("POST /stat HTTP/1.1" & vbCrLf & "Content-Length: 12" & vbCrLf & vbCrLf & "a=1&b="))
        Assert.True(p.DoIt("22&c=3"))
        Assert.Equal("1", p.Form("a"))
        Assert.Equal("22", p.Form("b"))
        Assert.Equal("3", p.Form("c"))

        ' "+" becomes a space, %2B becomes "+", and %0A also ends up as a space.
        Assert.Equal("a b+c ", r.Decode("a+b%2Bc%0A"))
    End Sub
End Class
