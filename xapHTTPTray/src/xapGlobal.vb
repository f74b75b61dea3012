' Holds process-wide settings plus the startup, sending and logging routines the application
' shares. InitXap resolves the base folder and executable path, creates the Data and Config
' folders and seeds the ini cache. SendXap queues messages until gXAPReady is set and then sends
' through Headers.oXap. Logging goes to a trace file under the Data folder, and hsWritelog also
' broadcasts each non-debug entry as an xAP message.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices

Module xapGlobal

    Public gPriorDayOfWeek As String = ""

    Public sXapSource As String
    Public sXapTarget As String
    Public sXapUID As String
    Public sXapClass As String

    Public sHead1 As String

    Public gXAPReady As Boolean   'indicates that a config message was received
    ''' <summary>
    ''' Keeps xapQueuedMessage items in insertion order until the first send after gXAPReady, and is
    ''' set to Nothing after that flush.
    ''' </summary>
    Private XapSendCollection As New Collection

    'Set the following Public variables to match your needs
    Public gThisComputer As String
    Public gBroadcastAddress As String   'Change if danger that Interface Address does not include the broadcast address
    Public gInterfaceAddress As String
    Public gAppPath As String
    Public gHomeseerPath As String
    Public gXapUID As String
    Public gPort3639 As Short

    Const HS_DATA = "\Data"
    Const HS_CONFIG = "\Config"
    Public gXAPLoaded As Boolean

    'Initialize Global information including all XAP information (so no call to, e.g. HSPI.vb is necessary to set them Up
    Public Sub InitXap()
        Try
            Dim i As Integer
            Dim LastSeparator As Integer

            'Fill in the required gGlobal variables:
            gThisComputer = GetThisComputerName()
            gHomeseerPath = My.Application.Info.DirectoryPath  'keep original information


            ' When run from a path containing "\VB\", the base folder becomes a fixed Program
            ' Files location on drive D or C, depending on the host name.
            If InStr(1, gHomeseerPath, "\VB\", CompareMethod.Text) > 0 Then
                If UCase(gThisComputer) = "DEVPC1" Then
                    gHomeseerPath = "D:\Program Files\Xap\" & PLUGIN_NAME
                Else
                    gHomeseerPath = "C:\Program Files\Xap\" & PLUGIN_NAME
                End If
            End If



            gAppPath = gHomeseerPath & "\" & My.Application.Info.AssemblyName & ".exe"

            CreateFolders(gHomeseerPath & HS_DATA)
            CreateFolders(gHomeseerPath & HS_CONFIG)


            'change \\server\D\ to D:\
            i = InStr(gAppPath, "\\", CompareMethod.Binary)
            ' "\\server\D\Xap\app.exe" has "\\" at 1, then "\" at 9 and 11, so it becomes "D" &
            ' ":" & "\Xap\app.exe", giving "D:\Xap\app.exe"; only gAppPath changes.
            If i > 0 Then
                i = InStr(i + 2, gAppPath, "\", CompareMethod.Binary)
                If i > 0 Then
                    LastSeparator = InStr(i + 1, gAppPath, "\", CompareMethod.Binary)
                    If LastSeparator > 0 Then
                        gAppPath = Mid(gAppPath, i + 1, LastSeparator - i - 1) & ":" & Mid(gAppPath, LastSeparator)
                    End If
                End If
            End If

            App_Initialize()

        Catch ex As Exception
            hsWritelogFileEx(PLUGIN_NAME, "InitXap", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Seeds a single slot in each ini cache array, with LastIniUbound 0 as its last valid index.
    ''' </summary>
    Private Sub App_Initialize()
        Try
            ReDim LastIniDate(0)
            ReDim LastIniFile(0)
            ReDim LastIniObject(0)
            ReDim LastIniSave(0)
            LastIniDate(0) = CDate("1/1/2000")  'so that any file will be accessed from database the first time
            LastIniFile(0) = "ControlSystemIniFile"
            LastIniSave(0) = False
            LastIniObject(0) = New IniTool
            LastIniUbound = 0

        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "App_Initialize", ex.Message)
        End Try
    End Sub

    Public Function GetThisComputerName() As String
        Return System.Net.Dns.GetHostName()
    End Function

#Region "Send XAP"

    ''' <summary>
    ''' A blank UID falls back to gXapUID. The first call after gXAPReady sends every queued message
    ''' in order and then drops the queue. Errors are logged only to the trace file, so a failing
    ''' send does not re-enter SendXap through hsWritelog.
    ''' </summary>
    Public Sub SendXap(ByRef sTarget As String, ByRef sClass As String, ByRef sSection As String, ByRef sData As String, Optional ByRef sSubaddress As String = "", Optional ByRef sUIDIn As String = "")
        Dim X As xapQueuedMessage
        Dim sUID As String
        Try
            If sUIDIn = "" Then
                sUID = gXapUID
            Else
                sUID = sUIDIn
            End If

            If gXAPReady = True Then
                If XapSendCollection IsNot Nothing Then
                    If XapSendCollection.Count > 0 Then
                        'Transfer all entries and then clean up I need to do this only once
                        For Each X In XapSendCollection
                            With X
                                Headers.oXap.SendXap(.MsgTarget, .MsgClass, .MsgSection, .MsgData, .MsgSubAddress, .MsgUID)
                            End With
                        Next X

                        X = Nothing
                        XapSendCollection = Nothing

                    End If
                End If
                Headers.oXap.SendXap(sTarget, sClass, sSection, sData, sSubaddress, sUID)
            Else
                'need to put this message in the queue for sending when the Config message is received
                X = New xapQueuedMessage
                With X
                    .MsgTarget = sTarget
                    .MsgClass = sClass
                    .MsgSection = sSection
                    .MsgData = sData
                    .MsgUID = sUID
                    .MsgSubAddress = sSubaddress
                End With
                XapSendCollection.Add(X)
            End If

        Catch ex As Exception
            hsWritelogFileEx(PLUGIN_NAME, "SendXap  " & sData, ex.Message)
        End Try

    End Sub
#End Region

#Region "Write under LogType PLUGIN_NAME and select error line here"

    Public Sub hsWritelogEx(ByVal s1 As String, ByVal s2 As String, ByVal s3 As String)
        Dim S As String
        If s3 <> "" Then S = " Line " & Erl() & " " & s3 Else S = ""
        hsWritelog(s1, s2 & S)
    End Sub

    ''' <summary>
    ''' Entries logged under PLUGIN_DEBUG stay in the file. Other entries are also sent as Event.Log
    ''' messages, with Chr(1) between each name and value and Chr(0) between fields.
    ''' </summary>
    Public Sub hsWritelog(ByRef s1 As String, ByRef s2 As String)
        Dim S As String
        ' Err is not cleared here, so the next call to hsWritelogFile appends the same error to
        ' the file entry.
        If Err.Number <> 0 Then
            S = " Line " & Erl() & " " & Err.Description
        Else
            S = ""
        End If
        hsWritelogFile(s1, s2) 'this is the HSPI function, so we avoid overwriting debug traces, which with the VB path would start with "Homeseer VB"
        If s1 <> PLUGIN_DEBUG Then SendXap("", "Homeseer.Event", "Event.Log", "Time" & Chr(1) & Now & Chr(0) & "Type" & Chr(1) & s1 & Chr(0) & "Data" & Chr(1) & s2 & S, "", "")
    End Sub

#End Region

#Region "Write under selected LogType and select error line here"

    Public Sub hsWritelogFileEx(ByRef sName As String, ByRef sName2 As String, ByVal s3 As String)
        ' The Erl value is joined to sName2 with no separator.
        hsWritelogFile(sName, sName2 & Erl() & " " & s3)
    End Sub

    ''' <summary>
    ''' Clearing Err after adding its line and description stops a later call from reporting the
    ''' same error.
    ''' </summary>
    Public Sub hsWritelogFile(ByRef sName As String, Optional ByRef sName2 As String = "")
        Dim S As String
        If Err.Number <> 0 Then
            S = " Line " & Erl() & " " & Err.Description
            Err.Clear()
        Else
            S = ""
        End If
        TraceMessage(Now & " | " & sName & " " & sName2 & " " & S)
    End Sub

#End Region

    Public Declare Ansi Function GetComputerName Lib "kernel32" Alias "GetComputerNameA" (ByVal lpBuffer As String, ByRef nSize As Integer) As Integer

#Region "Logging"


    ''' <summary>
    ''' Runs on every trace write but opens the file once per process, deleting the previous run's
    ''' trace so each run starts a fresh log.
    ''' </summary>
    Public Sub InitMessageFile()

        If tsoTrace Is Nothing Then
            Dim sFile As String
            sFile = gHomeseerPath & HS_DATA
            CreateFolders(sFile)
            sFile = sFile & "\" & PLUGIN_NAME & ".txt"
            If System.IO.File.Exists(sFile) Then System.IO.File.Delete(sFile)

            tsoTrace = New tsoNet(sFile)
        End If
    End Sub

    Public Sub TraceMessage(ByRef sMessage As String, Optional ByRef bShowMessage As Boolean = False, Optional ByRef bDontBlinkIcon As Boolean = False)
        InitMessageFile()
        tsoTrace.Writeline(bShowMessage & " " & Now & " | " & sMessage)

    End Sub

#End Region


#Region "Folder Creation"

    ''' <summary>
    ''' CreateDirectory also creates any missing parent folders.
    ''' </summary>
    Public Sub CreateFolders(ByRef s As String)
        If Not System.IO.Directory.Exists(s) Then System.IO.Directory.CreateDirectory(s)
    End Sub

#End Region


End Module
