' Stand-in for System.Web's MIME multipart reader (internal to System.Web, so it cannot be named
' from here). SMTP.DoIt builds one from the stream of a MIME mail on QUIT; only that constructor
' is called.
Public Class HttpMultipart
    Private ReadOnly oData As IO.Stream
    Private ReadOnly sBoundary As String
    Private ReadOnly oEncoding As Text.Encoding

    Public Sub New(ByVal data As IO.Stream, ByVal boundary As String, ByVal encoding As Text.Encoding)
        oData = data
        sBoundary = boundary
        oEncoding = encoding
    End Sub
End Class
