''' <summary>
''' Parses incoming xAP message text and handles it by message class: role queries and echo queries
''' get replies through SendXap, sunrise and sunset strings are stored in globals, configuration is
''' read from or written to ini settings, and every other class goes to oCallback. Only messages
''' addressed to this instance's xAP source or to "Unknown" are handled. The hex helpers convert
''' between numbers and fixed-width uppercase hex text and decode "!"-prefixed hex strings.
''' xapQueuedMessage is a plain holder for the fields of one message.
''' </summary>
Module xAPModule
    '--- consts ---
    Private Const ONEWIRE_RECEIVE As String = "OneWire.Receive"
    Private Const RECEIVE_ANALOG As String = "Receive.Analog"
    Private Const RECEIVE_DISCRETE As String = "Receive.Discrete"
    Private Const RECEIVE_DISPLAY As String = "Receive.Display"
    Private Const RECEIVE_ERROR As String = "Receive.Error"
    Private Const RECEIVE_VERSION As String = "Receive.Version"
    Private Const RECEIVE_PROMPT As String = "Receive.Prompt"
    Private Const RECEIVE_FEEDBACK As String = "Receive.Feedback"
    Public Const MAX_CHANNEL As Short = 7
    Public gXAPEcho As Boolean
    Public gArrIniKey() As String
    Public gArrIniSection() As String
    Public gArrIniDefault As Object

    '===============================================================================
    '   Subroutine : ReadMessage
    '
    '   Purpose    : Process Xap Message
    '
    '   Inputs     : Incoming message
    '===============================================================================
    Public Sub ReadMessage(ByRef sMessage As String)
        ' Any exception raised while parsing or dispatching is logged and swallowed, so one bad
        ' message never reaches the caller.
        Try
            Dim x As New FastString
            Dim oXAPMsg As New XapMessage
            'construct xap message and parse
            With oXAPMsg
                ' Init must run before FromXap so the parse fills a freshly reset message object.
                .Init("")
                .FromXap(sMessage)
                Dim sPattern As String = ""
                Dim sSubAddress As String = ""
                Dim sDatum As String = ""
                Dim sSection As String
                Dim sKey As String
                Dim sFile As String

                If DebugLog Then hsWritelogFile(PLUGIN_DEBUG, "ReadMessage Targeted=" & CStr(.CompareTarget(oXAP.XapSource)) & _
                                                            ", Unknown=" & CStr(.CompareTarget("Unknown")))
                ' Messages for any other target are dropped without logging. Or (not OrElse) means
                ' both comparisons always run.
                If .CompareTarget(oXAP.XapSource) Or .CompareTarget("Unknown") Then
                    'leave fast otherwise
                    If .CompareClass("Homeseer.Role") Then
                        ' The query is lowercased, so "Any", "ANY" and "any" all match below.
                        sPattern = LCase(.GetItem("Role.Query", "Role"))
                        ' The reply body is a list of name Chr(1) value pairs joined by
                        ' vbNullChar, sent with an empty target and empty trailing arguments.
                        If sPattern = "any" Or sPattern = "application" Then
                            'send info for this plugin 
                            SendXap("", "Homeseer.Role", "Role.Notification", "Role" & Chr(1) & oCallback.GetProperty("Role") & vbNullChar & "Path" & Chr(1) & gAppPath & vbNullChar & "Server" & Chr(1) & gThisComputer & vbNullChar & "Port" & Chr(1) & gHTTPPort & vbNullChar & "Form" & Chr(1) & oCallback.GetProperty("RoleForm"), "", "")
                        End If
                    ElseIf .CompareClass("WDT.Echo") Then
                        'source reset our wdt with this message so respond
                        sPattern = LCase(.GetItem("Echo.Query", "Query"))
                        ' The lowercased query is sent back to the sender as the response, except
                        ' when it equals "unknown".
                        If sPattern <> "unknown" Then SendXap(.MsgSource, "WDT.Echo", "Echo.Response", "Response" & Chr(1) & sPattern, "", "")
                    ElseIf .CompareClass("Time.Today") Then
                        ' Both values are stored as the raw strings from the message, with no
                        ' parsing or checking.
                        gSunrise = .GetItem("Time.Today", "Sunrise")
                        gSunset = .GetItem("Time.Today", "Sunset")
                    ElseIf .CompareClass("Config.Query") Then
                        'query for configuration
                        sSection = UCase(.GetItem("Config.Group", "Group"))
                        sKey = .GetItem("Config.Group", "Key")
                        sFile = .GetItem("Config.Group", "File")
                        ' The reply repeats file, group and key so the requester can match it, and
                        ' carries the setting with "" as the default when it is not found.
                        SendXap("", "Config.Notification", "Config.Group", "File" & Chr(1) & sFile & vbNullChar & "Group" & Chr(1) & sSection & vbNullChar & "Key" & Chr(1) & sKey & vbNullChar & "Value" & Chr(1) & hs.GetIniSetting(sSection, sKey, "", sFile), "", "")
                    ElseIf .CompareClass("Config.Set") Then
                        'request to set configuration value
                        sSection = UCase(.GetItem("Config.Group", "Group"))
                        sKey = .GetItem("Config.Group", "Key")
                        sDatum = .GetItem("Config.Group", "Value")
                        sFile = .GetItem("Config.Group", "File")
                        ' Writing is left entirely to the callback, and no confirmation message is
                        ' sent from here.
                        oCallback.SetInternalValue(sSection, sKey, sDatum, sFile)
                    Else 'pass to callback to take care of it
                        If DebugLog Then hsWritelogFile(PLUGIN_DEBUG, "ReadMessage Callback from " & .MsgSource)
                        ' The whole parsed message object is handed over, so the callback can read
                        ' any block or item itself.
                        oCallback.xAPMessage(oXAPMsg)
                    End If
                End If
            End With
            oXAPMsg = Nothing
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "Readmessage", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Returns two uppercase hex digits for 0 to 254; anything else gives "FE". Example: 200 gives
    ''' Int(200/16) = 12, which is "C", and 200 Mod 16 = 8, so the result is "C8". 5 gives "05".
    ''' </summary>
    Public Function ToHex(ByRef iDec As Short) As String
        Dim sNumber(15) As String
        Try
            If iDec > 254 Or iDec < 0 Then
                ToHex = "FE"
            Else
                sNumber(0) = "0"
                sNumber(1) = "1"
                sNumber(2) = "2"
                sNumber(3) = "3"
                sNumber(4) = "4"
                sNumber(5) = "5"
                sNumber(6) = "6"
                sNumber(7) = "7"
                sNumber(8) = "8"
                sNumber(9) = "9"
                sNumber(10) = "A"
                sNumber(11) = "B"
                sNumber(12) = "C"
                sNumber(13) = "D"
                sNumber(14) = "E"
                sNumber(15) = "F"
                ToHex = sNumber(Int(iDec / 16)) & sNumber(iDec Mod 16)
            End If
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "ToHex " & CStr(iDec), ex.Message)
            ToHex = ""
        End Try
    End Function
    ''' <summary>
    ''' UBound throws when the argument is Nothing or not an array, which returns False. Any
    ''' dimensioned array yields a number, so the result is True.
    ''' </summary>
    Public Function IsBounded(ByRef arrTemp As Object) As Boolean
        Try
            Return IsNumeric(UBound(arrTemp))
        Catch Ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' When the text starts with "!", each following pair of hex digits becomes one character. For
    ''' example, "!4142" reads "41" and "42" and gives "AB". Text without the "!" is returned
    ''' unchanged.
    ''' </summary>
    Private Function DeMux(ByRef sHex As String) As String
        'to avoid sending control codes, upon receipt '!' followed by two hexidecimal digits should be mapped
        If Left(sHex, 1) = "!" Then
            Dim i As Short
            Dim sNewHex As String
            sNewHex = ""
            ' Starting at 2 skips the "!". With an odd total length, the last Mid returns a single
            ' digit, which FromHex still accepts.
            For i = 2 To Len(sHex) Step 2
                sNewHex = sNewHex & Chr(FromHex(Mid(sHex, i, 2)))
            Next i
            Return sNewHex
        Else
            Return sHex
        End If
    End Function

    ''' <summary>
    ''' Accepts 1 to 4 hex digits in either case and returns -1 for empty or longer text. If an
    ''' exception is caught, it is logged and the Integer default 0 is returned.
    ''' </summary>
    Public Function FromHex(ByRef sNumber As String) As Integer
        Try
            Dim ssNumber(3) As String
            Dim i As Short
            Dim iValue As Integer
            i = Len(sNumber)
            ' Shorter input is left-padded with "0" into four slots, so the loop below always runs
            ' exactly four times.
            If i < 1 Or i > 4 Then
                FromHex = -1
                Exit Function
            ElseIf i = 1 Then
                ssNumber(0) = "0"
                ssNumber(1) = "0"
                ssNumber(2) = "0"
                ssNumber(3) = UCase(sNumber)
            ElseIf i = 2 Then
                ssNumber(0) = "0"
                ssNumber(1) = "0"
                ssNumber(2) = UCase(Left(sNumber, 1))
                ssNumber(3) = UCase(Right(sNumber, 1))
            ElseIf i = 3 Then
                ssNumber(0) = "0"
                ssNumber(1) = UCase(Left(sNumber, 1))
                ssNumber(2) = UCase(Mid(sNumber, 2, 1))
                ssNumber(3) = UCase(Right(sNumber, 1))
            Else
                ssNumber(0) = UCase(Left(sNumber, 1))
                ssNumber(1) = UCase(Mid(sNumber, 2, 1))
                ssNumber(2) = UCase(Mid(sNumber, 3, 1))
                ssNumber(3) = UCase(Right(sNumber, 1))
            End If

            iValue = 0
            ' Builds the value by Horner's method: value times 16 plus the digit. Letters map to
            ' Asc - Asc("A") + 10. Example: "1F" pads to 0,0,1,F, which gives 0, 0, 1, and then
            ' 1*16+15 = 31.
            For i = 0 To 3
                If IsNumeric(ssNumber(i)) Then
                    iValue = iValue * 16 + CInt(Val(ssNumber(i)))
                Else
                    iValue = iValue * 16 + Asc(ssNumber(i)) - Asc("A") + 10
                End If
            Next i
            Return iValue
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "FromHex", ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Always returns four hex characters: the high byte and then the low byte, each made by ToHex.
    ''' Example: 1000 gives Int(1000/256) = 3 and 1000 Mod 256 = 232, so "03" &amp; "E8" = "03E8".
    ''' </summary>
    Public Function ToLongHex(ByRef iIndex As Integer) As String
        'takes iIndex series of numbers from 0 to 65535 and convert to 1 or 2 hexidecimal digits
        Dim iLeft, iRight As Short
        If iIndex > 255 Then
            iLeft = Int(iIndex / 256)
            iRight = iIndex Mod 256
            ToLongHex = ToHex(iLeft) & ToHex(iRight)
        Else
            ' Values up to 255 get a "00" high byte. CShort is needed because ToHex takes a Short
            ' by reference.
            ToLongHex = "00" & ToHex(CShort(iIndex))
        End If
    End Function
End Module
''' <summary>
''' Carries target, UID, class, section, data and subaddress strings for one message. Each property
''' simply gets or sets its backing field with no validation, and an unset field stays Nothing.
''' </summary>
Friend Class xapQueuedMessage
    ''' <summary>
    ''' In VB.NET, every name on each of these Dim lines is a String.
    ''' </summary>
    Private sTarget, sClass As String
    Private sSection, sData As String
    Private sSubaddress, sUID As String
    Public Property MsgTarget() As String
        Get
            Return sTarget
        End Get
        Set(ByVal Value As String)
            sTarget = Value
        End Set
    End Property
    Public Property MsgUID() As String
        Get
            Return sUID
        End Get
        Set(ByVal Value As String)
            sUID = Value
        End Set
    End Property
    Public Property MsgClass() As String
        Get
            Return sClass
        End Get
        Set(ByVal Value As String)
            sClass = Value
        End Set
    End Property
    Public Property MsgSection() As String
        Get
            Return sSection
        End Get
        Set(ByVal Value As String)
            sSection = Value
        End Set
    End Property
    Public Property MsgData() As String
        Get
            Return sData
        End Get
        Set(ByVal Value As String)
            sData = Value
        End Set
    End Property
    Public Property MsgSubAddress() As String
        Get
            Return sSubaddress
        End Get
        Set(ByVal Value As String)
            sSubaddress = Value
        End Set
    End Property
End Class
