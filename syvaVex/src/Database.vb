''' <summary>
''' Stores the accepted analog sensors in the database that [DataCollection] of syvaVex.ini selects:
''' UseSQL 3 SQL Lite (.db3 file), 2 MySQL, 1 SQL Server, else Access (.mdb).
''' </summary>
Module Database

    ''' <summary>
    ''' Every table made here starts with this column, and every view selects it beside the sensor's
    ''' column.
    ''' </summary>
    Private Const TIME_FIELD As String = "Time"

    ''' <summary>
    ''' Each call reads syvaVex.ini afresh and opens a new connection, so a changed UseSQL or
    ''' Database takes effect on the next store; the caller owns and disposes it. Any UseSQL other
    ''' than 1, 2 or 3, blank included, falls to Access through Jet.
    ''' </summary>
    Private Function Open() As DbConnection
        Dim cn As DbConnection
        Dim sDatabase As String = IniValue("Database")
        Select Case IniValue("UseSQL")
            Case "3"
                cn = New Mono.Data.Sqlite.SqliteConnection("Data Source=" & sDatabase)
            Case "2"
                cn = New MySqlConnector.MySqlConnection("Server=" & IniValue("SQLSource") & ";Database=" & sDatabase & ";User ID=" & IniValue("SQLUsername") & ";Password=" & IniValue("SQLPassword"))
            Case "1"
                ' Blank user and password mean integrated security.
                cn = New System.Data.SqlClient.SqlConnection("Data Source=" & IniValue("SQLSource") & ";Initial Catalog=" & sDatabase & ";" &
                    If(IniValue("SQLUsername") = "" And IniValue("SQLPassword") = "", "Integrated Security=SSPI", "User ID=" & IniValue("SQLUsername") & ";Password=" & IniValue("SQLPassword")))
            Case Else
                cn = New System.Data.OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sDatabase)
        End Select
        ' A connection that cannot be opened throws here; each public method of the module catches
        ' and logs it.
        cn.Open()
        Return cn
    End Function

    ''' <summary>An identifier quoted as the engine wants it.</summary>
    Private Function Quote(ByVal cn As DbConnection, ByVal sName As String) As String
        ' Doubling the closing quote character keeps it inside the name: "a]b" becomes [a]]b] and
        ' a`b becomes `a``b`; SQL Server and Access both take the bracket form.
        If TypeOf cn Is MySqlConnector.MySqlConnection Then Return "`" & Replace(sName, "`", "``") & "`"
        If TypeOf cn Is Mono.Data.Sqlite.SqliteConnection Then Return """" & Replace(sName, """", """""") & """"
        Return "[" & Replace(sName, "]", "]]") & "]"
    End Function

    Private Sub Execute(ByVal cn As DbConnection, ByVal sSQL As String, Optional ByVal oValues As List(Of Object) = Nothing)
        Using cmd As DbCommand = cn.CreateCommand()
            cmd.CommandText = sSQL
            If oValues IsNot Nothing Then
                For Each oValue As Object In oValues
                    Dim p As DbParameter = cmd.CreateParameter()
                    ' Names run @p0, @p1, … in the order of oValues, which StoreData's markers
                    ' count on; OleDb binds by position to its ? markers, so the names do not
                    ' matter there.
                    p.ParameterName = "@p" & cmd.Parameters.Count
                    p.Value = oValue
                    cmd.Parameters.Add(p)
                Next
            End If
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Creates the table and the sensor columns that it does not have yet.</summary>
    Private Sub EnsureFields(ByVal cn As DbConnection, ByVal sTable As String, ByVal sFields As IEnumerable(Of String))
        ' The column names are gathered in lower case so that a field differing only in case is
        ' not added twice.
        Dim oHave As New List(Of String)
        Try
            Using cmd As DbCommand = cn.CreateCommand()
                ' WHERE 1=0 returns no rows but still the column names; any DbException is taken
                ' to mean the table is not there, so it is made with just the Time column and
                ' every field is then added below.
                cmd.CommandText = "SELECT * FROM " & Quote(cn, sTable) & " WHERE 1=0"
                Using rd As DbDataReader = cmd.ExecuteReader()
                    For i As Integer = 0 To rd.FieldCount - 1
                        oHave.Add(LCase(rd.GetName(i)))
                    Next
                End Using
            End Using
        Catch ex As DbException
            Execute(cn, "CREATE TABLE " & Quote(cn, sTable) & " (" & Quote(cn, TIME_FIELD) & " DATETIME)")
        End Try
        For Each sField As String In sFields
            ' Each missing sensor becomes a FLOAT column, added one ALTER at a time.
            If Not oHave.Contains(LCase(sField)) Then Execute(cn, "ALTER TABLE " & Quote(cn, sTable) & " ADD " & Quote(cn, sField) & " FLOAT")
        Next
    End Sub

    ''' <summary>
    ''' One row of the accepted, not rejected, analog sensors: the HighRate ones into
    ''' TemperatureTable2, the others into TemperatureTable.
    ''' </summary>
    Public Sub StoreData(ByVal bHighRate As Boolean)
        Dim sTable As String = If(bHighRate, gTemperatureTable2, gTemperatureTable)
        Dim oFields As New Dictionary(Of String, Object)
        Dim sSource As String
        Try
            ' The lock covers only gathering the values; the database work runs after it is
            ' released.
            SyncLock AnalogDictionary
                For Each oReport As xAPReport In AnalogDictionary.Values
                    ' Discrete (Controllable) sensors are left out, as are those not accepted or
                    ' rejected, and only those of the asked-for rate are taken.
                    If oReport.Accept And Not oReport.Reject And Not oReport.Controllable And oReport.HighRate = bHighRate Then
                        sSource = oReport.Source & ":" & oReport.Subaddress
                        ' Val takes the leading number of the text: "21.5" gives 21.5, "21.5abc"
                        ' 21.5 and "on" 0; two reports with the same field name leave the later
                        ' one's value.
                        oFields(GetDBFieldName(sSource)) = Val(oReport.Value)
                    End If
                Next
            End SyncLock
            ' With nothing to store no connection is opened and no row is written.
            If oFields.Count = 0 Then Exit Sub

            Using cn As DbConnection = Open()
                EnsureFields(cn, sTable, oFields.Keys)
                Dim sNames As String = Quote(cn, TIME_FIELD)
                ' OleDb takes positional ? markers; the others take @pN matching Execute's
                ' numbering, so two sensors give "@p0, @p1, @p2" with Now as @p0.
                Dim sMarks As String = If(TypeOf cn Is System.Data.OleDb.OleDbConnection, "?", "@p0")
                Dim oValues As New List(Of Object) From {Now}
                For Each sField As String In oFields.Keys
                    sNames &= ", " & Quote(cn, sField)
                    sMarks &= If(TypeOf cn Is System.Data.OleDb.OleDbConnection, ", ?", ", @p" & oValues.Count)
                    oValues.Add(oFields(sField))
                Next
                Execute(cn, "INSERT INTO " & Quote(cn, sTable) & " (" & sNames & ") VALUES (" & sMarks & ")", oValues)
            End Using
        Catch ex As Exception
            ' Any failure, opening the database included, is only logged, and that row is lost.
            hsWritelog("syvaVex", "Database StoreData " & sTable & " " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' A view named after the source over the time and that sensor's column of sTable; False when it
    ''' could not be made.
    ''' </summary>
    Public Function CreateView(ByVal sSource As String, ByVal sTable As String) As Boolean
        ' The view is named after the whole source address, so a name such as
        ' acme.t.h:1wire.10AA.temperature.lounge is quoted rather than used bare.
        Dim sField As String = GetDBFieldName(sSource)
        Try
            Using cn As DbConnection = Open()
                ' The column is made first, so a view can be created for a sensor that has not
                ' been stored yet.
                EnsureFields(cn, sTable, New String() {sField})
                Execute(cn, "CREATE VIEW " & Quote(cn, sSource) & " AS SELECT " & Quote(cn, TIME_FIELD) & ", " & Quote(cn, sField) & " FROM " & Quote(cn, sTable))
            End Using
            Return True
        Catch ex As Exception
            hsWritelog("syvaVex", "Database CreateView " & sSource & " " & ex.Message)
            ' False lets the caller leave the view setting off when the view could not be made.
            Return False
        End Try
    End Function

    Public Sub DeleteView(ByVal sSource As String)
        Try
            Using cn As DbConnection = Open()
                ' Dropping a view that does not exist fails and is only logged.
                Execute(cn, "DROP VIEW " & Quote(cn, sSource))
            End Using
        Catch ex As Exception
            hsWritelog("syvaVex", "Database DeleteView " & sSource & " " & ex.Message)
        End Try
    End Sub

End Module
