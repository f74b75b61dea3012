Imports System.Drawing.Image
Imports System.IO
Imports System.Security.Permissions
Imports System.Environment
Imports Microsoft.VisualBasic.DateAndTime
Imports System.Diagnostics


Friend Class XapDatabase
    Inherits System.Windows.Forms.Form

    Dim bBusyWithReceivedMessage As Boolean


    ''' <summary>
    ''' Entry point: runs the form's message loop, so the Load handler below performs all startup
    ''' before any timer or tray event is handled.
    ''' </summary>
    <STAThread()> Public Shared Sub Main()
        Application.Run(XapDatabase)
    End Sub

    ''' <summary>
    ''' Startup order matters: hs must exist before the computer name and path are read, those feed
    ''' PLUGIN_XAP_SOURCE and the ini path, and gInitComplete is set only after InitApplication, so
    ''' xAPMessage ignores messages that arrive earlier.
    ''' </summary>
    Public Sub XapDatabase_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        ' Any failure jumps to FormLoadError, which logs and exits, leaving gInitComplete False
        ' and the storage timers not created.
        On Error GoTo FormLoadError

        ' InStr returns 0 when the directory has no backslash, e.g. "/opt/app" gives slash "/" and
        ' gLinux True, while "C:\app" gives "\".
        If InStr(My.Application.Info.DirectoryPath, "\") = 0 Then
            slash = "/"
            gLinux = True
        Else
            slash = "\"
            gLinux = False
        End If

        bBusyWithReceivedMessage = False

        gShutdown = False
        gInitComplete = False

        hs = New xapHTTPTray.Application()

        gThisComputer = hs.GetThisComputer()

        gHomeseerPath = hs.GetAppPath()
        ' The xAP source is the fixed prefix plus this computer's name, so each machine reports
        ' under its own source.
        PLUGIN_XAP_SOURCE = "branelor.Database." & gThisComputer

        ' The old evreRix.ini is copied as the starting settings only when syvaVex.ini is absent,
        ' so an existing file is never overwritten.
        If Not File.Exists(gHomeseerPath & slash & "Config" & slash & "syvaVex.ini") Then
            If File.Exists(gHomeseerPath & slash & "Config" & slash & "evreRix.ini") Then File.Copy(gHomeseerPath & slash & "Config" & slash & "evreRix.ini", gHomeseerPath & slash & "Config" & slash & "syvaVex.ini")
        End If

        ' Double quotes are stripped from the stored UID; "FF.0006:00" is used when the key is
        ' absent.
        gXapUID = Replace(hs.GetIniSetting("DataCollection", "UID", "FF.0006:00", "syvaVex.ini"), Chr(34), "")

        hs.Startup(Me)

        hs.ActivateTray("syvaVex Initializing")

        InitApplication()

        Me.Visible = False

        hs.DeActivateTray("syvaVex")

        gInitComplete = True

        ' Data storage: periodic rows every DataCollectionInterval minutes, HighRate rows every
        ' DataCollectionInterval2 seconds.
        Timer2 = New Timer With {.Interval = CInt(Val(IniValue("DataCollectionInterval", "5")) * 60000), .Enabled = True}
        ' With the defaults, Timer2 ticks every 5 * 60000 = 300000 ms and Timer3 every 15 * 1000 =
        ' 15000 ms.
        Timer3 = New Timer With {.Interval = CInt(Val(IniValue("DataCollectionInterval2", "15")) * 1000), .Enabled = True}

FormLoadExit:
        Exit Sub

FormLoadError:
        ' Error handling resumes at FormLoadExit, so the handler returns normally after logging.
        hsWritelogFile("syvaVex", "Main Load")
        Resume FormLoadExit

    End Sub

    ''' <summary>
    ''' Names are matched case-insensitively by lower-casing both sides; any unknown name returns an
    ''' empty string, and ini-backed values are reread on each call with quotes removed.
    ''' </summary>
    Function GetProperty(ByVal sName As String)
        ' This is used to inform the Xap Tray of sections which
        ' details and the instancing required, and to interrogate
        ' the values that are stored in the .ini file
        Select Case LCase(sName)

            Case LCase("PluginName")
                Return ("syvaVex")

            Case LCase("traylist")
                ' The order here fixes the indexes TraySelection receives: 1 for syvaVex, 2 for
                ' Messages, 3 for Exit.
                Return (New String() {"syvaVex", "Messages", "Exit"})

            Case LCase("xapsource")
                Return ("branelor.Database")

            Case LCase("instance")
                Return ("")

            Case LCase("xapuid")
                Return (Replace(hs.GetIniSetting("DataCollection", "UID", "FF.0006:00", "syvaVex.ini"), Chr(34), ""))

            Case LCase("httpport")
                Return (Replace(hs.GetIniSetting("DataCollection", "HTTPPort", "8011", "syvaVex.ini"), Chr(34), ""))

            Case LCase("headerlinks")
                Return (Replace(hs.GetIniSetting("DataCollection", "HeaderLinks", "syvaVex" & slash & "Links.htm", "syvaVex.ini"), Chr(34), ""))

            Case LCase("debug")
                Return (Replace(hs.GetIniSetting("DataCollection", "DebugLog", "0", "syvaVex.ini"), Chr(34), ""))

            Case LCase("role")
                'This defines how the class will interact with the HS form
                'This can be: Application|Interface
                Return ("Application")

            Case LCase("roleform")
                Return ("xap1wire")

            Case LCase("trayicon")
                ' Dim icons(1) creates two elements, index 0 for the idle icon and index 1 for the
                ' active one.
                Dim icons(1)
                ' Resource names must match the embedded names exactly, including the "syvaVex."
                ' prefix.
                icons(0) = GetEmbeddedIcon("syvaVex.XapDatabase.ico")
                icons(1) = GetEmbeddedIcon("syvaVex.XapDatabaseActive.ico")

                Return (icons)


            Case Else
                Return ("")

        End Select


    End Function

    Private Sub Timer2_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Timer2.Tick
        ' False selects the periodic store driven by the minutes interval.
        Database.StoreData(False)
    End Sub

    Private Sub Timer3_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Timer3.Tick
        ' True selects the HighRate store driven by the seconds interval.
        Database.StoreData(True)
    End Sub

    Public Function GetEmbeddedIcon(ByVal strName As String) As Icon
        Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly
        Return New Icon(asm.GetManifestResourceStream(strName))

    End Function

    Public Function GetListOfEmbeddedResources() As System.Array
        Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Return asm.GetManifestResourceNames()
    End Function

    Public Sub SetInternalValue(ByVal sSection As String, ByVal sKey As String, ByVal sValue As String, ByVal sFile As String)

        ' Only keys in the DataCollection section of syvaVex.ini are written; anything else is
        ' ignored.
        If LCase(sFile) = LCase("syvaVex.ini") And LCase(sSection) = LCase("DataCollection") Then
            SetIniValue(sKey, sValue)
        End If

    End Sub

    Public Sub xAPMessage(ByVal oXapMessage As xapHTTPTray.XapMessage)

        ' Messages received before Load completes are dropped rather than passed to ReadMessage.
        If Not gInitComplete Then Exit Sub

        ReadMessage(oXapMessage)


    End Sub

    ''' <summary>
    ''' Index 0 is an icon double-click; 1 to 3 follow the traylist order returned by GetProperty.
    ''' </summary>
    Sub TraySelection(ByVal iLine As Short)

        Select Case iLine
            Case 0 'double-click on the icon

                ' The page path is joined with slash, so the same code yields "/stat" on Linux and
                ' "\stat" on Windows.
                ShellExecute(0, Nothing, "Iexplore", "http://localhost:" & gHTTPPort & slash & "stat", Nothing, SW_SHOWNORMAL)

            Case 1 'syvaVex
                ShellExecute(0, Nothing, "Iexplore", "http://localhost:" & gHTTPPort & slash & "stat", Nothing, SW_SHOWNORMAL)

            Case 2 'Messages

                ShellExecute(0, Nothing, "Iexplore", "http://localhost:" & gHTTPPort & slash & "mess", Nothing, SW_SHOWNORMAL)


            Case 3
                ' Exit: the tray is hidden and gShutdown set, then the ini cache is flushed while
                ' hs still exists, before End stops the process.
                hs.HideTray()

                gShutdown = True

                hs.FlushIniCache()
                hs = Nothing

                End

        End Select

    End Sub

    ''' <summary>
    ''' The page is chosen by its first five characters, e.g. "\stat?x=1" gives the status page;
    ''' "\help" and any unmatched path return an empty string.
    ''' </summary>
    Public Function SendPage(ByVal oRequest As xapHTTPTray.Request, ByRef sPage As String) As String

        Dim spages As String = ""
        Select Case Microsoft.VisualBasic.Left(sPage, 5)
            Case "\stat"
                spages = xapASP.StatusPage(oRequest)
            Case "\tray"
                spages = hs.TrayPage(oRequest)
            Case "\mess"
                spages = MessageASP.MessagePage(oRequest)
            Case "\help"
        End Select

        Return spages

    End Function

End Class
