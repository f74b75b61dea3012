''' <summary>
''' Renders the xAP data status page as one HTML string and applies the settings posted back from
''' it. StatusPage calls xAP_ASP, which first passes any posted form (marked by a non-empty
''' clientinput field) to ClientRequest, then reads the saved sort keys and lets FormatScreen append
''' the whole page to the shared builder fsg. FormatScreen fills SegmentDictionary with the distinct
''' address segments for the filter pulldowns and loads the twelve segment filters into sFilter. It
''' then copies each matching report into a DataTable through FillSortRecord and renders the rows
''' through a sorted DataView. That view stays in oDataView after the response, so on the next post
''' ClientRequest walks the same rows and matches each checkbox name back to its report by the row's
''' Index, writing settings to the ini files that the page builders read on the next render.
''' </summary>
Module xapASP

    ''' <summary>
    ''' Twelve case-insensitive sorted sets (values unused) of the distinct address segments seen.
    ''' Slots 0 to 5 hold the parts of Source with the first Subaddress part appended; slots 6 to 11
    ''' hold Subaddress parts 2 to 7. They are rebuilt on each render and read by FilterPulldown.
    ''' </summary>
    Private SegmentDictionary(11) As SortedDictionary(Of String, String)
    ''' <summary>
    ''' Values of ini keys SegmentFilter1 to SegmentFilter12 at indexes 0 to 11, in the same slot
    ''' order as SegmentDictionary; an empty entry means no filter for that slot.
    ''' </summary>
    Private sFilter(11) As String


    Private dStartDate As Date
    Private iZoneStop As Short
    Private sSort As String
    Private pSort As String
    Private sDirection As String
    Private dToday As Date
    Private dYesterday As Date
    Private arrEvent
    Private oDS As DataSet
    Private oRS As DataTable
    ''' <summary>
    ''' Kept after the page is built: ClientRequest walks this view on the next post to read each
    ''' row's checkboxes, and skips all per-row and settings updates while it is still Nothing.
    ''' </summary>
    Private oDataView As DataView
    Private oSortedRow As DataRowView
    ''' <summary>
    ''' Page builder shared by xAP_ASP and FormatScreen; it exists only between xAP_ASP's New and
    ''' its reset to Nothing.
    ''' </summary>
    Private fsg As System.Text.StringBuilder

    ''' <summary>
    ''' Public entry for the page; if an error reaches this handler it is logged and the result is
    ''' left as Nothing.
    ''' </summary>
    Public Function StatusPage(ByRef oRequest As xapHTTPTray.Request) As String
        On Error GoTo L1

        StatusPage = xAP_ASP(oRequest)

L0:     Exit Function
L1:     hsWritelog("syvaVex", "StatusPage")
        Resume L0

    End Function

    ''' <summary>
    ''' Order matters here: ClientRequest runs before the sort keys are read, so a sort click it
    ''' saves is already in effect for the page returned in the same response, as are new segment
    ''' filters, which FormatScreen reads later.
    ''' </summary>
    Private Function xAP_ASP(ByRef oRequest As xapHTTPTray.Request) As String
        On Error GoTo L1

        If Not (oRequest.Form("clientinput") = "") Then ClientRequest(oRequest)

        fsg = New System.Text.StringBuilder()

        ' The sort settings are stored wrapped in double quotes by ClientRequest, so the quotes
        ' are stripped on the way in; a missing key gives an empty string, meaning no sort key or
        ' ascending order.
        sDirection = Replace(hs.GetIniSetting("DataCollection", "XAPSortDirection", "", "syvaVex.ini"), Chr(34), "")
        sSort = Replace(hs.GetIniSetting("DataCollection", "XAPSortKey", "", "syvaVex.ini"), Chr(34), "")
        pSort = Replace(hs.GetIniSetting("DataCollection", "PriorSortKey", "", "syvaVex.ini"), Chr(34), "")

        FormatScreen(oRequest)

        xAP_ASP = fsg.ToString
        fsg = Nothing

L0:     Exit Function
L1:     hsWritelog("syvaVex", "xAP_ASP")
        Resume L0

    End Function

    ''' <summary>
    ''' Builds the page body into fsg in a fixed order: script and header, segment filter pulldowns,
    ''' sort buttons, one table row per report that passes the flags and filters, then the database,
    ''' miscellaneous and sensor-type sections and the footer. SegmentDictionary must be filled
    ''' before the pulldowns are drawn, and sFilter must be loaded before FillSortRecord runs, since
    ''' both are read from module state.
    ''' </summary>
    Private Sub FormatScreen(ByRef oRequest As xapHTTPTray.Request)
        On Error GoTo L1

        Dim i As Short
        Dim sColor As String
        Dim sChecked As String
        Dim fs As New FastString
        Dim sAddress As String
        Dim oKeyValuePair As KeyValuePair(Of String, xAPReport)
        Dim sKey As String
        Dim iPointer As Short

        fsg.Append("<html><head>")
        fsg.Append("<SCRIPT LANGUAGE=""JavaScript"">")

        fsg.Append("function SubmitSort(){document.sort.submit();}")
        fsg.Append("function SubmitCommand(){document.control.submit();}")


        fsg.Append("function SubmitForm() {")
        fsg.Append("  SubmitCommand;")
        fsg.Append("  setTimeout(""SubmitSort()"",5000);}")

        fsg.Append("function ClearSubmit(button) {")
        fsg.Append("  document.control.clientvalue.value = button.value;")
        fsg.Append("  document.control.clientinput.value = button.name;")
        fsg.Append("  document.control.submit();}")
        fsg.Append("</script>")

        fsg.Append(hs.CustomHeader(oRequest, PageTitle, "", gBackground, "x", gStyleSheet, LocalLinks, "", "", "", "", ""))

        fsg.Append(vbCrLf)
        fsg.Append("<div><center><small>")
        fsg.Append("<form name='sort' method='post'>")
        ' The sort form always posts clientinput as yes, which is what makes xAP_ASP hand the next
        ' request to ClientRequest.
        fsg.Append("<input type='hidden' name='clientinput' value='yes'>")
        fsg.Append("<input type='hidden' name = 'ref_page' value='stat'>")
        fsg.Append("<input type='hidden' name='clientvalue' value='yes'>")
        fsg.Append("<table width 600><tr>")
        fsg.Append(hs.FormatCell("<input type='submit' name ='UpdateButton' value='Save Changes'>", "TABLEROWEVEN", "1", "Center"))
        fsg.Append("</tr><tr><td>&nbsp;</td></tr>")

        'Setup

        For i = 0 To 11
            ' A fresh set per slot on every render, so segments of reports no longer present drop
            ' out of the pulldowns; the ignore-case comparer merges values that differ only in
            ' case and orders the options alphabetically.
            SegmentDictionary(i) = New SortedDictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
        Next
        ' Count is checked before locking; an empty dictionary leaves every pulldown with only its
        ' blank option.
        If xAPModule.xAPReportingDictionary.Count > 0 Then
            ' The reporting dictionary is locked while it is enumerated; the same lock is taken
            ' again below for the row pass.
            SyncLock xAPModule.xAPReportingDictionary
                For Each oKeyValuePair In xAPModule.xAPReportingDictionary
                    BuildSegmentDictionary(oKeyValuePair.Value)

                Next
            End SyncLock
        End If

        For i = 1 To (12)
            ' Ini keys SegmentFilter1 to SegmentFilter12 map to sFilter(0) to sFilter(11); the
            ' quotes ClientRequest adds are removed.
            sFilter(i - 1) = Replace(hs.GetIniSetting("DataCollection", "SegmentFilter" & i, "", "syvaVex.ini"), Chr(34), "")
        Next

        fsg.Append("<table  border='5'  frame='box'><tr>")
        fsg.Append(hs.FormatCell("Filter Displayed Messages by xAP  Address and Component Elements", "TABLEHEADER", "6", "Center"))
        fsg.Append("</tr><tr>")

        For i = 1 To 6
            ' Pulldowns 1 to 6 cover the address slots and 7 to 12 the sub-address slots; the
            ' number becomes the select's name SegmentFilter followed by n, which ClientRequest
            ' reads back.
            fsg.Append(hs.FormatCell("Add" & i & "&nbsp;" & FilterPulldown(i, sFilter(i - 1)), "TABLEHEADER", "1", "Left"))
        Next
        fsg.Append("</tr><tr>")
        For i = 7 To 12
            fsg.Append(hs.FormatCell("Sub" & i & "&nbsp;" & FilterPulldown(i, sFilter(i - 1)), "TABLEHEADER", "1", "Left"))
        Next

        fsg.Append("</table><p>")

        fsg.Append("<table  border='5'  frame='box'><tr>")
        fsg.Append(hs.FormatCell("xAP Message Reject / Accept / Rename" & "<input type='hidden' name='xapdata' value='1'>", "TABLEHEADER", "10", "Center"))
        fsg.Append("</tr><tr>")
        ' Each of these submit buttons posts only its own name and value when clicked;
        ' ClientRequest joins all of these fields, so the result is the clicked button's value,
        ' which it turns into a sort column name.
        fsg.Append(hs.FormatCell("<input type='submit' name='Reject' value='Reject'>", "TABLEHEADER", "1", "Center"))
        fsg.Append(hs.FormatCell("<input type='submit' name='Accept' value='Accept'>", "TABLEHEADER", "1", "Center"))
        fsg.Append(hs.FormatCell("<input type='submit' name='View' value='View'>", "TABLEHEADER", "1", "Center"))

        ' The A and E buttons sort by the Add and Sub columns of the same number; A4-E1, A5-E1 and
        ' A6-E1 become Add4 to Add6 through the A#* pattern in ClientRequest.
        fsg.Append(hs.FormatCell("<input type='submit' name='A1' value='A1'><input type='submit' name='A2' value='A2'><input type='submit' name='A3' value='A3'><input type='submit' name='A4-E1' value='A4-E1'><input type='submit' name='A5-E1' value='A5-E1'><input type='submit' name='A6-E1' value='A6-E1'><input type='submit' name='E2' value='E2'><input type='submit' name='E3' value='E3'><input type='submit' name='E4' value='E4'><input type='submit' name='E5' value='E5'><input type='submit' name='E6' value='E6'>", "TABLEHEADER", "1", "Center"))

        fsg.Append(hs.FormatCell("<input type='submit' name='Discrete' value='Discrete'>", "TABLEHEADER", "1", "Center"))
        fsg.Append(hs.FormatCell("<input type='submit' name='HighRate' value='HighRate'>", "TABLEHEADER", "1", "Center"))
        fsg.Append(hs.FormatCell("<input type='submit' name='UID' value='UID'>", "TABLEHEADER", "1", "Center"))
        fsg.Append(hs.FormatCell("<input type='submit' name='Detected' value='Detected'>", "TABLEHEADER", "1", "Center"))
        fsg.Append(hs.FormatCell("<input type='submit' name='LastDate' value='LastDate'>", "TABLEHEADER", "1", "Center"))
        fsg.Append(hs.FormatCell("<input type='submit' name='Value' value='Value'>", "TABLEHEADER", "1", "Center"))
        fsg.Append("</tr><tr><td>&nbsp;</td></tr>")


        ' A new table is built on every render; its column names are the only keys oDataView.Sort
        ' accepts, so a button value must map to one of them or the sort falls back below.
        oDS = New DataSet("Sorter")
        oRS = oDS.Tables.Add("Items")

        With oRS.Columns
            .Add("Reject", Type.GetType("System.Boolean"))
            .Add("Accept", Type.GetType("System.Boolean"))
            .Add("Source", Type.GetType("System.String"))
            .Add("DS", Type.GetType("System.String"))
            .Add("SortDC", Type.GetType("System.String"))
            .Add("UID", Type.GetType("System.String"))
            .Add("Index", Type.GetType("System.Int32"))
            .Add("Controllable", Type.GetType("System.Boolean"))
            .Add("HighRate", Type.GetType("System.Boolean"))
            .Add("View", Type.GetType("System.Boolean"))
            .Add("Detected", Type.GetType("System.DateTime"))
            .Add("LastDate", Type.GetType("System.DateTime"))
            .Add("Name", Type.GetType("System.String"))
            .Add("Value", Type.GetType("System.String"))
            .Add("Add1", Type.GetType("System.String"))
            .Add("Add2", Type.GetType("System.String"))
            .Add("Add3", Type.GetType("System.String"))
            .Add("Add4", Type.GetType("System.String"))
            .Add("Add5", Type.GetType("System.String"))
            .Add("Add6", Type.GetType("System.String"))
            .Add("Sub1", Type.GetType("System.String"))
            .Add("Sub2", Type.GetType("System.String"))
            .Add("Sub3", Type.GetType("System.String"))
            .Add("Sub4", Type.GetType("System.String"))
            .Add("Sub5", Type.GetType("System.String"))
            .Add("Sub6", Type.GetType("System.String"))
        End With
        ' Starting at -1 makes the first dictionary entry index 0. The counter advances for every
        ' entry, including those hidden by the flags or dropped by filters, so the Index values
        ' shown can have gaps.
        i = -1
        ' Both flags are on only when the ini value is the string 1; any other value, including a
        ' missing key, leaves them off.
        Dim bThisShowOnlyAccepted As Boolean = (hs.GetIniSetting("DataCollection", "ShowOnlyAccepted", "0", "syvaVex.ini") = "1")
        Dim bThisHideReject As Boolean = (hs.GetIniSetting("DataCollection", "HideRejected", "0", "syvaVex.ini") = "1")
        If xAPModule.xAPReportingDictionary.Count > 0 Then
            SyncLock xAPModule.xAPReportingDictionary
                For Each oKeyValuePair In xAPModule.xAPReportingDictionary
                    i = i + 1
                    With oKeyValuePair.Value
                        ' A report is skipped when it is rejected and rejected ones are hidden, or
                        ' when it is not accepted and only accepted ones are shown; for example
                        ' Reject True with HideRejected 0 and ShowOnlyAccepted 0 is still listed.
                        If Not ((bThisHideReject And .Reject) Or ((.Accept = False) And bThisShowOnlyAccepted)) Then
                            FillSortRecord(oKeyValuePair.Value, i)
                        End If
                    End With

                Next
            End SyncLock
        End If

        oDataView = oRS.DefaultView

        If bThisShowOnlyAccepted Then
            ' Repeats the accepted-only test as a view filter; rows excluded above never reached
            ' the table.
            oDataView.RowFilter = "Accept=True"
        Else
            oDataView.RowFilter = ""
        End If

        ' Setting Sort to a name that is not a column raises an error; errors are suppressed here
        ' so the check below can reset the saved keys instead of failing the page.
        On Error Resume Next

        ' When the current and prior keys differ and the prior one is set, both are used with the
        ' direction written after the prior key, which in DataView sort syntax applies to that key
        ' only. Example: sSort Add2, pSort UID and direction DESC give Add2,UID DESC. Otherwise
        ' one key with the direction is used, or none when sSort is empty.
        If sSort <> pSort Then
            If pSort = "" Then
                oDataView.Sort = Trim(sSort & " " & sDirection)
            Else
                oDataView.Sort = Trim(sSort & "," & pSort & " " & sDirection)
            End If
        Else
            If sSort <> "" Then oDataView.Sort = Trim(sSort & " " & sDirection)
        End If

        ' On a bad key, such as an ini value that names no column, the view falls back to table
        ' order and both keys are saved as an empty quoted value so the next render does not fail
        ' again.
        If Err.Number <> 0 Then
            oDataView.Sort = ""
            sSort = ""
            pSort = ""
            hs.SaveINISetting("DataCollection", "XAPSortKey", """""", "syvaVex.ini")
            hs.SaveINISetting("DataCollection", "PriorSortKey", """""", "syvaVex.ini")
        End If

        On Error GoTo L1

        sColor = "TABLEROWEVEN"

        For Each oSortedRow In oDataView
            ' The enumeration Index, not the dictionary key, is appended to every checkbox name,
            ' so ClientRequest must see the same oDataView rows to match a name such as Reject12
            ' back to a report.
            sKey = oSortedRow.Item("index").ToString
            sColor = "TABLEROWEVEN"
            ' A checked box posts value 1 and an unchecked one is not posted at all, which
            ' ClientRequest reads as False.
            If oSortedRow.Item("Reject") Then
                sChecked = " checked"
            Else
                sChecked = ""
            End If

            fsg.Append(hs.FormatCell("<input type='checkbox' value='1' name='Reject" & sKey & "'" & sChecked & ">", sColor, "1", "Center"))

            If oSortedRow.Item("Accept") Then
                sChecked = " checked"
            Else
                sChecked = ""
            End If

            fsg.Append(hs.FormatCell("<input type='checkbox' value='1' name='Accept" & sKey & "'" & sChecked & ">", sColor, "1", "Center"))

            If oSortedRow.Item("View") Then
                sChecked = " checked"
            Else
                sChecked = ""
            End If

            fsg.Append(hs.FormatCell("<input type='checkbox' value='1' name='View" & sKey & "'" & sChecked & ">", sColor, "1", "Left"))

            sAddress = oSortedRow.Item("Source").ToString
            ' The Source display is split at the first dot after the colon: for a.b:x.y the colon
            ' is at 4 and the dot at 6, giving a.b:x. on one line and y on the next. With no
            ' colon, or no dot after it, the pointer is 0, so the first part is empty and the
            ' whole string goes on the second line.
            iPointer = InStr(sAddress, ":")
            If iPointer > 0 Then iPointer = InStr(iPointer, sAddress, ".")

            fsg.Append(hs.FormatCell(HtmlText(Left(sAddress, iPointer)) & "<br>&nbsp;&nbsp;" & HtmlText(Mid(sAddress, iPointer + 1)), sColor, "1", "Left"))
            If oSortedRow.Item("Controllable") Then
                sChecked = " checked"
            Else
                sChecked = ""
            End If

            fsg.Append(hs.FormatCell("<input type='checkbox' value='1' name='Discrete" & sKey & "'" & sChecked & ">", sColor, "1", "Left"))

            If oSortedRow.Item("HighRate") Then
                sChecked = " checked"
            Else
                sChecked = ""
            End If

            fsg.Append(hs.FormatCell("<input type='checkbox' value='1' name='HighRate" & sKey & "'" & sChecked & ">", sColor, "1", "Left"))

            fsg.Append(hs.FormatCell(HtmlText(oSortedRow.Item("UID").ToString), sColor, "1", "Left"))
            ' Empty or DBNull dates fail IsDate and render as a blank cell.
            If IsDate(oSortedRow.Item("detected")) Then
                fsg.Append(hs.FormatCell(CType(oSortedRow.Item("detected"), Date).ToString("yyyy-MM-dd HH:mm"), sColor, "1", "Left"))
            Else
                fsg.Append(hs.FormatCell("&nbsp;", sColor, "1", "Left"))
            End If
            If IsDate(oSortedRow.Item("lastdate")) Then
                fsg.Append(hs.FormatCell(CType(oSortedRow.Item("lastdate"), Date).ToString("yyyy-MM-dd HH:mm"), sColor, "1", "Left"))
            Else
                fsg.Append(hs.FormatCell("&nbsp;", sColor, "1", "Left"))
            End If
            fsg.Append(hs.FormatCell(HtmlText(oSortedRow.Item("value").ToString), sColor, "1", "Left"))
            fsg.Append("</tr><tr>")

            If sColor = "TABLEROWEVEN" Then
                sColor = "TABLEROWODD"
            Else
                sColor = "TABLEROWEVEN"
            End If
        Next
        fsg.Append("</tr><tr><td>&nbsp;</td></tr>")
        ' These sections append to the same builder, so their fields sit inside the form and are
        ' posted with Save Changes.
        AddDatabase(fsg)
        AddMisc(fsg)
        AddType(fsg)
        fsg.Append("</tr><tr><td>&nbsp;</td></tr>")
        fsg.Append(hs.FormatCell("<input type='submit' name ='UpdateButton' value='Save Changes'>", "TABLEROWEVEN", "1", "Center"))
        fsg.Append("<IFRAME frameborder=0 scrolling='no' name='hiddenframe' cols='0' rows='0' width='0' height='0' size='0'>")
        fsg.Append("</IFRAME>")
        fsg.Append("</tr></table></table></form></small></center></div>")
        fsg.Append(hs.CustomFooter(""))

L0:     fs = Nothing
        Exit Sub
L1:     hsWritelog("syvaVex", "xapASP FormatScreen")
        Resume L0

    End Sub

    ''' <summary>
    ''' Adds one report's segments to the pulldown sets. Subaddress is split on dots; parts 2 to 7
    ''' go to slots 6 to 11, and part 1 is appended to Source, whose first six parts go to slots 0
    ''' to 5. Example: Source a.b and Subaddress x.y.z put y and z into slots 6 and 7, and a, b and
    ''' x into slots 0 to 2. Empty parts and values already present are skipped.
    ''' </summary>
    Private Sub BuildSegmentDictionary(ByVal oXapReport As xAPReport)
        On Error GoTo L1


        Dim sLongAddress As String
        Dim sSubAddress As String
        Dim sLongSource As String
        Dim sArray() As String
        Dim iPointer As Short

        With oXapReport
            sSubAddress = .Source
            sLongSource = .Subaddress
            sLongAddress = ""
            If sLongSource <> "" Then
                sArray = Split(sLongSource, ".")
                ' ReDim Preserve pads missing parts with Nothing, which VB string comparison
                ' treats as empty so they are skipped, and drops any parts past the seventh.
                ReDim Preserve sArray(6)
                sLongAddress = sArray(0)

                For iPointer = 1 To 6
                    If sArray(iPointer) <> "" Then
                        If SegmentDictionary(iPointer + 5).ContainsKey(sArray(iPointer)) = False Then
                            SegmentDictionary(iPointer + 5).Add(sArray(iPointer), "")
                        End If
                    End If
                Next
            End If
            ' With an empty Subaddress this becomes Source followed by a trailing dot, whose empty
            ' last part is skipped below.
            sLongSource = .Source & "." & sLongAddress

        End With
        If sLongSource <> "" Then
            sArray = Split(sLongSource, ".")
            ReDim Preserve sArray(5)
            For iPointer = 0 To 5
                If sArray(iPointer) <> "" Then
                    If SegmentDictionary(iPointer).ContainsKey(sArray(iPointer)) = False Then
                        SegmentDictionary(iPointer).Add(sArray(iPointer), "")
                    End If
                End If
            Next
        End If

L0:     Exit Sub
L1:     hsWritelog("syvaVex", "BuildSegmentDictionary")
        Resume L0

    End Sub

    ''' <summary>
    ''' Builds the select for one segment slot, numbered from 1 so slot n reads SegmentDictionary(n
    ''' - 1). The first option is blank and is selected when no filter is set; each stored segment
    ''' follows in sorted order, and the one equal to sSelected ignoring case is marked selected. An
    ''' empty set yields a select with only the blank option.
    ''' </summary>
    Private Function FilterPulldown(ByVal iSegment As Short, ByVal sSelected As String) As String
        On Error GoTo L1

        Dim fsW As New FastString
        Dim sKey As String
        Dim oKeyValuePair As KeyValuePair(Of String, String)

        With fsW
            .Add("<select class='formdropdown' name='SegmentFilter" & iSegment & "' size='1'>")
            If sSelected = "" Then
                ' Whichever blank option is posted comes back empty or as a single space, which
                ' ClientRequest trims to an empty filter.
                .Add("<option selected=' '> ")
            Else
                .Add("<option value=' '> ")
            End If
        End With
        If SegmentDictionary(iSegment - 1).Count > 0 Then

            For Each oKeyValuePair In SegmentDictionary(iSegment - 1)
                sKey = oKeyValuePair.Key
                If UCase(sSelected) = UCase(sKey) Then
                    ' The selected option is written without a value attribute, so the browser
                    ' posts its text, which is the same key after HTML decoding.
                    fsW.Add("<option selected='")
                Else
                    fsW.Add("<option value='")
                End If
                fsW.Add(HtmlText(sKey))
                fsW.Add("'>")
                fsW.Add(HtmlText(sKey))
                fsW.Add("</option>")
            Next
        End If
        fsW.Add("</select>")

        FilterPulldown = fsW.Value
        fsW = Nothing
L0:     Exit Function
L1:     hsWritelog("syvaVex", "FilterPulldown")
        Resume L0

    End Function

    ''' <summary>
    ''' Escapes the five HTML-significant characters so segment values and report fields can sit in
    ''' element text and in single-quoted attributes; the ampersand goes first so the entities added
    ''' afterwards are not escaped again. Nothing becomes an empty string.
    ''' </summary>
    Private Function HtmlText(ByVal sText As String) As String
        If sText Is Nothing Then Return ""
        Return sText.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace(Chr(34), "&quot;").Replace("'", "&#39;")
    End Function

    ''' <summary>
    ''' Adds one report to the sort table if it passes every set segment filter; a report with an
    ''' empty Subaddress or empty Source is never added. Filters compare ignoring case against the
    ''' same segment layout BuildSegmentDictionary uses, so a pulldown value keeps only the reports
    ''' that produced it. The row then gets the combined Source, six Add and six Sub sort columns,
    ''' and the report's own fields.
    ''' </summary>
    Private Sub FillSortRecord(ByRef oXAPReport As xAPReport, ByRef iIndex As Integer)

        Dim sLongAddress As String
        Dim sSubAddress As String
        Dim sLongSource As String
        Dim sLoc As String
        Dim iPointer As Integer
        Dim sArray() As String
        Dim sArray3() As String
        Dim oRow As DataRow
        Dim sSource As String

        On Error GoTo L1
        With oXAPReport
            sSubAddress = .Source
            sLongSource = .Subaddress
            If sLongSource <> "" Then
                sArray3 = Split(sLongSource, ".")
                ' Missing parts become Nothing, which VB string comparison treats as empty, so a
                ' report with fewer parts than a set filter slot fails that filter.
                ReDim Preserve sArray3(6)
                sLongAddress = sArray3(0)

                ' Filter slots 6 to 11 are checked against the Subaddress parts at indexes 1 to 6.
                For iPointer = 6 To 11
                    If sFilter(iPointer) <> "" Then
                        If UCase(sFilter(iPointer)) <> UCase(sArray3(iPointer - 5)) Then
                            Exit Sub
                        End If
                    End If
                Next
            Else
                Exit Sub
            End If
            If sSubAddress <> "" Then
                ' Address slots 0 to 5 are checked against Source with the first Subaddress part
                ' appended, matching slots 0 to 5 of SegmentDictionary.
                sArray = Split(.Source & "." & sLongAddress, ".")
                ReDim Preserve sArray(5)
                For iPointer = 0 To 5
                    If sFilter(iPointer) <> "" Then
                        If UCase(sFilter(iPointer)) <> UCase(sArray(iPointer)) Then
                            Exit Sub
                        End If
                    End If
                Next
            Else
                Exit Sub
            End If

            oRow = oRS.NewRow

            ' The Source column is Source:Subaddress, which ClientRequest later looks up as the
            ' reporting dictionary key. From here sSubAddress holds that combined string for the
            ' Sub columns.
            sSource = sSubAddress & ":" & sLongSource
            oRow.Item("Source") = sSource
            sSubAddress = sSource
            ' Add1 to Add6 are successive tails of Source:Subaddress plus the first Subaddress
            ' part, each starting after one more dot. Example: Source a.b and Subaddress x.y give
            ' a.b:x.y.x, b:x.y.x, y.x and x, then empty Add5 and Add6.
            sSource = sSource & "." & sLongAddress
            oRow.Item("Add1") = sSource
            iPointer = InStr(sSource, ".")
            If iPointer > 0 Then
                sSource = Mid(sSource, iPointer + 1)
                oRow.Item("Add2") = sSource
                iPointer = InStr(sSource, ".")
                If iPointer > 0 Then
                    sSource = Mid(sSource, iPointer + 1)
                    oRow.Item("Add3") = sSource
                    iPointer = InStr(sSource, ".")
                    If iPointer > 0 Then
                        sSource = Mid(sSource, iPointer + 1)
                        oRow.Item("Add4") = sSource
                        iPointer = InStr(sSource, ".")
                        If iPointer > 0 Then
                            sSource = Mid(sSource, iPointer + 1)
                            oRow.Item("Add5") = sSource
                            iPointer = InStr(sSource, ".")
                            If iPointer > 0 Then
                                sSource = Mid(sSource, iPointer + 1)
                                oRow.Item("Add6") = sSource
                            Else
                                oRow.Item("Add6") = ""
                            End If
                        Else
                            oRow.Item("Add5") = ""
                            oRow.Item("Add6") = ""
                        End If
                    Else
                        oRow.Item("Add4") = ""
                        oRow.Item("Add5") = ""
                        oRow.Item("Add6") = ""
                    End If
                Else
                    oRow.Item("Add3") = ""
                    oRow.Item("Add4") = ""
                    oRow.Item("Add5") = ""
                    oRow.Item("Add6") = ""
                End If
            Else
                oRow.Item("Add2") = ""
                oRow.Item("Add3") = ""
                oRow.Item("Add4") = ""
                oRow.Item("Add5") = ""
                oRow.Item("Add6") = ""
            End If

            If sLongSource = "" Then
                oRow.Item("Sub1") = ""
                oRow.Item("Sub2") = ""
                oRow.Item("Sub3") = ""
                oRow.Item("Sub4") = ""
                oRow.Item("Sub5") = ""
                oRow.Item("Sub6") = ""
            Else
                ' The Sub columns use the upper-cased Subaddress without its first part, cut after
                ' one more dot each time, with the whole Source column appended. Example:
                ' Subaddress x.y.z and Source a.b give Sub1 Y.Za.b:x.y.z and Sub2 Za.b:x.y.z. If
                ' the Subaddress has no dot, Sub1 starts with the whole Subaddress.
                sLoc = UCase(sLongSource)
                iPointer = InStr(sLoc, ".")
                If iPointer > 0 Then
                    sLoc = Mid(sLoc, iPointer + 1)
                End If
                sSource = sLoc
                oRow.Item("Sub1") = sSource & sSubAddress
                iPointer = InStr(sSource, ".")
                If iPointer > 0 Then
                    sSource = Mid(sSource, iPointer + 1)
                    oRow.Item("Sub2") = sSource & sSubAddress
                    iPointer = InStr(sSource, ".")
                    If iPointer > 0 Then
                        sSource = Mid(sSource, iPointer + 1)
                        oRow.Item("Sub3") = sSource & sSubAddress
                        iPointer = InStr(sSource, ".")
                        If iPointer > 0 Then
                            sSource = Mid(sSource, iPointer + 1)
                            oRow.Item("Sub4") = sSource & sSubAddress
                            iPointer = InStr(sSource, ".")
                            If iPointer > 0 Then
                                sSource = Mid(sSource, iPointer + 1)
                                oRow.Item("Sub5") = sSource & sSubAddress
                                iPointer = InStr(sSource, ".")
                                If iPointer > 0 Then
                                    sSource = Mid(sSource, iPointer + 1)
                                    oRow.Item("Sub6") = sSource & sSubAddress
                                Else
                                    oRow.Item("Sub6") = ""
                                End If
                            Else
                                oRow.Item("Sub5") = ""
                                oRow.Item("Sub6") = ""
                            End If
                        Else
                            oRow.Item("Sub4") = ""
                            oRow.Item("Sub5") = ""
                            oRow.Item("Sub6") = ""
                        End If
                    Else
                        oRow.Item("Sub3") = ""
                        oRow.Item("Sub4") = ""
                        oRow.Item("Sub5") = ""
                        oRow.Item("Sub6") = ""
                    End If
                Else
                    oRow.Item("Sub2") = ""
                    oRow.Item("Sub3") = ""
                    oRow.Item("Sub4") = ""
                    oRow.Item("Sub5") = ""
                    oRow.Item("Sub6") = ""
                End If
            End If

            ' UID shows the report's own Index field, while Index holds the enumeration position
            ' passed in from FormatScreen, which names the checkboxes.
            oRow.Item("UID") = .Index
            oRow.Item("Index") = iIndex
            oRow.Item("Reject") = .Reject
            oRow.Item("Accept") = .Accept
            oRow.Item("Controllable") = .Controllable
            oRow.Item("HighRate") = .HighRate
            oRow.Item("view") = .View
            oRow.Item("Detected") = .DetectedDate
            oRow.Item("LastDate") = .LastDate
            oRow.Item("Value") = .Value
            oRow.Item("Name") = .Name

            oRS.Rows.Add(oRow)
        End With
L0:     Exit Sub
' Unlike the other handlers this resumes at the statement after the one that failed, so a bad
' field is logged and the remaining fields and the row add are still attempted.
L1:     hsWritelog("syvaVex", "FillSortRow")
        Resume Next

    End Sub

    ''' <summary>
    ''' Appends the database options table, filling every field from the ini on each render so the
    ''' form shows the saved values. The engine radio buttons share the name usesql with values 0 to
    ''' 3; the saved UseSQL value picks the checked one, and any value other than 1, 2 or 3,
    ''' including a missing key, checks Access.
    ''' </summary>
    Public Sub AddDatabase(ByRef fs As System.Text.StringBuilder)
        On Error GoTo L1

        Dim sUseSQLLite As String
        Dim sUseACCESS As String
        Dim sUseMySQL As String
        Dim sUseSQLServer As String
        Dim sUseSQL As String
        Dim sUseACCESS0 As String
        With fs
            .Append("<table border='0'>&nbsp;</table><Table width='600' border='5' frame='box'><tr>")
            .Append(hs.FormatCell("Database Options", "TABLEHEADER", "2", "Center"))
            .Append("</tr><tr>")
            ' When no Database key exists, the default is an .mdb file path under the host path's
            ' Data folder.
            .Append(hs.FormatCell("Database Path (Access) or Database Name (SQL/MySQL)<br><input type='text' size='80' value='" & Replace(hs.GetIniSetting("DataCollection", "Database", gHomeseerPath & slash & "Data" & slash & "syvaVex" & slash & "syvaVex.mdb", "syvaVex.ini"), Chr(34), "") & "' name='Database'>", "TABLEROWODD", "2", "Center"))
            .Append("</tr><tr>")
            sUseSQL = hs.GetIniSetting("DataCollection", "UseSQL", "", "syvaVex.ini")

            If sUseSQL = "3" Then
                sUseSQLLite = " checked"
                sUseMySQL = ""
                sUseSQLServer = ""
                sUseACCESS0 = ""
            ElseIf sUseSQL = "2" Then
                sUseSQLLite = ""
                sUseMySQL = " checked"
                sUseSQLServer = ""
                sUseACCESS0 = ""
            ElseIf sUseSQL = "1" Then
                sUseSQLLite = ""
                sUseSQLServer = " checked"
                sUseMySQL = ""
                sUseACCESS0 = ""
            Else
                sUseSQLLite = ""
                sUseACCESS0 = " checked"
                sUseSQLServer = ""
                sUseMySQL = ""
            End If

            ' On Linux the Access button is left out, so when the saved value selects Access no
            ' engine button is checked.
            If gLinux = False Then
                sUseACCESS = "<input type='radio' name='usesql' value='0' " & sUseACCESS0 & ">&nbsp;Access&nbsp;&nbsp;&nbsp;"
            Else
                sUseACCESS = ""
            End If

            .Append(hs.FormatCell(sUseACCESS & "<input type='radio' name='usesql' value='3' " & sUseSQLLite & ">&nbsp;SQL Lite&nbsp;&nbsp;&nbsp;<input type='radio' name='usesql' value='2' " & sUseMySQL & ">&nbsp;MySQL&nbsp;&nbsp;&nbsp;&nbsp;<input type='radio' name='usesql' value='1' " & sUseSQLServer & ">&nbsp;SQL Server&nbsp;&nbsp;&nbsp;SQL Source&nbsp;<input type='text' size='20' value='" & Replace(hs.GetIniSetting("DataCollection", "SQLSource", "", "syvaVex.ini"), Chr(34), "") & "' name='SQLSource'><br>SQL/MySQL Username&nbsp;<input type='text' size='12' value='" & Replace(hs.GetIniSetting("DataCollection", "SQLUsername", "", "syvaVex.ini"), Chr(34), "") & "' name='SQLUsername'>&nbsp;&nbsp;&nbsp;SQL/MySQL Password&nbsp;<input type='password' size='12' value='" & Replace(hs.GetIniSetting("DataCollection", "SQLPassword", "", "syvaVex.ini"), Chr(34), "") & "' name='SQLPassword'><br>Note: for SQL Server Integrated Security leave username and password settings blank", "TABLEROWODD", "2", "Center"))
            .Append("</tr><tr>")
            .Append(hs.FormatCell("Periodic Table Name&nbsp;<input type='text' name='TemperatureTable' value='" & hs.GetIniSetting("DataCollection", "TemperatureTable", "tblPeriodic", "syvaVex.ini") & "' size = '20'>", "TABLEROWODD", "1", "Center"))
            .Append(hs.FormatCell("High Rate Table Name&nbsp;<input type='text' name='TemperatureTable2' value='" & hs.GetIniSetting("DataCollection", "TemperatureTable2", "tblHighRate", "syvaVex.ini") & "' size = '20'>", "TABLEROWODD", "1", "Center"))
            .Append("</tr><tr>")
            .Append(hs.FormatCell("Periodic Data Storage Interval&nbsp;<input type='text' name='DataCollectionInterval' value='" & hs.GetIniSetting("DataCollection", "DataCollectionInterval", "5", "syvaVex.ini") & "' size = '3'>&nbsp;Minutes", "TABLEROWODD", "1", "Center"))
            .Append(hs.FormatCell("High Rate Data Storage Interval&nbsp;<input type='text' name='DataCollectionInterval2' value='" & hs.GetIniSetting("DataCollection", "DataCollectionInterval2", "15", "syvaVex.ini") & "' size = '3'>&nbsp;Seconds", "TABLEROWODD", "1", "Center"))
            .Append("</tr><tr>")
            .Append(hs.FormatCell("Weather Table&nbsp;<input type='text' name='ForecastTable' value='" & hs.GetIniSetting("DataCollection", "ForecastTable", "tblForecast", "syvaVex.ini") & "' size = '20'>", "TABLEROWEVEN", "2", "Center"))
            .Append("</tr><tr>")
            ' The engine state variables are reused for the EndPointID pair: a saved 1 checks UID,
            ' anything else checks the address form.
            If hs.GetIniSetting("DataCollection", "EndPointID", "0", "syvaVex.ini") = "1" Then
                sUseSQLServer = " checked"
                sUseMySQL = ""
            Else
                sUseMySQL = " checked"
                sUseSQLServer = ""

            End If
            .Append(hs.FormatCell("BSC End Point Unique ID for Table/Field Names:&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;<input type='radio' name='EndPointID' value='0'" & sUseMySQL & ">&nbsp;address:x.ID.y&nbsp;&nbsp;&nbsp;<input type='radio' name='EndPointID' value='1'" & sUseSQLServer & ">&nbsp;UID", "TABLEROWEVEN", "2", "Center"))
            .Append("</tr></table>")
        End With

L0:     Exit Sub
L1:     hsWritelog("syvaVex", "AddDatabase")
        Resume L0
    End Sub

    ''' <summary>
    ''' Appends the HTTP, browser and display settings; each checkbox is checked when its ini value
    ''' is 1, except Lock Ini, which shows the in-memory gLockIni flag.
    ''' </summary>
    Private Sub AddMisc(ByRef fs As System.Text.StringBuilder)
        On Error GoTo L1
        Dim sChecked As String

        With fs
            .Append("<br><Table width='600' border='5' frame='box'><tr>")
            .Append(hs.FormatCell("HTTP / Browser / Miscellaneous", "TABLEHEADER", "2", "Center"))
            .Append("</tr><tr>")
            .Append(hs.FormatCell("HTTP Server Port&nbsp;<input type='text' name='HTTPPort' value='" & hs.GetIniSetting("DataCollection", "HTTPPort", "8011", "syvaVex.ini") & "' size = '5'>", "TABLEROWODD", "2", "Center"))
            .Append("</tr><tr>")
            .Append(hs.FormatCell("Browser Background<input type='text' size='8' value='" & Replace(hs.GetIniSetting("DataCollection", "Background", "Black", "syvaVex.ini"), Chr(34), "") & "' name='Background'>", "TABLEROWEVEN", "1", "Center"))
            .Append(hs.FormatCell("Style Sheet<input type='text' size='18' value='" & Replace(hs.GetIniSetting("DataCollection", "StyleSheet", "StyleNoBody.css", "syvaVex.ini"), Chr(34), "") & "' name='StyleSheet'>", "TABLEROWODD", "1", "Center"))

            If hs.GetIniSetting("DataCollection", "ShowOnlyAccepted", "0", "syvaVex.ini") = "1" Then
                sChecked = " checked"
            Else
                sChecked = ""

            End If
            .Append("</tr><tr>")
            .Append(hs.FormatCell("<input type='checkbox' name='ShowOnlyAccepted' value='1'" & sChecked & ">&nbsp;Show Only Accepted BSC&nbsp;", "TABLEROWODD", "1", "Center"))
            If hs.GetIniSetting("DataCollection", "HideRejected", "0", "syvaVex.ini") = "1" Then
                sChecked = " checked"
            Else
                sChecked = ""

            End If

            .Append(hs.FormatCell("<input type='checkbox' name='HideRejected' value='1'" & sChecked & ">&nbsp;Hide Rejected&nbsp;", "TABLEROWODD", "1", "Center"))
            If gLockIni = True Then
                sChecked = " checked"
            Else
                sChecked = ""
            End If
            .Append("</tr><tr>")
            .Append(hs.FormatCell("<input type='checkbox' name='LockIni' value='1'" & sChecked & ">&nbsp;Lock Ini&nbsp;", "TABLEROWODD", "1", "Center"))

            If hs.GetIniSetting("DataCollection", "DebugLog", "0", "syvaVex.ini") = "1" Then
                sChecked = " checked"
            Else
                sChecked = ""
            End If

            .Append(hs.FormatCell("<input type='checkbox' name='DebugLog' value='1'" & sChecked & ">&nbsp;Debug&nbsp;", "TABLEROWODD", "1", "Center"))

            .Append("</tr></Table>")
        End With

L0:     Exit Sub
L1:     hsWritelog("syvaVex", "AddMisc")
        Resume L0

    End Sub

    ''' <summary>
    ''' Lays out the sensor type dictionary as three key-and-textbox pairs per row. iCount cycles 0,
    ''' 1, 2 and closes a row after every third pair; the last row's empty slots are then filled
    ''' with blank pairs. Example: seven entries leave iCount at 1, so x runs from 1 to 2 and two
    ''' blank pairs complete the row.
    ''' </summary>
    Private Sub AddType(ByRef fs As System.Text.StringBuilder)
        On Error GoTo L1
        Dim iCount As Short = 0
        Dim x As Short
        Dim sColor As String = "TABLEROWODD"
        Dim oKeyValuePair As KeyValuePair(Of String, String)

        With fs
            .Append("<br><Table width='600' border='5' frame='box'><tr>")
            .Append(hs.FormatCell("Sensor Type Suffix Field Definitions", "TABLEHEADER", 6, "Center"))
            .Append("</tr><tr>")

            For Each oKeyValuePair In xAPModule.SensorTypeDictionary
                .Append(hs.FormatCell(oKeyValuePair.Key, sColor, "1", "Right"))
                ' Spaces are removed from the key in the field name, matching the Type_ name
                ' ClientRequest builds from each key.
                .Append(hs.FormatCell("<input type='text' size = '2' name='Type_" & Replace(oKeyValuePair.Key, " ", "") & "' value='" & oKeyValuePair.Value & "'>", sColor, "1", "Left"))
                iCount = (iCount + 1) Mod 3
                If iCount = 0 Then .Append("</tr><tr>")
            Next

            If iCount = 0 Then iCount = 3 ' the last row is already full
            For x = iCount To 2
                .Append(hs.FormatCell("&nbsp;", sColor, "1", "Right"))
                .Append(hs.FormatCell("&nbsp;", sColor, "1", "Right"))
            Next
            .Append("</tr></Table>")
        End With

L0:     Exit Sub
L1:     hsWritelog("syvaVex", "AddType")
        Resume L0

    End Sub

    ''' <summary>
    ''' Title markup passed to CustomHeader, carrying the running assembly's version number.
    ''' </summary>
    Public Function PageTitle() As String
        Dim fs As New System.Text.StringBuilder

        fs.Append("syvaVex&nbsp;&nbsp;<small><font size='1'></b>")
        fs.Append(" V")
        fs.Append(System.Reflection.Assembly.GetExecutingAssembly.GetName().Version.ToString())
        fs.Append(" Copyright 2010 cydaRio")
        fs.Append("</font></small>")


        PageTitle = fs.ToString
        fs = Nothing

    End Function

    ''' <summary>
    ''' Navigation links passed to CustomHeader; the stat link matches the form's hidden ref_page
    ''' value.
    ''' </summary>
    Public Function LocalLinks() As String
        Dim fs As New System.Text.StringBuilder
        fs.Append("<center>")
        fs.Append("<a href=""/stat"" target=""_top"">xAP Data</a> |")
        fs.Append("<a href=""/mess"" target=""_top"">Messages</a> |")

        LocalLinks = fs.ToString
        fs = Nothing

    End Function

    ''' <summary>
    ''' Applies a posted form. The lock flag is handled first; when the page is locked, or no page
    ''' has been rendered yet so oDataView is Nothing, nothing else is saved and only the BSC query
    ''' field still acts. Otherwise each row's checkboxes update its report and the device ini, a
    ''' clicked header button sets the sort, and the filter, database, sensor type and display
    ''' fields are written to the ini.
    ''' </summary>
    Public Function ClientRequest(ByVal oRequest As xapHTTPTray.Request) As Boolean
        On Error GoTo L1

        Dim sv As Object
        ' Unchecked boxes are not posted, so an empty LockIni field means unlock.
        Dim bLockIni As Boolean = (oRequest.Form("LockIni") <> "")
        Dim sAnalogKey As String
        Dim iRow As Short
        Dim sFilter As String
        Dim sKey As String
        Dim sSource As String
        Dim sLoc As String
        Dim sLoc2 As String
        Dim oXAPReport As xAPReport
        Dim bView As Boolean
        Dim sDBFieldType As String
        Dim sLongSource As String
        Dim sSensor As String


        ' The lock setting is saved only when it changes; gLockIni takes the posted value in every
        ' case, so the test below follows it.
        If bLockIni And Not gLockIni Then
            hs.SaveINISetting("DataCollection", "LockIni", """" & bLockIni & """", "syvaVex.ini")
            hs.FlushIniCache()
        ElseIf Not bLockIni And gLockIni Then
            gLockIni = bLockIni
            hs.SaveINISetting("DataCollection", "LockIni", """" & gLockIni & """", "syvaVex.ini")
        End If
        gLockIni = bLockIni

        ' Rows come from the previous render, so checkbox names built from each row's Index match
        ' what the browser just posted.
        If gLockIni = False And Not (oDataView Is Nothing) Then
            For Each oSortedRow In oDataView

                sSource = oSortedRow.Item("Source")
                sKey = oSortedRow.Item("Index")

                ' Rows whose Source column is not a reporting dictionary key are passed over and
                ' keep their settings.
                If xAPModule.xAPReportingDictionary.ContainsKey(sSource) Then

                    oXAPReport = xAPModule.xAPReportingDictionary(sSource)
                    oXAPReport.Reject = (oRequest.Form("Reject" & sKey) <> "")
                    oXAPReport.Accept = (oRequest.Form("Accept" & sKey) <> "")
                    oXAPReport.Controllable = (oRequest.Form("Discrete" & sKey) <> "")
                    oXAPReport.HighRate = (oRequest.Form("HighRate" & sKey) <> "")
                    ' A view is created only when View goes from off to on, in the high-rate or
                    ' periodic table according to the HighRate just posted, and CreateView's
                    ' result becomes the stored flag; turning View off deletes the view. Any
                    ' report with a view is forced to accepted.
                    bView = (oRequest.Form("View" & sKey) <> "")
                    If bView And Not oXAPReport.View Then
                        If oXAPReport.HighRate Then
                            bView = Database.CreateView(sSource, gTemperatureTable2)
                        Else
                            bView = Database.CreateView(sSource, gTemperatureTable)
                        End If
                    ElseIf bView = False And oXAPReport.View Then
                        Database.DeleteView(sSource)
                    End If
                    oXAPReport.View = bView
                    If bView Then oXAPReport.Accept = True

                    ' One semicolon-separated record per source, beginning with an empty field:
                    ' reject, accept, UID, controllable, detected, last date, value, name, high
                    ' rate and view, with Booleans passed through BooleanTo01 and the other fields
                    ' taken from the rendered row.
                    hs.SaveINISetting("xAPBSC", sSource, ";" & BooleanTo01(oXAPReport.Reject) & ";" & BooleanTo01(oXAPReport.Accept) & ";" & oSortedRow.Item("UID") & ";" & BooleanTo01(oXAPReport.Controllable) & ";" & oSortedRow.Item("Detected").ToString() & ";" & oSortedRow.Item("LastDate").ToString() & ";" & oSortedRow.Item("Value").ToString() & ";" & oSortedRow.Item("Name") & ";" & BooleanTo01(oXAPReport.HighRate) & ";" & BooleanTo01(oXAPReport.View), "branelorXapDevices.ini")

                    sAnalogKey = ""

                    ' For non-controllable sources the analog key is built from the part after the
                    ' colon when it has at least three dot parts: part 2, then part 3 mapped
                    ' through SensorTypeDictionary (U when unknown), then part 4 if present.
                    ' Example: src:n.k.temp.room with temp mapped to T gives kTroom, and that
                    ' analog entry, if it exists, takes the new HighRate.
                    If oXAPReport.Controllable = False Then
                        iRow = InStr(sSource, ":")
                        If iRow > 0 Then
                            sLongSource = Mid(sSource, iRow + 1)
                            If sLongSource <> "" Then
                                sv = Split(sLongSource, ".")
                                If UBound(sv) >= 2 Then
                                    If UBound(sv) < 3 Then
                                        sLoc = ""
                                    Else
                                        sLoc = sv(3)
                                    End If
                                    sDBFieldType = LCase(sv(2))
                                    If SensorTypeDictionary.ContainsKey(sDBFieldType) Then
                                        sDBFieldType = SensorTypeDictionary(sDBFieldType)
                                    Else
                                        sDBFieldType = "U"
                                    End If
                                    sLoc2 = sv(1)
                                    sAnalogKey = sLoc2 & sDBFieldType & sLoc
                                End If

                            End If
                        End If
                    End If

                    If sAnalogKey <> "" Then
                        If AnalogDictionary.ContainsKey(sAnalogKey) Then
                            AnalogDictionary(sAnalogKey).HighRate = oXAPReport.HighRate
                        End If
                    End If
                    oXAPReport = Nothing
                End If
            Next

            ' Only the clicked submit button is posted, so joining these fields yields that one
            ' button's value, or an empty string when Save Changes was used.
            sFilter = oRequest.Form("Alias") & oRequest.Form("Value") & oRequest.Form("Received") & oRequest.Form("A1") & oRequest.Form("A2") & oRequest.Form("A3") & oRequest.Form("A4-E1") & oRequest.Form("A5-E1") & oRequest.Form("A6-E1") & oRequest.Form("E2") & oRequest.Form("E3") & oRequest.Form("E4") & oRequest.Form("E5") & oRequest.Form("E6") & oRequest.Form("Discrete") & oRequest.Form("UID") & oRequest.Form("Source") & oRequest.Form("Reject") & oRequest.Form("HighRate") & oRequest.Form("Detected") & oRequest.Form("View") & oRequest.Form("LastDate") & oRequest.Form("Accept")


            ' The segment buttons and Discrete name their columns: A1 is Add1, E2 is Sub2.
            If sFilter Like "A#*" Then sFilter = "Add" & Mid(sFilter, 2, 1)
            If sFilter Like "E#" Then sFilter = "Sub" & Mid(sFilter, 2, 1)
            If sFilter = "Discrete" Then sFilter = "Controllable"
            ' Clicking the current key again flips between ascending (empty direction) and DESC; a
            ' new key starts ascending. Prior and current keys end equal, and all three are saved
            ' quoted for xAP_ASP to read.
            If sFilter <> "" Then
                sSort = sFilter
                If sSort = pSort Then
                    If sDirection = "" Then
                        sDirection = ("DESC")
                    Else
                        sDirection = ""
                    End If
                Else
                    pSort = sSort
                    sDirection = ""
                End If
                hs.SaveINISetting("DataCollection", "PriorSortKey", """" & pSort & """", "syvaVex.ini")
                hs.SaveINISetting("DataCollection", "XAPSortKey", """" & sSort & """", "syvaVex.ini")
                hs.SaveINISetting("DataCollection", "XAPSortDirection", """" & sDirection & """", "syvaVex.ini")

            End If


            ' Trimming turns the blank pulldown choice into an empty filter, which FillSortRecord
            ' treats as no filter for that slot.
            For iRow = 1 To 12
                sFilter = Trim(oRequest.Form("SegmentFilter" & iRow))
                hs.SaveINISetting("DataCollection", "SegmentFilter" & iRow, """" & sFilter & """", "syvaVex.ini")
            Next

            ' These checks only log a mismatch between the chosen engine and the file extension
            ' (.mdb for Access, .db3 for SQL Lite); only the first failing check is logged and the
            ' values are saved below regardless.
            Dim sUseSQL As String = oRequest.Form("UseSQL")
            Dim sDatabaseName As String = oRequest.Form("Database")
            Dim iACCESSCount As Short = InStr(1, sDatabaseName, ".mdb", vbTextCompare)
            Dim iSQLLiteCount As Short = InStr(1, sDatabaseName, ".db3", vbTextCompare)
            If sUseSQL <> "0" And iACCESSCount <> 0 Then
                hsWritelog("syvaVex", "Database name cannot be .mdb file for MySQL, SQL Lite or SQL Server")
            ElseIf sUseSQL = "0" And iACCESSCount = 0 Then
                hsWritelog("syvaVex", "Database name for Access must be of file type .mdb")
            ElseIf sUseSQL = "3" And iSQLLiteCount = 0 Then
                hsWritelog("syvaVex", "Database name for SQL Lite must be of file type .db3")
            ElseIf sUseSQL <> "3" And iSQLLiteCount <> 0 Then
                hsWritelog("syvaVex", "Database name cannot be .db3 for MySQL, SQL Sever or Access")
            ElseIf sDatabaseName = "" Then
                hsWritelog("syvaVex", "No Database name entered")
            End If

            ' The keys are copied to a list first so the loop can assign into the dictionary while
            ' walking the copy; an empty field leaves that type unchanged.
            Dim sKeys As New List(Of String)(xAPModule.SensorTypeDictionary.Keys)
            For Each sKey In sKeys
                sSensor = Replace(sKey, " ", "")
                sLongSource = oRequest.Form("Type_" & sSensor)
                If sLongSource <> "" Then
                    hs.SaveINISetting("SensorType", sKey, sLongSource, "syvaVex.ini")
                    SensorTypeDictionary(sSensor) = sLongSource
                End If
            Next
            hs.SaveINISetting("DataCollection", "Database", sDatabaseName, "syvaVex.ini")

            ' These fields are saved as posted, without the quotes used for sort and filter keys;
            ' an unchecked box saves an empty value, which reads back as off.
            hs.SaveINISetting("DataCollection", "SQLPassword", oRequest.Form("SQLPassword"), "syvaVex.ini")
            hs.SaveINISetting("DataCollection", "SQLUsername", oRequest.Form("SQLUsername"), "syvaVex.ini")
            hs.SaveINISetting("DataCollection", "UseSQL", sUseSQL, "syvaVex.ini")
            hs.SaveINISetting("DataCollection", "SQLSource", oRequest.Form("SQLSource"), "syvaVex.ini")
            hs.SaveINISetting("DataCollection", "DataCollectionInterval", oRequest.Form("DataCollectionInterval"), "syvaVex.ini")
            hs.SaveINISetting("DataCollection", "DataCollectionInterval2", oRequest.Form("DataCollectionInterval2"), "syvaVex.ini")
            hs.SaveINISetting("DataCollection", "TemperatureTable", oRequest.Form("TemperatureTable"), "syvaVex.ini")
            hs.SaveINISetting("DataCollection", "TemperatureTable2", oRequest.Form("TemperatureTable2"), "syvaVex.ini")
            hs.SaveINISetting("DataCollection", "ForecastTable", oRequest.Form("ForecastTable"), "syvaVex.ini")
            hs.SaveINISetting("DataCollection", "HTTPPort", oRequest.Form("HTTPPort"), "syvaVex.ini")
            hs.SaveINISetting("DataCollection", "Background", oRequest.Form("Background"), "syvaVex.ini")
            hs.SaveINISetting("DataCollection", "StyleSheet", oRequest.Form("StyleSheet"), "syvaVex.ini")
            hs.SaveINISetting("DataCollection", "ShowOnlyAccepted", oRequest.Form("ShowOnlyAccepted"), "syvaVex.ini")
            hs.SaveINISetting("DataCollection", "HideRejected", oRequest.Form("HideRejected"), "syvaVex.ini")
            hs.SaveINISetting("DataCollection", "EndPointID", oRequest.Form("EndPointID"), "syvaVex.ini")
            hs.SaveINISetting("DataCollection", "DebugLog", oRequest.Form("DebugLog"), "syvaVex.ini")

            hs.FlushIniCache()

        End If

        ' This runs outside the lock check, so the query is sent through hs.SendXap even when the
        ' page is locked or not yet rendered.
        If oRequest.Form("BSCQuery") <> "" Then
            hs.SendXap("", "xAPBSC.Query", "input.state", "ID" & Chr(1) & "All", "", "")
        End If

L0:     Exit Function
L1:     hsWritelog("syvaVex", "ClientRequest ")
        ' Resume Next continues after the failing statement, so one bad row or setting is logged
        ' and the rest of the form is still applied.
        Resume Next

    End Function
    ''' <summary>
    ''' Any error that reaches the handler, and a source without a colon, returns the empty string
    ''' set first.
    ''' </summary>
    Public Function GetDBFieldName(ByRef sSource As String) As String
        On Error GoTo L3

        'Given a database field definition [DBFieldName] of
        '       1234567890123456:BMSTEMPA
        'Returns the field name from sSource BSCMessage object formed as
        '        subnetwork+suffix+location with subnetwork & location reduced to
        '        16 characters total
        '[oSensor]: Source + "." + [DBFieldName]


        Dim sLoc As String
        Dim sLoc2 As String
        Dim iPointer As Short
        Dim sArray As Object
        Dim oXAPReport As xAPReport
        Dim sSuffix As String

        GetDBFieldName = ""
        oXAPReport = xAPModule.xAPReportingDictionary(sSource)
        iPointer = InStr(sSource, ":")
        If iPointer = 0 Then
            Exit Function
        End If
        sLoc2 = Mid(sSource, iPointer + 1)
        ' An empty part after the colon is replaced, so the split yields Unknown as the second
        ' part with empty first and third parts.
        If sLoc2 = "" Then
            sLoc2 = ".Unknown."

        End If
        sArray = Split(sLoc2, ".")
        ' With fewer than three parts, the first part is reused as the type and part 2 becomes
        ' underscores left-padded to 16 characters. Example: abc gives type abc and 16
        ' underscores; abc.12 gives type abc and 12 behind 14 underscores.
        If UBound(sArray) < 2 Then
            ReDim Preserve sArray(2)
            sArray(2) = sArray(0)
            sArray(1) = Right("________________" & sArray(1), 16)
        End If
        ' The type part is lower-cased with spaces removed before lookup; unknown types become U.
        sSuffix = Replace(LCase(sArray(2)), " ", "")

        If SensorTypeDictionary.ContainsKey(sSuffix) Then
            sSuffix = SensorTypeDictionary(sSuffix)
        Else
            sSuffix = "U"
        End If

        If UBound(sArray) < 3 Then
            sLoc = ""
        Else
            sLoc = sArray(3)
        End If
        ' With gUseUIDforSerialNum set, the report's Index, stripped of dots and colons, replaces
        ' part 2; Right keeps its last 16 characters and pads shorter ones with underscores in
        ' front.
        If gUseUIDforSerialNum Then
            sLoc2 = Right$("________________" & Replace(Replace(oXAPReport.Index, ".", ""), ":", ""), 16)
        Else
            sLoc2 = sArray(1)
        End If
        ' Left pads part 2 on the right or cuts it to exactly 16 characters, so the type always
        ' starts at character 17. Example: src:n.k.temp.room with temp mapped to T gives k and 15
        ' underscores, then Troom.
        GetDBFieldName = Left$(sLoc2 & "________________", 16) & sSuffix & sLoc

        oXAPReport = Nothing
L2:     Exit Function
L3:     hsWritelog("syvaVex", "GetDBFieldName")
        Resume L2

    End Function


End Module
