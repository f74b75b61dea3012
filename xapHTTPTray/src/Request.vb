' Parses one HTTP request into a query-string collection, a form collection and a header
' collection, each keyed without regard to case. A request comes either from an
' HttpListenerContext through GetRequest, or as raw text through DoIt. DoIt parses the first chunk
' with ParsePage and treats later chunks as body. A POST body can arrive in pieces: AddPostData
' keeps the incomplete last name/value pair as an orphan tail and counts characters against
' Content-Length. FlushRequest then parses the leftover tails and resets the counters. Callers
' read the results through the indexed properties, the default ServerVariables property and the
' collection getters.
Imports System.Net
Imports System.IO

<System.Runtime.InteropServices.ProgId("Request_NET.Request")> Public Class Request

    ''' <summary>
    ''' Position in this string, less one, gives a hex digit's value; Decode looks digits up here
    ''' ignoring case.
    ''' </summary>
    Const hexchars As String = "0123456789ABCDEF"

    ''' <summary>
    ''' Query and form values are stored as branelorKeyValuePair so callers of QueryStringCol and
    ''' FormCol see both the key and the decoded value.
    ''' </summary>
    Private QueryStringCollection As Dictionary(Of String, branelorKeyValuePair)
    Private FormCollection As Dictionary(Of String, branelorKeyValuePair)
    ''' <summary>
    ''' Holds header names and values; DoIt uses Count = 0 as the sign that no request line has been
    ''' parsed yet.
    ''' </summary>
    Private VariablesCollection As Dictionary(Of String, String)

    Private sQuery As String
    Private sPage As String
    Private sPayload As String
    Private sHeader As String
    Private sMethod As String
    Private sRemoteIP As String
    ''' <summary>
    ''' Text after the last "&amp;" that GetKeyValue could not yet treat as a complete pair;
    ''' FlushRequest parses it at the end of the request.
    ''' </summary>
    Private sPostOrphanTail As String
    Private sQueryOrphanTail As String
    ''' <summary>
    ''' Characters of body received so far, compared by PostDataComplete with the Content-Length
    ''' header.
    ''' </summary>
    Private iTotalContentLength As Integer
    Private bPostDataComplete As Boolean
    Private sBlockedPage As String

    ''' <summary>
    ''' Only shows up in debug output here.
    ''' </summary>
    Private iSocket As Short

    Sub New(ByVal iIndex As Short)
        Try
            ' CurrentCultureIgnoreCase makes "content-length" and "Content-Length" the same key,
            ' which ServerVariables relies on.
            QueryStringCollection = New Dictionary(Of String, branelorKeyValuePair)(StringComparer.CurrentCultureIgnoreCase)
            FormCollection = New Dictionary(Of String, branelorKeyValuePair)(StringComparer.CurrentCultureIgnoreCase)
            VariablesCollection = New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
            sPostOrphanTail = ""
            sQueryOrphanTail = ""
            iTotalContentLength = 0
            iSocket = iIndex

        Catch ex As Exception
            xapGlobal.hsWritelogEx(XapAppModule.PLUGIN_NAME, "Request Class_Initialize", ex.Message())
        End Try
    End Sub

    ''' <summary>
    ''' Drops the collections; a later call to Clear then throws a NullReferenceException.
    ''' </summary>
    Sub Class_Terminate_Renamed()
        QueryStringCollection = Nothing
        FormCollection = Nothing
        VariablesCollection = Nothing
    End Sub

    ''' <summary>
    ''' Resets parsed data for reuse, but leaves the orphan tails, the length counter and the remote
    ''' address, which FlushRequest or remoteip handle.
    ''' </summary>
    Sub Clear()
        QueryStringCollection.Clear()
        FormCollection.Clear()
        VariablesCollection.Clear()
        sHeader = ""
        sPage = ""
        sPayload = ""
        sMethod = ""
        sQuery = ""
    End Sub

    ''' <summary>
    ''' Fills the collections from a listener request instead of raw text; sMethod, sPage and
    ''' sHeader are left as they are.
    ''' </summary>
    Sub GetRequest(ByVal Context As HttpListenerContext)
        Dim r As HttpListenerRequest = Context.Request

        If UCase(r.HttpMethod) = "POST" Then
            Dim myReader As New StreamReader(r.InputStream, True)
            Using myReader
                ' The appended "&" makes the last pair complete, so GetKeyValue parses the whole
                ' body at once and its returned tail is empty.
                GetKeyValue(myReader.ReadToEnd & "&", FormCollection)
                myReader.Close()
            End Using
        End If
        If r.QueryString.HasKeys Then

            For Each x As String In r.QueryString.Keys
                Dim xKeyValue As New branelorKeyValuePair
                With xKeyValue
                    .Key = x
                    .Value = r.QueryString.Item(x)
                End With
                ' A bare flag without "=" has no key and is skipped, as GetKeyValue does.
                If x IsNot Nothing Then QueryStringCollection.Add(x, xKeyValue)
            Next
        End If
        ' Add throws if keys are already present, so Clear must run before the instance is reused.
        VariablesCollection.Add("User-Agent", r.UserAgent)
        VariablesCollection.Add("Host", r.Headers("host"))
        sRemoteIP = r.RemoteEndPoint.Address.ToString
        r = Nothing
    End Sub

    ''' <summary>
    ''' Returns True when the request is complete and its tails are flushed, and False while more
    ''' POST data is expected or after an error.
    ''' </summary>
    Function DoIt(ByVal sItemData As String) As Boolean
        Try
            If bTCPDebug Then TCPtsoWriteLine("Request " & iSocket & " DoIt ContentLength=" & iTotalContentLength)
            ' The first chunk of a request carries the request line and headers; any chunk after
            ' that is body only.
            If VariablesCollection.Count = 0 Then
                ParsePage(sItemData)
            Else
                sPayload = sItemData
            End If
            ' Only the first three letters are compared, so "POST" matches; other methods are
            ' finished at once.
            If Left(sMethod, 3) = "POS" Then
                AddPostData(sPayload)
                ' For example, Content-Length 20 with 12 characters so far returns False, and the
                ' next chunk of 8 characters completes it.
                If PostDataComplete() Then
                    FlushRequest()
                    Return True
                Else
                    Return False
                End If
            End If
            FlushRequest()
            Return True

        Catch ex As Exception
            xapGlobal.hsWritelogEx(XapAppModule.PLUGIN_NAME, "Request-Doit", ex.Message())
            Return False
        End Try
    End Function

    Function PostDataComplete() As Boolean

        ' A missing Content-Length header gives Val("") = 0, so any data counts as complete;
        ' lengths are counted in characters, not bytes.
        PostDataComplete = (iTotalContentLength >= Val(Me("Content-Length")))
        If bTCPDebug Then TCPtsoWriteLine("PostDataComplete TotalLength=" & iTotalContentLength & ", Content-Length=" & Me("Content-Length"))
    End Function

    ''' <summary>
    ''' Default property, so Me("Content-Length") reads a header. Two CGI-style names are mapped,
    ''' and any other name is looked up as a header name.
    ''' </summary>
    Default ReadOnly Property ServerVariables(ByVal sVar As String) As String
        Get
            ' -- implement an easy quickest way of reading HTTP header variables
            Try

                Select Case LCase(sVar)
                    Case "http_user_agent"
                        Return If(VariablesCollection.ContainsKey("User-Agent"), VariablesCollection.Item("User-Agent"), "")
                    Case "remote_addr"
                        ' The client's address, set by GetRequest or the remoteip property.
                        Return If(sRemoteIP, "")
                    Case Else
                        ' An unknown name returns "" rather than throwing.
                        Return If(VariablesCollection.ContainsKey(sVar), VariablesCollection.Item(sVar), "")
                End Select
            Catch
                Return ""
            End Try
        End Get
    End Property

    WriteOnly Property remoteip() As String

        Set(ByVal Value As String)
            sRemoteIP = Value
        End Set
    End Property

    ' -- Page

    ReadOnly Property page() As String

        Get
            page = sPage
        End Get
    End Property

    ' -- HTTP Payload (eg: body of POST message

    ReadOnly Property Payload() As String

        Get
            Payload = sPayload
        End Get
    End Property

    ' -- HTTP Header

    ReadOnly Property Header() As String

        Get
            Header = sHeader
        End Get
    End Property

    ' -- Query String

    ReadOnly Property Query() As String

        Get
            Query = sQuery
        End Get
    End Property

    ' -- HTTP Method (usually GET or POST)

    ReadOnly Property Method() As String

        Get
            Method = sMethod
        End Get
    End Property

    ' -- Individual Querystring variables (eg: NAME=XYZ in query string ?NAME=XYZ&option=1)

    ReadOnly Property QueryString(ByVal sKey As String) As String
        Get
            ' A missing key yields "", the same as a key with an empty value.
            Dim res As String = ""
            Try
                If QueryStringCollection.ContainsKey(sKey) Then res = QueryStringCollection.Item(sKey).Value
                If bTCPDebug Then TCPtsoWriteLine("Querystring " & sKey & "=" & res)
                QueryString = res
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the live dictionary, so changes by the caller affect this request.
    ''' </summary>
    ReadOnly Property QueryStringCol() As Dictionary(Of String, branelorKeyValuePair)
        Get
            Return QueryStringCollection
        End Get
    End Property

    ' -- Individual Forms variables (eg: NAME=XYZ in POST message content)

    ReadOnly Property Form(ByVal sKey As String) As String
        Get
            Dim res As String = ""
            Try
                If FormCollection.ContainsKey(sKey) Then res = FormCollection.Item(sKey).Value()
                If bTCPDebug Then TCPtsoWriteLine("Form " & sKey & "=" & res)
                Return res
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the live dictionary, as QueryStringCol does.
    ''' </summary>
    ReadOnly Property FormCol() As Dictionary(Of String, branelorKeyValuePair)
        Get
            Return FormCollection
        End Get
    End Property
    ''' <summary>
    ''' Returns everything after the first blank line, or "" when there is none; unlike ParsePage, a
    ''' trailing CRLF is kept.
    ''' </summary>
    Function GetContent(ByVal sData As String) As String
        Dim j As Integer = InStr(sData, vbCrLf & vbCrLf)
        If j = 0 Then Return ""
        Return Mid(sData, j + 4)
    End Function
    ''' <summary>
    ''' Parses a raw request such as "GET /a?x=1 HTTP/1.1" plus headers; it exits without changes if
    ''' the request line has no CRLF, space or "HTTP/".
    ''' </summary>
    Sub ParsePage(ByVal sData As String)
        ' Not thread safe, designed to be accessed from a single Winsock server Control thread

        Dim i As Integer
        Dim j As Integer
        Dim l As Integer
        Dim s As String

        Try

            j = InStr(sData, vbCrLf)
            If j = 0 Then
                Exit Sub
            End If
            s = Left(sData, j - 1)

            i = InStr(s, " ")
            If i = 0 Then
                Exit Sub
            End If
            sMethod = Left(s, i - 1)

            ' The last "HTTP/" on the line, found ignoring case, marks the protocol and ends the
            ' path.
            j = InStrRev(s, "HTTP/", , vbTextCompare)
            If j = 0 Then
                Exit Sub
            End If
            ' For "GET /a?x=1 HTTP/1.1", i = 4 and j = 12, so 6 characters from position 5 give
            ' "/a?x=1"; the -2 drops the space before HTTP/.
            sPage = Mid(s, i + 1, j - i - 2)
            ' Processing of orphan value from a previous transmission - very very unlikely to occur, but included none-the-less
            ' Look for query in page name
            i = InStr(sPage, "?")
            If i > 0 Then
                s = Mid(sPage, i)
                If bTCPDebug Then TCPtsoWriteLine("AddQuery ")
                ' With no "&" in "x=1", the loop in GetKeyValue adds nothing and the whole pair
                ' comes back as the tail, so FlushRequest adds every last query pair.
                sQueryOrphanTail = GetKeyValue(Mid(s, 2), QueryStringCollection)
                sPage = Microsoft.VisualBasic.Left(sPage, i - 1)
            Else
                s = ""
            End If
            ' Only the path is decoded here; query values are decoded once, by GetKeyValue.
            sPage = Decode(sPage)
            sPayload = ""
            ' Look for end of header
            i = InStr(j, sData, vbCrLf & vbCrLf)

            ' The search starts at "HTTP/", so sHeader begins with the protocol token, which the
            ' header loop skips at index 0.
            If i = 0 Then
                sHeader = Mid(sData, j)

            Else
                sHeader = Mid(sData, j, i - j)
                ' Counts the characters after the four-character blank line; 0 means no body in
                ' this chunk.
                l = Len(sData) - i - 3
                If l > 0 Then
                    sPayload = Mid(sData, i + 4, Len(sData) - i - 3)
                    ' A single trailing CRLF after the body is removed so it is not counted as
                    ' content or kept in the last value.
                    If Right(sPayload, 2) = vbCrLf Then sPayload = Microsoft.VisualBasic.Left(sPayload, Len(sPayload) - 2)
                End If
            End If

            Dim sHeaders() As String = Split(sHeader, vbCrLf)
            Dim iHeaders As Integer = UBound(sHeaders)
            Dim sHeaderParts() As String

            ' Starts at 1 to skip the protocol token left from the request line.
            For i = 1 To iHeaders
                Try
                    sHeaderParts = Split(sHeaders(i), ": ")
                    ' Lines whose value also contains ": " split into more than two parts and are
                    ' dropped. A repeated header name makes Add throw, and the catch keeps the
                    ' first value.
                    If UBound(sHeaderParts) = 1 Then VariablesCollection.Add(sHeaderParts(0), sHeaderParts(1))
                Catch ex As Exception

                End Try

            Next

        Catch ex As Exception
            xapGlobal.hsWritelogEx(XapAppModule.PLUGIN_NAME, "ParsePage i=" & i & ",j=" & j & ",len=" & Len(sData) & ", Data=" & sData, ex.Message())
        End Try
    End Sub

    ''' <summary>
    ''' Closes the request: each orphan tail gets a closing "&amp;" so GetKeyValue stores it as a
    ''' complete pair, then the state for the next request is reset.
    ''' </summary>
    Sub FlushRequest()
        If sPostOrphanTail <> "" Then GetKeyValue(sPostOrphanTail & "&", FormCollection)
        If sQueryOrphanTail <> "" Then GetKeyValue(sQueryOrphanTail & "&", QueryStringCollection)
        sPostOrphanTail = ""
        sQueryOrphanTail = ""
        iTotalContentLength = 0
    End Sub

    ''' <summary>
    ''' Parses every "&amp;"-terminated pair in s and returns the text after the last "&amp;". For
    ''' "a=1&amp;b=2&amp;c", a and b are stored and "c" is returned.
    ''' </summary>
    Private Function GetKeyValue(ByVal s As String, ByVal col As Dictionary(Of String, branelorKeyValuePair)) As String
        ' Take a portion of string s (typically a POST or QUERY content), split it in keys and values, place in referenced Key/Value collection


        Dim i As Integer
        Dim j As Integer
        Dim sParts() As String
        Dim sKeyVals() As String
        Dim xKeyValue As branelorKeyValuePair

        If s <> "" Then

            ' -- Separate variable pairs

            sKeyVals = Split(s, "&")
            ' The last element is left out of the loop because it may be a pair cut off
            ' mid-transmission.
            j = UBound(sKeyVals)

            For i = 0 To j - 1
                Try

                    ' -- For each variable pair, separate the name from the value

                    sParts = Split(sKeyVals(i), "=")
                    xKeyValue = New branelorKeyValuePair
                    ' A piece with no "=" is skipped. Only the text between the first and second
                    ' "=" becomes the value, and the key is not decoded.
                    If sParts.Length > 1 Then

                        With xKeyValue
                            .Key = sParts(0)
                            .Value = Decode(sParts(1))
                        End With

                        ' -- Add new variable to Form (or Query) collection
                        If col.ContainsKey(sParts(0)) Then
                            If bTCPDebug Then TCPtsoWriteLine("Duplicate KeyValue New:" & sParts(0) & " = " & sParts(1) & _
                                                              ", Old:" & col(sParts(0)).Value)
                            ' A repeated key keeps the later value.
                            col.Remove(sParts(0))
                        End If
                        col.Add(sParts(0), xKeyValue)
                        If bTCPDebug Then TCPtsoWriteLine("KeyValue " & sParts(0) & " = " & sParts(1))

                    End If

                Catch ex As Exception
                End Try
            Next

        Else
            ' Split of "" yields one empty element and j is still 0, so the return below gives "".
            sKeyVals = Split("", ",")
        End If
        xKeyValue = Nothing
        Return sKeyVals(j)

    End Function

    ''' <summary>
    ''' Chunks are joined with the previous tail, so a pair split across two chunks, such as "na"
    ''' then "me=x&amp;", is still parsed whole.
    ''' </summary>
    Sub AddPostData(ByVal s As String)
        ' Add to Form Collection, data in the message body
        If bTCPDebug Then TCPtsoWriteLine("AddPostData " & s)
        ' Counted before parsing, so PostDataComplete sees the raw length of every chunk.
        iTotalContentLength = iTotalContentLength + Microsoft.VisualBasic.Len(s)
        sPostOrphanTail = GetKeyValue(sPostOrphanTail & s, FormCollection)

    End Sub

    ''' <summary>
    ''' Turns "+" into a space and %XX escapes into characters, collecting the pieces in FS and
    ''' returning its Value; it returns "" and logs if anything throws.
    ''' </summary>
    Function Decode(ByVal s As String) As String
        Dim FS As New FastString
        Dim i As Integer
        Dim k As Integer
        Dim j As Integer
        Dim bytes As New List(Of Byte)
        Dim u As String
        Try

            With FS
                u = Replace(s, "+", " ")
                i = InStr(u, "%")
                k = 1
                Do While i > 0

                    ' Byte values less than 32 are replaced by a space
                    j = (InStr(1, hexchars, Mid(u, i + 1, 1), vbTextCompare) - 1) * 16
                    ' Hex digits in either case, e.g. "%41": 4*16 + 1 = 65, giving "A".
                    j = j + InStr(1, hexchars, Mid(u, i + 2, 1), vbTextCompare) - 1
                    If j < 32 Then j = 32
                    ' Escapes in a row are the bytes of one UTF-8 text and are decoded together.
                    If i > k Then
                        ' Flushes bytes from the previous run of escapes before the literal text
                        ' that follows them; at the first escape the list is empty and adds "".
                        .Add(System.Text.Encoding.UTF8.GetString(bytes.ToArray()))
                        bytes.Clear()
                    End If
                    .Add(Mid(u, k, i - k))
                    bytes.Add(CByte(j))
                    ' Skips the "%" and its two digits. For "a%41b": "a" is added, byte 65 is
                    ' queued, k = 5, and after the loop "A" and then "b" give "aAb".
                    k = i + 3
                    i = InStr(k, u, "%")
                Loop
                .Add(System.Text.Encoding.UTF8.GetString(bytes.ToArray()))
                ' Adds any literal text after the last escape, or the whole string when it has no
                ' "%".
                If Len(u) >= k Then .Add(Mid(u, k))
                Return .Value
            End With
        Catch ex As Exception
            xapGlobal.hsWritelogEx(XapAppModule.PLUGIN_NAME, "Request-Decode", ex.Message())
            FS = Nothing
            Return ""
        End Try
    End Function

End Class
