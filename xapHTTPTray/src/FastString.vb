''' <summary>
''' Builds a string from many pieces without copying it on each append.
''' </summary>
Public Class FastString
    Private sb As New System.Text.StringBuilder

    Public Sub Add(ByVal s As String)
        sb.Append(s)
    End Sub

    Public ReadOnly Property Value() As String
        Get
            Return sb.ToString()
        End Get
    End Property

    Public Sub Reset()
        sb.Length = 0
    End Sub
End Class
