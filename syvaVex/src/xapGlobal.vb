''' <summary>
''' Shared xAP settings and install paths for the program, filled in by InitXap, which should run
''' before anything reads them. InitXap gets the computer name from GetThisComputerName, settles the
''' install folder and executable path, and uses CreateFolders to make the Config and Data folders.
''' It then reads the interface and broadcast addresses. Errors in InitXap and CreateFolders are
''' logged and the routine exits.
''' </summary>
Module xapGlobal


    Public sXapSource As String
    Public sXapTarget As String
    Public sXapUID As String
    Public sXapClass As String

    Public sHead1 As String

    Public gXAPReady As Boolean
    Private XapSendCollection As New Collection

    Public gThisComputer As String
    Public gBroadcastAddress As String
    Public gInterfaceAddress As String
    Public gAppPath As String
    Public gHomeseerPath As String
    Public slash As String

    Public gLinux As Boolean

    Public Const q As String = """"


    Public Sub InitXap()
        On Error GoTo L1
        gThisComputer = GetThisComputerName()
        gHomeseerPath = My.Application.Info.DirectoryPath
        ' Running from a path containing "\VB\" (any case) swaps in a fixed install folder chosen
        ' by machine name.
        If InStr(1, gHomeseerPath, "\VB\", CompareMethod.Text) > 0 Then
            If UCase(gThisComputer) = "BRANELOR6" Or UCase(gThisComputer) = "BUILDPC2" Then
                gHomeseerPath = "d:\Program Files\xap\syvaVex"
            ElseIf UCase(gThisComputer) = "BRANELOR5" Then
                gHomeseerPath = "c:\Program Files (x86)\xap\syvaVex"
            Else
                gHomeseerPath = "c:\Program Files\xap\syvaVex"
            End If
        End If
        gAppPath = gHomeseerPath & "\" & My.Application.Info.AssemblyName & ".exe"
        ' CreateFolders never creates the last segment, so the trailing "\x" makes Config and Data
        ' themselves get created.
        CreateFolders(gHomeseerPath & "\Config\x")
        CreateFolders(gHomeseerPath & "\Data\x")

        Dim I1, I2 As Short
        ' A UNC path becomes "share:rest". For example, "\\srv\share\d\a.exe" gives I1=6 and
        ' I2=12, so the result is "share:\d\a.exe".
        I1 = InStr(gAppPath, "\\")
        If I1 > 0 Then
            I1 = InStr(I1 + 2, gAppPath, "\")
            If I1 > 0 Then
                I2 = InStr(I1 + 1, gAppPath, "\")
                If I2 > 0 Then
                    gAppPath = Mid(gAppPath, I1 + 1, I2 - I1 - 1) & ":" & Mid(gAppPath, I2)
                End If
            End If
        End If

        gInterfaceAddress = hs.GetIniSetting("Interface", "InterfaceAddress", "Default", "branelorXap.ini")
        gBroadcastAddress = hs.GetIniSetting("Interface", "BroadcastAddress", "Default", "branelorXap.ini")

L0:
        Exit Sub
' An error skips every remaining step, so later globals may stay empty.
L1:
        hsWritelogFile("syvaVex", "InitXap")
        Resume L0
    End Sub


    Public Function GetThisComputerName() As String

        Dim iSize As Integer
        Dim ret As Integer
        Dim sCompName As String

        ' The Static variable caches the name after the first successful call, so later calls skip
        ' the API.
        Static sName As String

        If Len(sName) > 0 Then
            Return sName
        Else

            'size and initialize the buffer
            iSize = 128
            sCompName = New String(Chr(0), iSize)

            'retrieve the computer name
            ret = GetComputerName(sCompName, iSize)

            If ret < 0 Then
                Return ""
            Else
                'strip the extra characters away
                sName = Left(sCompName, iSize)
                Return sName

            End If

        End If
    End Function

    Declare Function GetComputerName Lib "kernel32" Alias "GetComputerNameA" (ByVal lpBuffer As String, ByRef nSize As Integer) As Integer

    Public Sub hsWritelogFile(ByRef sName As String, Optional ByRef sName2 As String = "")
        hs.WritelogFile(sName, sName2)
    End Sub
    Public Sub hsWritelog(ByRef s1 As String, ByRef s2 As String)
        hs.Writelog(s1, s2)
    End Sub

    Public Sub CreateFolders(ByRef s As String)
        On Error GoTo L4
        Dim a() As String
        Dim i, I2 As Short
        Dim sDrive As String

        ' https://msdn.microsoft.com/en-us/library/aa365247
        ' Universal Naming Convention (UNC)
        ' \\server\sharename\whatever

        I2 = InStr(s, ":")

        If I2 = 0 Then
            I2 = InStr(s, "\\")
            If I2 = 0 Then
                Exit Sub
            Else
                I2 = InStr(I2 + 2, s, "\")
                If I2 = 0 Then
                    Exit Sub
                End If
                I2 = InStr(I2 + 1, s, "\")
                If I2 = 0 Then
                    Exit Sub
                End If
                ' Stepping back one character keeps the slash out of sDrive, so Split yields an
                ' empty first element, as in the drive case.
                I2 -= 1
            End If
        End If

        sDrive = Left(s, I2)

        a = Split(Mid(s, I2 + 1), "\")

        ' Starting at 1 skips the empty element and stopping at UBound-1 skips the last one. For
        ' "c:\P\Config\x" this creates c:\P and then c:\P\Config.
        For i = 1 To UBound(a) - 1
            sDrive = sDrive & "\" & a(i)
            If Not New IO.DirectoryInfo(sDrive).Exists Then
                IO.Directory.CreateDirectory(sDrive)
            End If

        Next
L3:
        Exit Sub
L4:
        ' The log records the folder that was being created when the error happened.
        hsWritelog("syvaVex", " CreateFolders " & sDrive)
        Resume L3

    End Sub

End Module
