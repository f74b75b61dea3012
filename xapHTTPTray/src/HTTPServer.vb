Option Strict Off
Option Explicit On

Imports Scheduler
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Scheduler.clsDeviceEnumeration
Imports Scheduler.Scheduler
Imports System.Security.Principal
Imports System.Web
Imports System.Security.Cryptography

Public Class HTTPServer
    Implements IDisposable

    Private disposed As Boolean = False
    'Implement IDisposable.
    'Do not make this method virtual.
    'A derived class should not be able to override this method.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        'Take yourself off the Finalization queue 
        'to prevent finalization code for this object
        'from executing a second time.
        GC.SuppressFinalize(Me)
    End Sub

    'Dispose(disposing As Boolean) executes in two distinct scenarios.
    'If disposing equals true, the method has been called directly
    'or indirectly by a user's code. Managed and unmanaged resources
    'can be disposed.
    'If disposing equals false, the method has been called by the 
    'runtime from inside the finalizer and you should not reference 
    'other objects. Only unmanaged resources can be disposed.
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        'Check to see if Dispose has already been called.
        If Not Me.disposed Then
            'If disposing equals true, dispose all managed 
            'and unmanaged resources.
            If disposing Then
                'Dispose managed resources.
                If listener IsNot Nothing Then listener.Close()
            End If

            'Release unmanaged resources. If disposing is false, 
            'only the following code is executed.

            ' Note that this is not thread safe.

        End If
        Me.disposed = True
    End Sub
    Private listener As HttpListener

    Public Sub New()
        Dim sPath As String
        Dim x As Short
        Try
            sPath = gHomeseerPath & "\HTML\Cache"
            If System.IO.Directory.Exists(sPath) = False Then
                System.IO.Directory.CreateDirectory(sPath)
            End If
            ClearCache()
            listener = New HttpListener
            listener.Prefixes.Add("http://*:" & gHTTPPort & "/")
            ' If a user name is set then we need only anonymous and basic
            If (gLoginUserName <> "") Then
                listener.AuthenticationSchemeSelectorDelegate = New AuthenticationSchemeSelector(AddressOf AuthenticationSchemeForClient)
            Else
                listener.AuthenticationSchemes = AuthenticationSchemes.Anonymous
            End If
            listener.Start()
            For x = 0 To 49
                Dim Worker As New HttpWorker
                listener.BeginGetContext(AddressOf Worker.Handle, listener)
            Next x
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "HTTP Server New ", ex.Message)
        End Try
    End Sub
    Private Sub ClearCache()
        Dim dic As String 'get the physical path of the directory
        Dim cacheFiles() As String 'an array to hold the file names
        Dim cacheFile As String 'an empty string that will be used as the variable 
        dic = gHomeseerPath & "\HTML\Cache"
        cacheFiles = Directory.GetFiles(dic, "*.*") 'load the cached file names
        If (cacheFiles.Length > 0) Then
            For Each cacheFile In cacheFiles
                Try
                    System.IO.File.Delete(cacheFile)
                Catch ex As Exception
                End Try
            Next

        End If
    End Sub
    Public Shared Function AuthenticationSchemesForClient(ByVal request As HttpListenerRequest) As System.Net.AuthenticationSchemes

        If request Is Nothing Then
            Throw New ArgumentNullException("request")
        End If

        If (xapHTTPTray.gLoginUserName = "") Then
            Return AuthenticationSchemes.Anonymous
        End If
        Dim ext As String
        If (request.Url Is Nothing) Then
            ext = ""
        Else
            ext = LCase(Right(request.Url.LocalPath, 4))
        End If
        If (request.LocalEndPoint.Address.Equals(request.RemoteEndPoint.Address)) Then
            Return AuthenticationSchemes.Anonymous
        End If
        If (ext = "tray") OrElse (ext = "beat") Then
            Return AuthenticationSchemes.Anonymous
        End If
        If (LocalSubnetChecker.CheckIsLocalSubnet(request.LocalEndPoint.Address, request.RemoteEndPoint.Address)) Then
            Return AuthenticationSchemes.Anonymous
        End If
        Return AuthenticationSchemes.Basic
    End Function

    Public Function AuthenticationSchemeForClient(ByVal request As HttpListenerRequest) As System.Net.AuthenticationSchemes
        Return AuthenticationSchemesForClient(request)
    End Function
    Private Sub DisplayWebHeaderCollection(ByVal request As HttpListenerRequest)
        Dim nvc As Collections.Specialized.NameValueCollection = request.Headers
        Dim s As String
        For Each s In nvc.AllKeys()
            Dim [end] As String() = nvc.GetValues(s)
            If [end].Length > 0 Then
                For Each e As String In [end]
                Next e
            End If
        Next s
    End Sub

End Class
