Imports System.IO

''' <summary>
''' syvaVex.exe started the way the README does: from a copy of the build output whose Config holds
''' the loopback setting from stubs/ and a free HTTPPort, under mono with MONO_IOMAP=all and stubs/ on
''' PATH.
''' </summary>
Public Class SyvaVexRun
    Implements IDisposable

    ''' <summary>
    ''' One peer is shared by every run in the test process, so messages from earlier runs can still
    ''' be in what it has received.
    ''' </summary>
    Public Shared ReadOnly Peer As New XapPeer()
    ''' <summary>
    ''' Resolved once, by searching upward from the test output folder.
    ''' </summary>
    Public Shared ReadOnly Stubs As String = FindStubs()
    ''' <summary>
    ''' A fresh temporary folder per run keeps each run's Config and Data apart from the others.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "syvaVex" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Chosen before the program starts, because it is written into syvaVex.ini.
    ''' </summary>
    Public ReadOnly HttpPort As Integer = FreePort()
    ''' <summary>
    ''' Read from the log on every Start, so it may change after a restart.
    ''' </summary>
    Public XapPort As Integer
    Private oProcess As Process

    ''' <summary>
    ''' Walks up through the parent folders until one contains a stubs folder. If none is found, the
    ''' walk goes past the root, d becomes Nothing and the loop ends in an exception.
    ''' </summary>
    Private Shared Function FindStubs() As String
        Dim d As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until Directory.Exists(Path.Combine(d.FullName, "stubs"))
            d = d.Parent
        Loop
        Return Path.Combine(d.FullName, "stubs")
    End Function

    ''' <summary>Copies the program and starts it with sIni appended to syvaVex.ini and sDevices as branelorXapDevices.ini.</summary>
    Public Sub New(Optional ByVal sIni As String = "", Optional ByVal sDevices As String = "")
        Dim sBin As String = AppDomain.CurrentDomain.BaseDirectory
        Directory.CreateDirectory(Path.Combine(Folder, "Config"))
        For Each sFile As String In Directory.GetFiles(sBin)
            ' Only the top-level .dll, .exe and .config files are copied; the HTML tree is copied
            ' separately below.
            If sFile.EndsWith(".dll") Or sFile.EndsWith(".exe") Or sFile.EndsWith(".config") Then File.Copy(sFile, Path.Combine(Folder, Path.GetFileName(sFile)))
        Next
        For Each sFile As String In Directory.GetFiles(Path.Combine(sBin, "HTML"), "*", SearchOption.AllDirectories)
            ' The relative path is the file path minus the bin folder and its separator. For
            ' example, with bin "/b/" trimmed to "/b" (length 2), "/b/HTML/x.css" becomes
            ' "HTML/x.css".
            Dim sTarget As String = Path.Combine(Folder, sFile.Substring(sBin.TrimEnd("/"c).Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(sTarget))
            File.Copy(sFile, sTarget)
        Next
        File.Copy(Path.Combine(Stubs, "branelorXap.ini"), Path.Combine(Folder, "Config", "branelorXap.ini"))
        ' The [DataCollection] port and UID come first and sIni is appended after them, so sIni
        ' can add whole sections such as [SensorType].
        File.WriteAllText(Path.Combine(Folder, "Config", "syvaVex.ini"), "[DataCollection]" & vbCrLf & "HTTPPort=" & HttpPort & vbCrLf & "UID=FF.7777:00" & vbCrLf & sIni)
        ' Without sDevices there is no devices file at the first start.
        If sDevices <> "" Then File.WriteAllText(Path.Combine(Folder, "Config", "branelorXapDevices.ini"), sDevices)
        Start()
    End Sub

    Public Sub Start()
        ' Deleting the old log keeps the wait below from matching "Using xAP port" left over from
        ' a previous start.
        If File.Exists(LogFile) Then File.Delete(LogFile)
        Dim info As New ProcessStartInfo("mono", "syvaVex.exe") With {.WorkingDirectory = Folder, .UseShellExecute = False}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        ' stubs goes first so its programs shadow the ones of the same name on the system PATH;
        ' the ":" separator is the Unix one.
        info.EnvironmentVariables("PATH") = Stubs & ":" & Environment.GetEnvironmentVariable("PATH")
        oProcess = Process.Start(info)
        Dim sLog As String = ""
        WaitUntil(Function()
                      sLog = Log()
                      Return sLog.Contains("Using xAP port")
                  End Function, 30000)
        ' InStr and Mid are 1-based, and 14 is the length of "Using xAP port", so Mid starts just
        ' after the phrase. Val skips blanks and stops at the first non-digit, so " 3640" followed
        ' by a newline gives 3640.
        XapPort = CInt(Val(Mid(sLog, InStr(sLog, "Using xAP port") + 14)))
        ' Waits for /stat to answer 200, so callers can post as soon as the constructor or a
        ' restart returns.
        WaitUntil(Function() Http(HttpPort, "/stat").Status = 200)
    End Sub

    Public Sub [Stop]()
        ' WaitForExit runs even after Kill, so the files are released before a restart or an ini
        ' read.
        If Not oProcess.HasExited Then oProcess.Kill()
        oProcess.WaitForExit()
    End Sub

    Private ReadOnly Property LogFile As String
        Get
            Return Path.Combine(Folder, "Data", "syvaVex.txt")
        End Get
    End Property

    Public Function Log() As String
        If Not File.Exists(LogFile) Then Return ""
        ' FileShare.ReadWrite allows reading while the running program still holds the log open
        ' for writing.
        Using sr As New StreamReader(New FileStream(LogFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return sr.ReadToEnd()
        End Using
    End Function

    Public Function Ini(ByVal sName As String) As String
        ' Throws if the file does not exist under Config.
        Return File.ReadAllText(Path.Combine(Folder, "Config", sName))
    End Function

    Public Function Page(ByVal sPath As String, Optional ByVal sPost As String = Nothing) As String
        Return Http(HttpPort, sPath, sPost:=sPost).Body
    End Function

    ''' <summary>A BSC report from sSource and, once /stat shows sValue, the page.</summary>
    Public Function Report(ByVal sSource As String, ByVal sClass As String, ByVal sValue As String) As String
        ' The message carries an input.state block with state=on and text set to sValue. The wait
        ' result is ignored, so on a timeout the last page fetched is returned.
        Peer.Send(XapPort, XapFrom(sSource, sClass, "input.state", "state=on", "text=" & sValue))
        Dim sPage As String = ""
        WaitUntil(Function()
                      sPage = Page("/stat")
                      Return sPage.Contains(sValue)
                  End Function)
        Return sPage
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stopping leaves Folder on disk.
        [Stop]()
    End Sub
End Class
