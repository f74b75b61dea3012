Imports System.IO
Imports Xunit

''' <summary>The tray selections on the form loaded in this process, with the browser stand-in from stubs/.</summary>
Public Class TrayTests
    <Fact>
    Public Sub TrayOpensPagesAndShowsTwoStates()
        ' The form runs inside the test process, so its Config is the test output folder itself.
        Dim sBin As String = AppDomain.CurrentDomain.BaseDirectory
        Dim iPort As Integer = FreePort()
        Directory.CreateDirectory(Path.Combine(sBin, "Config"))
        ' Overwrite is True because the file remains from earlier runs.
        File.Copy(Path.Combine(SyvaVexRun.Stubs, "branelorXap.ini"), Path.Combine(sBin, "Config", "branelorXap.ini"), True)
        File.WriteAllText(Path.Combine(sBin, "Config", "syvaVex.ini"), "[DataCollection]" & vbCrLf & "HTTPPort=" & iPort & vbCrLf)
        Dim form As New XapDatabase()
        ' The load handler is called directly, with no message loop, and it must set
        ' gInitComplete.
        form.XapDatabase_Load(form, EventArgs.Empty)
        Assert.True(gInitComplete)

        ' The tray object is fetched by reflection from the shared oTray field, and its icon from
        ' the non-public NotifyIcon1 property.
        Dim tray As Object = Type.GetType("xapHTTPTray.Headers, xapHTTPTray").GetField("oTray").GetValue(Nothing)
        Dim icon As Windows.Forms.NotifyIcon = CType(tray.GetType().GetProperty("NotifyIcon1", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(tray), Windows.Forms.NotifyIcon)
        Assert.Equal("syvaVex", icon.Text)
        ' The pixel at 8,8 is sampled before and after ActivateTray; a change shows that the icon
        ' switched to its second state.
        Dim off As Drawing.Color = icon.Icon.ToBitmap().GetPixel(8, 8)
        hs.ActivateTray("syvaVex busy")
        Assert.NotEqual(off, icon.Icon.ToBitmap().GetPixel(8, 8))

        ' The stubs folder is put first on PATH, so the browser launched for a tray line is the
        ' program found in stubs.
        Environment.SetEnvironmentVariable("PATH", SyvaVexRun.Stubs & ":" & Environment.GetEnvironmentVariable("PATH"))
        ' The relative name Iexplore.html resolves inside the temporary folder from here on.
        Environment.CurrentDirectory = Path.GetTempPath()
        For Each selection In {New With {.Line = 0S, .Page = "/stat", .Text = "xAP Message Reject"},
                               New With {.Line = 1S, .Page = "/stat", .Text = "xAP Message Reject"},
                               New With {.Line = 2S, .Page = "/mess", .Text = "<pre>"}}
            ' Deleting the file first ensures the wait only sees the file written for this
            ' selection; File.Delete does not throw when the file is missing.
            File.Delete("Iexplore.html")
            form.TraySelection(selection.Line)
            Assert.True(WaitUntil(Function() File.Exists("Iexplore.html") AndAlso File.ReadAllText("Iexplore.html").Contains(selection.Text)))
            ' The file starts with the requested URL, followed by a line feed.
            Assert.StartsWith("http://localhost:" & iPort & selection.Page & vbLf, File.ReadAllText("Iexplore.html"))
        Next
    End Sub
End Class
