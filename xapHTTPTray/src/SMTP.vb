''' <summary>
''' Answers one SMTP conversation a line at a time. DoIt takes each received chunk and returns the
''' reply text for the caller to send. It chooses that reply from the current state or from the
''' chunk's first four characters. The state field carries the conversation between calls, so one
''' instance follows one connection in order. A DATA command switches it to collecting message text
''' until the terminating dot line. The whole body then goes to Headers.oCallback.SMTPReceived and
''' the state returns to idle.
''' </summary>
Public Class SMTP
    Const hexchars As String = "0123456789ABCDEF"
    ''' <summary>
    ''' Holds one of the SMTP_ constants. It persists across DoIt calls and decides whether input is
    ''' read as a command or as message body.
    ''' </summary>
    Private iSMTPState As Short
    Private sBody As String
    Private sBoundry As String
    Private oStream As IO.MemoryStream
    Private Const SMTP_NULL As Short = 0
    Private Const SMTP_HEADER As Short = 1
    Private Const SMTP_DATA As Short = 2
    Private Const SMTP_MIME As Short = 3

    Public Sub Class_Initialize_Renamed()
        'before each new SMTP interaction
        iSMTPState = SMTP_NULL
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Public Sub Class_Terminate_Renamed()

    End Sub

    Public Property State() As Short
        Get
            State = iSMTPState
        End Get
        Set(ByVal Value As Short)
            iSMTPState = Value
        End Set
    End Property

    Public Property Boundry() As String
        Get
            Return sBoundry
        End Get
        Set(ByVal Value As String)
            sBoundry = Value
        End Set
    End Property

    Public Property Stream() As IO.MemoryStream
        Get
            Return oStream
        End Get
        Set(ByVal Value As IO.MemoryStream)
            oStream = Value
        End Set
    End Property

    Public Function DoIt(ByVal sItemData As String, ByVal sRemoteIP As String) As String
        Dim sReply As String
        Dim sCommand As String
        Dim oMultiPart As HttpMultipart
        Try
            DoIt = ""
80:         sReply = "" 'to avoid having to call SMTPClose if no go sReply is always set in this function
            ' Commands are matched on their first four characters, uppercased, so "helo there"
            ' matches HELO. A shorter line such as "HI" matches nothing and gets "500".
            sCommand = UCase(Left$(sItemData, 4))

            ' In DATA state no command is recognised: every chunk, even one starting with QUIT, is
            ' appended to the body.
            If iSMTPState = SMTP_DATA Then
                sBody = sBody & sItemData
                ' The whole accumulated body is searched, so a terminator split across two chunks
                ' is still found. Until it appears, the reply stays an empty string.
                If InStrRev(sBody, vbCrLf & "." & vbCrLf, , vbBinaryCompare) Then
81:                 Headers.oCallback.SMTPReceived(sBody, sRemoteIP)
                    sBody = ""
                    iSMTPState = SMTP_NULL
                    DoIt = "250 Ok"
                    GoTo get_out
                End If
            ElseIf iSMTPState = SMTP_MIME Then
                'wait for boundry i.e. sBoundry
                sReply = "220 Ready"
            ElseIf sCommand = "SMTP" Then
                sReply = "220 Ready"
                iSMTPState = SMTP_HEADER
                sBody = ""
            ElseIf sCommand = "HELO" Then
                sReply = "250 Hello " & sRemoteIP
                iSMTPState = SMTP_HEADER
            ElseIf sCommand = "MAIL" Then
                sReply = "250 Ok"
                iSMTPState = SMTP_HEADER
            ElseIf sCommand = "RCPT" Then
                sReply = "250 Ok"
                iSMTPState = SMTP_HEADER
            ElseIf sCommand = "DATA" Then
                sReply = "354 End data with <CR><LF>.<CR><LF>"
                iSMTPState = SMTP_DATA
            ElseIf sCommand = "QUIT" Then
                If Not oStream Is Nothing Then
                    oMultiPart = New HttpMultipart(oStream, sBoundry, System.Text.Encoding.UTF8)
                ElseIf sBody <> "" Then
82:                 Headers.oCallback.SMTPReceived(sBody, sRemoteIP)
                    sBody = ""
                End If
                ' QUIT ends in the idle state whichever branch ran above, so the next chunk is
                ' read as a command again.
                iSMTPState = SMTP_NULL
                sReply = "221 Closing"
            ElseIf sCommand = "CONN" Then
83:             Headers.oCallback.SMTPReceived(sCommand, sRemoteIP)
                sReply = "434"
            ElseIf sCommand = "EHLO" Then
                sReply = "550"
            Else
                sReply = "500"
            End If
            DoIt = sReply

        Catch ex As Exception
261:        hsWritelogEx(PLUGIN_NAME, "SMTP-Doit", ex.Message)
            ' On an exception the error is logged and an empty reply is returned, with the state
            ' left as the code before the exception set it.
            DoIt = ""
        End Try
get_out:
    End Function

End Class
