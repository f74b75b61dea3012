''' <summary>
''' Holds the program's shared settings and turns saved ini entries and incoming xAP BSC messages
''' into xAPReport objects. InitApplication reads the settings and the sensor-type suffixes, then
''' rebuilds each saved report from branelorXapDevices.ini; ReadMessage then updates or creates
''' reports as messages arrive. Both file a report under its full source address through NewReport
''' and, when it is not discrete and its subaddress has enough parts, under an analog key through
''' RegisterAnalog, which is what StoreData reads. hs must be set before any ini access, and
''' SensorTypeDictionary must be filled before keys are built, or every type maps to U.
''' </summary>
Module xAPModule

    Public hs As xapHTTPTray.Application
    Public gInitComplete As Boolean
    Public gShutdown As Boolean
    Public gXapUID As String
    Public PLUGIN_XAP_SOURCE As String
    Public gHTTPPort As String
    Public gLockIni As Boolean
    Public gBackground As String
    Public gStyleSheet As String
    Public gTemperatureTable As String
    Public gTemperatureTable2 As String
    Public gUseUIDforSerialNum As Boolean

    ''' <summary>Source address (source:subaddress) to its report.</summary>
    Public xAPReportingDictionary As New Dictionary(Of String, xAPReport)
    ''' <summary>Sensor type (lower case) to the suffix of its field name.</summary>
    Public SensorTypeDictionary As New Dictionary(Of String, String)
    ''' <summary>Analog channel key, as ClientRequest builds it, to that sensor's report.</summary>
    Public AnalogDictionary As New Dictionary(Of String, xAPReport)

    Public Function BooleanTo01(ByVal b As Boolean) As String
        Return If(b, "1", "0")
    End Function

    Public Function IniValue(ByVal sKey As String, Optional ByVal sDefault As String = "") As String
        ' Double quotes are stripped from every value, so "tblX" in the ini reads as tblX.
        Return Replace(hs.GetIniSetting("DataCollection", sKey, sDefault, "syvaVex.ini"), Chr(34), "")
    End Function

    Public Sub SetIniValue(ByVal sKey As String, ByVal sValue As String)
        hs.SaveINISetting("DataCollection", sKey, sValue, "syvaVex.ini")
    End Sub

    ''' <summary>
    ''' The key ClientRequest builds for an analog channel from source:subnetwork.serial.type[.location],
    ''' or "" when the subaddress has fewer parts.
    ''' </summary>
    Private Function AnalogKey(ByVal sSource As String) As String
        ' Example: acme.t.h:1wire.10AA.temperature.lounge gives 1wire, 10AA, temperature and
        ' lounge; temperature maps to T, so the key is 10AATlounge. With no location it is 10AAT,
        ' and an unknown type gives U.
        Dim sv() As String = Split(Mid(sSource, InStr(sSource, ":") + 1), ".")
        Dim sType As String
        If InStr(sSource, ":") = 0 Or UBound(sv) < 2 Then Return ""
        sType = LCase(sv(2))
        sType = If(SensorTypeDictionary.ContainsKey(sType), SensorTypeDictionary(sType), "U")
        Return sv(1) & sType & If(UBound(sv) < 3, "", sv(3))
    End Function

    Private Function NewReport(ByVal sSource As String) As xAPReport
        Dim oReport As New xAPReport
        Dim i As Integer = InStr(sSource, ":")
        ' With no colon the whole text is the source and the subaddress is empty.
        oReport.Source = If(i > 0, Left(sSource, i - 1), sSource)
        oReport.Subaddress = If(i > 0, Mid(sSource, i + 1), "")
        ' An entry already under this address is replaced, so a duplicate ini entry leaves the
        ' later one.
        xAPReportingDictionary(sSource) = oReport
        Return oReport
    End Function

    Private Sub RegisterAnalog(ByVal sSource As String, ByVal oReport As xAPReport)
        Dim sKey As String = AnalogKey(sSource)
        ' Discrete reports never enter AnalogDictionary; two sources with the same key leave the
        ' later report.
        If sKey <> "" And Not oReport.Controllable Then
            SyncLock AnalogDictionary
                AnalogDictionary(sKey) = oReport
            End SyncLock
        End If
    End Sub

    Public Sub InitApplication()
        Dim sEntry As String
        Dim sSource As String
        Dim sValue As String
        Dim i As Integer
        Dim oReport As xAPReport

        gHTTPPort = IniValue("HTTPPort", "8011")
        gTemperatureTable = IniValue("TemperatureTable", "tblPeriodic")
        gTemperatureTable2 = IniValue("TemperatureTable2", "tblHighRate")
        gBackground = IniValue("Background", "Black")
        gStyleSheet = IniValue("StyleSheet", "StyleNoBody.css")
        ' CBool takes True, False or a number; other text throws.
        gLockIni = CBool(IniValue("LockIni", "False"))
        gUseUIDforSerialNum = (IniValue("EndPointID", "0") = "1")

        ' Section entries come back separated by Chr(0) as key=value; entries with no = are
        ' skipped, and keys are lower-cased to match AnalogKey.
        For Each sEntry In Split(hs.GetINISection("SensorType", "syvaVex.ini"), Chr(0))
            i = InStr(sEntry, "=")
            If i > 0 Then SensorTypeDictionary(LCase(Left(sEntry, i - 1))) = Mid(sEntry, i + 1)
        Next

        ' Each report is stored as ;reject;accept;UID;discrete;detected;lastdate;value;name;highrate;view
        For Each sEntry In Split(hs.GetINISection("xAPBSC", "branelorXapDevices.ini"), Chr(0))
            i = InStr(sEntry, "=")
            If i > 0 Then
                sSource = Left(sEntry, i - 1)
                sValue = Mid(sEntry, i + 1)
                oReport = NewReport(sSource)
                With oReport
                    ' The leading separator makes the first item empty, so the fields start at
                    ' item 2; for example ;0;1;;0;;;;;1;0 gives accepted, not rejected, not
                    ' discrete and HighRate.
                    .Reject = (hs.StringItem(sValue, 2, ";") = "1")
                    .Accept = (hs.StringItem(sValue, 3, ";") = "1")
                    .Index = hs.StringItem(sValue, 4, ";")
                    .Controllable = (hs.StringItem(sValue, 5, ";") = "1")
                    ' An empty or unparseable date leaves the field at its default.
                    If IsDate(hs.StringItem(sValue, 6, ";")) Then .DetectedDate = CDate(hs.StringItem(sValue, 6, ";"))
                    .Value = hs.StringItem(sValue, 8, ";")
                    If IsDate(hs.StringItem(sValue, 7, ";")) Then .LastDate = CDate(hs.StringItem(sValue, 7, ";"))
                    .Name = hs.StringItem(sValue, 9, ";")
                    .HighRate = (hs.StringItem(sValue, 10, ";") = "1")
                    .View = (hs.StringItem(sValue, 11, ";") = "1")
                End With
                RegisterAnalog(sSource, oReport)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Collects xAP BSC reports (xAPBSC.event and xAPBSC.info): the value is the text, else the
    ''' level, else the state of the input.state or output.state block.
    ''' </summary>
    Public Sub ReadMessage(ByVal oMsg As xapHTTPTray.XapMessage)
        Dim sBlock As String
        Dim sValue As String
        Dim oReport As xAPReport = Nothing
        Try
            With oMsg
                If Not (.CompareClass("xAPBSC.event") Or .CompareClass("xAPBSC.info")) Then Exit Sub
                ' output.state is read when the message has that block, else input.state.
                sBlock = If(Array.IndexOf(.MsgSection, "output.state") >= 0, "output.state", "input.state")
                sValue = .GetItem(sBlock, "text")
                ' text wins; while the item read reads "Unknown" the value falls back to level,
                ' then to state.
                If sValue = "Unknown" Then sValue = .GetItem(sBlock, "level")
                If sValue = "Unknown" Then sValue = .GetItem(sBlock, "state")
                ' The lock makes the look-up and the creation of a new report one step against
                ' other threads handling messages.
                SyncLock xAPReportingDictionary
                    If Not xAPReportingDictionary.TryGetValue(.MsgSource, oReport) Then
                        oReport = NewReport(.MsgSource)
                        ' Only a first sighting sets DetectedDate; later messages update just the
                        ' UID and the value.
                        oReport.DetectedDate = Now
                    End If
                    oReport.Index = .MsgUID
                    oReport.Value = sValue
                End SyncLock
                RegisterAnalog(.MsgSource, oReport)
            End With
        Catch ex As Exception
            ' A message that fails is logged and dropped.
            hsWritelog("syvaVex", "ReadMessage " & ex.Message)
        End Try
    End Sub

End Module
