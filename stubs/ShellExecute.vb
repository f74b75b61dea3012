' Stand-in for the Windows shell's ShellExecute (shell32), which cannot be had here: it starts the
' named program, found on PATH, with the parameters given.
Module ShellExecuteStub
    Public Const SW_SHOWNORMAL As Integer = 1

    Public Function ShellExecute(ByVal hwnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer
        System.Diagnostics.Process.Start(lpFile, lpParameters)
        Return 33
    End Function
End Module
