''' <summary>
''' A host of the xapHTTPTray library with its SMTP listener (port 2525) and an RS232 link on the
''' port given on the command line: "host:port" for a TCP serial bridge, a number for a serial port.
''' Mail bodies and what the link brings are printed; each line typed is sent on the link.
''' </summary>
Module Program

    Public Class Host
        Public Function GetProperty(ByVal sName As String) As Object
            Select Case LCase(sName)
                Case "pluginname" : Return "xapExample"
                Case "httpport" : Return "8012"
                Case "smtpport" : Return "2525"
                Case "onconnectresponse" : Return "0"
                Case "xapuid" : Return "FF.0007:00"
                Case "xapsource" : Return "branelor.Example"
                Case "traylist" : Return New String() {"xapExample"}
                Case Else : Return ""
            End Select
        End Function

        Public Function SendPage(ByVal oRequest As xapHTTPTray.Request, ByRef sPage As String) As String
            Return "<html><body>xapExample " & sPage & "</body></html>"
        End Function

        Public Sub SMTPReceived(ByVal sBody As String, ByVal sAddress As String)
            Console.WriteLine("Mail from " & sAddress & ":" & vbCrLf & sBody)
        End Sub

        Public Sub xAPMessage(ByVal oMessage As xapHTTPTray.XapMessage)
        End Sub

        Public Sub SetInternalValue(ByVal sSection As String, ByVal sKey As String, ByVal sValue As String, ByVal sFile As String)
        End Sub

        Public Sub TraySelection(ByVal iLine As Short)
        End Sub
    End Class

    Sub Main(ByVal args() As String)
        Dim hs As New xapHTTPTray.Application()
        Dim rs As New xapHTTPTray.RS232()
        Dim sPort As String = args(0)
        Dim sLine As String

        hs.GetAppPath()
        hs.Startup(New Host())
        AddHandler rs.RS232DataArrival, Sub(sender, e) Console.WriteLine("RS232: " & e.Data)
        rs.Baud = 9600
        If Not rs.OpenRS232Port(sPort) Then Console.WriteLine("RS232 port " & sPort & " could not be opened")

        sLine = Console.ReadLine()
        Do While sLine IsNot Nothing
            If rs.RS232PortIsOpen() Then
                rs.RS232SendData(sLine & vbCrLf)
            Else
                Console.WriteLine("RS232 port " & sPort & " is not open")
            End If
            sLine = Console.ReadLine()
        Loop
        rs.Shutdown = True
        rs.CloseRS232Port()
        hs.Shutdown()
        End
    End Sub

End Module
