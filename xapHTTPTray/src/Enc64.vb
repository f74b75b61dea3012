Module Enc64
    ''' <summary>
    ''' Base64 text to a string.
    ''' </summary>
    Public Function Decode64(ByVal s As String) As String
        Return System.Text.Encoding.ASCII.GetString(Convert.FromBase64String(s))
    End Function
End Module
