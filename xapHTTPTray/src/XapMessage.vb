' Builds outgoing xAP message text and parses incoming xAP text into header fields and named
' sections. Outgoing text accumulates in one FastString buffer: Init clears it, AddHeader writes
' the header block, each AddSection closes any open block before opening its own, AddItem appends
' name=value lines, and ToXap adds the final closing brace. FromXap fills the header fields and
' one case-insensitive dictionary per section, which GetItem, MsgSection and the default indexer
' read back.
Option Strict On
Option Explicit On
Imports System.Runtime.InteropServices

<ProgId("XapMessage_NET.XapMessage")> _
Public Class XapMessage

    Dim fs As New FastString
    Dim sMsgClass As String
    Dim sMsgTarget As String
    Dim sMsgSource As String
    Dim sMsgUID As String
    ''' <summary>
    ''' One dictionary per parsed section, indexed in the order FromXap met the sections; it stays
    ''' Nothing until a section is parsed.
    ''' </summary>
    Dim SectionCollection() As Dictionary(Of String, String)
    ''' <summary>
    ''' Maps each lowercased section name to its SectionCollection index, held as a string and
    ''' compared ignoring case under the current culture.
    ''' </summary>
    Dim SectionNameDictionary As Dictionary(Of String, String)
    ''' <summary>
    ''' True while a section block is open in fs, so the next AddSection must first write that
    ''' block's closing brace; AddHeader clears it.
    ''' </summary>
    Dim bSectionAdded As Boolean
    Dim bReceivedMessage As Boolean

    ''' <summary>
    ''' Header fields start as "Unknown" so they read that way when nothing was parsed or the header
    ''' omits them.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        Try
            SectionNameDictionary = New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
            sMsgTarget = "Unknown"
            sMsgSource = "Unknown"
            sMsgUID = "Unknown"
            sMsgClass = "Unknown"
            bReceivedMessage = False
        Catch ex As Exception
            hsWritelogFile("Message ClassInitialize", ex.Message)
        End Try

    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    ''' <summary>
    ''' The flag guard keeps UBound from being called on SectionCollection before FromXap has
    ''' allocated it.
    ''' </summary>
    Private Sub Class_Terminate_Renamed()
        Try

            fs = Nothing

            If bReceivedMessage = True Then
                SectionNameDictionary = Nothing
                'maybe I need to clean up the collection (ubound...)
                Dim i As Short
                For i = 0 To CShort(UBound(SectionCollection))
                    SectionCollection(i) = Nothing
                Next

            End If

        Catch ex As Exception
            hsWritelogFile("Message ClassTerminate", ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' The target line is written only when sMsgTarget is non-empty. Without a prior Init the
    ''' header is appended after any earlier text in the buffer; the return value is never set, so
    ''' it is 0.
    ''' </summary>
    Public Function AddHeader() As Short
        Try

            With fs
                .Add(sHead1)
                .Add(sMsgUID)
                .Add(Chr(10))
                .Add("class=")
                .Add(sMsgClass)
                .Add(Chr(10))
                .Add("source=")
                .Add(sMsgSource)
                .Add(Chr(10))
                If sMsgTarget <> "" Then
                    .Add("target=")
                    .Add(sMsgTarget)
                    .Add(Chr(10))
                End If
                .Add("}")
                .Add(Chr(10))
                bSectionAdded = False 'start of a new message
            End With

        Catch ex As Exception
            hsWritelogFile("Message AddHeader", ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' sSection is not used, so the line lands in whichever section the latest AddSection opened.
    ''' </summary>
    Public Function AddItem(ByRef sSection As String, ByRef sItem As String, ByRef sValue As String) As Short
        With fs
            .Add(sItem)
            .Add("=")
            .Add(sValue)
            .Add(Chr(10))
        End With

    End Function
    ''' <summary>
    ''' AddSection("a") then AddSection("b") yields a, {, its items, }, b, { and leaves b's block
    ''' open for the next AddSection or ToXap to close.
    ''' </summary>
    Public Function AddSection(ByRef sSection As String) As Short
        With fs
            If bSectionAdded = True Then
                .Add("}")
                .Add(Chr(10))
            End If
            .Add(sSection)
            .Add(Chr(10))
            .Add("{")
            .Add(Chr(10))

            bSectionAdded = True
        End With
    End Function


    ''' <summary>
    ''' Compares only the part before the first colon, lowercased and split on dots. A "*" in either
    ''' address matches one element, and a "&gt;" in either returns True at once; otherwise the
    ''' element counts must be equal. So "a.b.&gt;" matches "a.b.c.d" and "a.*.c" matches "A.x.c",
    ''' but "a.b" does not match "a.b.c". Empty input returns False.
    ''' </summary>
    Public Function CompareAddress(ByRef sItem1 As String, ByRef sItem2 As String) As Boolean
        Dim sadr1() As String, sadr() As String, sadr2() As String
        Try
            If sItem1 <> "" And sItem2 <> "" Then


                Dim bLastEmptyAllowed As Boolean
                Dim i As Short
                Dim maxi As Short
                sadr1 = Split(sItem1, ":")
                sadr = Split(LCase(sadr1(0)), ".")
                sadr1 = Split(sItem2, ":")
                sadr2 = Split(LCase(sadr1(0)), ".")
                maxi = CShort(UBound(sadr))
                If UBound(sadr2) < maxi Then  'sadr 1 has more elements than sadr2
                    maxi = CShort(UBound(sadr2))
                    bLastEmptyAllowed = False
                Else
                    ' sadr2 has at least as many elements as sadr here, so a match without ">"
                    ' counts only when the counts are equal.
                    bLastEmptyAllowed = (UBound(sadr2) = maxi)
                End If
                For i = 0 To maxi
                    If sadr(i) = ">" Or sadr2(i) = ">" Then
                        CompareAddress = True
                        Exit Function
                    End If
                    If sadr(i) <> "*" And sadr2(i) <> "*" And sadr(i) <> sadr2(i) Then
                        CompareAddress = False
                        Exit Function
                    End If
                Next i
                CompareAddress = bLastEmptyAllowed

            Else
                CompareAddress = False
            End If

        Catch ex As Exception
            hsWritelogFile("Message CompareAddress", ex.Message)
        End Try

    End Function

    Public Function CompareClass(ByRef sClass As String) As Boolean
        Return LCase(sClass) = LCase(sMsgClass)
    End Function

    Public Function CompareSource(ByRef sSource As String) As Boolean
        Return CompareAddress(sSource, sMsgSource)
    End Function

    Public Function CompareTarget(ByRef sTarget As String) As Boolean
        Return CompareAddress(sTarget, sMsgTarget)
    End Function

    Public Function FromXap(ByRef sRawMessage As String) As Short
        Dim sLines() As String
        Dim i As Short
        Dim shift As Short
        Dim sLine As String
        Dim EqualPosition As Short
        Dim sItem As String
        Dim sValue As String
        Try

            If sRawMessage <> "" Then

                sLines = Split(sRawMessage, Chr(10))
                If InStr(1, sLines(0), "xap-header", CompareMethod.Text) = 0 Then Exit Function

                shift = -1
                For i = 2 To CShort(UBound(sLines))
                    If sLines(i) = "}" Then
                        shift = CShort(shift + 1)
                        i = CShort(i + 1)
                        ' A repeated section name, or a repeated item name within a section,
                        ' throws here; the error is logged and parsing stops, keeping what was
                        ' read so far.
                        SectionNameDictionary.Add(LCase(sLines(i)), CStr(shift))
                        ReDim Preserve SectionCollection(shift)
                        SectionCollection(shift) = New Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
                        bReceivedMessage = True
                    Else
                        sLine = sLines(i)
                        ' InStr is 1-based, so Left takes the text before "=" and Mid the text
                        ' after it: "Class = x" gives item "class" and value "x".
                        EqualPosition = CShort(InStr(sLine, "=", CompareMethod.Binary))
                        If shift < 0 Then  'we are in the header section
                            If EqualPosition > 0 Then
                                sItem = LCase(Trim(Left(sLine, EqualPosition - 1)))
                                sValue = Trim(Mid(sLine, EqualPosition + 1))
                                ' For source, spaces, &, -, +, both quote marks, backslash and
                                ' slash all become "_", so "My Plug-in" is stored as "My_Plug_in".
                                If sItem = "uid" Then
                                    sMsgUID = sValue
                                ElseIf sItem = "class" Then
                                    sMsgClass = sValue
                                ElseIf sItem = "source" Then
                                    'acknowledge space in source name for P2W on Windows Plugin
                                    sMsgSource = Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(sValue, " ", "_"), "&", "_"), "-", "_"), "+", "_"), "'", "_"), Chr(34), "_"), Chr(92), "_"), "/", "_") ' version 2.0.1.0 Chr(34)="""" and Chr(92)="\"
                                ElseIf sItem = "target" Then
                                    sMsgTarget = sValue
                                End If
                            End If

                        Else  'we are in a section
                            If EqualPosition > 0 Then
                                sItem = LCase(Trim(Left(sLine, EqualPosition - 1)))
                                sValue = Trim(Mid(sLine, EqualPosition + 1))
                                SectionCollection(shift).Add(sItem, sValue)
                            End If
                        End If
                    End If

                Next i

            End If


        Catch ex As Exception
            hsWritelogFile("From XAP", ex.Message)
        End Try


    End Function
    ''' <summary>
    ''' Returns "Unknown" when the section or item is absent and "" if the lookup throws; both
    ''' lookups ignore case.
    ''' </summary>
    Public Function GetItem(ByRef sSection As String, ByRef sItem As String) As String
        Dim i As Short
        Try
            GetItem = "Unknown"
            If SectionNameDictionary.ContainsKey(sSection) = True Then
                i = CShort(SectionNameDictionary.Item(sSection))
                If SectionCollection(i).ContainsKey(sItem) = True Then
                    GetItem = SectionCollection(i).Item(sItem)
                End If

            End If
        Catch ex As Exception
            hsWritelogFile("GetItem", ex.Message)
            GetItem = ""
        End Try

    End Function
    ''' <summary>
    ''' sMessage is not used, and the parsed state is kept.
    ''' </summary>
    Public Function Init(ByRef sMessage As String) As Short
        'clear string
        fs.Reset()
    End Function
    Public Property MsgClass() As String
        Get
            MsgClass = sMsgClass
        End Get
        Set(ByVal Value As String)
            sMsgClass = Value

        End Set
    End Property
    Public Property MsgSource() As String
        Get
            MsgSource = sMsgSource
        End Get
        Set(ByVal Value As String)
            sMsgSource = Value

        End Set
    End Property
    Public Property MsgTarget() As String
        Get
            MsgTarget = sMsgTarget
        End Get
        Set(ByVal Value As String)
            sMsgTarget = Value

        End Set
    End Property
    Public Property MsgUID() As String
        Get
            MsgUID = sMsgUID
        End Get
        Set(ByVal Value As String)
            sMsgUID = Value

        End Set
    End Property

    ''' <summary>
    ''' Names come back lowercased, in the dictionary's enumeration order. With no sections it
    ''' returns a one-element array holding "" rather than an empty array.
    ''' </summary>
    Public ReadOnly Property MsgSection() As String()
        Get
            Dim SectionNames() As String
            Dim i As Short
            i = 0
            If SectionNameDictionary.Count = 0 Then 'there are no sections
                ReDim Preserve SectionNames(0)
                SectionNames(0) = ""
            Else
                ReDim SectionNames(SectionNameDictionary.Count - 1)
                Dim c1 As KeyValuePair(Of String, String)
                For Each c1 In SectionNameDictionary
                    SectionNames(i) = c1.Key
                    i = CShort(i + 1)
                Next c1

            End If
            Return SectionNames
        End Get
    End Property

    ''' <summary>
    ''' Any failure, such as an index out of range or no parsed message, yields Nothing.
    ''' </summary>
    Default Public ReadOnly Property [msgCollection]( _
                ByVal Index As Short) As Dictionary(Of String, String)

        Get
            Try
                Return SectionCollection(Index)
            Catch ex As Exception
                Err.Clear()
                Return Nothing
            End Try
        End Get

    End Property

    Public Function ToXap() As String
        ToXap = fs.Value & "}" & Chr(10)
    End Function

End Class
