''' <summary>
''' Builds the message page: the custom header, the whole trace file HTML-encoded inside a pre
''' block, then the footer; with no trace file the block is empty.
''' </summary>
Module MessageASP

    ''' <summary>
    ''' The program's message log (the trace in Data/syvaVex.txt), newest last.
    ''' </summary>
    Public Function MessagePage(ByRef oRequest As xapHTTPTray.Request) As String
        Dim fs As New System.Text.StringBuilder
        Dim sLog As String = gHomeseerPath & slash & "Data" & slash & "syvaVex.txt"

        fs.Append(hs.CustomHeader(oRequest, PageTitle, "", gBackground, "x", gStyleSheet, LocalLinks, "", "", "", "", ""))
        fs.Append("<pre>")
        If IO.File.Exists(sLog) Then
            ' ReadWrite sharing lets the file be opened even while another handle has it open for
            ' writing.
            Using sr As New IO.StreamReader(New IO.FileStream(sLog, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite))
                fs.Append(System.Net.WebUtility.HtmlEncode(sr.ReadToEnd()))
            End Using
        End If
        fs.Append("</pre>")
        fs.Append(hs.CustomFooter(""))
        Return fs.ToString
    End Function

End Module
