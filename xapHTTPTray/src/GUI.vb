' Gives a plugin a system-tray icon with a menu, and a small line-oriented text file wrapper.
' TraySetup takes its on/off icons and menu captions from oCallback in Tray_Load. It reports every
' menu pick, icon double-click and designer menu item back through oCallback.TraySelection as a
' number. It shows state by swapping icons, and ResetIcon restores the on/off icon after balloon
' tips. tsoNet keeps one shared read/write FileStream open from construction until Close, and
' ReadAll opens a second handle on the same file to read it whole. Tray_Load has to run before
' ActivateTray or DeActivateTray, or those set an unassigned icon.
Option Explicit On
Imports System
Imports System.Runtime.InteropServices
Imports System.Net.Sockets
Imports System.Text
Imports System.IO

Public Class TraySetup

    Dim m_off_icon As Icon
    Dim m_on_icon As Icon
    Dim m_blink_icon As Icon

    Const q As String = """"
    Const IE As String = "Iexplore"
    Private sIP As String
    Private sPort As String
    Private iLaunch As Short
    Private sTrayData As String
    Private sZone As String
    Private sNext As String
    Private sError As String
    Private dLastStatusResponse As DateTime
    Private dNotifyShowTime As DateTime
    Private bAcknowledge As Boolean
    Private bStartupFailure As Boolean
    Private bMessageDisplayed As Boolean
    Private bOn As Boolean
    Private bAcknowledgeLocal As Boolean
    Private sAppPath As String = My.Application.Info.DirectoryPath & "\"
    Private Event BalloonTipClicked As EventHandler
    Private Event BalloonTipClosed As EventHandler
    Private mMenu As ContextMenu

    Public Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd As Integer, ByVal lpOperation As String, _
        ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, _
        ByVal nShowCmd As Integer) As Integer

    Public Sub Tray_Load()
        Dim sTemp As String = gHomeseerPath & "\"
        Dim varIcons As Object, is_array As Boolean
        Dim l_name() As String, lp As Short, up As Short

        ' A TrayIcon array supplies the off icon at index 0 and the on icon at index 1; any other
        ' value makes both states use the form's own Icon.
        varIcons = oCallback.GetProperty("TrayIcon")
        is_array = IsArray(varIcons)

        If is_array Then
            m_off_icon = varIcons(0)
            m_on_icon = varIcons(1)
        Else
            m_on_icon = Icon
            m_off_icon = Icon
        End If

        dLastStatusResponse = Now
        bAcknowledge = False
        bAcknowledgeLocal = False
        bStartupFailure = False
        bMessageDisplayed = False

        ' Each TrayList name at index i becomes menu item i, and clicking it sends i+1, so names
        ' {"A","B","C"} report 1, 2 and 3. If TrayList is not an array, mMenu is left as it was,
        ' which on a first call is Nothing and gives the tray no context menu.
        l_name = oCallback.GetProperty("TrayList")
        is_array = IsArray(l_name)

        If is_array Then
            mMenu = New ContextMenu
            ' An empty array has UBound -1 and adds no items; only indexes 0 to 10 have handlers,
            ' so names past the eleventh are skipped.
            For lp = 0 To UBound(l_name)
                Select Case lp
                    Case 0
                        mMenu.MenuItems.Add(lp, New MenuItem(l_name(lp), New EventHandler(AddressOf mLine0_Click)))
                    Case 1
                        mMenu.MenuItems.Add(lp, New MenuItem(l_name(lp), New EventHandler(AddressOf mLine1_Click)))
                    Case 2
                        mMenu.MenuItems.Add(lp, New MenuItem(l_name(lp), New EventHandler(AddressOf mLine2_Click)))
                    Case 3
                        mMenu.MenuItems.Add(lp, New MenuItem(l_name(lp), New EventHandler(AddressOf mLine3_Click)))
                    Case 4
                        mMenu.MenuItems.Add(lp, New MenuItem(l_name(lp), New EventHandler(AddressOf mLine4_Click)))
                    Case 5
                        mMenu.MenuItems.Add(lp, New MenuItem(l_name(lp), New EventHandler(AddressOf mLine5_Click)))
                    Case 6
                        mMenu.MenuItems.Add(lp, New MenuItem(l_name(lp), New EventHandler(AddressOf mLine6_Click)))
                    Case 7
                        mMenu.MenuItems.Add(lp, New MenuItem(l_name(lp), New EventHandler(AddressOf mLine7_Click)))
                    Case 8
                        mMenu.MenuItems.Add(lp, New MenuItem(l_name(lp), New EventHandler(AddressOf mLine8_Click)))
                    Case 9
                        mMenu.MenuItems.Add(lp, New MenuItem(l_name(lp), New EventHandler(AddressOf mLine9_Click)))
                    Case 10
                        mMenu.MenuItems.Add(lp, New MenuItem(l_name(lp), New EventHandler(AddressOf mLine10_Click)))
                End Select
            Next lp
        End If
        NotifyIcon1.ContextMenu = mMenu
    End Sub

    ''' <summary>
    ''' Sets the tooltip and the on icon and forces the icon visible, so it also reshows a tray
    ''' hidden by HideTray.
    ''' </summary>
    Public Sub ActivateTray(ByVal sText As String)
        NotifyIcon1.Text = sText
        NotifyIcon1.Icon = m_on_icon
        NotifyIcon1.Visible = True
    End Sub

    Public Sub DeActivateTray(ByVal sText As String)
        NotifyIcon1.Text = sText
        NotifyIcon1.Icon = m_off_icon
        NotifyIcon1.Visible = True
    End Sub

    Public Sub HideTray()
        NotifyIcon1.Visible = False
    End Sub

	''' <summary>
	''' mLine0 to mLine10 add one to their menu position, which keeps 0 free for the icon
	''' double-click.
	''' </summary>
	Private Sub mLine0_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
		oCallback.TraySelection(1)
	End Sub

	Private Sub mLine1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
		oCallback.TraySelection(2)
	End Sub

	Private Sub mLine2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
		oCallback.TraySelection(3)
	End Sub

	Private Sub mLine3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
		oCallback.TraySelection(4)
	End Sub

	Private Sub mLine4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
		oCallback.TraySelection(5)
	End Sub

	Private Sub mLine5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
		oCallback.TraySelection(6)
	End Sub

	Private Sub mLine6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
		oCallback.TraySelection(7)
	End Sub

	Private Sub mLine7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
		oCallback.TraySelection(8)
	End Sub

	Private Sub mLine8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
		oCallback.TraySelection(9)
	End Sub

	Private Sub mLine9_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
		oCallback.TraySelection(10)
	End Sub

	Private Sub mLine10_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
		oCallback.TraySelection(11)
	End Sub

	Public Function GetEmbeddedIcon(ByVal strName As String) As System.Drawing.Icon
		' strName is in form folder.nameofresource
		Return New System.Drawing.Icon(System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(strName))
	End Function

	Public Function GetListOfEmbeddedResources() As System.Array
		Return System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceNames()
	End Function

	''' <summary>
	''' The designer items send 1, 2 and 3, the same numbers as dynamic items 0 to 2, so oCallback
	''' cannot tell the two menus apart.
	''' </summary>
	Private Sub mnuZoneStatus_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuLine1.Click
		oCallback.TraySelection(1)
	End Sub

	Private Sub mnuGeneralStatus_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuLine2.Click
		oCallback.TraySelection(2)
	End Sub

	Private Sub mnuMessages_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuLine3.Click
		oCallback.TraySelection(3)
	End Sub

	''' <summary>
	''' Toggles whether the form shows by pairing Opacity with Enabled; Opacity is a fraction from 0
	''' to 1, and the form clamps 100 to fully opaque.
	''' </summary>
	Private Sub mnuTraySetup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
		If Me.Enabled Then
			Opacity = 0
			Me.Enabled = False
		Else
			Opacity = 100
			Me.Enabled = True
		End If
	End Sub

	''' <summary>
	''' Exit reports 4, the same number as dynamic menu item 3.
	''' </summary>
	Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click
		oCallback.TraySelection(4)
	End Sub

	Public Sub notifyIcon1_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NotifyIcon1.DoubleClick
		oCallback.TraySelection(0)
	End Sub

	Private Sub NotifyIcon1_BalloonTipClicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles NotifyIcon1.BalloonTipClicked

		' must return control to the Tray display as well as launch external link.
		ResetIcon()
		ShellExecute(0, vbNullString, IE, "http://" & sIP & ":" & gHTTPPort & "/messages", vbNullString, 1)
	End Sub

	Public Sub notifyIcon1_BalloonTipClosed(ByVal sender As Object, ByVal e As System.EventArgs) Handles NotifyIcon1.BalloonTipClosed
		' must return control to the Tray display as well as launch external link.
		If DateDiff("s", dNotifyShowTime, Now) < 19 Then
			' assume the click value = true,
			bAcknowledgeLocal = True
			ResetIcon()
		End If
	End Sub

	''' <summary>
	''' Returns from any temporary icon to the one matching bOn.
	''' </summary>
	Private Sub ResetIcon()
		If bOn Then
			NotifyIcon1.Icon = m_on_icon
		Else
			NotifyIcon1.Icon = m_off_icon
		End If
	End Sub

End Class
''' <summary>
''' Writes and reads the file through separate handles, which works because both are opened with
''' FileShare.ReadWrite.
''' </summary>
Public Class tsoNet
	Dim oFileStream As System.IO.FileStream
	Dim sFile As String

	Public Sub New(ByVal sFileName As String)

		sFile = sFileName
		'Public Constructor
		oFileStream = New System.IO.FileStream(sFile, System.IO.FileMode.OpenOrCreate, System.IO.FileAccess.ReadWrite, System.IO.FileShare.ReadWrite)
	End Sub

	Private Sub Class_Terminate_Renamed()
		'destructor
		Me.Close()
	End Sub
	''' <summary>
	''' Close checks for Nothing, so a finalizer run after an explicit Close does nothing more.
	''' </summary>
	Protected Overrides Sub Finalize()
		Class_Terminate_Renamed()
		MyBase.Finalize()
	End Sub

	Public Sub Clear()
		' Truncates, then rewinds, so the next Writeline starts at byte 0 of an empty file.
		oFileStream.SetLength(0)
		oFileStream.Seek(0, IO.SeekOrigin.Begin)
	End Sub

	Public Sub Close()
		' After Close the field is Nothing, so Writeline and ReadAll need a fresh tsoNet; repeat
		' Close calls just return.
		If oFileStream Is Nothing Then Exit Sub

		If DebugLog Then
			If oFileStream.CanRead Then
				hsWritelog(XapAppModule.PLUGIN_DEBUG, "TSONet Close " & sFile & " ,FileLength=" & oFileStream.Length)
			Else
				hsWritelog(XapAppModule.PLUGIN_DEBUG, "TSONet Close " & sFile & " Cannot be read")
			End If
		End If

		oFileStream.Close()
		oFileStream.Dispose()
		oFileStream = Nothing
	End Sub

	Public Sub Writeline(ByVal s As String)
		Dim uEncode As System.Text.ASCIIEncoding
		Dim arrWriteBuffer As Byte()

		uEncode = New System.Text.ASCIIEncoding()
		' ASCII encoding turns any non-ASCII character into '?'; "ok" becomes four bytes, the two
		' letters plus CR and LF.
		arrWriteBuffer = uEncode.GetBytes(s & vbNewLine)

		Me.oFileStream.Write(arrWriteBuffer, 0, arrWriteBuffer.Length)
		' Flushing each line lets the second handle in ReadAll see the bytes straight away.
		Me.oFileStream.Flush()
	End Sub

	Public Function ReadAll() As String
		Dim sl As String = ""
		Dim arrReadBuffer() As Byte
		Dim uEncode As System.Text.ASCIIEncoding
		Dim lNumOfBytes As Integer
		Dim iPtr As Integer
		Dim iReadLength As Integer
		Dim OpenFileStream As System.IO.FileStream
		Dim iResult As Integer
		Try
			' The buffer is sized from the writing stream's length; an empty file gives a
			' zero-length array, skips the loop and returns "".
			arrReadBuffer = New Byte(Me.oFileStream.Length - 1) {}
			iReadLength = Me.oFileStream.Length
			iPtr = 0
			OpenFileStream = New System.IO.FileStream(sFile, System.IO.FileMode.Open, System.IO.FileAccess.ReadWrite, System.IO.FileShare.ReadWrite)
			' Read may return fewer bytes than asked: for length 10, a first read of 6 moves iPtr
			' to 6 and leaves 4 to read. A 0 result ends the loop early, which leaves the unread
			' buffer tail as zero bytes.
			Do While (iReadLength > 0)
				iResult = OpenFileStream.Read(arrReadBuffer, iPtr, iReadLength)
				If iResult = 0 Then Exit Do
				iPtr += iResult
				iReadLength -= iResult
			Loop
			lNumOfBytes = arrReadBuffer.Length
			uEncode = New System.Text.ASCIIEncoding()
			sl = uEncode.GetString(arrReadBuffer)
			OpenFileStream.Close()
			OpenFileStream = Nothing
		Catch ex As System.IO.FileNotFoundException
			'-- logging of the exception
			hsWritelog(XapAppModule.PLUGIN_NAME, "tsoNet ReadAll " & ex.Message)
		Finally
			' Closes the second handle even when an exception leaves the try block.
			If OpenFileStream IsNot Nothing Then OpenFileStream.Close()
		End Try

		' Only FileNotFoundException is caught, and it is logged and returns ""; other I/O errors
		' reach the caller.
		Return sl
	End Function

End Class
