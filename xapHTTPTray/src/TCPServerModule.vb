' Holds the state shared across the server code: the SMTP socket and handler arrays, socket
' counters, the debug flag and the tray notification flags. It also holds helpers that use that
' state. TrayPage and TrayASP together answer a tray poll. An Acknowledge=true query clears the
' pending notification. The reply is a short block of key=value lines whose Message value carries
' the last notification only while one is pending.
Option Explicit On 
Option Strict On

Imports System.Net.Sockets

Module TCPServerModule
    Public TCPtso As tsoNet
    ''' <summary>
    ''' The declared size is an upper index, so each of these arrays has NUMBER_OF_SMTP_SOCKETS + 1
    ''' elements, indices 0 to 10.
    ''' </summary>
    Public oSMTPSocket(NUMBER_OF_SMTP_SOCKETS) As WinsockArray
    Private SMTPObject(NUMBER_OF_SMTP_SOCKETS) As SMTP
    Public sServerMsg As String
    Public sRequestID As String
    Public gServerPath As String 'xapHtmlTray path
    Public gServerPluginPath As String 'xapHtmlTray plugin path (areas where plug-in writes to)
    Public Const NUMBER_OF_SMTP_SOCKETS As Short = 10
    Public iNumberofOpenSMTPSockets As Short
    Public iNumberOfOpenedSMTPSockets As Long
    Public iNextSMTPSocket As Short
    Public bTCPDebug As Boolean
    Public gClearNotifyMessage As Boolean
    Public gNotifyMessage As Boolean
    Public gLastNotifyMessage As String

    Public Sub ProcessRequestQueue(ByRef SocketIndex As Short)

    End Sub
    Public Sub ProcessSMTPRequestQueue(ByRef SocketIndex As Short)

    End Sub
    Private Function ShowStatusPage(ByRef Rq As Object, ByRef re As Object) As String
        ShowStatusPage = "<HTML>Status Page Not Yet Available</HTML>"
    End Function
    Public Sub TCPtsoWriteLine(ByRef s As String)
        ' Each debug line is prefixed with the current time plus a millisecond suffix and
        ' separated from the text by " | ".
        TCPtso.Writeline(CStr(Now) & "." & CStr(Now.Millisecond) & " | " & s)
    End Sub


    Public Function TrayPage(ByRef RequestObject As Object) As String
        Try
            oRequest = CType(RequestObject, Request)
            If LCase(oRequest.QueryString("Acknowledge")) = "true" Then gClearNotifyMessage = True
            ' The flag is cleared here before the reply is built, so an acknowledging poll already
            ' gets an empty Message.
            If gClearNotifyMessage Then
                gNotifyMessage = False
                gClearNotifyMessage = False
            End If
            TrayPage = TrayASP()
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "TrayPage", ex.Message)
            TrayPage = ""
        End Try
    End Function

    Public Function TrayASP() As String
        Try
            With New FastString
                .Add("Next=")
                .Add(vbCrLf)
                .Add("Status=on")
                .Add(vbCrLf)
                .Add("Zone=")
                .Add(vbCrLf)
                .Add("Message=")
                If gNotifyMessage Then .Add(gLastNotifyMessage)
                TrayASP = .Value
            End With
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "TrayASP", ex.Message)
            TrayASP = ""
        End Try
    End Function

End Module
