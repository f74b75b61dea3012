' Hosts the plug-in inside its caller: Startup reads settings from the callback object and INI
' files, then creates the HTTP server, the tray, the xAP socket and, if configured, an SMTP
' listener. Outgoing xAP messages wait in a queue while the socket is not ready and go out ahead
' of the next message sent once it is. Incoming messages are drained by onMessage behind a busy
' flag so that overlapping calls do not process the socket twice. INI reads and writes go through
' a cache of parallel arrays indexed by FindIniFile, and writes stay in memory until
' FlushIniCache, which Shutdown calls first. Startup must run before any member that uses oXap or
' oTray.
Imports System.IO
Imports System.Threading
Imports System.Net.Sockets
Imports System.Environment
Imports System.Timers
Imports System.Collections.ObjectModel
Imports System.Reflection

Public Class Application
    Public bStatus As Boolean
    ''' <summary>
    ''' Guards onMessage against re-entry; it is set before the socket is drained and cleared on
    ''' both the normal and the exception path.
    ''' </summary>
    Private bBusyWithReceivedMessage As Boolean = False
    ''' <summary>
    ''' Holds xapQueuedMessage items created while gXAPReady is False; it is emptied only by a later
    ''' SendXap call made once the socket is ready.
    ''' </summary>
    Private XapSendCollection As New Collection

    Private Const INI_READ As Boolean = False
    Private Const INI_WRITE As Boolean = True

    ''' <summary>
    ''' Assigns this instance to hs, so the hs.GetIniSetting calls in Startup reach this object's
    ''' own cached INI reader.
    ''' </summary>
    Public Sub New()
        hs = Me ' Very important line. Sets object reference to HomeSeer application
    End Sub

    ''' <summary>
    ''' Order matters: logging settings come first so later steps can log, gXAPReady is cleared
    ''' before the socket exists, and the server paths are set only after InitXap has filled
    ''' gHomeseerPath.
    ''' </summary>
    Public Sub Startup(ByVal Callback As Object)
        Try
            oCallback = Callback
            PLUGIN_NAME = oCallback.GetProperty("PluginName")
            PLUGIN_DEBUG = PLUGIN_NAME & "_Debug"
            ' Val then CInt turns the property into a number, so any non-zero numeric text enables
            ' debug logging, while empty or non-numeric text gives 0 and disables it.
            DebugLog = (CInt(Val(oCallback.GetProperty("Debug"))) <> 0)

            If DebugLog Then
                Dim asm As Assembly
                asm = System.Reflection.Assembly.GetExecutingAssembly
                Call hsWritelog(PLUGIN_DEBUG, "Startup Assembly Version =" & asm.GetName().Version.ToString)
            End If


            bTCPDebug = CInt(Val(oCallback.GetProperty("TCPDebug"))) <> 0
            gHeaderLinks = oCallback.getProperty("HeaderLinks")

            ' The TCPtso Is Nothing test means a repeated Startup keeps the existing trace file
            ' instead of opening a second one.
            If bTCPDebug And (TCPtso Is Nothing) Then
                Dim gTCPServerDebug As String
                CreateFolders(GetAppPath() & "\Data\" & PLUGIN_NAME)
                ' The timestamp from Now has "/" and ":" replaced by "_" and "," removed, so the
                ' file name holds no path separators or colons.
                gTCPServerDebug = gHomeseerPath & "\Data\" & PLUGIN_NAME & "\" & PLUGIN_NAME & "_TCPServerDebug" & Replace(Replace(Replace(Now, "/", "_"), ":", "_"), ",", "") & ".txt"
                If File.Exists(gTCPServerDebug) Then File.Delete(gTCPServerDebug)
                TCPtso = New tsoNet(gTCPServerDebug)
            End If

            ' Cleared here so any SendXap call made before the socket's Init succeeds is queued
            ' rather than sent.
            gXAPReady = False
            bBusyWithReceivedMessage = False

            gShutdown = False

            ' "Default" is the value returned when the key is absent and is handed unchanged to
            ' the xAP object below.
            gInterfaceAddress = hs.GetIniSetting("Interface", "InterfaceAddress", "Default", "branelorXap.ini")
            gBroadcastAddress = hs.GetIniSetting("Interface", "BroadcastAddress", "Default", "branelorXap.ini")

            gLoginUserName = hs.GetIniSetting("Interface", "LoginUserName", "", "branelorXap.ini")
            gLoginPassword = hs.GetIniSetting("Interface", "LoginPassword", "", "branelorXap.ini")


            gHTTPPort = oCallback.GetProperty("HTTPPort")
            ' The HTTP server object is created only once and reused if Startup runs again.
            If oHTTPServer Is Nothing Then
                oHTTPServer = New HTTPServer()
            End If

            gXapUID = oCallback.GetProperty("XAPUID")
            gPort3639 = Val(oCallback.GetProperty("port3639"))

            ' InitXap is run only when gHomeseerPath is still unset; GetAppPath and
            ' GetThisComputer use the same lazy check.
            If gHomeseerPath Is Nothing Then
                Call InitXap()
            End If

            oTray = New TraySetup()
            oTray.Tray_Load()

            '--------------------------------------------------------------
            ' Create xAP Socket
            '--------------------------------------------------------------
            oXap = New xAP2
            With oXap
                ' The source is the configured XapSource, a dot, the computer name and the
                ' Instance property joined with no separator, e.g. "a.b" & "." & "PC1" & "2" gives
                ' "a.b.PC12".
                .XapSource = oCallback.GetProperty("XapSource") & "." & gThisComputer & oCallback.GetProperty("Instance")

                .XapUID = gXapUID
                .BroadcastAddress = gBroadcastAddress
                .InterfaceAddress = gInterfaceAddress
                .FilterHeartbeats = True
                Dim iRet As Integer
                iRet = .Init()
                ' Init returns the port in use when positive; zero or a negative value is logged
                ' as an error, no heartbeat starts and gXAPReady stays False, so messages keep
                ' queuing.
                If iRet <= 0 Then
                    Call hsWritelogFile(PLUGIN_NAME, "xAP Init Error " & Str(iRet) & " occurred")
                Else
                    oXap.StartHeartbeat()
                    gXAPReady = True
                    Call hsWritelog(PLUGIN_NAME, "Using xAP port " & Str(iRet))
                End If
            End With

            TCPServerModule.gServerPath = gHomeseerPath & "\HTML"
            TCPServerModule.gServerPluginPath = TCPServerModule.gServerPath & "\" & PLUGIN_NAME & "\"

            '--------------------------------------------------------------
            ' Create SMTP Server - Required as first function of all IP devices
            '--------------------------------------------------------------
            gSMTPPort = oCallback.GetProperty("SMTPPort")
            ' The SMTP listener is created only when the SMTPPort property is non-empty.
            If gSMTPPort <> "" Then
                gOnConnectResponse = Val(oCallback.GetProperty("OnConnectResponse")) <> 0
                oSMTPServer = New Listen()
                oSMTPServer.SMTPServer_Load()
            End If

        Catch ex As Exception
            ' Any exception ends Startup at that point, so the objects after the failing step are
            ' not created; the error is only logged.
            Call hsWritelogFileEx(PLUGIN_NAME, "Startup", ex.Message)
        End Try
    End Sub

    Public Function GetAppPath() As String
        '**************************************************************************************************
        '* FUNCTION: GetAppPath
        '* PURPOSE:  To Return the HomeSeer Application path
        '* RETURNS:  String -full path to HomeSeer Application path directory
        '* CHANGES:  0.0.0 - 8/3/2006 initial release for HomeSeer Version 1.7
        '**************************************************************************************************
        If gHomeseerPath Is Nothing Then InitXap()
        Return gHomeseerPath
    End Function

    '**************************************************************************************************
    '* FUNCTION: GetThisComputer
    '* PURPOSE:  To Return This computer name
    '* RETURNS:  String - computername
    '**************************************************************************************************
    Public Function GetThisComputer() As String
        If gThisComputer Is Nothing Then
            InitXap()
        End If
        Return gThisComputer
    End Function

    ''' <summary>
    ''' Reads from oXap, so it can be used only after Startup has created the socket and before
    ''' Shutdown clears it.
    ''' </summary>
    Public Function LANIP() As String
        Return oXap.LANIP
    End Function

    ''' <summary>
    ''' Pending INI writes are saved first, before the objects are released; any exception during
    ''' this is ignored.
    ''' </summary>
    Public Sub Shutdown()
        '#######################
        'Called when HomeSeer is about to shut down.
        '##########################

        Try
            Call FlushIniCache()

            ' The objects are only dereferenced here; no stop or close method is called on them.
            oXap = Nothing
            ListenErrorTimer = Nothing

            oSMTPServer = Nothing
            oHTTPServer = Nothing
            oTray = Nothing
        Catch ex As Exception

        End Try

    End Sub

    '##########################################################################################
    '******************************************************************************************
    'ACTIVATE-Tray Activite.  Plots Sending Function and changes color mode of icon
    'Also initiates refreshing of icon to its original state after a specific period
    '*******************************************************************************************
    '#############################################################################################
    Public Sub ActivateTray(ByVal sText As String)
        ' Forwards to the tray object, so it depends on Startup having created oTray.
        Call oTray.ActivateTray(sText)
    End Sub

    Public Sub DeActivateTray(ByVal sText As String)
        Call oTray.DeActivateTray(sText)
    End Sub

    Public Sub HideTray()
        Call oTray.HideTray()
    End Sub

    '**************************************************************************************************
    '* FUNCTION: SendXap
    '* PURPOSE:  To Send an xAP Message using the optional sUIDIn to specify uid else gUiid default
    '* RETURNS:  none
    '**************************************************************************************************
    Public Sub SendXap(ByRef sTarget As String, ByRef sClass As String, ByRef sSection As String, ByRef sData As String, Optional ByRef sSubaddress As String = "", Optional ByRef sUIDIn As String = "")

        ' When ready, queued messages are sent first, in the order they were added, and then the
        ' current one, so message order is kept across the not-ready period.
        Try
            Dim xapSendMessage As xapQueuedMessage
            Dim sUID As String
            ' An empty sUIDIn selects the global gXapUID, and the resolved UID is what gets stored
            ' when the message is queued.
            If sUIDIn = "" Then
                sUID = gXapUID
            Else
                sUID = sUIDIn
            End If

            If DebugLog Then
                Call hsWritelogFile(PLUGIN_DEBUG, "SendXap Ready=" & gXAPReady & ", QueueDepth=" & CStr(XapSendCollection.Count()))
            End If

            If gXAPReady Then
                If XapSendCollection IsNot Nothing Then
                    If XapSendCollection.Count() > 0 Then
                        For Each xapSendMessage In XapSendCollection
                            With xapSendMessage
                                oXap.SendXap(.MsgTarget, .MsgClass, .MsgSection, .MsgData, .MsgSubAddress, .MsgUID)
                            End With
                        Next

                        ' A new Collection replaces the old one instead of removing items inside
                        ' the For Each loop.
                        xapSendMessage = Nothing

                        'Flush the send queue
                        XapSendCollection = New Collection
                    End If
                End If

                oXap.SendXap(sTarget, sClass, sSection, sData, sSubaddress, sUID)
            Else
                ' While not ready the message is only stored; nothing is sent until a later
                ' SendXap call finds gXAPReady True.
                xapSendMessage = New xapQueuedMessage()

                With xapSendMessage
                    .MsgTarget = sTarget
                    .MsgClass = sClass
                    .MsgSection = sSection
                    .MsgData = sData
                    .MsgUID = sUID
                    .MsgSubAddress = sSubaddress
                End With

                ' vbNullString passes no key, so identical messages can be queued more than once.
                XapSendCollection.Add(xapSendMessage, vbNullString)
            End If

        Catch ex As Exception
            Call hsWritelogFileEx(PLUGIN_NAME, "SendXap  " & sData, ex.Message)
        End Try
    End Sub

    '**************************************************************************************************
    '* FUNCTION: SendXapFile
    '* PURPOSE:  To Send an xAP message from a file
    '* RETURNS:  none
    '* Note: Some XAP message formats have specific delimiters that identify individual messages sent
    '* as packets over the network.  This subroutine will extract a publicly declared array
    '* gXapMessages, of such messages that will then be processed on a subsequent Timer Interval cycle
    '* CHANGES:  0.0.0 - 8/3/2006 initial release for HomeSeer Version 1.7
    '*           0.0.1 - New - Jan 07 Ability to send xAP messages from a file
    '**************************************************************************************************
    Public Sub SendXapFile(ByVal sFilename As String)
        ' The whole file under gHomeseerPath\xAP is read, carriage returns are stripped so lines
        ' end in line feeds only, and the text is written raw to the socket; if the socket is not
        ' ready or the file is missing, nothing is sent and nothing is logged.
        Dim sFile As String

        If gXAPReady Then
            'Open the xAP message file that contains the heartbeat message.
            sFile = gHomeseerPath & "\xAP\" & sFilename
            If File.Exists(sFile) Then
                ' FileShare.ReadWrite lets other processes keep the file open for writing while it
                ' is read.
                Using strmXap As FileStream = New FileStream(sFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    Using sw1 As StreamReader = New StreamReader(strmXap)
                        Call oXap.SendToSocket(Replace(sw1.ReadToEnd, Chr(13), ""))
                        sw1.Close()
                    End Using
                    strmXap.Close()
                End Using
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends raw text with carriage returns removed, unlike SendXap, which hands the separate
    ''' fields to oXap; it is dropped, not queued, when the socket is not ready.
    ''' </summary>
    Public Sub SendXapMessage(ByVal sMessage As String)
        If gXAPReady Then
            Call oXap.SendToSocket(Replace(sMessage, Chr(13), ""))
        End If
    End Sub

    '**************************************************************************************************
    '* Name: onMessage
    '* Purpose: Fetches message from socket, and calls message handler
    '           oXAPsocket.onMessage event handler
    '* Arguments: None
    '* Returns: Nothing
    '**************************************************************************************************
    Public Sub onMessage()
        Dim Msg As String
        Try
            If bBusyWithReceivedMessage Then Exit Sub
            bBusyWithReceivedMessage = True

            ' Seeded with a non-empty value only so the loop body runs at least once.
            Msg = "x"

            ' Keeps pulling messages until GetMessage returns an empty string, so one call handles
            ' every message waiting at that moment.
            Do While Msg <> ""
                Msg = oXap.GetMessage
                If Msg <> "" Then Call xAPModule.ReadMessage(Msg)
            Loop
            bBusyWithReceivedMessage = False
        Catch Ex As Exception
            Call hsWritelogFileEx(PLUGIN_NAME, "Main OnMessage", Ex.Message)
            ' Clearing the flag here means an exception in ReadMessage does not block every later
            ' onMessage call.
            bBusyWithReceivedMessage = False
        End Try
    End Sub

    Public Function XapSource() As String
        Return oXap.XapSource
    End Function

    '*********************************************************
    'WRITE to log file.  Every System Event written to Log file
    '**********************************************************
    Public Sub Writelog(ByRef s1 As String, ByRef s2 As String)
        Call hsWritelog(s1, s2)
    End Sub

    Public Sub WritelogFile(ByRef s1 As String, ByRef s2 As String)
        Call hsWritelogFile(s1, s2)
    End Sub
    '***************************************************
    'Clear the INI Section group in a specific INI File
    '***************************************************
    Public Sub ClearIniSection(ByRef group As String, ByRef sFile As String)
        Try
            ' The section is removed from the cached object only; LastIniSave is not set here, so
            ' the removal reaches disk only if a later write to the same file flags it for
            ' FlushIniCache.
            LastIniObject(FindIniFile(sFile, INI_READ)).RemoveSection(group)
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "ClearINISection ", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the cache slot for an INI file, matched by lower-case name while the path on disk
    ''' keeps the given case. A cached slot is reloaded when the file on disk is newer than the
    ''' stored date, except in write mode, where only the date is updated so unsaved in-memory edits
    ''' survive. An unknown file gets a new slot by growing all four arrays together by one.
    ''' </summary>
    Private Function FindIniFile(ByRef sIniFile As String, ByRef bWrite As Boolean) As Short
        Dim sIniFilePath As String = ""
        Dim LastWriteTime As Date
        Dim i As Short
        Dim sIniFileL As String

        Try
            sIniFileL = LCase(sIniFile)
            sIniFilePath = gHomeseerPath & "\Config\" & sIniFile

            For i = 0 To LastIniUbound
                If LastIniFile(i) = sIniFileL Then
                    'Get last write time for file; a file not yet on disk keeps the cached copy
                    If File.Exists(sIniFilePath) Then LastWriteTime = FileDateTime(sIniFilePath)
                    If LastWriteTime > LastIniDate(i) Then
                        'Buffered record obsolete !
                        LastIniDate(i) = LastWriteTime
                        'Reload the buffered object
                        If Not bWrite Then LastIniObject(i).Load(sIniFilePath)
                    End If
                    FindIniFile = i
                    Exit Function
                End If
            Next

            'Not a currently buffered .ini file
            LastIniUbound += 1
            ' The four arrays are parallel and must always share the same upper bound
            ' LastIniUbound.
            ReDim Preserve LastIniDate(LastIniUbound)
            ReDim Preserve LastIniFile(LastIniUbound)
            ReDim Preserve LastIniObject(LastIniUbound)
            ReDim Preserve LastIniSave(LastIniUbound)

            LastIniSave(LastIniUbound) = False

            If File.Exists(sIniFilePath) Then
                LastIniDate(LastIniUbound) = FileDateTime(sIniFilePath)
            Else
                ' A file not yet on disk gets the current time as its date, so a file created
                ' later is reloaded only if its write time is after that moment.
                LastIniDate(LastIniUbound) = Now
            End If

            LastIniFile(LastIniUbound) = sIniFileL
            LastIniObject(LastIniUbound) = New IniTool
            LastIniObject(LastIniUbound).Load(sIniFilePath)
            FindIniFile = LastIniUbound

        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "FindIniFile " & sIniFilePath, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Saves only the slots marked dirty by SaveINISetting and clears each flag, so a second flush
    ''' writes nothing new.
    ''' </summary>
    Public Sub FlushIniCache()
        Dim i As Short
        For i = 0 To LastIniUbound
            If LastIniSave(i) = True Then
                LastIniObject(i).Save()
                LastIniSave(i) = False
            End If
        Next
    End Sub
    '****************************************************************************************
    'GET INI file section settings in a cr{key=Value} delimited string.  Used only by Web page 
    'It only populates the default value to the Web page. Internal systems should NEVER refer to default VALUES.
    '******************************************************************************************
    Public Function GetINISection(ByRef group As String, ByRef sFile As String) As String
        ' Joins every key of a section as "key=value" entries separated by Chr(0); each entry is
        ' prefixed with Chr(0) and Mid drops the first one, e.g. keys A=1 and B=2 give "A=1" &
        ' Chr(0) & "B=2".
        Dim Keys() As String
        Dim keycount As Integer
        Dim oFS As FastString
        Dim sKey As String
        Dim iIni As Short

        Try
            oFS = New FastString
            iIni = FindIniFile(sFile, INI_READ)

            'Loop through and create 
            Keys = LastIniObject(iIni).Keys(group)
            If Keys Is Nothing Then Return ""
            With oFS
                ' A key list holding only one empty string is treated as a section with no keys.
                If UBound(Keys) = 0 And Keys(0) = "" Then
                    'No keys
                    Return ""
                Else
                    For keycount = 0 To UBound(Keys)
                        sKey = LastIniObject(iIni).Read(group, Keys(keycount))
                        .Add(Chr(0))
                        .Add(Keys(keycount))
                        .Add("=")
                        .Add(sKey)
                    Next
                    Return Mid(.Value, 2)
                End If
            End With
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "GetINISection " & group, ex.Message)
            Return ""
        End Try
    End Function

    '**************************************************************************
    'GET INI file setting
    '**************************************************************************
    Public Function GetIniSetting(ByRef group As String, ByRef Key As String, ByRef default_Renamed As String, ByRef sFile As String) As String
        Dim i, ub As Short

        Try
            i = FindIniFile(sFile, INI_READ)
            ub = UBound(LastIniObject)
            ' The index is checked against the array bounds before reading; an out-of-range index
            ' is logged and gives an empty string instead of the caller's default.
            If i >= 0 And i <= ub Then
                Return LastIniObject(i).Read(group, Key, default_Renamed)
            Else
                hsWritelog(PLUGIN_NAME, "Attempting to read from .ini file " & sFile & ", Index returned is " & i & " and buffer .ini max index is " & ub)
                Return ""
            End If
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "GetIniSetting ", ex.Message)
            Return ""
        End Try
    End Function
    '****************************************************************************
    'SAVE INI file section settings
    '****************************************************************************
    Public Sub SaveINISetting(ByRef group As String, ByRef Key As String, ByRef Value As String, ByRef sFile As String)
        Dim i As Short

        Try
            i = FindIniFile(sFile, INI_WRITE) 'Open in write mode to prevent reload of buffered file
            LastIniObject(i).WriteKey(group, Key, Value)
            ' Marks the slot dirty; the value reaches disk only when FlushIniCache runs.
            LastIniSave(i) = True
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "SaveIniSetting ", ex.Message)
        End Try
    End Sub
    '*************************************************************************************************
    'Return the selected delimited string
    '*************************************************************************************************
    Public Function StringItem(ByRef sString As String, ByRef iPosition As Short, ByRef sDelimiter As String) As String
        Dim sArray() As String
        If sString = "" Then Return ""
        StringItem = ""
        sArray = Split(sString, sDelimiter)
        If UBound(sArray) >= iPosition - 1 Then StringItem = sArray(iPosition - 1)
    End Function

    Public Function FormatCell(p1 As String, ByRef p2 As String, ByRef p3 As String, ByRef p4 As String) As String
        ' Passes the call through to the shared Headers module unchanged.
        Return Headers.XFormatCell(p1, p2, p3, p4)
    End Function

    Public Function CustomHeader(ByRef oRequest As Request, ByRef s1 As String, ByRef s2 As String, ByRef s3 As String, ByRef s4 As String, ByRef s5 As String, ByRef s6 As String, ByRef s7 As String, ByRef s8 As String, ByRef s9 As String, ByRef s10 As String, ByRef s11 As String) As String
        Try
            ' Errors from the header builder are logged and an empty string is returned, so the
            ' page is still produced without the header.
            Return Headers.XCustomHeader(oRequest, s1, s2, s3, s4, s5, s6, s7, s8, s9, s10, s11)
        Catch ex As Exception
            Call hsWritelogEx(PLUGIN_NAME, "CustomHeader: ", ex.Message)
            Return ""
        End Try

    End Function

    Public Function CustomFooter(ByVal sFooterTitle As String) As String
        Return Headers.Xcustomfooter(sFooterTitle)
    End Function

    Public Function TrayPage(ByVal oRequest As Request) As String
        ' The tray page content is built entirely by TCPServerModule from the request.
        Return TCPServerModule.TrayPage(oRequest)
    End Function
End Class
