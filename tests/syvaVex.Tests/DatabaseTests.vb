Imports System.IO
Imports Mono.Data.Sqlite
Imports Xunit

Public Class DatabaseTests
    ''' <summary>
    ''' Source and the start of the subaddress shared by every sensor; each adds
    ''' serial.type.location.
    ''' </summary>
    Private Const SENSORS As String = "acme.t.h:1wire."

    ''' <summary>
    ''' Rows come back as name=value pairs joined by |; a SqliteException gives an empty list, so
    ''' callers can poll until the table exists.
    ''' </summary>
    Private Shared Function Query(ByVal sDb As String, ByVal sSQL As String) As List(Of String)
        Dim rows As New List(Of String)
        Try
            Using cn As New SqliteConnection("Data Source=" & sDb)
                cn.Open()
                Using rd = New SqliteCommand(sSQL, cn).ExecuteReader()
                    Do While rd.Read()
                        rows.Add(String.Join("|", Enumerable.Range(0, rd.FieldCount).Select(Function(i) rd.GetName(i) & "=" & rd(i).ToString())))
                    Loop
                End Using
            End Using
        Catch ex As SqliteException
            ' Not there yet.
        End Try
        Return rows
    End Function

    Private Shared Function Post(ByVal run As SyvaVexRun, ByVal sDb As String, ByVal sView As String) As String
        ' The form flags repeat the ini flags of the five sensors by position: 0 lounge accepted,
        ' 1 hall accepted and high-rate, 3 cellar rejected, 4 porch discrete; 2 attic is not
        ' accepted.
        Return run.Page("/stat", "clientinput=yes&Accept0=1&Accept1=1&HighRate1=1&Reject3=1&Accept3=1&Accept4=1&Discrete4=1" & sView &
                        "&UseSQL=3&Database=" & sDb & "&DataCollectionInterval=0.05&DataCollectionInterval2=1&HTTPPort=" & run.HttpPort &
                        "&EndPointID=0&TemperatureTable=tblPeriodic&TemperatureTable2=tblHighRate&Type_temperature=T")
    End Function

    <Fact>
    Public Sub AcceptedAnalogSensorsAreStoredAndViewed()
        ' A fresh file name per run keeps rows of earlier runs out.
        Dim sDb As String = Path.Combine(Path.GetTempPath(), "syvaVex" & Guid.NewGuid().ToString("N") & ".db3")
        ' Of these, only lounge (periodic) and hall (high-rate) are accepted analog sensors; attic
        ' is not accepted, cellar is rejected and porch is discrete.
        Dim sDevices As String = "[xAPBSC]" & vbCrLf &
            SENSORS & "10AA.temperature.lounge=;0;1;;0;;;;;0;0" & vbCrLf &
            SENSORS & "20BB.temperature.hall=;0;1;;0;;;;;1;0" & vbCrLf &
            SENSORS & "30CC.temperature.attic=;0;0;;0;;;;;0;0" & vbCrLf &
            SENSORS & "40DD.temperature.cellar=;1;1;;0;;;;;0;0" & vbCrLf &
            SENSORS & "50EE.temperature.porch=;0;1;;1;;;;;0;0" & vbCrLf
        Using run As New SyvaVexRun("UseSQL=3" & vbCrLf & "Database=" & sDb & vbCrLf & "DataCollectionInterval=0.05" & vbCrLf &
                                    "DataCollectionInterval2=1" & vbCrLf & "[SensorType]" & vbCrLf & "temperature=T" & vbCrLf, sDevices)
            For Each sSensor As String In {"10AA.temperature.lounge=21.5", "20BB.temperature.hall=18.25", "30CC.temperature.attic=1",
                                           "40DD.temperature.cellar=2", "50EE.temperature.porch=3"}
                run.Report(SENSORS & Split(sSensor, "=")(0), "xAPBSC.info", Split(sSensor, "=")(1))
            Next

            ' Rows are polled because storing runs on its own schedule.
            Assert.True(WaitUntil(Function() Query(sDb, "SELECT * FROM tblPeriodic").Any(Function(r) r.EndsWith("|10AA____________Tlounge=21.5")) AndAlso
                                             Query(sDb, "SELECT * FROM tblHighRate").Any(Function(r) r.EndsWith("|20BB____________Thall=18.25"))))
            ' The anchored pattern means the row holds only Time and this sensor's column, so
            ' attic, cellar and porch were never stored.
            Assert.Matches("^Time=[^|]+\|10AA____________Tlounge=21.5$", Query(sDb, "SELECT * FROM tblPeriodic").Last())
            Assert.Matches("^Time=[^|]+\|20BB____________Thall=18.25$", Query(sDb, "SELECT * FROM tblHighRate").Last())

            ' View on the periodic sensor shows its values; taking the tick off drops it.
            Assert.Contains("name='View0' checked", Post(run, sDb, "&View0=1"))
            ' The view is named after the source, double-quoted for SQLite.
            Assert.Contains("Tlounge=21.5", Query(sDb, "SELECT * FROM """ & SENSORS & "10AA.temperature.lounge""").Last())
            Post(run, sDb, "")
            ' sqlite_master lists views, so an empty result shows the untick dropped it.
            Assert.Empty(Query(sDb, "SELECT name FROM sqlite_master WHERE type='view'"))

            ' A database that cannot be opened leaves View off.
            Post(run, "/nonexistent/folder/x.db3", "")
            ' After the first post switches to a path that cannot be opened, CreateView fails, the
            ' box stays unticked and the failure is logged.
            Assert.DoesNotContain("name='View0' checked", Post(run, "/nonexistent/folder/x.db3", "&View0=1"))
            Assert.Contains("Database CreateView " & SENSORS & "10AA.temperature.lounge", run.Log())
        End Using
        ' The run is disposed first, so the database file is no longer in use when deleted.
        File.Delete(sDb)
    End Sub
End Class
