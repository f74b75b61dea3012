Option Strict Off
Option Explicit On 

Imports Scheduler
Imports System.IO
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading
Imports Scheduler.clsDeviceEnumeration
Imports Scheduler.Scheduler
Imports System.Security.Principal
Imports System.Web
Imports System.Security.Cryptography

Module Headers

    ''' <summary>
    ''' Doubled inside a string literal this yields a single double-quote character; slash holds one
    ''' backslash.
    ''' </summary>
    Public Const q As String = """" ' qoute
    Public Const slash As String = "\" ' single backward slash

    Public gSunrise As String ' Set in XPage
    Public gSunset As String ' Set in XPage
    Public WithEvents ListenErrorTimer As System.Timers.Timer
    ''' <summary>
    ''' Module-wide request; the header functions below take their own oRequest parameter, which
    ''' shadows this field inside them.
    ''' </summary>
    Public oRequest As Request ' to be used as a global
    Public gLoginUserName As String
    Public gLoginPassword As String
    Private Const FontFace As String = "Verdana, Arial, sans-serif" '// Font face for the "readme file."  Multiple font names can be entered, delimited by commas.  The Browser will try to find a match on the client computer.
    Private Const FontSize As String = "2" '// Font size for the "readme file."
    Private Const UseStyleSheet As String = "No" '// Look for Stylesheet information Yes/No
    Private Const BodyBackGround As String = "#000000" '// Back Ground Color for <body>
    Private Const BodyFontColor As String = "#FFFFFF" '// Font color for text on the <body> element
    Private Const BodyMargin As Short = 0 '// Margin for the <body> element in the output display
    Private Const BodyOnLoad As String = ""
    Private Const LogoBarBackGround As String = "#63639C" '// Background color for the Logo Bar across the top
    Private Const LogoBarColor As String = "#000000" '// Font color for the Logo Bar
    Private Const LinkNormalColor As String = "#FFFFCC" '// Normal Link Color
    Private Const LinkVisitedColor As String = "#FFFFCC" '// Visited link Color
    Private Const LinkActiveColor As String = "#FFFFCC" '// Active Link Color
    Private Const LinkFontStyle As String = "Bold" '// bold
    Private Const LinkFontFace As String = ""
    Private Const LinkFontSize As String = ""
    Private Const TableCellPadding As String = "2" '// Table Cell Padding
    Private Const TableCellSpacing As String = "2" '// Table Cell Spacing
    Private Const TableAlignment As String = "Center" '// Alignment Center Left Right
    Private Const TableWidth As String = "98%" '// Table Width in percent
    Private Const TableColBackGround As String = "#31639C" '// Column Header BackGround
    Private Const TableColFontColor As String = "#FFFFFF" '// Column Header Font Color
    Private Const TableColFontFace As String = "Verdana, Arial, sans-serif" '// Column Header Font Face
    Private Const TableColFontSize As String = "2" '// Column Header Font Size
    Private Const TableColFontStyle As String = "Bold" '// Column Header Font Style
    Private Const TableHdrBackGround As String = "#63639C" '// Table Header BackGround
    Private Const TableHdrFontColor As String = "#FFFFFF" '// Table Header Font Color
    Private Const TableHdrFontFace As String = "Verdana, Arial, sans-serif" '// Table Header Font Face
    Private Const TableHdrFontSize As String = "2" '// Table Header Font Size
    Private Const TableHdrFontStyle As String = "Bold" '// Table Header Font Style
    Private Const TableCCBackGround As String = "#000000" '// Table Cell Colored background
    Private Const TableCCFontColor As String = "#FFFFFF" '// Table Cell Colored Font Color
    Private Const TableCCFontFace As String = "Verdana, Arial, sans-serif" '// Table Cell Colored Font Face
    Private Const TableCCFontSize As String = "2" '// Table Cell Colored Font Size
    Private Const TableCCFontStyle As String = "" '// Table Cell Colored Font Style
    Private Const TableROBackGround As String = "#C0C0C0" '// Read Only Colored background
    Private Const TableROFontColor As String = "#000000" '// Read Only Colored Font Color
    Private Const TableROFontFace As String = "Verdana, Arial, sans-serif" '// Read Only Colored Font Face
    Private Const TableROFontSize As String = "2" '// Read Only Colored Font Size
    Private Const TableROFontStyle As String = "" '// Read Only Font Style
    Private Const TableREBackGround As String = "#949494" '// Read Only Editable background
    Private Const TableREFontColor As String = "#000000" '// Read Only Editable Font Color
    Private Const TableREFontFace As String = "Verdana, Arial, sans-serif" '// Read Only EditableFont Face
    Private Const TableREFontSize As String = "2" '// Read Only Editable Font Size
    Private Const TableREFontStyle As String = "" '// Read Only Editable Font Style
    Private Const PageTitleFontColor As String = "#FFFFFF" '// Page Title Font Color
    Private Const PageTitleFontFace As String = "Verdana, Arial, sans-serif" '// Page Title Font Face
    Private Const PageTitleFontSize As String = "4" '// Page Title Font Size
    Private Const PageTitleFontStyle As String = "Bold" '// Page Title Font Style
    Private Const HorzRuleColor As String = "#FFFFCE" '// Horizontal Rule Color
    Private Const ShowLinkBar As String = "Both" '// Top or Left, Both, None
    ''' <summary>
    ''' Assigned by XCustomHeader on every call, which stores the footer-row style chosen there
    ''' ("OldStyle") so later code can read it.
    ''' </summary>
    Dim strShowFooterLinks As String
    Dim ShowFooterMenuRow As String
    Dim ShowFooterMenuRowPage As String
    Dim intUseINIFilesForSettings As Short
    ''' <summary>
    ''' Sunrise and Sunset are refreshed from gSunrise and gSunset each time XCustomHeader runs, so
    ''' the logo bar always shows the latest values set elsewhere.
    ''' </summary>
    Dim Sunrise As String
    Dim Sunset As String
    Dim intSecure As Short
    Dim strCurrentUser As String
    Dim intPageLevel As Short
    Dim SYSDSN As String
    Dim ROWSTYLE As String
    Dim USESECURITY As String
    Dim LINKFILEEXT As String
    Dim DBTYPE As String
    Dim HSIP As String
    Dim EXTHSIP As String
    Dim FOOTERLINKRULE As String
    Dim USESLIDEINMENU As String
    Dim AUDREYROWSTYLE As String
    Dim USESOUND As Boolean
    Dim TOUCHSCREENIPS
    Dim DBNAME As String '// MSAccess database name
    Dim DBUSERNAME As String '// MSAccess database user ID
    Dim DBPASSWORD As String '// MSAccess database password
    Dim DBSERVERIP As String '// IP address for SQL servers
    Dim AudreyIPs As String
    Public gHTTPPort As String
    Public gSMTPPort As String
    Public gShutdown As Boolean
    Public oTray As TraySetup
    Public oXap As xAP2
    ''' <summary>
    ''' Declared without a type, so with Option Strict Off calls such as GetProperty are resolved
    ''' late, at run time.
    ''' </summary>
    Public oCallback
    Public oSMTPServer As Listen
    Public oHTTPServer As HTTPServer
    Public tsoTrace As tsoNet
    Public hs As Application
    Public gHeaderLinks As String
    Public DebugLog As Boolean
    Public gOnConnectResponse As Boolean

    ''' <summary>
    ''' Rnd returns a value in [0,1), so scaling by the span plus one and adding the low bound gives
    ''' an integer from intLowNum to intHighNum inclusive; for high 6 and low 1, 6*Rnd+1 lies in
    ''' [1,7) and Int gives 1 through 6.
    ''' </summary>
    Public Function RandomNumber(ByRef intHighNum As Short, ByRef intLowNum As Short) As Short
        ' Reseeds from the system timer on every call, so two calls made within the same timer
        ' tick can return the same number.
        Randomize()
        RandomNumber = Int(((intHighNum - intLowNum) + 1) * Rnd() + intLowNum)
    End Function

    ''' <summary>
    ''' Builds one table cell whose class is strFormatType, adding colspan and align attributes only
    ''' when those strings are non-empty; for ("Hi","cell","2","") the result is &lt;td class="cell"
    ''' colspan="2" &gt;Hi&lt;/td&gt; followed by CRLF.
    ''' </summary>
    Public Function XFormatCell(ByVal strTextString As String, ByRef strFormatType As String, ByRef strColSpan As String, ByRef strAlign As String) As String
        Try
            Dim Result As New FastString
            Dim x As New FastString
            x.Add("class=""")
            x.Add(strFormatType)
            x.Add(""" ")
            If (strColSpan <> "") Then
                x.Add("colspan=""")
                x.Add(strColSpan)
                x.Add(""" ")
            End If
            If (strAlign <> "") Then
                x.Add("align=""")
                x.Add(strAlign)
                x.Add(""" ")
            End If
            ' Result is freshly created, so Reset only guarantees an empty buffer before the cell
            ' markup is assembled.
            Result.Reset()
            Result.Add("<td ")
            Result.Add(x.Value)
            Result.Add(">")
            Result.Add(strTextString)
            Result.Add("</td>")
            Result.Add(vbCrLf)
            XFormatCell = Result.Value
            Result = Nothing
            x = Nothing
        Catch ex As Exception
            ' Any failure is logged and turns into an empty cell string, so callers concatenating
            ' cells never see an exception.
            hsWritelogEx(PLUGIN_NAME, " FormatCell: ", ex.Message)
            XFormatCell = ""
        End Try
    End Function

    ''' <summary>
    ''' Assembles the page prologue (html/head, title, stylesheet link, no-cache and optional
    ''' refresh meta tags, extra head markup, the body tag, an optional title and logo-bar table,
    ''' then the configured header links) and returns it as one string; Xcustomfooter closes the
    ''' body and html tags it opens.
    ''' </summary>
    Public Function XCustomHeader(ByRef oRequest As Request, ByRef s1 As String, ByRef s2 As String, ByRef s3 As String, ByRef s4 As String, ByRef s5 As String, ByRef s6 As String, ByRef s7 As String, ByRef s8 As String, ByRef s9 As String, ByRef s10 As String, ByRef s11 As String) As String

        ' 1  Page Title
        ' 2  Body attributes
        ' 3  Body Background Color
        ' 4  Body Background Image (empty also writes the html and head tags, x - no image)
        ' 5  Style Sheet
        ' 6  Links added below the header
        ' 7  Refresh
        ' 8  Header
        ' 9  Logo Bar (NO_LOGO hides it)
        Try
            Dim bOldStyle As Boolean
            Dim numcells As Short
            Dim FastMenuOnRight As String
            Dim strTitlePrefix As String
            Dim strBodyImage As String
            Dim strStyle As String
            Dim strBodyBackgroundColor As String
            Dim strBodyOnload As String
            Dim strBodyTemp As String
            Dim strHeader As String
            Dim strBodyReturn As String
            Dim strBodyOnFinish As String
            Dim strLogoBarText As String
            Dim strPageTitle As String
            Dim strRefresh As String
            Dim strShowFooterMenuRow As String

            ' strTitlePrefix and strBodyReturn stay empty throughout, so the title starts with
            ' three spaces and the body tag is always built from strBodyTemp or strBodyOnload.
            strTitlePrefix = ""
            strBodyTemp = ""
            strBodyReturn = ""
            bOldStyle = False
            strPageTitle = s1
            strShowFooterMenuRow = "OldStyle"
            strRefresh = s7
            strHeader = s8
            strLogoBarText = s9
            strBodyOnload = s2
            strBodyBackgroundColor = s3
            strStyle = s4
            strBodyImage = s5
            strBodyOnFinish = s6

            ' These module-level settings are overwritten on every call; USESLIDEINMENU is only
            ' filled from UseStyleSheet ("No") while it is still empty.
            USESECURITY = "None"

            FastMenuOnRight = ""

            ' An empty refresh becomes "0", which fails the test at the refresh meta tag below, so
            ' no refresh tag is written.
            If (strRefresh = "") Then strRefresh = "0"
            If (FastMenuOnRight = "") Then FastMenuOnRight = "0"
            If (USESLIDEINMENU = "") Then USESLIDEINMENU = UseStyleSheet

            Sunrise = gSunrise
            Sunset = gSunset
            Dim s As New FastString
            ' html and head are opened only when no background image (s4) is given, so a caller
            ' passing an image is expected to have written those tags already.
            If (strStyle = "") Then s.Add("<html><head>")
            If (strPageTitle <> "") Then
                s.Add("<title>")
                s.Add(strTitlePrefix)
                s.Add("   ")
                ' The title element gets the text with tags and nbsp entities removed, while the
                ' page-title row further down shows strPageTitle with its markup intact.
                s.Add(StripHTML(strPageTitle))
                s.Add("</title>")
            End If
            ' With no stylesheet supplied the plugin's default styleNoBody.css is linked; the href
            ' is made root-relative by the leading slash.
            If (strBodyImage = "") Then strBodyImage = PLUGIN_NAME & "/styleNoBody.css"
            s.Add("<link rel=""stylesheet"" type=""text/css"" href=""/")
            s.Add(strBodyImage)
            s.Add(""">")
            s.Add("<meta HTTP-EQUIV=""EXPIRES"" CONTENT=""0"">")
            s.Add("<meta HTTP-EQUIV=""Pragma"" CONTENT=""no-cache"">")
            ' The first operand compares strings, so "0" and "1" give no tag while "30" or "10"
            ' do, and IsNumeric then rules out text such as "abc".
            If ((strRefresh > "1") And IsNumeric(strRefresh)) Then
                s.Add("<meta HTTP-EQUIV=""refresh"" CONTENT=""")
                s.Add(strRefresh)
                s.Add(""">")
            End If
            If (strHeader <> "") Then
                s.Add(strHeader)
            End If
            s.Add("</head>")
            s.Add(vbCrLf)
            If (strBodyReturn = "") Then
                strBodyTemp = strBodyOnload
                ' And binds tighter than Or, so the style attribute opens when a colour is given,
                ' or when s4 is non-empty and not "x"; for s3="#000" and s4="" the attributes
                ' become s2 & ` style=" background-color: #000; "`.
                If ((strBodyBackgroundColor <> "") Or (strStyle <> "") And (strStyle <> "x")) Then strBodyTemp = strBodyTemp & " style=""" ' x - Nothing will be output
                If (strBodyBackgroundColor <> "") Then strBodyTemp = strBodyTemp & " background-color: " & strBodyBackgroundColor & "; "
                If ((strStyle <> "") And (strStyle <> "x")) Then strBodyTemp = strBodyTemp & " background-image: url(" & strStyle & ");" ' x - Nothing will be output
                ' Uses the same test as the opening line, so the closing quote is added exactly
                ' when the attribute was opened and the markup stays balanced.
                If ((strBodyBackgroundColor <> "") Or (strStyle <> "") And (strStyle <> "x")) Then strBodyTemp = strBodyTemp & """" ' x - Nothing will be output
            End If
            If (strBodyReturn <> "") Then
                s.Add("<body ")
                s.Add(strBodyReturn)
                s.Add(">")
            Else
                ' Falls back to the bare onload attributes, then to a plain body tag, when no
                ' style text was produced.
                If (strBodyTemp <> "") Then
                    s.Add("<body ")
                    s.Add(strBodyTemp)
                    s.Add(">")
                Else
                    If (strBodyOnload <> "") Then
                        s.Add("<body ")
                        s.Add(strBodyOnload)
                        s.Add(">")
                    Else
                        s.Add("<body>")
                    End If
                End If
            End If
            s.Add(vbCrLf)

            Dim LinkBar As New FastString
            Dim LocalPageTitle As String

            LocalPageTitle = ""

            ' FastMenuOnRight is forced to "0" above, so the page title is always used unless the
            ' caller passed "n/a" to suppress it.
            If (FastMenuOnRight = "0") Then
                If (strPageTitle <> "n/a") Then LocalPageTitle = strPageTitle
            End If

            ' The test is case-insensitive; when the logo bar is suppressed LinkBar stays empty,
            ' which also suppresses the title table below.
            If (UCase(strLogoBarText) = "NO_LOGO") Then
            Else
                LinkBar.Add("<tr class=""logobar"">")
                ' numcells counts the logo-bar cells (six once all are added) and becomes the
                ' colspan of the title row, so the title spans the whole bar.
                numcells = 0
                LinkBar.Add("<td><img height=""25"" src=""/")
                LinkBar.Add(PLUGIN_NAME)
                LinkBar.Add("/clock.gif"" alt=""The time is ")
                LinkBar.Add(Now)
                LinkBar.Add(""" align=""absmiddle"" border=""0""></td>")
                numcells = numcells + 1
                LinkBar.Add("<td>")
                LinkBar.Add(Today)
                LinkBar.Add("</td>")
                numcells = numcells + 1
                LinkBar.Add("<td>")
                LinkBar.Add(TimeOfDay)
                LinkBar.Add("</td>")
                numcells = numcells + 1
                LinkBar.Add("<td nowrap><img src=""/")
                LinkBar.Add(PLUGIN_NAME)
                LinkBar.Add("/sunrise.gif"" height=""25"" alt=""Sunrise is at ")
                LinkBar.Add(Sunrise)
                LinkBar.Add("."" align=""absmiddle"" border=""0""> <b>Sunrise:</b> ")
                LinkBar.Add(Sunrise)
                LinkBar.Add("</td>")
                numcells = numcells + 1
                LinkBar.Add("<td nowrap><img src=""/")
                LinkBar.Add(PLUGIN_NAME)
                LinkBar.Add("/sunset.gif"" height=""25"" alt=""Sunset is at ")
                LinkBar.Add(Sunset)
                LinkBar.Add("."" align=""absmiddle"" border=""0""> <b>Sunset:</b> ")
                LinkBar.Add(Sunset)
                numcells = numcells + 1
                LinkBar.Add("</td>")

                LinkBar.Add("<td align=""right"" colspan=""1"">")
                Dim imageurl As String
                Dim urllink As String
                imageurl = PLUGIN_NAME & "/cydaRio"
                urllink = "<a href=""/status"" target=""_top""><img alt=""Link to Status""  width=""133"" height=""25"" src=""/"
                LinkBar.Add(urllink)
                LinkBar.Add(imageurl)
                LinkBar.Add(".jpg"" border=""0""></a>")
                LinkBar.Add("</td></tr>")
                numcells = numcells + 1
            End If
            ' The title table is written only when there is both a title to show and a logo bar,
            ' since the title row and the bar share one table.
            If ((LocalPageTitle <> "") And (LinkBar.Value <> "")) Then
                s.Add("<table border=""0"" cellpadding=""0"" cellspacing=""0"" width=""100%"" summary=""Logo Bar"">")
                s.Add("<tr><td colspan=""")
                s.Add(numcells)
                s.Add(""" class=""pagetitle"">")
                s.Add(strPageTitle)
                s.Add("</td></tr>")
                s.Add(LinkBar.Value)
                s.Add("</table>")
            End If

            strShowFooterLinks = strShowFooterMenuRow

            ' The caller's extra links (s6) are handed to AddHeaderLinks, which appends them after
            ' the configured header-links file.
            s.Add(AddHeaderLinks(oRequest, strBodyOnFinish))

            XCustomHeader = s.Value
        Catch ex As Exception
            ' On any exception the whole header is dropped and an empty string is returned after
            ' logging.
            hsWritelogEx(PLUGIN_NAME, "XCustomHeader: ", ex.Message)
            XCustomHeader = ""
        End Try

    End Function
    ''' <summary>
    ''' Reads the file named by the HeaderLinks property, appends strLocalLinks, and rewrites
    ''' root-relative attribute values to absolute addresses built from the request's host and port.
    ''' </summary>
    Public Function AddHeaderLinks(ByRef oRequest As Request, ByVal strLocalLinks As String) As String
        Try
            Dim strFullPathToCustomFile As String
            Dim strFileContents As String
            Dim ServerInfo(1) As String
            Dim position As Integer
            Dim hsPos As Integer

            strFullPathToCustomFile = ""
            strFileContents = oCallback.GetProperty("HeaderLinks")
            ' A value with no drive colon and no UNC prefix is treated as relative: its file name
            ' is placed in the parent folder of gHomeseerPath, and if that file is missing, under
            ' gHomeseerPath\HTML\ using the value as given; for gHomeseerPath "D:\HS" and
            ' "links\menu.htm" it tries "D:\menu.htm" and then "D:\HS\HTML\links\menu.htm".
            If (InStr(strFileContents, ":") = 0) And (InStr(strFileContents, "\\") = 0) Then
                position = InStrRev(gHomeseerPath, "\")
                hsPos = InStrRev(strFileContents, "\")
                strFullPathToCustomFile = Left(gHomeseerPath, position) & Mid(strFileContents, hsPos + 1)
                If (IO.File.Exists(strFullPathToCustomFile) = False) Then
                    strFullPathToCustomFile = gHomeseerPath & "\HTML\" & strFileContents
                End If
            Else
                strFullPathToCustomFile = strFileContents
            End If
            ' FileContents returns an empty string for a missing file or a directory, so an unset
            ' property yields only the local links, or nothing at all.
            strFileContents = FileContents(strFullPathToCustomFile)
            ' The local links go after a line break so they appear below the file's links.
            If (strLocalLinks <> "") Then strFileContents = strFileContents & "<br>" & strLocalLinks
            If (strFileContents = "") Then
                AddHeaderLinks = ""
                Exit Function
            End If
            ServerInfo = GetServerIP(oRequest)
            If ServerInfo(0) <> "" Then
                strFileContents = Replace(strFileContents, "=""/", "=""http://" & ServerInfo(0) & ":" & ServerInfo(1) & "/")
            End If
            AddHeaderLinks = strFileContents
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "AddHeaderLinks", ex.Message)
            AddHeaderLinks = ""
        End Try
    End Function
    ''' <summary>
    ''' Returns a two-element array of host and port taken from the Host header, or from the Referer
    ''' when Host is empty; the port defaults to "80".
    ''' </summary>
    Public Function GetServerIP(ByRef oRequest As Request) As String()
        Dim s As String = ""
        Dim ServerInfo(1) As String
        Try
            Dim position As Integer
            s = oRequest("Host")
            If (s = "") Then s = oRequest("Referer")
            ' A Referer is a whole address: keep its host and port only.
            If InStr(s, "//") > 0 Then s = Split(Mid(s, InStr(s, "//") + 2), "/")(0)
            ServerInfo(0) = Trim(s)
            ServerInfo(1) = "80"
            If (s <> "") Then
                ' Splits at the first colon, so "myhost:8080" gives {"myhost","8080"} and "myhost"
                ' gives {"myhost","80"}.
                position = InStr(s, ":")
                If (position > 0) Then
                    ServerInfo(0) = Trim(Left(s, position - 1))
                    ServerInfo(1) = Trim(Mid(s, position + 1))
                End If
            End If
            GetServerIP = ServerInfo
        Catch ex As Exception
            ' Carriage returns and line feeds in the logged value are replaced by | and ~ so the
            ' entry stays on one log line; the caller then receives an empty array.
            hsWritelogEx(PLUGIN_NAME, "GetServerIP " & Replace(Replace(s, vbCr, "|"), vbLf, "~"), ex.Message)
            GetServerIP = New String() {}
        End Try
    End Function
    ''' <summary>
    ''' Returns the whole text of a file, or an empty string when it does not exist or cannot be
    ''' read.
    ''' </summary>
    Public Function FileContents(ByRef strFilePath As String) As String
        Dim fsMyPage As FileStream
        Dim MyReader As StreamReader
        Dim strReturn As String
        Try
            If (System.IO.File.Exists(strFilePath)) Then
                ' FileShare.ReadWrite lets the file be read even while another process has it open
                ' for writing.
                fsMyPage = New FileStream(strFilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Using (fsMyPage)
                    MyReader = New StreamReader(fsMyPage)
                    Using (MyReader)
                        strReturn = MyReader.ReadToEnd
                        MyReader.Close()
                    End Using
                    fsMyPage.Close()
                End Using
            Else
                strReturn = ""
            End If
            FileContents = strReturn
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "FileContents: ", ex.Message)
            FileContents = ""
        End Try

    End Function
    ''' <summary>
    ''' Closes the page begun by XCustomHeader, optionally placing centred text just before the
    ''' closing body tag.
    ''' </summary>
    Public Function Xcustomfooter(ByVal strPageTitle As String) As String
        Try
            Dim Result As New FastString
            If (strPageTitle <> "") Then
                Result.Add("<center>")
                Result.Add(strPageTitle)
                Result.Add("</center>")
            End If
            Result.Add("</body></html>")
            Result.Add(vbCrLf)
            Xcustomfooter = Result.Value
            Result = Nothing
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "XCustomFooter: ", ex.Message)
            Xcustomfooter = ""

        End Try
    End Function
    ''' <summary>
    ''' Removes non-breaking-space entities and then every complete &lt;...&gt; tag, leaving only
    ''' text; for "&lt;b&gt;Hi&lt;/b&gt; there" the loop yields "Hi&lt;/b&gt; there" and then "Hi
    ''' there".
    ''' </summary>
    Public Function StripHTML(ByRef strText As String) As String
        Try
            Dim endTag As Short
            Dim startTag As Short
            Dim temp As String
            ' Case-insensitive replaces; the form with the semicolon is removed first so its ";"
            ' is not left behind by the shorter form.
            temp = Replace(Replace(strText, "&nbsp;", "", 1, -1, CompareMethod.Text), "&nbsp", "", 1, -1, CompareMethod.Text)
            Do
                ' Each pass removes only the first complete tag, so the loop ends when no "<"
                ' remains or the first "<" has no later ">", leaving an unclosed fragment in
                ' place.
                startTag = InStr(1, temp, "<")
                If (startTag > 0) Then
                    endTag = InStr(startTag + 1, temp, ">")
                    If (endTag > 0) Then
                        ' A tag at the start or end is cut with a single Left or Mid, avoiding a
                        ' Mid past the end of the string.
                        If (startTag = 1) Then
                            temp = Mid(temp, endTag + 1)
                        Else
                            If (endTag < Len(temp)) Then
                                temp = Left(temp, startTag - 1) & Mid(temp, endTag + 1)
                            Else
                                temp = Left(temp, startTag - 1)
                            End If
                        End If
                    Else
                        Exit Do
                    End If
                Else
                    Exit Do
                End If
            Loop
            StripHTML = temp
        Catch ex As Exception
            ' Positions are Short, so text longer than 32767 characters that still has a tag past
            ' that point overflows, and the catch returns an empty string.
            hsWritelogEx(PLUGIN_NAME, "StripHTML Error: ", ex.Message)
            StripHTML = ""
        End Try
    End Function
End Module
