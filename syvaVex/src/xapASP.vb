Module xapASP

    Private SegmentDictionary(11) As SortedDictionary(Of String, String)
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
    Private oDataView As DataView
    Private oSortedRow As DataRowView
    Private fsg As System.Text.StringBuilder

    Public Function StatusPage(ByRef oRequest As xapHTTPTray.Request) As String
        On Error GoTo L1

        StatusPage = xAP_ASP(oRequest)

L0:     Exit Function
L1:     hsWritelog("syvaVex", "StatusPage")
        Resume L0

    End Function

    Private Function xAP_ASP(ByRef oRequest As xapHTTPTray.Request) As String
        On Error GoTo L1

        If Not (oRequest.Form("clientinput") = "") Then ClientRequest(oRequest)

        fsg = New System.Text.StringBuilder()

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

    Private Sub FormatScreen(ByRef oRequest As xapHTTPTray.Request)
        On Error GoTo L1

        Dim i As Short
        Dim sColor As String
        Dim sFqek As String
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
        fsg.Append("<input type='hidden' name='clientinput' value='yes'>")
        fsg.Append("<input type='hidden' name = 'ref_page' value='stat'>")
        fsg.Append("<input type='hidden' name='clientvalue' value='yes'>")
        fsg.Append("<table width 600><tr>")
        fsg.Append(hs.FormatCell("<input type='submit' name ='UpdateButton' value='Save Changes'>", "TABLEROWEVEN", "1", "Center"))
        fsg.Append("</tr><tr><td>&nbsp;</td></tr>")

        'Setup

        For i = 0 To 11
            SegmentDictionary(i) = New SortedDictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
        Next
        If xAPModule.xAPReportingDictionary.Count > 0 Then
            SyncLock xAPModule.xAPReportingDictionary
                For Each oKeyValuePair In xAPModule.xAPReportingDictionary
                    BuildSegmentDictionary(oKeyValuePair.Value)

                Next
            End SyncLock
        End If

        For i = 1 To (12)
            sFilter(i - 1) = Replace(hs.GetIniSetting("DataCollection", "SegmentFilter" & i, "", "syvaVex.ini"), Chr(34), "")
        Next

        '701
        fsg.Append("<table  border='5'  frame='box'><tr>") '572
        fsg.Append(hs.FormatCell("Filter Displayed Messages by xAP  Address and Component Elements", "TABLEHEADER", "6", "Center"))
        fsg.Append("</tr><tr>")

        For i = 1 To 6
            fsg.Append(hs.FormatCell("Add" & i & "&nbsp;" & FilterPulldown(i, sFilter(i - 1)), "TABLEHEADER", "1", "Left"))
        Next
        fsg.Append("</tr><tr>")
        For i = 7 To 12
            fsg.Append(hs.FormatCell("Sub" & i & "&nbsp;" & FilterPulldown(i, sFilter(i - 1)), "TABLEHEADER", "1", "Left"))
        Next

        fsg.Append("</table><p>")

        '700
        fsg.Append("<table  border='5'  frame='box'><tr>") '710
        fsg.Append(hs.FormatCell("xAP Message Reject / Accept / Rename" & "<input type='hidden' name='xapdata' value='1'>", "TABLEHEADER", "10", "Center")) '720
        fsg.Append("</tr><tr>")                                   '420
        fsg.Append(hs.FormatCell("<input type='submit' name='Reject' value='Reject'>", "TABLEHEADER", "1", "Center"))                              '430
        fsg.Append(hs.FormatCell("<input type='submit' name='Accept' value='Accept'>", "TABLEHEADER", "1", "Center"))                              '440
        fsg.Append(hs.FormatCell("<input type='submit' name='View' value='View'>", "TABLEHEADER", "1", "Center"))

        fsg.Append(hs.FormatCell("<input type='submit' name='A1' value='A1'><input type='submit' name='A2' value='A2'><input type='submit' name='A3' value='A3'><input type='submit' name='A4-E1' value='A4-E1'><input type='submit' name='A5-E1' value='A5-E1'><input type='submit' name='A6-E1' value='A6-E1'><input type='submit' name='E2' value='E2'><input type='submit' name='E3' value='E3'><input type='submit' name='E4' value='E4'><input type='submit' name='E5' value='E5'><input type='submit' name='E6' value='E6'>", "TABLEHEADER", "1", "Center"))

        fsg.Append(hs.FormatCell("<input type='submit' name='Discrete' value='Discrete'>", "TABLEHEADER", "1", "Center"))                            '460
        fsg.Append(hs.FormatCell("<input type='submit' name='HighRate' value='HighRate'>", "TABLEHEADER", "1", "Center"))                            '470
        fsg.Append(hs.FormatCell("<input type='submit' name='UID' value='UID'>", "TABLEHEADER", "1", "Center"))                                      '480
        fsg.Append(hs.FormatCell("<input type='submit' name='Detected' value='Detected'>", "TABLEHEADER", "1", "Center"))                            '490
        fsg.Append(hs.FormatCell("<input type='submit' name='LastDate' value='LastDate'>", "TABLEHEADER", "1", "Center"))                            '500
        fsg.Append(hs.FormatCell("<input type='submit' name='Value' value='Value'>", "TABLEHEADER", "1", "Center"))                                '508
        fsg.Append("</tr><tr><td>&nbsp;</td></tr>")                '390

        '400
        '410
        '3420
        '3430
        '3440
        '450
        '3460
        '3470
        '3480
        '3490
        '3500
        '3510
        '520
        '530
        '540
        '550
        '560
        '570
        '580
        '590
        '600
        '610
        '620
        '630
        '640
        '650
        '660
        '670
        '680

        oDS = New DataSet("Sorter")
        oRS = oDS.Tables.Add("Items")

        With oRS.Columns
            .Add("Reject", Type.GetType("System.Boolean"))          '821
            .Add("Accept", Type.GetType("System.Boolean"))          '822
            .Add("Source", Type.GetType("System.String"))           '823
            .Add("DS", Type.GetType("System.String"))               '825
            .Add("SortDC", Type.GetType("System.String"))           '826
            .Add("UID", Type.GetType("System.String"))              '829
            .Add("Index", Type.GetType("System.Int32"))             '1829
            .Add("Controllable", Type.GetType("System.Boolean"))    '2822
            .Add("HighRate", Type.GetType("System.Boolean"))        '3822
            .Add("View", Type.GetType("System.Boolean"))            '4822
            .Add("Detected", Type.GetType("System.DateTime"))       '5822
            .Add("LastDate", Type.GetType("System.DateTime"))       '833
            .Add("Name", Type.GetType("System.String"))             '6829
            .Add("Value", Type.GetType("System.String"))            '7829
            .Add("Add1", Type.GetType("System.String"))             '837
            .Add("Add2", Type.GetType("System.String"))             '847
            .Add("Add3", Type.GetType("System.String"))             '857
            .Add("Add4", Type.GetType("System.String"))             '848
            .Add("Add5", Type.GetType("System.String"))             '957
            .Add("Add6", Type.GetType("System.String"))             '948
            .Add("Sub1", Type.GetType("System.String"))             '867
            .Add("Sub2", Type.GetType("System.String"))             '877
            .Add("Sub3", Type.GetType("System.String"))             '897
            .Add("Sub4", Type.GetType("System.String"))             '817
            .Add("Sub5", Type.GetType("System.String"))             '997
            .Add("Sub6", Type.GetType("System.String"))             '917
        End With                                                   '970
        '990
        i = -1
        Dim bThisShowOnlyAccepted As Boolean = (hs.GetIniSetting("DataCollection", "ShowOnlyAccepted", "0", "syvaVex.ini") = "1")
        Dim bThisHideReject As Boolean = (hs.GetIniSetting("DataCollection", "HideRejected", "0", "syvaVex.ini") = "1")
        If xAPModule.xAPReportingDictionary.Count > 0 Then    '1910
            SyncLock xAPModule.xAPReportingDictionary
                For Each oKeyValuePair In xAPModule.xAPReportingDictionary
                    '1920
                    i = i + 1
                    With oKeyValuePair.Value
                        If Not ((bThisHideReject And .Reject) Or ((.Accept = False) And bThisShowOnlyAccepted)) Then
                            FillSortRecord(oKeyValuePair.Value, i)
                        End If
                    End With

                    '2260
                Next
            End SyncLock
        End If '2270

        oDataView = oRS.DefaultView

        If bThisShowOnlyAccepted Then
            oDataView.RowFilter = "Accept=True"                    '2300
        Else
            oDataView.RowFilter = ""   '2320
        End If   '2350

        On Error Resume Next

        If sSort <> pSort Then
            If pSort = "" Then
                oDataView.Sort = Trim(sSort & " " & sDirection)
            Else
                oDataView.Sort = Trim(sSort & "," & pSort & " " & sDirection)
            End If
        Else
            If sSort <> "" Then oDataView.Sort = Trim(sSort & " " & sDirection)
        End If

        If Err.Number <> 0 Then
            oDataView.Sort = ""
            sSort = ""
            pSort = ""
            hs.SaveINISetting("DataCollection", "XAPSortKey", """""", "syvaVex.ini")
            hs.SaveINISetting("DataCollection", "PriorSortKey", """""", "syvaVex.ini") '2390
        End If '2410

        On Error GoTo L1 '2420

        sColor = "TABLEROWEVEN"

        For Each oSortedRow In oDataView
            sKey = oSortedRow.Item("index").ToString  '1110
            '1200
            sColor = "TABLEROWEVEN"    '1220
            If oSortedRow.Item("Reject") Then          '1230
                sFqek = " checked"                     '1240
            Else
                sFqek = ""                             '1250
            End If

            fsg.Append(hs.FormatCell("<input type='checkbox' value='1' name='Reject" & sKey & "'" & sFqek & ">", sColor, "1", "Center")) '1270

            If oSortedRow.Item("Accept") Then                  '1280
                sFqek = " checked"                             '1290
            Else
                sFqek = ""                                     '1310
            End If

            fsg.Append(hs.FormatCell("<input type='checkbox' value='1' name='Accept" & sKey & "'" & sFqek & ">", sColor, "1", "Center")) '1330

            If oSortedRow.Item("View") Then                  '1470
                sFqek = " checked"                           '1480
            Else
                sFqek = ""                                   '1500
            End If

            fsg.Append(hs.FormatCell("<input type='checkbox' value='1' name='View" & sKey & "'" & sFqek & ">", sColor, "1", "Left")) '1520

            sAddress = oSortedRow.Item("Source").ToString
            iPointer = InStr(sAddress, ":")
            If iPointer > 0 Then iPointer = InStr(iPointer, sAddress, ".")

            fsg.Append(hs.FormatCell(HtmlText(Left(sAddress, iPointer)) & "<br>&nbsp;&nbsp;" & HtmlText(Mid(sAddress, iPointer + 1)), sColor, "1", "Left")) '1340
            '1350
            If oSortedRow.Item("Controllable") Then        '1360  
                sFqek = " checked"                         '1370
            Else
                sFqek = ""                                 '1390
            End If

            fsg.Append(hs.FormatCell("<input type='checkbox' value='1' name='Discrete" & sKey & "'" & sFqek & ">", sColor, "1", "Left")) '1400

            If oSortedRow.Item("HighRate") Then             '1410
                sFqek = " checked"                         '1420
            Else
                sFqek = ""                                 '1440
            End If

            fsg.Append(hs.FormatCell("<input type='checkbox' value='1' name='HighRate" & sKey & "'" & sFqek & ">", sColor, "1", "Left")) '1460

            fsg.Append(hs.FormatCell(HtmlText(oSortedRow.Item("UID").ToString), sColor, "1", "Left")) '1530
            If IsDate(oSortedRow.Item("detected")) Then       '1540
                fsg.Append(hs.FormatCell(CType(oSortedRow.Item("detected"), Date).ToString("yyyy-MM-dd HH:mm"), sColor, "1", "Left")) '1541
            Else
                fsg.Append(hs.FormatCell("&nbsp;", sColor, "1", "Left")) '1550
            End If
            If IsDate(oSortedRow.Item("lastdate")) Then          '1560
                fsg.Append(hs.FormatCell(CType(oSortedRow.Item("lastdate"), Date).ToString("yyyy-MM-dd HH:mm"), sColor, "1", "Left")) '1570
            Else
                fsg.Append(hs.FormatCell("&nbsp;", sColor, "1", "Left")) '1551
            End If
            fsg.Append(hs.FormatCell(HtmlText(oSortedRow.Item("value").ToString), sColor, "1", "Left"))   '1580
            fsg.Append("</tr><tr>") '1610

            If sColor = "TABLEROWEVEN" Then '1630
                sColor = "TABLEROWODD" '1640
            Else
                sColor = "TABLEROWEVEN" '1660
            End If '1690
        Next
        fsg.Append("</tr><tr><td>&nbsp;</td></tr>")
        AddDatabase(fsg)                                '380
        AddMisc(fsg)
        AddType(fsg)
        fsg.Append("</tr><tr><td>&nbsp;</td></tr>")
        fsg.Append(hs.FormatCell("<input type='submit' name ='UpdateButton' value='Save Changes'>", "TABLEROWEVEN", "1", "Center")) '361
        fsg.Append("<IFRAME frameborder=0 scrolling='no' name='hiddenframe' cols='0' rows='0' width='0' height='0' size='0'>") '1700
        fsg.Append("</IFRAME>") '1710
        fsg.Append("</tr></table></table></form></small></center></div>") '1720
        fsg.Append(hs.CustomFooter(""))

L0:     fs = Nothing
        Exit Sub                                   '1730
L1:     hsWritelog("syvaVex", "xapASP FormatScreen") '1740
        Resume L0

    End Sub

    Private Sub BuildSegmentDictionary(ByVal oXapReport As xAPReport)
        On Error GoTo L1

        '101

        Dim sLongAddress As String
        Dim sSubAddress As String
        Dim sLongSource As String
        Dim sArray() As String
        Dim iPointer As Short

        With oXapReport                       '102
            sSubAddress = .Source
            sLongSource = .Subaddress
            sLongAddress = ""               '140
            If sLongSource <> "" Then             '150
                '160
                sArray = Split(sLongSource, ".") '170
                ReDim Preserve sArray(6)
                sLongAddress = sArray(0)        '180

                For iPointer = 1 To 6 '190
                    If sArray(iPointer) <> "" Then '210
                        If SegmentDictionary(iPointer + 5).ContainsKey(sArray(iPointer)) = False Then         '310
                            SegmentDictionary(iPointer + 5).Add(sArray(iPointer), "")  '410
                        End If
                    End If    '510
                Next        '610
            End If   '710
            sLongSource = .Source & "." & sLongAddress

        End With '810
        '102
        If sLongSource <> "" Then             '103
            sArray = Split(sLongSource, ".") '104
            ReDim Preserve sArray(5)
            For iPointer = 0 To 5 '105
                If sArray(iPointer) <> "" Then '106
                    If SegmentDictionary(iPointer).ContainsKey(sArray(iPointer)) = False Then '107
                        SegmentDictionary(iPointer).Add(sArray(iPointer), "") '108
                    End If
                End If '109
            Next '120
        End If      '130

L0:     Exit Sub '140
L1:     hsWritelog("syvaVex", "BuildSegmentDictionary") '2990
        Resume L0 '3000

    End Sub

    Private Function FilterPulldown(ByVal iSegment As Short, ByVal sSelected As String) As String
        On Error GoTo L1

        Dim fsW As New FastString
        Dim sKey As String
        Dim oKeyValuePair As KeyValuePair(Of String, String)

        With fsW
            .Add("<select class='formdropdown' name='SegmentFilter" & iSegment & "' size='1'>") '30
            If sSelected = "" Then
                .Add("<option selected=' '> ") '80
                '90
            Else
                .Add("<option value=' '> ") '100
                '110
            End If
        End With        '120
        If SegmentDictionary(iSegment - 1).Count > 0 Then

            For Each oKeyValuePair In SegmentDictionary(iSegment - 1)
                sKey = oKeyValuePair.Key
                If UCase(sSelected) = UCase(sKey) Then
                    fsW.Add("<option selected='") '81
                    '91
                Else
                    fsW.Add("<option value='") '101
                    '111
                End If
                fsW.Add(HtmlText(sKey)) '130
                fsW.Add("'>") '140
                fsW.Add(HtmlText(sKey)) '150
                fsW.Add("</option>") '160
            Next
        End If
        fsW.Add("</select>") '180

        FilterPulldown = fsW.Value '190
        fsW = Nothing '200
L0:     Exit Function '210
L1:     hsWritelog("syvaVex", "FilterPulldown") '220
        Resume L0

    End Function

    Private Function HtmlText(ByVal sText As String) As String
        If sText Is Nothing Then Return ""
        Return sText.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace(Chr(34), "&quot;").Replace("'", "&#39;")
    End Function

    Private Sub FillSortRecord(ByRef oXAPReport As xAPReport, ByRef iIndex As Integer)

        '10
        Dim sLongAddress As String
        Dim sSubAddress As String
        Dim sLongSource As String
        Dim sLoc As String
        Dim iPointer As Integer
        Dim sArray() As String
        Dim sArray3() As String
        Dim oRow As DataRow
        Dim sSource As String

        On Error GoTo L1                             '2990
        '3000
        With oXAPReport
            sSubAddress = .Source             '21
            sLongSource = .Subaddress             '41
            If sLongSource <> "" Then  '141
                sArray3 = Split(sLongSource, ".") '171
                ReDim Preserve sArray3(6)
                sLongAddress = sArray3(0)      '181

                For iPointer = 6 To 11    '201
                    If sFilter(iPointer) <> "" Then
                        If UCase(sFilter(iPointer)) <> UCase(sArray3(iPointer - 5)) Then
                            Exit Sub '221
                        End If    '231
                    End If
                    '241
                Next '251
            Else
                Exit Sub
            End If '261
            If sSubAddress <> "" Then '401
                sArray = Split(.Source & "." & sLongAddress, ".") '421
                ReDim Preserve sArray(5)
                For iPointer = 0 To 5 '431
                    If sFilter(iPointer) <> "" Then
                        If UCase(sFilter(iPointer)) <> UCase(sArray(iPointer)) Then
                            Exit Sub '461
                        End If    '471
                    End If
                Next      '481
            Else
                Exit Sub
            End If

            oRow = oRS.NewRow

            sSource = sSubAddress & ":" & sLongSource
            oRow.Item("Source") = sSource     '841
            sSubAddress = sSource
            sSource = sSource & "." & sLongAddress
            oRow.Item("Add1") = sSource    '851
            iPointer = InStr(sSource, ".") '871
            If iPointer > 0 Then              '891
                sSource = Mid(sSource, iPointer + 1) '901
                oRow.Item("Add2") = sSource     '911
                iPointer = InStr(sSource, ".") '921
                If iPointer > 0 Then '941
                    sSource = Mid(sSource, iPointer + 1) '951
                    oRow.Item("Add3") = sSource  '961
                    iPointer = InStr(sSource, ".") '971
                    If iPointer > 0 Then        '991
                        sSource = Mid(sSource, iPointer + 1) '1001
                        oRow.Item("Add4") = sSource   '1011
                        iPointer = InStr(sSource, ".") '1021
                        If iPointer > 0 Then       '1041
                            sSource = Mid(sSource, iPointer + 1) '1051
                            oRow.Item("Add5") = sSource   '1061
                            iPointer = InStr(sSource, ".") '1101
                            If iPointer > 0 Then '1151
                                sSource = Mid(sSource, iPointer + 1)  '1161
                                oRow.Item("Add6") = sSource '1171
                            Else
                                oRow.Item("Add6") = "" '1191
                            End If
                        Else
                            oRow.Item("Add5") = ""  '1221
                            oRow.Item("Add6") = "" '1241
                        End If
                    Else
                        oRow.Item("Add4") = "" '1261
                        oRow.Item("Add5") = ""   '1281
                        oRow.Item("Add6") = ""
                    End If
                Else
                    oRow.Item("Add3") = ""  '1301
                    oRow.Item("Add4") = "" '1321
                    oRow.Item("Add5") = ""  '1341
                    oRow.Item("Add6") = ""
                End If
            Else
                oRow.Item("Add2") = "" '1361
                oRow.Item("Add3") = ""   '1381
                oRow.Item("Add4") = "" '1401
                oRow.Item("Add5") = ""   '1421
                oRow.Item("Add6") = ""
            End If

            If sLongSource = "" Then
                oRow.Item("Sub1") = "" '1441
                oRow.Item("Sub2") = ""  '1481
                oRow.Item("Sub3") = "" '1521
                oRow.Item("Sub4") = ""   '1561
                oRow.Item("Sub5") = "" '1601
                oRow.Item("Sub6") = ""  '1641
            Else
                sLoc = UCase(sLongSource)         '1682
                iPointer = InStr(sLoc, ".") '1701
                If iPointer > 0 Then '1721
                    sLoc = Mid(sLoc, iPointer + 1)  '1741
                End If '1751
                sSource = sLoc
                oRow.Item("Sub1") = sSource & sSubAddress '1791
                iPointer = InStr(sSource, ".") '1831
                If iPointer > 0 Then            '1841
                    sSource = Mid(sSource, iPointer + 1) '1861
                    oRow.Item("Sub2") = sSource & sSubAddress '1901
                    iPointer = InStr(sSource, ".") '1941
                    If iPointer > 0 Then       '1961
                        sSource = Mid(sSource, iPointer + 1) '1981
                        oRow.Item("Sub3") = sSource & sSubAddress '2021
                        iPointer = InStr(sSource, ".") '2061
                        If iPointer > 0 Then       '2081
                            sSource = Mid(sSource, iPointer + 1) '2101
                            oRow.Item("Sub4") = sSource & sSubAddress '2141
                            iPointer = InStr(sSource, ".") '2181
                            If iPointer > 0 Then      '2201
                                sSource = Mid(sSource, iPointer + 1) '2221
                                oRow.Item("Sub5") = sSource & sSubAddress '2261
                                iPointer = InStr(sSource, ".") '2301
                                If iPointer > 0 Then '2321
                                    sSource = Mid(sSource, iPointer + 1) '2341
                                    oRow.Item("Sub6") = sSource & sSubAddress '2381
                                Else
                                    oRow.Item("Sub6") = "" '2421
                                End If
                            Else
                                oRow.Item("Sub5") = ""  '2461
                                oRow.Item("Sub6") = "" '2481
                            End If
                        Else
                            oRow.Item("Sub4") = ""  '2521
                            oRow.Item("Sub5") = ""  '2541
                            oRow.Item("Sub6") = ""  '2561
                        End If
                    Else
                        oRow.Item("Sub3") = ""    '2601
                        oRow.Item("Sub4") = ""    '2621
                        oRow.Item("Sub5") = ""    '2641
                        oRow.Item("Sub6") = "" '2661
                    End If
                Else
                    oRow.Item("Sub2") = ""     '2681
                    oRow.Item("Sub3") = ""     '2701
                    oRow.Item("Sub4") = ""     '2721
                    oRow.Item("Sub5") = ""     '2741
                    oRow.Item("Sub6") = ""
                End If
            End If

            oRow.Item("UID") = .Index
            oRow.Item("Index") = iIndex
            oRow.Item("Reject") = .Reject
            oRow.Item("Accept") = .Accept
            oRow.Item("Controllable") = .Controllable      '2861
            oRow.Item("HighRate") = .HighRate            '3861
            oRow.Item("view") = .View                      '4861
            oRow.Item("Detected") = .DetectedDate           '5861
            oRow.Item("LastDate") = .LastDate              '5861
            oRow.Item("Value") = .Value                      '7861
            oRow.Item("Name") = .Name     '5861

            oRS.Rows.Add(oRow)                   '2950
        End With                                '2990
L0:     Exit Sub
L1:     hsWritelog("syvaVex", "FillSortRow")  '3000
        Resume Next
        Resume L0  '3010

    End Sub

    Public Sub AddDatabase(ByRef fs As System.Text.StringBuilder)
        On Error GoTo L1

        Dim sState As String '40
        Dim sUseACCESS As String '50
        Dim sUseMySQL As String '50
        Dim sUseSQLServer As String '50
        Dim sUseSQLLite As String
        Dim sUseACCESS0 As String '50
        With fs                 '70
            .Append("<table border='0'>&nbsp;</table><Table width='600' border='5' frame='box'><tr>") '80
            .Append(hs.FormatCell("Database Options", "TABLEHEADER", "2", "Center")) '90
            .Append("</tr><tr>") '100
            .Append(hs.FormatCell("Database Path (Access) or Database Name (SQL/MySQL)<br><input type='text' size='80' value='" & Replace(hs.GetIniSetting("DataCollection", "Database", gHomeseerPath & slash & "Data" & slash & "syvaVex" & slash & "syvaVex.mdb", "syvaVex.ini"), Chr(34), "") & "' name='Database'>", "TABLEROWODD", "2", "Center"))
            '91
            .Append("</tr><tr>") '110
            sUseSQLLite = hs.GetIniSetting("DataCollection", "UseSQL", "", "syvaVex.ini")

            If sUseSQLLite = "3" Then
                sState = " checked"
                sUseMySQL = ""
                sUseSQLServer = ""
                sUseACCESS0 = ""
                '30
            ElseIf sUseSQLLite = "2" Then
                sState = ""
                sUseMySQL = " checked"
                sUseSQLServer = ""
                sUseACCESS0 = ""
                '30
            ElseIf sUseSQLLite = "1" Then
                sState = ""
                sUseSQLServer = " checked"
                sUseMySQL = ""
                sUseACCESS0 = ""
                '30
            Else
                sState = ""
                sUseACCESS0 = " checked"
                sUseSQLServer = ""
                sUseMySQL = ""
            End If

            If gLinux = False Then
                sUseACCESS = "<input type='radio' name='usesql' value='0' " & sUseACCESS0 & ">&nbsp;Access&nbsp;&nbsp;&nbsp;"
            Else
                sUseACCESS = ""
            End If

            .Append(hs.FormatCell(sUseACCESS & "<input type='radio' name='usesql' value='3' " & sState & ">&nbsp;SQL Lite&nbsp;&nbsp;&nbsp;<input type='radio' name='usesql' value='2' " & sUseMySQL & ">&nbsp;MySQL&nbsp;&nbsp;&nbsp;&nbsp;<input type='radio' name='usesql' value='1' " & sUseSQLServer & ">&nbsp;SQL Server&nbsp;&nbsp;&nbsp;SQL Source&nbsp;<input type='text' size='20' value='" & Replace(hs.GetIniSetting("DataCollection", "SQLSource", "", "syvaVex.ini"), Chr(34), "") & "' name='SQLSource'><br>SQL/MySQL Username&nbsp;<input type='text' size='12' value='" & Replace(hs.GetIniSetting("DataCollection", "SQLUsername", "", "syvaVex.ini"), Chr(34), "") & "' name='SQLUsername'>&nbsp;&nbsp;&nbsp;SQL/MySQL Password&nbsp;<input type='password' size='12' value='" & Replace(hs.GetIniSetting("DataCollection", "SQLPassword", "", "syvaVex.ini"), Chr(34), "") & "' name='SQLPassword'><br>Note: for SQL Server Integrated Security leave username and password settings blank", "TABLEROWODD", "2", "Center"))
            '240
            .Append("</tr><tr>") '170
            .Append(hs.FormatCell("Periodic Table Name&nbsp;<input type='text' name='TemperatureTable' value='" & hs.GetIniSetting("DataCollection", "TemperatureTable", "tblPeriodic", "syvaVex.ini") & "' size = '20'>", "TABLEROWODD", "1", "Center"))
            '180
            .Append(hs.FormatCell("High Rate Table Name&nbsp;<input type='text' name='TemperatureTable2' value='" & hs.GetIniSetting("DataCollection", "TemperatureTable2", "tblHighRate", "syvaVex.ini") & "' size = '20'>", "TABLEROWODD", "1", "Center"))
            '190
            .Append("</tr><tr>") '200
            .Append(hs.FormatCell("Periodic Data Storage Interval&nbsp;<input type='text' name='DataCollectionInterval' value='" & hs.GetIniSetting("DataCollection", "DataCollectionInterval", "5", "syvaVex.ini") & "' size = '3'>&nbsp;Minutes", "TABLEROWODD", "1", "Center"))
            '210
            .Append(hs.FormatCell("High Rate Data Storage Interval&nbsp;<input type='text' name='DataCollectionInterval2' value='" & hs.GetIniSetting("DataCollection", "DataCollectionInterval2", "15", "syvaVex.ini") & "' size = '3'>&nbsp;Seconds", "TABLEROWODD", "1", "Center"))
            '220
            .Append("</tr><tr>") '230
            .Append(hs.FormatCell("Weather Table&nbsp;<input type='text' name='ForecastTable' value='" & hs.GetIniSetting("DataCollection", "ForecastTable", "tblForecast", "syvaVex.ini") & "' size = '20'>", "TABLEROWEVEN", "2", "Center"))
            '330
            .Append("</tr><tr>") '250
            If hs.GetIniSetting("DataCollection", "EndPointID", "0", "syvaVex.ini") = "1" Then '260
                sUseSQLServer = " checked" '270
                sUseMySQL = "" '280
            Else '290
                sUseMySQL = " checked" '300
                sUseSQLServer = ""   '310

            End If '320
            .Append(hs.FormatCell("BSC End Point Unique ID for Table/Field Names:&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;<input type='radio' name='EndPointID' value='0'" & sUseMySQL & ">&nbsp;address:x.ID.y&nbsp;&nbsp;&nbsp;<input type='radio' name='EndPointID' value='1'" & sUseSQLServer & ">&nbsp;UID", "TABLEROWEVEN", "2", "Center"))
            '160
            .Append("</tr></table>")
        End With                '1170

L0:     Exit Sub
L1:     hsWritelog("syvaVex", "AddDatabase")
        Resume L0
    End Sub

    Private Sub AddMisc(ByRef fs As System.Text.StringBuilder)
        On Error GoTo L1
        Dim sColor1 As String '20

        With fs
            .Append("<br><Table width='600' border='5' frame='box'><tr>") '340
            .Append(hs.FormatCell("HTTP / Browser / Miscellaneous", "TABLEHEADER", "2", "Center")) '350
            .Append("</tr><tr>") '360
            .Append(hs.FormatCell("HTTP Server Port&nbsp;<input type='text' name='HTTPPort' value='" & hs.GetIniSetting("DataCollection", "HTTPPort", "8011", "syvaVex.ini") & "' size = '5'>", "TABLEROWODD", "2", "Center"))
            '370
            .Append("</tr><tr>") '380
            .Append(hs.FormatCell("Browser Background<input type='text' size='8' value='" & Replace(hs.GetIniSetting("DataCollection", "Background", "Black", "syvaVex.ini"), Chr(34), "") & "' name='Background'>", "TABLEROWEVEN", "1", "Center")) '390
            .Append(hs.FormatCell("Style Sheet<input type='text' size='18' value='" & Replace(hs.GetIniSetting("DataCollection", "StyleSheet", "StyleNoBody.css", "syvaVex.ini"), Chr(34), "") & "' name='StyleSheet'>", "TABLEROWODD", "1", "Center")) '400

            If hs.GetIniSetting("DataCollection", "ShowOnlyAccepted", "0", "syvaVex.ini") = "1" Then '410
                sColor1 = " checked" '420
            Else '430
                sColor1 = "" '440

            End If '450
            .Append("</tr><tr>")                       '460
            .Append(hs.FormatCell("<input type='checkbox' name='ShowOnlyAccepted' value='1'" & sColor1 & ">&nbsp;Show Only Accepted BSC&nbsp;", "TABLEROWODD", "1", "Center")) '470
            If hs.GetIniSetting("DataCollection", "HideRejected", "0", "syvaVex.ini") = "1" Then '480
                sColor1 = " checked" '490
            Else '500
                sColor1 = "" '510

            End If '520

            .Append(hs.FormatCell("<input type='checkbox' name='HideRejected' value='1'" & sColor1 & ">&nbsp;Hide Rejected&nbsp;", "TABLEROWODD", "1", "Center")) '530
            If gLockIni = True Then '540
                sColor1 = " checked" '550
            Else '560
                sColor1 = "" '570
            End If '580
            .Append("</tr><tr>")  '590
            .Append(hs.FormatCell("<input type='checkbox' name='LockIni' value='1'" & sColor1 & ">&nbsp;Lock Ini&nbsp;", "TABLEROWODD", "1", "Center")) '591

            If hs.GetIniSetting("DataCollection", "DebugLog", "0", "syvaVex.ini") = "1" Then '481
                sColor1 = " checked" '491
            Else '501
                sColor1 = "" '511
            End If '591

            .Append(hs.FormatCell("<input type='checkbox' name='DebugLog' value='1'" & sColor1 & ">&nbsp;Debug&nbsp;", "TABLEROWODD", "1", "Center")) '600
            '610

            .Append("</tr></Table>")
        End With        '620

L0:     Exit Sub   '630
L1:     hsWritelog("syvaVex", "AddMisc") '640
        Resume L0 '650

    End Sub

    Private Sub AddType(ByRef fs As System.Text.StringBuilder)
        On Error GoTo L1
        Dim iCount As Short = 0 ' 10
        Dim x As Short
        Dim sColor As String = "TABLEROWODD" ' 20
        Dim oKeyValuePair As KeyValuePair(Of String, String)

        With fs
            .Append("<br><Table width='600' border='5' frame='box'><tr>") '340
            .Append(hs.FormatCell("Sensor Type Suffix Field Definitions", "TABLEHEADER", 6, "Center")) '350
            .Append("</tr><tr>")

            For Each oKeyValuePair In xAPModule.SensorTypeDictionary
                .Append(hs.FormatCell(oKeyValuePair.Key, sColor, "1", "Right"))
                .Append(hs.FormatCell("<input type='text' size = '2' name='Type_" & Replace(oKeyValuePair.Key, " ", "") & "' value='" & oKeyValuePair.Value & "'>", sColor, "1", "Left"))
                iCount = (iCount + 1) Mod 3
                If iCount = 0 Then .Append("</tr><tr>")
            Next

            If iCount = 0 Then iCount = 3 ' the last row is already full
            For x = iCount To 2
                .Append(hs.FormatCell("&nbsp;", sColor, "1", "Right"))
                .Append(hs.FormatCell("&nbsp;", sColor, "1", "Right"))
            Next            '610
            .Append("</tr></Table>")
        End With        '620

L0:     Exit Sub '630
L1:     hsWritelog("syvaVex", "AddType") '640
        Resume L0 '650

    End Sub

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

    Public Function LocalLinks() As String
        Dim fs As New System.Text.StringBuilder
        fs.Append("<center>")
        fs.Append("<a href=""/stat"" target=""_top"">xAP Data</a> |")
        fs.Append("<a href=""/mess"" target=""_top"">Messages</a> |")

        LocalLinks = fs.ToString
        fs = Nothing

    End Function

    Public Function ClientRequest(ByVal oRequest As xapHTTPTray.Request) As Boolean
        On Error GoTo L1

        Dim sv As Object
        Dim bTemp As Boolean = (oRequest.Form("LockIni") <> "")
        Dim sSubnetwork As String
        Dim iRow As Short
        Dim sFilter As String
        Dim sKey As String
        Dim sDirty As String
        Dim sLoc As String
        Dim sLoc2 As String
        Dim oXAPReport As xAPReport
        Dim bView As Boolean
        Dim sDBFieldType As String
        Dim sLongSource As String
        Dim sSensor As String


        If bTemp And Not gLockIni Then
            hs.SaveINISetting("DataCollection", "LockIni", """" & bTemp & """", "syvaVex.ini")
            hs.FlushIniCache()
        ElseIf Not bTemp And gLockIni Then
            gLockIni = bTemp
            hs.SaveINISetting("DataCollection", "LockIni", """" & gLockIni & """", "syvaVex.ini")
        End If
        gLockIni = bTemp

        If gLockIni = False And Not (oDataView Is Nothing) Then
            For Each oSortedRow In oDataView

                sDirty = oSortedRow.Item("Source")
                sKey = oSortedRow.Item("Index")

                If xAPModule.xAPReportingDictionary.ContainsKey(sDirty) Then

                    oXAPReport = xAPModule.xAPReportingDictionary(sDirty)
                    oXAPReport.Reject = (oRequest.Form("Reject" & sKey) <> "")
                    oXAPReport.Accept = (oRequest.Form("Accept" & sKey) <> "")
                    oXAPReport.Controllable = (oRequest.Form("Discrete" & sKey) <> "")
                    oXAPReport.HighRate = (oRequest.Form("HighRate" & sKey) <> "")
                    bView = (oRequest.Form("View" & sKey) <> "")
                    If bView And Not oXAPReport.View Then  '1450
                        If oXAPReport.HighRate Then
                            bView = Database.CreateView(sDirty, gTemperatureTable2)
                        Else
                            bView = Database.CreateView(sDirty, gTemperatureTable)
                        End If
                    ElseIf bView = False And oXAPReport.View Then
                        Database.DeleteView((sDirty))
                    End If
                    oXAPReport.View = bView
                    If bView Then oXAPReport.Accept = True

                    hs.SaveINISetting("xAPBSC", sDirty, ";" & BooleanTo01(oXAPReport.Reject) & ";" & BooleanTo01(oXAPReport.Accept) & ";" & oSortedRow.Item("UID") & ";" & BooleanTo01(oXAPReport.Controllable) & ";" & oSortedRow.Item("Detected").ToString() & ";" & oSortedRow.Item("LastDate").ToString() & ";" & oSortedRow.Item("Value").ToString() & ";" & oSortedRow.Item("Name") & ";" & BooleanTo01(oXAPReport.HighRate) & ";" & BooleanTo01(oXAPReport.View), "branelorXapDevices.ini")

                    sSubnetwork = ""

                    If oXAPReport.Controllable = False Then
                        iRow = InStr(sDirty, ":")
                        If iRow > 0 Then
                            sLongSource = Mid(sDirty, iRow + 1)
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
                                    sSubnetwork = sLoc2 & sDBFieldType & sLoc
                                End If

                            End If
                        End If
                    End If

                    If sSubnetwork <> "" Then
                        If AnalogDictionary.ContainsKey(sSubnetwork) Then
                            AnalogDictionary(sSubnetwork).HighRate = oXAPReport.HighRate
                        End If
                    End If
                    oXAPReport = Nothing
                End If
            Next

            sFilter = oRequest.Form("Alias") & oRequest.Form("Value") & oRequest.Form("Received") & oRequest.Form("A1") & oRequest.Form("A2") & oRequest.Form("A3") & oRequest.Form("A4-E1") & oRequest.Form("A5-E1") & oRequest.Form("A6-E1") & oRequest.Form("E2") & oRequest.Form("E3") & oRequest.Form("E4") & oRequest.Form("E5") & oRequest.Form("E6") & oRequest.Form("Discrete") & oRequest.Form("UID") & oRequest.Form("Source") & oRequest.Form("Reject") & oRequest.Form("HighRate") & oRequest.Form("Detected") & oRequest.Form("View") & oRequest.Form("LastDate") & oRequest.Form("Accept")


            ' The segment buttons and Discrete name their columns: A1 is Add1, E2 is Sub2.
            If sFilter Like "A#*" Then sFilter = "Add" & Mid(sFilter, 2, 1)
            If sFilter Like "E#" Then sFilter = "Sub" & Mid(sFilter, 2, 1)
            If sFilter = "Discrete" Then sFilter = "Controllable"
            If sFilter <> "" Then
                sSort = sFilter
                If sSort = pSort Then
                    If sDirection = "" Then
                        sDirection = ("DESC")
                    Else
                        sDirection = "" '1590
                    End If
                Else
                    pSort = sSort '1610
                    sDirection = ""
                End If
                hs.SaveINISetting("DataCollection", "PriorSortKey", """" & pSort & """", "syvaVex.ini")
                hs.SaveINISetting("DataCollection", "XAPSortKey", """" & sSort & """", "syvaVex.ini")
                hs.SaveINISetting("DataCollection", "XAPSortDirection", """" & sDirection & """", "syvaVex.ini")

            End If


            For iRow = 1 To 12
                sFilter = Trim(oRequest.Form("SegmentFilter" & iRow))
                hs.SaveINISetting("DataCollection", "SegmentFilter" & iRow, """" & sFilter & """", "syvaVex.ini")
            Next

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

            Dim sKeys As New List(Of String)(xAPModule.SensorTypeDictionary.Keys)
            '851
            For Each sKey In sKeys
                '852
                sSensor = Replace(sKey, " ", "")
                '853
                sLongSource = oRequest.Form("Type_" & sSensor)
                '854
                If sLongSource <> "" Then
                    '855
                    hs.SaveINISetting("SensorType", sKey, sLongSource, "syvaVex.ini")
                    '856
                    SensorTypeDictionary(sSensor) = sLongSource
                End If
                '857
            Next
            '858
            '731
            hs.SaveINISetting("DataCollection", "Database", sDatabaseName, "syvaVex.ini")

            '741
            hs.SaveINISetting("DataCollection", "SQLPassword", oRequest.Form("SQLPassword"), "syvaVex.ini")
            '751
            hs.SaveINISetting("DataCollection", "SQLUsername", oRequest.Form("SQLUsername"), "syvaVex.ini")
            '860
            hs.SaveINISetting("DataCollection", "UseSQL", sUseSQL, "syvaVex.ini")
            '870
            hs.SaveINISetting("DataCollection", "SQLSource", oRequest.Form("SQLSource"), "syvaVex.ini")
            '880
            hs.SaveINISetting("DataCollection", "DataCollectionInterval", oRequest.Form("DataCollectionInterval"), "syvaVex.ini")
            '890
            hs.SaveINISetting("DataCollection", "DataCollectionInterval2", oRequest.Form("DataCollectionInterval2"), "syvaVex.ini")
            '910
            hs.SaveINISetting("DataCollection", "TemperatureTable", oRequest.Form("TemperatureTable"), "syvaVex.ini")
            '920
            hs.SaveINISetting("DataCollection", "TemperatureTable2", oRequest.Form("TemperatureTable2"), "syvaVex.ini")
            '930
            hs.SaveINISetting("DataCollection", "ForecastTable", oRequest.Form("ForecastTable"), "syvaVex.ini")
            '940
            hs.SaveINISetting("DataCollection", "HTTPPort", oRequest.Form("HTTPPort"), "syvaVex.ini")
            '950
            hs.SaveINISetting("DataCollection", "Background", oRequest.Form("Background"), "syvaVex.ini")
            '960
            hs.SaveINISetting("DataCollection", "StyleSheet", oRequest.Form("StyleSheet"), "syvaVex.ini")
            '970
            hs.SaveINISetting("DataCollection", "ShowOnlyAccepted", oRequest.Form("ShowOnlyAccepted"), "syvaVex.ini")
            '980
            hs.SaveINISetting("DataCollection", "HideRejected", oRequest.Form("HideRejected"), "syvaVex.ini")
            '990
            hs.SaveINISetting("DataCollection", "EndPointID", oRequest.Form("EndPointID"), "syvaVex.ini")
            '941
            hs.SaveINISetting("DataCollection", "DebugLog", oRequest.Form("DebugLog"), "syvaVex.ini")

            hs.FlushIniCache()

        End If

        If oRequest.Form("BSCQuery") <> "" Then '1010
            hs.SendXap("", "xAPBSC.Query", "input.state", "ID" & Chr(1) & "All", "", "") '1020
        End If

L0:     Exit Function
L1:     hsWritelog("syvaVex", "ClientRequest ")
        Resume Next
        Resume L0 '1060

    End Function
    Public Function GetDBFieldName(ByRef sSource As String) As String
        On Error GoTo L3

        'Given a database field definition [DBFieldName] of
        '       1234567890123456:BMSTEMPA
        'Returns the field name from sSource BSCMessage object formed as
        '        subnetwork+SoFar+location with subnetwork & location reduced to
        '        16 characters total
        '[oSensor]: Source + "." + [DBFieldName]


        Dim sLoc As String
        Dim sLoc2 As String
        Dim iPointer As Short
        Dim sArray As Object
        Dim oXAPReport As xAPReport
        Dim sSoFar As String

        GetDBFieldName = ""
        oXAPReport = xAPModule.xAPReportingDictionary(sSource)
        '40
        iPointer = InStr(sSource, ":")
        If iPointer = 0 Then
            Exit Function
        End If
        '60
        sLoc2 = Mid(sSource, iPointer + 1)
        '80
        If sLoc2 = "" Then
            sLoc2 = ".Unknown."

        End If
        '110
        sArray = Split(sLoc2, ".")
        If UBound(sArray) < 2 Then
            ReDim Preserve sArray(2)
            sArray(2) = sArray(0)
            sArray(1) = Right("________________" & sArray(1), 16)
        End If
        sSoFar = Replace(LCase(sArray(2)), " ", "")      '170

        If SensorTypeDictionary.ContainsKey(sSoFar) Then
            sSoFar = SensorTypeDictionary(sSoFar)
        Else
            sSoFar = "U"
        End If

        '180
        If UBound(sArray) < 3 Then
            sLoc = ""
        Else
            sLoc = sArray(3)
        End If
        '230
        If gUseUIDforSerialNum Then
            sLoc2 = Right$("________________" & Replace(Replace(oXAPReport.Index, ".", ""), ":", ""), 16)
        Else
            sLoc2 = sArray(1)
        End If
        '250
        GetDBFieldName = Left$(sLoc2 & "________________", 16) & sSoFar & sLoc

        oXAPReport = Nothing
L2:     Exit Function
L3:     hsWritelog("syvaVex", "GetDBFieldName")
        Resume L2

    End Function


End Module
