' Builds one HTTP request out of the text chunks received on a socket. DoIt parses the first chunk
' with ParsePage into the method, decoded path, header lines and query pairs, then treats every
' later chunk as body. For POST, each chunk goes through AddPostData, which splits form pairs on
' "&" and carries an unfinished last pair into the next chunk. Once the counted length reaches
' Content-Length, FlushRequest stores the carried-over pairs and resets the counters. Values are
' URL-decoded by Decode and read back through case-insensitive lookups.
Option Explicit On 
Imports System.Runtime.InteropServices

<ProgId("Request_NET.SMTPRequest")> _
Public Class SMTPRequest
    Const hexchars As String = "0123456789ABCDEF"
    ''' <summary>
    ''' Keyed case-insensitively under the current culture, so "Name" and "name" are one entry.
    ''' </summary>
    Private QueryStringCollection As Dictionary(Of String, branelorKeyValuePair)
    Private FormCollection As Dictionary(Of String, branelorKeyValuePair)
    ''' <summary>
    ''' Filled by ParsePage from header lines; while it is empty, DoIt treats the next chunk as the
    ''' start of a request.
    ''' </summary>
    Private VariablesCollection As Dictionary(Of String, String) 'these are the server variables, plus our Get/Post variables- not the cookie values
    Private sQuery As String
    Private sPage As String
    Private sType As String
    Private sPayload As String  'content
    Private sHeader As String   'Header
    Private sMethod As String   'Get or Post
    Private sRemoteIP As String
    ''' <summary>
    ''' Text after the last "&amp;" of the form data seen so far. It may be a pair cut off
    ''' mid-chunk, so it is prefixed to the next chunk and only stored by FlushRequest.
    ''' </summary>
    Private sPostOrphanTail As String
    ''' <summary>
    ''' The same for the query string, which ParsePage always leaves here because a query has no
    ''' trailing "&amp;".
    ''' </summary>
    Private sQueryOrphanTail As String
    ''' <summary>
    ''' Characters of body text received for the current request, compared with Content-Length by
    ''' PostDataComplete.
    ''' </summary>
    Private iTotalContentLength As Integer
    Private sBlockedPage As String
    Private iSocket As Short

    Public Sub New(ByVal iIndex As Short)
        Try
            QueryStringCollection = New Dictionary(Of String, branelorKeyValuePair)(StringComparer.CurrentCultureIgnoreCase)
            FormCollection = New Dictionary(Of String, branelorKeyValuePair)(StringComparer.CurrentCultureIgnoreCase)
            VariablesCollection = New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
            sPostOrphanTail = ""
            sQueryOrphanTail = ""
            iTotalContentLength = 0
            iSocket = iIndex
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "Request Class_Initialize ", ex.Message)
        End Try
    End Sub

    Public Sub Class_Terminate_Renamed()
        QueryStringCollection = Nothing
        FormCollection = Nothing
        VariablesCollection = Nothing
    End Sub

    ''' <summary>
    ''' Resets the parsed request but not the orphan tails or the length count; FlushRequest resets
    ''' those.
    ''' </summary>
    Public Sub Clear()
        QueryStringCollection.Clear()
        FormCollection.Clear()
        VariablesCollection.Clear()
        sHeader = ""
        sPage = ""
        sPayload = ""
        sMethod = ""
        sQuery = ""
    End Sub

    Public Function DoIt(ByVal sItemData As String) As Boolean
        Dim sMessage As String
        Try
            DoIt = False
            If bTCPDebug Then
                sMessage = "Request " & iSocket & " DoIt ContentLength=" & iTotalContentLength
                TCPtsoWriteLine(sMessage)
            End If

            ' The first chunk is parsed for the request line and headers, and any body after its
            ' blank line becomes sPayload. Later chunks are taken whole as body.
            If VariablesCollection.Count = 0 Then ParsePage(sItemData) Else sPayload = sItemData

            ' Only methods starting with "POS" wait for more data. Any other method is flushed at
            ' once and reported complete, so its query pairs are stored from the first chunk.
            If Left(sMethod, 3) = "POS" Then
                AddPostData(sPayload)
                If PostDataComplete() Then
                    FlushRequest()
                    DoIt = True
                End If
            Else
                DoIt = True
                FlushRequest()
            End If
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "Request-Doit", ex.Message)
        End Try
    End Function

    Public Function PostDataComplete() As Boolean
        ' Val of a missing header is 0, so a POST without Content-Length counts as complete after
        ' its first chunk. Lengths are counted in characters of the received strings.
        PostDataComplete = (iTotalContentLength >= Val(ServerVariables("Content-Length")))
        If bTCPDebug Then TCPtsoWriteLine("PostDataComplete TotalLength=" & iTotalContentLength & ", Content-Length=" & ServerVariables("Content-Length"))
    End Function

    Default Public ReadOnly Property ServerVariables(ByVal sVar As String) As String
        Get
            Try
                Dim Index As Short
                Dim SaveLine As String
                Dim sVarLc As String = LCase(sVar)

                ' Two CGI-style names are mapped onto header lines. Every other name is looked up
                ' directly as a header name, ignoring case.
                If sVarLc = "http_user_agent" Then
                    If VariablesCollection.ContainsKey("User-Agent") Then ServerVariables = VariablesCollection.Item("User-Agent") Else ServerVariables = ""
                ElseIf sVarLc = "remote_addr" Then
                    If VariablesCollection.ContainsKey("Host") Then
                        SaveLine = VariablesCollection.Item("Host")
                        Index = InStr(SaveLine, ":")
                        ' Only the part before the first colon is returned, so a Host of
                        ' "server:8080" gives "server".
                        If Index > 0 Then ServerVariables = Left(SaveLine, Index - 1) Else ServerVariables = SaveLine
                    Else : ServerVariables = ""
                    End If
                Else
                    If VariablesCollection.ContainsKey(sVar) Then ServerVariables = VariablesCollection.Item(sVar) Else ServerVariables = ""
                End If
            Catch ex As Exception
                ServerVariables = ""
            End Try
        End Get
    End Property

    Public ReadOnly Property Page() As String
        Get
            Page = sPage
        End Get
    End Property

    Public ReadOnly Property Payload() As String
        Get
            Payload = sPayload
        End Get
    End Property

    Public ReadOnly Property Header() As String
        Get
            Header = sHeader
        End Get
    End Property

    Public ReadOnly Property Query() As String
        Get
            Query = sQuery
        End Get
    End Property

    Public ReadOnly Property Method() As String
        Get
            Method = sMethod
        End Get
    End Property

    Public ReadOnly Property QueryString(ByVal sKey As String) As String
        Get
            Dim sMessage As String
            Try
                QueryString = ""
                If QueryStringCollection.ContainsKey(sKey) Then QueryString = QueryStringCollection.Item(sKey).Value
                If bTCPDebug Then
                    sMessage = "Querystring " & sKey & "=" & QueryString
                    TCPtsoWriteLine(sMessage)
                End If
            Catch ex As Exception
                QueryString = ""
            End Try
        End Get
    End Property

    Public ReadOnly Property QueryStringCol() As Dictionary(Of String, branelorKeyValuePair)
        Get
            Return QueryStringCollection
        End Get
    End Property

    Public ReadOnly Property Form(ByVal sKey As String) As String
        Get
            Dim sMessage As String
            Try
                Form = ""
                If FormCollection.ContainsKey(sKey) Then
                    Form = FormCollection.Item(sKey).Value
                    If bTCPDebug Then
                        sMessage = "Form " & sKey & "=" & Form
                        TCPtsoWriteLine(sMessage)
                    End If
                End If
            Catch ex As Exception
                Form = ""
            End Try
        End Get
    End Property

    Public ReadOnly Property FormCol() As Dictionary(Of String, branelorKeyValuePair)
        Get
            Return FormCollection
        End Get
    End Property

    Public Function GetContent(ByRef sData As String) As String
        Dim Index As Short
        Index = InStr(sData, vbCrLf & vbCrLf)
        ' Returns everything after the first blank line, or an empty string when there is none.
        If Index = 0 Then Return "" Else Return Mid(sData, Index + 4)
    End Function

    Public Sub ParsePage(ByRef sData As String)
        Dim sTemp As String
        Dim i, j As Integer
        Dim sVar As String()
        Dim sVar2 As String()
        Dim iMax As Short
        Try
            j = InStr(sData, vbCrLf)
            If j = 0 Then
                'throw away
                Exit Sub
            End If
            sTemp = Left(sData, j - 1) 'first line
            i = InStr(sTemp, " ")
            If i = 0 Then
                'throw away
                Exit Sub
            End If
            sMethod = Left(sTemp, i - 1)
            ' InStrRev finds the last "HTTP" on the request line, so a path that itself contains
            ' "HTTP" is not cut short.
            j = InStrRev(sTemp, "HTTP", , CompareMethod.Text)
            If j = 0 Then
                'throw away
                Exit Sub
            End If
            ' The path lies between the first space and the space before "HTTP". For "GET /a?x=1
            ' HTTP/1.1", i is 4 and j is 12, so Mid takes 12-4-2 = 6 characters, "/a?x=1".
            sPage = Mid(sTemp, i + 1, j - i - 2)
            i = InStr(sPage, "?")
            If i > 0 Then 'there is a query string
                sTemp = Mid(sPage, i)
                If bTCPDebug Then TCPtsoWriteLine("AddQuery ")
                ' For "x=1" with no "&", GetKeyValue stores nothing and returns "x=1" as the tail.
                ' FlushRequest later appends "&" so the pair is stored then.
                sQueryOrphanTail = GetKeyValue(Mid(sTemp, 2), QueryStringCollection)
                sPage = Left(sPage, i - 1)
            Else
                sTemp = ""
            End If
            ' Only the path is decoded here; query values are decoded once, by GetKeyValue.
            sPage = Decode(sPage)
            sPayload = "" 'clear the payload

            'now find the header and payload within the data
            i = InStr(j, sData, vbCrLf & vbCrLf)
            If i = 0 Then 'there is no body of the request
                ' Without a blank line, everything from the protocol version onward is header and
                ' the payload stays empty.
                sHeader = Mid(sData, j)
            Else
                ' The header runs from j, still the position of "HTTP" on the request line, so its
                ' first line is the protocol version rather than the method and path.
                sHeader = Mid(sData, j, i - j)
                'there is a payload:
                If Len(sData) - i - 3 > 0 Then
                    ' The body starts after the blank line and runs to the end of the data.
                    sPayload = (Mid(sData, i + 4, Len(sData) - i - 3))
                End If
            End If
            ' Parse Header looking for useful stuff like the user agents
            'host and referer
            sVar = Split(sHeader, vbCrLf)
            iMax = UBound(sVar)
            Try
                ' Starting at 1 skips that protocol-version line. A line that throws ends header
                ' parsing quietly but keeps the request line already parsed.
                For i = 1 To iMax
                    sVar2 = Split(sVar(i), ": ")
                    ' Only lines that split into exactly two parts on ": " are kept; a repeated
                    ' header name keeps its first value.
                    If UBound(sVar2) = 1 AndAlso Not VariablesCollection.ContainsKey(sVar2(0)) Then
                        VariablesCollection.Add(sVar2(0), sVar2(1))
                    End If
                Next
            Catch ex As Exception
            End Try
        Catch ex As Exception
            ' The log entry includes the positions reached and the full received data.
            hsWritelogEx(PLUGIN_NAME, "ParsePage i=" & i & ",j=" & j & ",len=" & Len(sData) & ", Data=" & sData, ex.Message)
        End Try
    End Sub

    Public Sub FlushRequest()
        ' Adding "&" makes the held-back tail a complete segment, since GetKeyValue only stores
        ' segments followed by "&".
        If sPostOrphanTail <> "" Then GetKeyValue(sPostOrphanTail & "&", FormCollection)
        If sQueryOrphanTail <> "" Then GetKeyValue(sQueryOrphanTail & "&", QueryStringCollection)
        sPostOrphanTail = ""
        sQueryOrphanTail = ""
        iTotalContentLength = 0
    End Sub

    ''' <summary>
    ''' Stores each "&amp;"-terminated key=value segment of s in col and returns the segment after
    ''' the last "&amp;", unparsed. For "a=1&amp;b=2&amp;c=" it stores a and b and returns "c=". A
    ''' segment without "=" becomes a key with an empty value. Keys are stored as received; only
    ''' values are decoded.
    ''' </summary>
    Private Function GetKeyValue(ByVal s As String, ByVal col As Dictionary(Of String, branelorKeyValuePair)) As String
        Dim pair As branelorKeyValuePair
        Dim sVar() As String
        Dim i, j As Integer
        Dim iEquals As Integer
        Dim sKey As String
        Dim sValue As String
        Try
            If s <> "" Then
                sVar = Split(s, "&")
                i = UBound(sVar)
                For j = 0 To i - 1
                    ' convert code to variable name and value
                    iEquals = InStr(sVar(j), "=")
                    If iEquals = 0 Then
                        sKey = sVar(j)
                        sValue = ""
                    Else
                        sKey = Left(sVar(j), iEquals - 1)
                        sValue = Mid(sVar(j), iEquals + 1)
                    End If
                    pair = New branelorKeyValuePair()
                    With pair
                        .Key = sKey
                        .Value = Decode(sValue)
                    End With
                    ' A later duplicate replaces the earlier pair, so "k=1&k=2&" leaves k as 2.
                    If col.ContainsKey(sKey) Then
                        If bTCPDebug Then TCPtsoWriteLine("Duplicate KeyValue New:" & sKey & " = " & sValue & ", Old:" & col.Item(sKey).Value)
                        col.Remove(sKey)
                    End If
                    col.Add(sKey, pair)
                    If bTCPDebug Then TCPtsoWriteLine("KeyValue " & sKey & " = " & sValue)
                Next
            Else
                ' Split of an empty string yields one empty element and i is still 0, so the
                ' return below gives an empty tail.
                sVar = Split("", ",")
            End If

            GetKeyValue = sVar(i)
            If Err.Number <> 0 Then Err.Clear()
            pair = Nothing
        Catch e As Exception
            GetKeyValue = ""
        End Try
    End Function

    Public Sub AddPostData(ByRef s As String)
        If bTCPDebug Then TCPtsoWriteLine("AddPostData " & s)
        ' Length is counted before parsing, so it includes characters held over in the tail.
        iTotalContentLength = iTotalContentLength + Len(s)
        ' The previous tail goes in front, so a pair cut across chunks, such as "na" then "me=x&",
        ' is rejoined as "name=x".
        sPostOrphanTail = GetKeyValue(sPostOrphanTail & s, FormCollection)
    End Sub

    ''' <summary>
    ''' URL-decodes s. "+" becomes a space, each %XX becomes one byte, and each run of adjacent
    ''' escapes is turned into text as UTF-8.
    ''' </summary>
    Public Function Decode(ByRef s As String) As String
        Dim i, j, iCharCode As Integer
        Dim sBuffer As String
        Dim bytes As New List(Of Byte)
        Dim fs As FastString
        Try
            fs = New FastString
            With fs
                ' First convert all instance of + into " "
                sBuffer = Replace(s, "+", " ")

                ' Now search for "%" - the next two characters
                ' are a hexadecimal value for a single character
                i = InStr(sBuffer, "%")
                ' j marks the first character not yet copied, and i is the next "%".
                j = 1
                Do While i > 0
                    ' Two hex digits give the code: "%41" is 4*16+1 = 65. Digits are looked up in
                    ' hexchars in either case.
                    iCharCode = InStr(1, hexchars, Mid(sBuffer, i + 1, 1), CompareMethod.Text) - 1
                    iCharCode = iCharCode * 16 + (InStr(1, hexchars, _
                        Mid(sBuffer, i + 2, 1), CompareMethod.Text) - 1)
                    ' A digit missing from hexchars looks up as -1, so "%zz" gives -1*16-1 = -17
                    ' and also becomes a space.
                    If iCharCode < 32 Then iCharCode = 32 ' translate control to space
                    ' Escapes in a row are the bytes of one UTF-8 text and are decoded together.
                    If i > j Then
                        ' Literal text ends a byte run. In "%C3%A9x%41", bytes C3 and A9 are
                        ' decoded here to "é" before "x" is copied.
                        .Add(System.Text.Encoding.UTF8.GetString(bytes.ToArray()))
                        bytes.Clear()
                    End If
                    ' Copies the literal text since the last escape; when i equals j this adds
                    ' nothing.
                    .Add(Mid(sBuffer, j, i - j))
                    bytes.Add(CByte(iCharCode))
                    ' Each escape is three characters long, so copying resumes after it.
                    j = i + 3
                    i = InStr(j, sBuffer, "%")
                Loop
                ' The last byte run is decoded after the loop, then any text after the final
                ' escape is appended.
                .Add(System.Text.Encoding.UTF8.GetString(bytes.ToArray()))
                If Len(sBuffer) >= j Then .Add(Mid(sBuffer, j))
                Decode = .Value
            End With
            fs = Nothing
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "Request-Decode", ex.Message)
            ' Any failure yields an empty string rather than partly decoded text.
            Decode = ""
        End Try
    End Function

    ''' <summary>
    ''' Reads the plug-in's readme page from under gHomeseerPath. It rewrites that page's "_files"
    ''' folder references, in any letter case, to the "help/" URL path so linked files resolve. When
    ''' the file is absent, a message naming the path is returned instead.
    ''' </summary>
    Private Function HelpPage() As String
        Dim Path As String = gHomeseerPath & "\HTML\Help\" & PLUGIN_NAME & "\" & PLUGIN_NAME & "_Readme.htm"
        If System.IO.File.Exists(Path) Then
            Dim sFile As String = FileContents(Path)
            Dim sOrig As String = PLUGIN_NAME & "_files"
            Dim sNew As String = "help/" & PLUGIN_NAME & "/" & PLUGIN_NAME & "_files"
            Return Replace(sFile, sOrig, sNew, , , vbTextCompare)
        Else
            Return "Sorry, Help from " & Path & " is not available"
        End If
    End Function

End Class
