' Keeps an INI-style settings file in memory as one case-insensitive dictionary and writes it back
' sorted. Load opens the file through a tsoNet object and keeps its path. LoadFile then parses the
' text into entries keyed "Header~Key", plus one marker entry per section whose key and value are
' both the section name. Read, WriteKey, RemoveKey and RemoveSection change only that dictionary.
' Nothing reaches disk until Save rewrites the file through the handle Load opened, so Load must
' come first. Backup copies the loaded file into a rotating set of numbered sibling files.
Option Explicit On

Imports System.Collections.Generic
Imports System.IO

Class IniTool
  ''' <summary>
  ''' Handle opened by Load; Save writes through it and Close closes it, and Save does nothing while
  ''' it is Nothing.
  ''' </summary>
  Dim tso As tsoNet
  ''' <summary>
  ''' Holds both the section markers (name mapped to itself) and the values under "Header~Key"; the
  ''' comparer ignores case, so [Main] and [MAIN] share one section.
  ''' </summary>
  Dim dHeaders As Dictionary (Of String,String)
  ''' <summary>
  ''' Path given to Load; Backup copies this file and Save's error log names it.
  ''' </summary>
  Dim gblPath As String

  Private Sub Class_Initialize_Renamed()
    dHeaders = new Dictionary(Of String, String)(StringComparer.CurrentCultureIgnoreCase)
    tso = Nothing
  End Sub

  Public Sub New()
    Class_Initialize_Renamed
  End Sub

  ''' <summary>
  ''' Each step checks for Nothing first, so calling Close twice does no harm.
  ''' </summary>
  Private Sub Class_Terminate_Renamed()
    If Not dHeaders Is Nothing Then
      dHeaders.Clear()
      dHeaders = Nothing
    End If
    If Not tso Is Nothing Then
      tso.Close()
      tso = Nothing
    End If
  End Sub

  Public Sub Close()
    Class_Terminate_Renamed
  End Sub

  Public Sub Load (ByVal fPath As String)
  Dim s As String
    ' Any previous handle is closed before the path is replaced, so reloading does not leave it
    ' open.
    If Not tso is Nothing then tso.Close()
    gblPath = fPath
    tso = new tsoNet(fPath)
    s = tso.ReadAll ()
    LoadFile(s)
  End Sub

  Private Sub LoadFile (ByRef sin As String)
  Dim rawFile() As String
  Dim lCount As Long
  Dim lFor As Long
  Dim sLine As String
  Dim sHead As String = ""
  Dim sKey As String
  Dim iPos As Short
  Dim sThisHeader As String
  Dim sThisKey As String
  Dim sValue As String


    ' Clearing first means each load replaces the earlier contents rather than merging with them,
    ' even when the text is empty.
    dHeaders.Clear()
    If Not sin = "" Then
      rawFile = Split(sin, vbCrLf)
      lCount = UBound(rawFile)

      For lFor = 0 To lCount
        ' Splitting on CRLF can leave a lone carriage return inside a line; it is stripped here
        ' before trimming.
        sLine = Trim(Replace(rawFile(lFor), Chr(13), ""))
        ' Lines starting with a semicolon are comments and are skipped.
        If Not Left(sLine, 1) = ";" Then
          'Look for [Header]
          If Left(sLine, 1) = "[" And Right(sLine, 1) = "]" Then
            ' Every later key line belongs to this section until the next bracket line; key lines
            ' before any section fall under an empty header, giving names like "~Port".
            sHead = Mid(sLine, 2, Len(sLine) - 2)
            If Not dHeaders.ContainsKey(sHead) Then dHeaders.Add(sHead, sHead)
          Else
            If Len(Trim(sLine)) > 0 Then
              'look for Key=Value
              iPos = CType(InStr(sLine, "="), Short)
              ' Lines with no '=' are ignored.
              If iPos > 0 Then
                sThisHeader = sHead
                ' Only the first '=' splits the line, so "Url=a=b" gives key "Url" and value
                ' "a=b"; spaces around the '=' stay part of the key and the value.
                sKey = Left(sLine, iPos - 1)
                sValue = Right(sLine, Len(sLine) - iPos)
                sThisKey = sThisHeader & "~" & sKey
                ' When a key repeats within a section, the first value read is kept.
                If Not dHeaders.ContainsKey(sThisKey) Then dHeaders.Add(sThisKey, sValue)
              Else
              End If 'iPos
            End If ' Trim > 0
          End If 'Header found
        End If 'First char = ;
      Next 'lFor
    Else
      'File Read Error
    End If
  End Sub

' Replace the current list of headers and keys by reloading the file specified.

  Public Sub ReplaceIniFile (ByRef sFilePath As String)

    ' The file is read while others may still write to it, then saved to the path given to Load,
    ' not to this one.
    Using fsIn as new FileStream (sFilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
      Using sr as new StreamReader (fsIn)
         ' LoadFile clears the dictionary first, so the in-memory set is replaced wholesale; a
         ' missing file makes FileMode.Open throw here, and that exception is not caught.
         LoadFile (sr.ReadToEnd)
            sr.Close
         End Using
         fsIn.Close
    End Using

    ' Save returns without writing if Load was never called.
    Save
  End Sub


  Public Function Read (ByVal Header As String, ByVal Key As String, Optional ByVal defaultvalue As String = "") As String
  Dim sThisKey As String

    Read = ""
    sThisKey = Header & "~" & Key
    If dHeaders.ContainsKey(sThisKey) Then Read = dHeaders.Item(sThisKey)
    ' A stored empty value counts as missing: Read("Net","Port","25") returns "25" both when
    ' Net~Port is absent and when it is stored as "".
    If Read = "" Then Read = defaultvalue
  End Function

  Public Sub WriteKey (ByVal Header As String, ByVal Key As String, ByVal NewValue As String)
  Dim sThisKey As String

    ' Registering the section marker lets Headers list a section that was created only through
    ' WriteKey.
    If Not dHeaders.ContainsKey(Header) Then
      dHeaders.Add(Header, Header)
    End If
    sThisKey = Header & "~" & Key
    ' Remove followed by Add replaces the value; the change stays in memory until Save.
    If dHeaders.ContainsKey(sThisKey) Then dHeaders.Remove(sThisKey)
    dHeaders.Add(sThisKey, NewValue)

  End Sub
  Public Sub RemoveKey (ByVal Header As String, ByVal Key As String)

    ' Only the entry is removed; the section marker stays, so Headers still lists the section.
    If dHeaders.ContainsKey(Header & "~" & Key) Then
      dHeaders.Remove(Header & "~" & Key)
    End If
  End Sub

  Public Sub RemoveSection (ByRef Header As String)
  Dim vKeys() As String
  Dim iFor As Short

    ' Keys returns a separate array, so entries can be removed while looping over it; Keys returns
    ' Nothing for a section with no keys, hence the check. The section marker itself is left in
    ' place.
    vKeys = Keys(Header)
    If Not vKeys Is Nothing Then
      For iFor = 0 To UBound(vKeys)
        RemoveKey(Header, vKeys(iFor))
      Next
    End If
  End Sub

  Public Function Headers() As String()
  Dim i As Short
  Dim keyCollection As Dictionary(Of String, String).KeyCollection = dHeaders.Keys
  Dim vetKeys() As String
  Dim sep() As String
  Dim key As String

    vetKeys = Nothing
    ' Section markers are the only entries without "~", so only they are collected. The result
    ' follows dictionary order and is Nothing, not an empty array, when there are no sections.
    For Each key In keyCollection
      sep = Split(key,"~")
      If UBound(sep) = 0 Then
        If vetKeys Is Nothing Then
          ReDim vetKeys(0)
          vetKeys(0) = sep(0)
          i = 0
        Else
          i = CType(i + 1, Short)
          ReDim Preserve vetKeys(i)
          vetKeys(i) = sep(0)
        End If
      End If
    Next
    Headers = vetKeys
  End Function

  Public Function Keys (ByVal Header As String) As String()
  Dim i As Short
  Dim keyCollection As Dictionary(Of String, String).KeyCollection = dHeaders.Keys
  Dim vetKeys() As String
  Dim sep() As String
  Dim key As String
  Dim sHead As String

    vetKeys = Nothing
    sHead = UCase(Header)
    For Each key In keyCollection
      sep = Split(key,"~")
      If UBound(sep) > 0 Then
        ' The header match ignores case by uppercasing both sides; the result is Nothing when no
        ' key matches.
        If sHead = UCase(sep(0)) Then
          If vetKeys Is Nothing Then
            ReDim vetKeys(0)
            vetKeys(0) = sep(1)
            i = 0
          Else
            i = CType(i + 1, Short)
            ReDim Preserve vetKeys(i)
            vetKeys(i) = sep(1)
          End If
        End If
      End If
    Next
    Keys = vetKeys
    keyCollection = Nothing
  End Function

  Public Sub Clear()
    dHeaders.Clear()
  End Sub

  Public Sub Save()
    Dim row As DataRow
    Dim header As String
    Dim sHeader As String
    Dim sKey As String
    Dim view As DataView
    Dim tabItems As DataTable
    Dim rowview As DataRowView
    Dim sLastHeader As String
    Dim sNewRow As String

    Try
      ' Without a handle from Load there is nowhere to write, so Save returns silently.
      If tso Is Nothing Then Exit Sub

      Dim ds As DataSet = New DataSet("Sorter")
      tabItems = ds.Tables.Add("Items")

      With tabItems.Columns
          .Add("Header", Type.GetType("System.String"))
          .Add("Key", Type.GetType("System.String"))
      End With
      ' Names are copied into a DataTable while the lock is held, so the sort below works from a
      ' snapshot of the names.
      SyncLock dHeaders
        For Each header In dHeaders.Keys
          ' Skipping entries whose value equals their key drops the section markers, so sections
          ' with no keys are not written.
          If Not header = dHeaders.Item(header) Then
            If InStr(header, "~") > 0 Then
              sHeader = Left(header, InStr(header, "~") - 1)
              sKey = Mid(header, InStr(header, "~") + 1)

              row = tabItems.NewRow
              row("Header") = sHeader
              row("Key") = sKey
              tabItems.Rows.Add(row)
            End If 'InStr
          End If 'duplicate

        Next 'Header
      End SyncLock

        tso.Clear
        sLastHeader = ""
        view = tabItems.DefaultView
        view.RowFilter = ""
        ' Sorting by Header, then Key, groups each section's rows, so a bracket line is written
        ' only when the header changes; the file always comes out alphabetised, whatever order it
        ' was read in.
        view.Sort = "Header,Key"

        For Each rowview In view
          If Not sLastHeader = rowview.Item("Header") Then
            sLastHeader = CType(rowview.Item("Header"), String)
            tso.Writeline("[" & sLastHeader & "]")
          End If
          sKey = CType(rowview.Item("Key"), String)
          ' The value is fetched again from the dictionary using the rebuilt "Header~Key" name.
          sNewRow = sKey & "=" & dHeaders(sLastHeader & "~" & sKey)
          tso.Writeline(sNewRow)
        Next
        tabItems = Nothing
        view = Nothing
        rowview = Nothing
       ds = Nothing
       row = Nothing
    Catch ex As Exception
      ' Failures are logged rather than thrown, so callers are not told that a save failed.
      hsWritelogEx ( XapAppModule.PLUGIN_NAME, "IniTool Save " & gblPath, ex.Message)
    End Try
  End Sub

  Public Sub Backup()
    Dim sFiles() As String
    Dim sFindDir As String
    Dim sFindPath As String
    Dim sFile As String
    Dim sExtension As String
    Dim sThisFile As String
    Dim cThis As DateTime
    Dim cLast As DateTime
    Dim iFirst As Integer
    Dim iLen As Short

    Try
      If File.Exists (gblPath) then
        cLast = New DateTime(1900, 1, 1)
        ' Fallback used when no numbered copy exists: a name ending in 9 makes the first backup
        ' number 0.
        sThisFile = gblPath & "9"
        iFirst = InStrRev(gblPath, "\")
        ' A path without a backslash has no directory part to search, so no backup is made.
        If iFirst = 0 Then Exit Sub
        sFindDir = Left(gblPath, iFirst - 1)
        sFile = Mid(gblPath, iFirst + 1)
        sFiles = Directory.GetFiles(sFindDir)
        sExtension = LCase(sFile)
        iLen = CType(Len(sExtension), Short)
        For Each sFindPath In sFiles
          iFirst = InStrRev(sFindPath, "\")
          If iFirst > 0 Then
            sFile = Mid(sFindPath, iFirst + 1)
          Else
            sFile = sFindPath
          End If
          ' Candidates are files whose names start with the INI file's name, ignoring case, and
          ' are longer than it, such as settings.ini3; the length test excludes the INI file
          ' itself.
          If LCase(Left(sFile, iLen)) = sExtension And Len(sFile) > iLen Then
            cThis = File.GetLastWriteTime(sFindDir & "\" & sFile)
            ' The candidate written most recently marks the last backup made.
            If cThis > cLast Then
              cLast = cThis
              sThisFile = sFile
            End If
          End If
        Next

        ' The last character of that name plus one, taken mod 10, picks the next slot:
        ' settings.ini3 leads to settings.ini4, and settings.ini9 to settings.ini0. A non-digit
        ' last character reads as 0 and gives 1.
        sThisFile = gblPath & CType(((CInt(Val(Microsoft.VisualBasic.Right(sThisFile, 1))) + 1) Mod 10), String)
        ' The slot being reused is deleted first, because File.Copy without overwrite throws when
        ' the target exists.
        If File.Exists(sThisFile) Then File.Delete(sThisFile)
        File.Copy(gblPath, sThisFile)
      End If
    Catch ex As Exception
      hsWritelogEx ( XapAppModule.PLUGIN_NAME, "IniTool Backup " & gblPath, ex.Message)
    End Try
  End Sub
End Class
