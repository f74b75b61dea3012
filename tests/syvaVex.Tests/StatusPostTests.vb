Imports Xunit

Public Class StatusPostTests
    ''' <summary>
    ''' The two sources differ in their first segment, so filtering on "acme" keeps DEV1 and drops
    ''' DEV2; their reported values 21.5 and 73 are what the assertions look for to find each row on
    ''' the page.
    ''' </summary>
    Private Const DEV1 As String = "acme.therm.host1:1wire.10AA.temperature.lounge"
    Private Const DEV2 As String = "other.sw.host2:x.20BB.level.hall"

    ''' <summary>
    ''' Posts the full settings form to /stat with sExtra appended, so a later key in sExtra adds to
    ''' the base fields. HTTPPort is posted as the run's own port, so the saved setting still
    ''' matches after the restart. Row-numbered fields (Accept0, HighRate0, Reject1, Discrete1) set
    ''' flags on the first and second device rows. "SegmentFilter1=+" is a form-encoded space.
    ''' </summary>
    Private Shared Function Post(ByVal run As SyvaVexRun, ByVal sExtra As String) As String
        Return run.Page("/stat", "clientinput=yes&Accept0=1&HighRate0=1&Reject1=1&Discrete1=1&UseSQL=3&Database=data.mdb" &
                        "&SQLSource=&SQLUsername=&SQLPassword=&DataCollectionInterval=5&DataCollectionInterval2=15&TemperatureTable=tblA" &
                        "&TemperatureTable2=tblB&ForecastTable=tblForecast&HTTPPort=" & run.HttpPort & "&StyleSheet=StyleNoBody.css" &
                        "&EndPointID=0&SegmentFilter1=+&Type_temperature=K" & sExtra)
    End Function

    <Fact>
    Public Sub PostSavesFlagsSortFiltersAndSettingsAcrossARestart()
        ' The appended [SensorType] section maps temperature to T; the posted Type_temperature=K
        ' must replace it, and that is checked in syvaVex.ini below.
        Using run As New SyvaVexRun("[SensorType]" & vbCrLf & "temperature=T" & vbCrLf)
            ' Report waits until /stat shows each value, so both rows exist before the first post.
            run.Report(DEV1, "xAPBSC.event", "21.5")
            run.Report(DEV2, "xAPBSC.event", "73")

            ' BSCQuery=1 makes the program send an xAPBSC.Query for ID=All, which the shared peer
            ' checks below. Value=Value sorts on the Value column, ascending the first time.
            Dim sPage As String = Post(run, "&Background=Navy&BSCQuery=1&Value=Value")
            Dim sDevices As String = run.Ini("branelorXapDevices.ini")
            ' Dots are escaped so the regex matches them literally, and the [^;]+ fields accept
            ' any non-empty value. The flag columns differ between the two lines according to the
            ' row-0 and row-1 fields posted.
            Assert.Matches(DEV1.Replace(".", "\.") & "=;0;1;FF\.9999:01;0;[^;]+;[^;]+;21\.5;;1;0" & vbCrLf, sDevices)
            Assert.Matches(DEV2.Replace(".", "\.") & "=;1;0;FF\.9999:01;1;[^;]+;[^;]+;73;;0;0" & vbCrLf, sDevices)
            Dim sIni As String = run.Ini("syvaVex.ini")
            ' The sort key is stored quoted, and the direction is stored as an empty quoted string
            ' after this first, ascending sort.
            For Each sSaved As String In {"UseSQL=3", "Database=data.mdb", "Background=Navy", "TemperatureTable=tblA", "XAPSortKey=""Value""", "XAPSortDirection=""""", "temperature=K"}
                Assert.Contains(sSaved & vbCrLf, sIni)
            Next
            ' The .mdb database name is reported in the log, yet Database=data.mdb is still found
            ' in the ini above.
            Assert.Contains("Database name cannot be .mdb file", run.Log())
            Assert.NotNull(SyvaVexRun.Peer.WaitFor("class=xAPBSC.Query", "ID=All"))
            Assert.Contains("name='Accept0' checked", sPage)
            Assert.Contains("name='Type_temperature' value='K'", sPage)
            ' In ascending order by value, the 21.5 row comes before the 73 row.
            Assert.True(sPage.IndexOf(">21.5</td>") < sPage.IndexOf(">73</td>"))

            ' The same column again sorts descending.
            sPage = Post(run, "&Value=Value")
            ' Posting the same sort column a second time reverses the order.
            Assert.True(sPage.IndexOf(">73</td>") < sPage.IndexOf(">21.5</td>"))
            ' A segment button sorts by its segment's column: E2 puts LEVEL before TEMPERATURE.
            sPage = Post(run, "&E2=E2")
            ' After E2, 73 again precedes 21.5, as the LEVEL segment of DEV2 sorts before
            ' TEMPERATURE.
            Assert.True(sPage.IndexOf(">73</td>") < sPage.IndexOf(">21.5</td>"))

            ' Background=Navy is posted again, so this post keeps the colour the ini already
            ' holds.
            sPage = Post(run, "&SegmentFilter1=acme&Background=Navy")
            Assert.Contains(">21.5</td>", sPage)
            Assert.DoesNotContain(">73</td>", sPage)
            ' The page returned by the locking post already shows LockIni as checked.
            Assert.Contains("name='LockIni' value='1' checked", Post(run, "&SegmentFilter1=acme&LockIni=1&Background=Red"))

            ' Locked: the next post changes nothing.
            Post(run, "&SegmentFilter1=acme&LockIni=1&Background=Red")
            ' The ini still holds Navy after both posts that asked for Red.
            Assert.Contains("Background=Navy" & vbCrLf, run.Ini("syvaVex.ini"))

            ' The restart reads only what was saved under Config, so the checks below show which
            ' settings persist.
            run.Stop()
            run.Start()
            ' A plain GET with no form: the filter, the row flags, the lock and the sensor type
            ' must all come from the saved files.
            sPage = run.Page("/stat")
            Assert.Contains(">21.5</td>", sPage)
            Assert.DoesNotContain(">73</td>", sPage)
            Assert.Contains("name='Accept0' checked", sPage)
            Assert.Contains("name='HighRate0' checked", sPage)
            Assert.Contains("name='LockIni' value='1' checked", sPage)
            Assert.Contains("name='Type_temperature' value='K'", sPage)
        End Using
    End Sub
End Class
