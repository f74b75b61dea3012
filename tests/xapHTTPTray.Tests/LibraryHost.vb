Imports System.Collections.Concurrent
Imports System.IO

''' <summary>
''' Plays the host that hands its callback to Application.Startup, once for the whole run: loopback
''' xAP, a login for clients outside the local subnet, and two messages sent before Startup.
''' </summary>
Public Class LibraryHost
    ''' <summary>
    ''' Created once, on first use of LibraryHost, so Startup runs a single time for every test
    ''' class that uses Instance.
    ''' </summary>
    Public Shared ReadOnly Instance As New LibraryHost()

    Public ReadOnly App As xapHTTPTray.Application
    Public ReadOnly Peer As XapPeer
    Public ReadOnly HttpPort As Integer = FreePort()
    Public ReadOnly SmtpPort As Integer = FreePort()
    Public ReadOnly XapPort As Integer
    Public ReadOnly Folder As String
    Public ReadOnly Messages As New ConcurrentQueue(Of xapHTTPTray.XapMessage)
    Public ReadOnly Mails As New ConcurrentQueue(Of String)

    Private Sub New()
        App = New xapHTTPTray.Application()
        ' The Config file must be written before Startup, which reads it.
        Folder = App.GetAppPath()
        Directory.CreateDirectory(Path.Combine(Folder, "Config"))
        ' The loopback broadcast keeps xAP traffic on this machine; the user and password are the
        ' login that WebServerTests checks.
        File.WriteAllText(Path.Combine(Folder, "Config", "branelorXap.ini"),
                          "[Interface]" & vbCrLf & "BroadcastAddress=127.0.0.1" & vbCrLf & "LoginUserName=user" & vbCrLf & "LoginPassword=secret" & vbCrLf)
        Peer = New XapPeer()
        ' Sent before Startup; Chr(1) separates a key from its value, so this item becomes n=1.
        ' XapTests expects both messages to go out in order.
        App.SendXap("", "test.queue", "queue.block", "n" & Chr(1) & "1")
        App.SendXap("", "test.queue", "queue.block", "n" & Chr(1) & "2")
        ' From here on the library calls back into the members below.
        App.Startup(Me)
        Dim sLog As String = ""
        WaitUntil(Function()
                      sLog = Log()
                      Return sLog.Contains("Using xAP port")
                  End Function)
        ' Same parse as in SyvaVexRun: the number right after "Using xAP port".
        XapPort = CInt(Val(Mid(sLog, InStr(sLog, "Using xAP port") + 14)))
    End Sub

    Public Function Log() As String
        ' The log is named after the "pluginname" property and lives in Data; it is opened shared
        ' because the library keeps writing to it.
        Using sr As New StreamReader(New FileStream(Path.Combine(Folder, "Data", "LibTest.txt"), FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return sr.ReadToEnd()
        End Using
    End Function

    ' The callback members the library calls.
    Public Function GetProperty(ByVal sName As String) As Object
        ' LCase makes property names case-insensitive; any unknown name gets an empty string.
        Select Case LCase(sName)
            Case "pluginname" : Return "LibTest"
            Case "httpport" : Return CStr(HttpPort)
            Case "smtpport" : Return CStr(SmtpPort)
            Case "xapuid" : Return "FF.1234:00"
            Case "xapsource" : Return "test.lib"
            Case "role" : Return "Application"
            Case "traylist" : Return New String() {"LibTest", "Exit"}
            Case Else : Return ""
        End Select
    End Function

    Public Function SendPage(ByVal oRequest As xapHTTPTray.Request, ByRef sPage As String) As String
        Return "page " & sPage & " q=" & oRequest.QueryString("q") & " from " & oRequest("remote_addr")
    End Function

    Public Sub xAPMessage(ByVal oMessage As xapHTTPTray.XapMessage)
        ' A concurrent queue, because the library calls this from its own thread while tests read
        ' it.
        Messages.Enqueue(oMessage)
    End Sub

    Public Sub SetInternalValue(ByVal sSection As String, ByVal sKey As String, ByVal sValue As String, ByVal sFile As String)
    End Sub

    Public Sub SMTPReceived(ByVal sBody As String, ByVal sIP As String)
        ' Stored as "ip|body", the form SmtpTests looks for.
        Mails.Enqueue(sIP & "|" & sBody)
    End Sub

    Public Sub TraySelection(ByVal iLine As Short)
    End Sub
End Class
