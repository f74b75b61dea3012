Imports System.Net
Imports System.IO

''' <summary>
''' Serves one HTTP request taken from an HttpListener, then queues the next accept on a new worker
''' so the listener keeps an accept pending. Handle ends the pending accept, checks access with
''' Authenticate, and either answers 401 or passes the context to ProcessURI. ProcessURI chooses a
''' sender from the path's extension: image-like files go through SendBinary, style and script text
''' through SendText, and every other path is rendered by oCallback.SendPage and written by
''' SendString. FullPath maps file requests into the HTML folder under gHomeseerPath.
''' </summary>
Public Class HttpWorker
    Public Sub Handle(ByVal ar As IAsyncResult)

        Dim context As HttpListenerContext
        Dim worker As HttpWorker

        Dim listener As HttpListener = DirectCast(ar.AsyncState, HttpListener)

        Try
            ' EndGetContext throws HttpListenerException once the listener stops, and that case is
            ' logged only when debug logging is on. Other exception types are not caught here, but
            ' the Finally block still runs.
            context = listener.EndGetContext(ar)
            If (Authenticate(context) = True) Then
                ProcessURI(context)
            Else
                Me.ReturnUnauthorized(context)
            End If
        Catch e As HttpListenerException

            'this will occur when the listener is stopped

            If (Headers.DebugLog) Then xapGlobal.hsWritelogEx(PLUGIN_DEBUG, "HTTPWorker ", e.Message)

        Finally

            ' A new worker queues the next accept whatever the outcome, even when EndGetContext
            ' failed. The IsListening check ends the chain once the listener stops.
            worker = New HttpWorker

            If listener.IsListening Then listener.BeginGetContext( _
           New AsyncCallback(AddressOf worker.Handle), listener)

        End Try


    End Sub


    ''' <summary>
    ''' Returns True at once when the scheme selector grants anonymous access: no login user is set,
    ''' the client is on the same machine or local subnet, or the path ends in tray or beat.
    ''' Otherwise the request needs a Basic identity whose name matches gLoginUserName ignoring case
    ''' and whose password matches gLoginPassword exactly.
    ''' </summary>
    Public Shared Function Authenticate(ByVal context As HttpListenerContext) As Boolean
        ' Step 1: Picks up the AuthenticationScheme (for the request).

        If (HTTPServer.AuthenticationSchemesForClient(context.Request) And AuthenticationSchemes.Anonymous) = AuthenticationSchemes.Anonymous Then Return True

        ' With Basic selected, a client that sent no credentials has no User, so it is refused
        ' here.
        If (context.User Is Nothing) Then Return False
        If (context.User.Identity Is Nothing) Then Return False

        'Step 2: Is it standard Http Basic Authentication?
        If TypeOf context.User.Identity Is HttpListenerBasicIdentity Then

            ' Step 3: Extract the user name and password from the Header.
            ' Obviously you can adapt this to support Windows Authentication
            ' or Digest

            Dim identity As HttpListenerBasicIdentity = CType(context.User.Identity, HttpListenerBasicIdentity)

            ' Step 4: Validate the user name and password against the configured login.
            If (LCase(identity.Name) = LCase(gLoginUserName)) And (identity.Password = gLoginPassword) Then
                Return True
            End If
        End If

        Return False


    End Function

    ''' <summary>
    ''' Lists the host's addresses as text from a DNS lookup of the machine's own name. On any
    ''' failure it logs and returns a one-element array holding an empty string, so it never returns
    ''' Nothing.
    ''' </summary>
    Private Function GetIPList() As String()
        Dim mIP() As String
        Dim i As Integer
        Dim mAddressList() As System.Net.IPAddress
        Try
            Dim HostName As String
            Dim host As System.Net.IPHostEntry
            HostName = System.Net.Dns.GetHostName()
            host = Dns.GetHostEntry(HostName)
            mAddressList = host.AddressList

            ' ReDim to the upper bound gives one slot per address; an empty address list has upper
            ' bound -1 and gives an empty array.
            ReDim mIP(mAddressList.GetUpperBound(0))
            For i = 0 To mAddressList.GetUpperBound(0)
                mIP(i) = mAddressList(i).ToString
            Next
            Return mIP
        Catch ex As Exception
            hsWritelogFileEx(PLUGIN_NAME, "GetIPList", ex.Message)
            ReDim mIP(0)
            mIP(0) = ""

            Return mIP

        End Try

    End Function

    Public Sub ProcessURI(ByVal Context As System.Net.HttpListenerContext)

        Dim sURL As String
        Dim sFile As String
        Dim sHeader As String
        Dim bLocalFile As Boolean


        sURL = Context.Request.Url.LocalPath
        bLocalFile = True

        Dim request As New Request(0)
        Try

            If bLocalFile = True Then

                sFile = Replace(sURL, "/", "\")
                ' The last four characters choose the handler, lowercased. For example,
                ' "\css\Main.CSS" gives ".css", and "\app.js" gives "p.js", which the check below
                ' reduces to ".js".
                sHeader = LCase(Right(sFile, 4))
                'do not make global calls for files - use the latest
                request.GetRequest(Context)

                If Right(sHeader, 3) = ".js" Then
                    sHeader = ".js"
                End If

                ' just a quick parser here to figure out where to send it
                If (sHeader = ".gif") Or (sHeader = ".jpg") Or (sHeader = ".png") Or (sHeader = ".wmz") Or (sHeader = ".swf") Or (sHeader = ".ico") Then
                    SendBinary(Context, FullPath(sFile))
                ElseIf (sHeader = ".css") Or (sHeader = ".txt") Or (sHeader = ".htc") Or (sHeader = ".js") Then
                    SendText(Context, FullPath(sFile))
                Else
                    ' An empty path is answered with the literal text Unknown.txt, not with a
                    ' file.
                    If sFile = "" Then
                        SendString(Context, "Unknown.txt")
                    Else
                        ' Any other path, including a bare "\" for the site root, is rendered by
                        ' SendPage using the request that was filled from the context above.
                        SendString(Context, oCallback.SendPage(request, sFile))
                    End If
                End If


            End If

        Catch ex As Exception

            hsWritelogEx(PLUGIN_NAME, "ProcessURI ", ex.Message)
            ' Any failure during dispatch answers with status 500 and closes the response.
            Context.Response.StatusCode = 500
            Context.Response.Close()

        End Try
    End Sub

    Private Sub ReturnUnauthorized(ByVal Context As System.Net.HttpListenerContext)


        Dim sb As StreamWriter
        Dim s As String

        Try

            With Context.Response

                s = "<HTML>Unauthorized</HTML>"

                .StatusCode = 401
                .ContentType = "text/html"
                ' The fixed body is plain ASCII, so its character count equals the number of bytes
                ' written.
                .ContentLength64 = s.Length

                'Not sure if "Basic" authentication should be used.
                ' - tends to echo back the login/password in base64
                .AddHeader("WWW-Authenticate", "Basic realm=""branelor""")
                'probably best to use "digest" - unfortunately a pain to implement from scratch

                sb = New StreamWriter(.OutputStream)
                sb.Write(s)

                sb.Close()
                .OutputStream.Close()
                .Close()
            End With

        Catch ex As Exception

            hsWritelogEx(PLUGIN_NAME, "ReturnUnauthorized", ex.Message)

        End Try
    End Sub
    ''' <summary>
    ''' Paths shorter than two characters, such as "\", are returned unchanged. Other paths are
    ''' joined to the HTML folder, for example "\css\a.css" becomes the HTML folder plus
    ''' "\css\a.css". GetFullPath collapses ".." segments, and a result outside the folder gives
    ''' Nothing, which File.Exists treats as missing, so the caller answers 404.
    ''' </summary>
    Private Function FullPath(ByVal sFile As String) As String
        Dim sPath As String

        If sFile.Length < 2 Then
            Return sFile
        End If

        sPath = Replace(sFile, "/", "\")

        Dim sBase As String = Path.GetFullPath(gHomeseerPath & "\HTML")
        sPath = Path.GetFullPath(sBase & "\" & sPath.TrimStart("\"c))

        ' The separator is appended so that a sibling folder such as HTML2 fails the prefix test.
        ' The comparison ignores case.
        If Not sPath.StartsWith(sBase.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
            Return Nothing
        End If

        Return sPath
    End Function

    ''' <summary>
    ''' Content length is the UTF-8 byte count, not the character count; for example, "é" is one
    ''' character but two bytes. Write failures are logged only in debug mode, while failures when
    ''' setting headers also close the response.
    ''' </summary>
    Private Sub SendString(ByVal Context As System.Net.HttpListenerContext, ByVal sText As String, Optional ByVal sType As String = "text/html; charset=utf-8")
        Dim bByte() As Byte
        Dim Response As HttpListenerResponse
        Dim OutputStream As Stream

        Try

            ' Get a response stream and write the response to it.

            bByte = New System.Text.UTF8Encoding().GetBytes(sText)


            Response = Context.Response
            Response.ContentType = sType
            Response.ContentLength64 = bByte.Length
            Response = Nothing

            Try

                OutputStream = Context.Response.OutputStream
                OutputStream.Write(bByte, 0, bByte.Length)
                OutputStream.Close()
                OutputStream = Nothing

            Catch ex As Exception
                If (Headers.DebugLog) Then hsWritelogEx(PLUGIN_NAME, "HTTPServerString Length=" & sText.ToString, ex.Message)
            End Try


        Catch ex As System.Net.ProtocolViolationException

            hsWritelogEx(PLUGIN_NAME, "HTTPServerSendStringProtocol ", ex.Message)

            If Not Context.Response Is Nothing Then
                If Not Context.Response.OutputStream Is Nothing Then
                    Context.Response.OutputStream.Close()
                End If
                Context.Response.Close()
            End If
            Exit Sub

        Catch ex As Exception

            hsWritelogEx(PLUGIN_NAME, "HTTPServerSendString ", ex.Message)

            If Not Context.Response Is Nothing Then
                If Not Context.Response.OutputStream Is Nothing Then
                    Context.Response.OutputStream.Close()
                End If
                Context.Response.Close()
            End If
            Exit Sub

        End Try

    End Sub

    ''' <summary>
    ''' Reads the whole file as text and sends it with a MIME type taken from the file name.
    ''' FileShare.ReadWrite lets it read files that another process has open for writing.
    ''' </summary>
    Private Sub SendText(ByVal Context As System.Net.HttpListenerContext, ByVal sFileIn As String)

        Dim sFile As String


        Try

            sFile = sFileIn

            If File.Exists(sFile) Then

                Using fsText As FileStream = New FileStream(sFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    Using srText As StreamReader = New StreamReader(fsText)
                        SendString(Context, srText.ReadToEnd(), System.Web.MimeMapping.GetMimeMapping(sFile))
                        srText.Close()
                    End Using
                    fsText.Close()
                End Using

            Else
                ' The status is set before SendString writes the body, because headers go out with
                ' the first write.
                Context.Response.StatusCode = 404
                SendString(Context, sFileIn & " not available")

            End If

        Catch ex As Exception

            hsWritelogEx(PLUGIN_NAME, "HTTPServerSendText " & sFileIn, ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Loads the whole file into memory, then writes it with a MIME type taken from the file name
    ''' and an exact content length.
    ''' </summary>
    Private Sub SendBinary(ByVal Context As System.Net.HttpListenerContext, ByVal sFileIn As String)

        Dim iSizeFile As Int32
        Dim sFile As String
        Dim bys() As Byte = Nothing

        Dim OutputStream As Stream


        Try

            sFile = sFileIn

            If File.Exists(sFile) Then

                ' Open the stream and read it back.

                Dim infile As New FileInfo(sFile)
                iSizeFile = infile.Length

                Dim fs As New FileStream(sFile, FileMode.Open, FileAccess.Read)
                Dim br2 As New BinaryReader(fs)
                bys = br2.ReadBytes(iSizeFile)
                br2.Close()
                fs.Close()


                Dim Response As HttpListenerResponse
                Response = Context.Response

                Response.ContentType = System.Web.MimeMapping.GetMimeMapping(sFile)

                Response.ContentLength64 = bys.Length

                Response = Nothing

                Try

                    OutputStream = Context.Response.OutputStream
                    OutputStream.Write(bys, 0, bys.Length)

                    OutputStream.Close()
                    OutputStream = Nothing


                Catch ex As Exception
                    If (Headers.DebugLog) Then hsWritelogEx(PLUGIN_NAME, "HTTPServerSend Binary Length=" & bys.Length.ToString & " " & sFile, ex.Message)
                End Try


            Else

                ' A missing or rejected file gets 404 with an empty body; closing the stream sends
                ' the response.
                Context.Response.StatusCode = 404
                Context.Response.OutputStream.Close()

            End If

        Catch ex As Exception

            Dim sSize As String
            ' Shows "Null" when the failure happened before the file was read.
            If bys Is Nothing Then
                sSize = "Null"
            Else
                sSize = bys.Length
            End If

            hsWritelogEx(PLUGIN_NAME, "HTTPServerSend Binary Length=" & sSize & " " & sFile, ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Returns the path when the file exists and Nothing otherwise.
    ''' </summary>
    Public Function FileExistsLinux(ByVal sPath As String) As String

        If File.Exists(sPath) Then
            Return sPath
        End If

        Return Nothing

    End Function


End Class
