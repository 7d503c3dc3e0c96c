' Loads an INI file into ordered, case-insensitive section and key maps, answers reads from them,
' and rewrites the whole file plus a .bak copy after every change. Setting INIFile calls ReadINI,
' which needs to run first, since until then the maps are Nothing. Parsed maps are cached in
' shared lists keyed by path, together with the file's last write time, so instances opened on an
' unchanged file reuse and change the very same dictionary objects. SaveSettings stores the new
' write time so the cache stays valid after the class's own writes, and one shared lock is taken
' around the caches and the maps.
Imports System.Collections.Specialized
Imports System.IO
Imports System.Threading

Public Class CiniFile
  ''' <summary>
  ''' Lowercased section name to the name as first written; its order is the order in which sections
  ''' are saved.
  ''' </summary>
  Private AllSections As OrderedDictionary
  ''' <summary>
  ''' Lowercased section name to an OrderedDictionary whose keys are lowercased, trimmed setting
  ''' names and whose values are the original name text, Chr(2), then the raw value text.
  ''' </summary>
  Private AllSectionsKeyPairs As OrderedDictionary
  Private iniFilePath As String
  ''' <summary>
  ''' Set when ReadINI gave up reading an existing file; SaveSettings then refuses to write, so the
  ''' file is not replaced by maps that hold little or nothing of it.
  ''' </summary>
  Private ReadFailed As Boolean
  Dim strInI As String = ""
  Private Shared SettingsLock As New Object
  ''' <summary>
  ''' The three shared lists are keyed by path and hold the parsed key maps, the section maps, and
  ''' the last write time seen when they were stored.
  ''' </summary>
  Private Shared INIFiles As New SortedList
  Private Shared INISections As New SortedList
  Private Shared INIFileDates As New SortedList
  Public Property INIFile() As String
    Get
      Return strInI
    End Get
    Set(ByVal Value As String)
      strInI = Util.FixPath(Value)
      ReadINI()
    End Set
  End Property
  Public Sub ReadINI()
    Dim s As String
      Dim SS As String = ""
      Dim SectionKeyPair As OrderedDictionary
    Dim Settings As String()
    Dim strSection As String = ""
      iniFilePath = strInI
    ReadFailed = False

    ' A missing file is restored from the .bak copy that SaveSettings writes beside it; a failed
    ' copy is ignored and the file is treated as absent.
    If Not File.Exists(INIFile) Then

      If File.Exists(INIFile & ".bak") Then
        Try
          File.Copy(INIFile & ".bak", INIFile)
        Catch ex As Exception
        End Try
      End If

    End If
    SyncLock SettingsLock
    ' A cache hit needs a stored entry whose date equals the file's last write time, and the
    ' instance then takes the cached dictionaries themselves. A vanished file drops its cached
    ' date and key map, and a changed date falls through to a fresh parse.
    If INIFileDates.ContainsKey(INIFile) Then
      If Not File.Exists(INIFile) Then
        INIFileDates.Remove(INIFile)
        INIFiles.Remove(INIFile)
      Else
        If File.GetLastWriteTime(INIFile) <> INIFileDates(INIFile) Then
        Else
          ' The files are the same
          If INIFiles.ContainsKey(INIFile) Then
            AllSectionsKeyPairs = INIFiles(INIFile)
            AllSections = INISections(INIFile)
            Exit Sub
          End If
        End If
      End If
    End If
    End SyncLock
    ' The maps are created even when the file is missing, so a missing file reads as empty and the
    ' first WriteFile creates it.
    AllSectionsKeyPairs = New OrderedDictionary
    AllSections = New OrderedDictionary

    If File.Exists(strInI) Then

      Try
        SyncLock SettingsLock

          Dim fs As FileStream
          Dim sr As StreamReader
          Dim intlocks As Integer
          ' Up to 100 attempts 50 ms apart, about five seconds, since a writer may hold the file;
          ' after that ReadFailed is set and the maps stay empty.
          Do      ' File/network operations should be treated as if they will timeout eventually
            Try
              fs = New FileStream(strInI, FileMode.Open, FileAccess.Read, FileShare.Read)
              sr = New StreamReader(fs)
              s = sr.ReadToEnd
              sr.Close()
              fs.Close()
              Exit Do
            Catch ex As Exception
              If sr IsNot Nothing Then sr.Close()
              If fs IsNot Nothing Then fs.Close()
              sr = Nothing
              fs = Nothing
              Thread.Sleep(50)
              intlocks += 1
              If intlocks >= 100 Then
                hsutil.WriteMon("Warning", "Could not read INI file " & INIFile & ":" & ex.Message)
                ReadFailed = True
                Exit Sub
              End If
            End Try
          Loop

          ' An empty file skips parsing but is still cached with its date.
          If s = "" Then GoTo SkipIt
          ' Splitting on both CR and LF leaves an empty entry between each pair; empty entries,
          ' lines before the first header and lines without an '=' after the first character are
          ' all dropped by the checks below.
          Settings = s.Split(vbCrLf.ToCharArray)

          For i As Integer = 0 To Settings.Count - 1

            ss = Settings(i)


            ' Lines are not trimmed, so a header or comment marker after leading spaces is not
            ' recognised, and such a line is read as a setting if it has an '='.
            If ss.StartsWith("[") And ss.EndsWith("]") Then
              ' The name is the text between "[" and the first "]", trimmed, so "[ Main ]" becomes
              ' "Main". The keys under a repeated header join the section's earlier ones.
              strSection = ss.Substring(1, ss.IndexOf("]") - 1).Trim
              If Not AllSections.Contains(strSection.ToLower) Then AllSections.Add(strSection.ToLower, strSection)
            Else
              ' Comment lines are dropped, not stored, so SaveSettings writes the file back
              ' without them.
              If ss.StartsWith(";") Or ss.StartsWith("'") Or ss.StartsWith("#") Then
              Else
                If strSection <> "" Then
                  Dim iPos As Integer = ss.IndexOf("=")
                  If iPos > 0 Then
                    ' A section gets a key map only once it has a setting, so a header with no
                    ' settings lives in AllSections alone.
                    If AllSectionsKeyPairs.Contains(strSection.ToLower) Then
                      SectionKeyPair = AllSectionsKeyPairs(strSection.ToLower)
                    Else
                      SectionKeyPair = New OrderedDictionary
                      Try
                        AllSectionsKeyPairs.Add(strSection.ToLower, SectionKeyPair)
                      Catch ex As Exception
                        hsutil.WriteMon("Warning", "INI setting could not read section " & strSection & ",skipping:" & ex.Message)
                      End Try
                    End If

                    Try
                      ' Example: 'Port = 5' under [Main] is stored under 'port' as 'Port ' &
                      ' Chr(2) & ' 5'. A repeated key makes Add throw, so the first value is kept
                      ' and later ones are logged and skipped.
                      SectionKeyPair.Add(ss.Substring(0, iPos).ToLower.Trim, ss.Substring(0, iPos) & Chr(2) & ss.Substring(iPos + 1))
                    Catch ex As Exception
                      hsutil.WriteMon("Warning", "INI setting could not read setting " & ss.Substring(0, iPos).ToLower.Trim & ",skipping:" & ex.Message)
                    End Try
                  End If
                End If
              End If
            End If
          Next
SkipIt:
          ' Replaces the cache entries for this path with this instance's maps, so instances
          ' opened later share them.
          If INIFiles.ContainsKey(INIFile) Then
            Try
              INIFiles.Remove(INIFile)
            Catch ex As Exception
            End Try
          End If
          If INISections.ContainsKey(INIFile) Then
            Try
              INISections.Remove(INIFile)
            Catch ex As Exception
            End Try
          End If
          Try
            INIFiles.Add(INIFile, AllSectionsKeyPairs)
            INISections.Add(INIFile, AllSections)
          Catch ex As Exception
            ' If storing fails, both caches are discarded, which only costs a reparse on the next
            ' read.
            INIFiles = New SortedList
            INISections = New SortedList
          End Try
          Try
            ' This stored time is what the date check near the top of ReadINI compares against.
            Dim lastWriteTime = File.GetLastWriteTime(INIFile)
            If INIFileDates.ContainsKey(INIFile) Then
              Try
                INIFileDates.Remove(INIFile)
              Catch ex As Exception
                INIFileDates = New SortedList
              End Try
            End If
            INIFileDates.Add(INIFile, lastWriteTime)
          Catch ex As Exception
          End Try


        End SyncLock
      Catch ex As Exception
        hsutil.WriteMon("Error", "In ReadINI:" & ex.Message)
      End Try
    End If

  End Sub
  Public Function GetFile(ByVal sectionName As String, ByVal settingName As String) As String
    Dim SS As String
    Dim Keys As String()
    Dim SectionKeyPair As OrderedDictionary
    Dim RV As String = ""

    SyncLock SettingsLock
      Try
        If AllSectionsKeyPairs.Contains(sectionName.ToLower) Then
          SectionKeyPair = AllSectionsKeyPairs(sectionName.ToLower)
          Try
            ' The indexer gives Nothing for a missing key, so a missing key returns the same "" as
            ' a blank value.
            SS = SectionKeyPair(settingName.ToLower.Trim)
            If Not SS Is Nothing Then

              Keys = SS.Split(Chr(2))
              If Not Keys Is Nothing Then
                ' Worked: a stored 'Port ' & Chr(2) & ' "5"' gives '"5"' after Trim, then 5.
                ' TrimStart and TrimEnd remove every leading and trailing quote, not just one
                ' pair.
                RV = Keys(1).Trim
                If RV.StartsWith(Chr(34)) And RV.EndsWith(Chr(34)) Then
                  RV = RV.TrimStart(Chr(34))
                  RV = RV.TrimEnd(Chr(34))
                End If
                GetFile = RV
                Exit Function
              End If
            End If
          Catch ex As Exception
          End Try
        End If
      Catch ex As Exception
      End Try
    End SyncLock
    Return ""
  End Function
  Public Function GetSection(ByVal sectionName As String) As String()
    Dim Keys As String()
    Dim RAL As New ArrayList
    Dim SectionKeyPair As OrderedDictionary


    SyncLock SettingsLock
      Try
        If AllSectionsKeyPairs.Contains(sectionName.ToLower) Then
          SectionKeyPair = AllSectionsKeyPairs(sectionName.ToLower)
          Try
            ' Entries come back in file order as original key text, '=', then the raw untrimmed
            ' value, e.g. 'Port = 5'; an unknown section gives an empty array.
            With SectionKeyPair.GetEnumerator()
              While .MoveNext()
                Dim entry As DictionaryEntry = .Current
                Dim SS As String = entry.Value
                If Not SS Is Nothing Then
                  Keys = SS.Split(Chr(2))

                  RAL.Add(Keys(0) & "=" & Keys(1))
                End If
              End While
            End With
          Catch ex As Exception
          End Try
        End If
      Catch ex As Exception
      End Try
    End SyncLock

    Return RAL.ToArray(GetType(System.String))

  End Function
  Public Sub WriteFile(ByVal sectionName As String, ByVal settingName As String, ByVal settingValue As String)
    Dim SS As String
    Dim SectionKeyPair As OrderedDictionary

    ' A new section's map is attached to AllSectionsKeyPairs below only when a non-empty value is
    ' added to it.
    If AllSectionsKeyPairs.Contains(sectionName.ToLower) Then
      SectionKeyPair = AllSectionsKeyPairs(sectionName.ToLower)
    Else
      SectionKeyPair = New OrderedDictionary
    End If


    Try
      SyncLock SettingsLock
        SS = SectionKeyPair(settingName.ToLower.Trim)
        If Not SS Is Nothing Then
          ' An empty value deletes the key; a non-empty one replaces the stored text and takes the
          ' new spelling of the name.
          If settingValue = "" Then
            SectionKeyPair.Remove(settingName.ToLower.Trim)
          Else
            SectionKeyPair(settingName.ToLower.Trim) = settingName & Chr(2) & settingValue
          End If
        Else
          If settingValue <> "" Then
            SS = settingName & Chr(2) & settingValue

            SectionKeyPair.Add(settingName.ToLower.Trim, SS)
            ' Only this branch can create a section, and its display name is the trimmed
            ' sectionName.
            If Not AllSections.Contains(sectionName.ToLower.Trim) Then
              AllSections.Add(sectionName.ToLower.Trim, sectionName.Trim)
              AllSectionsKeyPairs.Add(sectionName.ToLower.Trim, SectionKeyPair)
            Else
              If Not AllSectionsKeyPairs.Contains(sectionName.ToLower.Trim) Then
                AllSectionsKeyPairs.Add(sectionName.ToLower.Trim, SectionKeyPair)
              End If
            End If
          End If
        End If
      End SyncLock

    Catch ex As Exception

    End Try
    ' Runs even when nothing changed, so each call rewrites the whole file.
    SaveSettings()
  End Sub
  Public Sub AddSetting(ByVal sectionName As String, ByVal settingName As String)
    ' A missing key is added with a blank value (WriteFile drops an empty one); a key with a value
    ' keeps it.
    If GetFile(sectionName, settingName) = "" Then WriteFile(sectionName, settingName, " ")
  End Sub
  Public Sub DeleteSetting(ByVal sectionName As String, ByVal settingName As String)
    Dim SectionKeyPair As OrderedDictionary

    SyncLock SettingsLock
      Try
        If AllSectionsKeyPairs.Contains(sectionName.ToLower) Then
          SectionKeyPair = AllSectionsKeyPairs(sectionName.ToLower)
          If SectionKeyPair.Contains(settingName.ToLower.Trim) Then
            SectionKeyPair.Remove(settingName.Trim.ToLower)
            ' SyncLock is re-entrant on one thread, so SaveSettings taking SettingsLock again here
            ' does not block.
            SaveSettings()
          End If

        End If
      Catch ex As Exception
      End Try
    End SyncLock

  End Sub
  Public Sub ClearSection(ByRef sectionName As String)
    Try
      SyncLock SettingsLock
        If AllSectionsKeyPairs.Contains(sectionName.ToLower) Then
          ' Only a section that has settings is removed; a header-only section stays in
          ' AllSections and is still saved.
          AllSectionsKeyPairs.Remove(sectionName.ToLower)
          If AllSections.Contains(sectionName.ToLower) Then
            AllSections.Remove(sectionName.ToLower)
          End If
        End If
      End SyncLock

      SaveSettings()
    Catch Ex As Exception

      hsutil.WriteMon("Error", "In ClearSection:" & Ex.Message & " INI:" & INIFile)
    End Try
  End Sub
  Private Sub SaveSettings()
    Dim SS As String
    Dim strout As String = ""
    Dim currentSection As String = ""
    Dim Strs As String()
    Dim SectionKeyPair As OrderedDictionary
    Dim StrBld As New System.Text.StringBuilder

    If ReadFailed Then
      hsutil.WriteMon("Warning", "INI file " & INIFile & " was not read, so it is not rewritten")
      Exit Sub
    End If
    Try
      SyncLock SettingsLock

        ' Sections are written in AllSections order, each followed by its keys in insertion order;
        ' a section absent from AllSections is not written even if it has keys.
        With AllSections.GetEnumerator()
          While .MoveNext()
            Dim Section As DictionaryEntry = .Current

            currentSection = Section.Value
            StrBld.Append("[" & currentSection & "]" & vbCrLf)
            currentSection = currentSection.ToLower
            If AllSectionsKeyPairs.Contains(currentSection) Then
              SectionKeyPair = AllSectionsKeyPairs(currentSection)
              With SectionKeyPair.GetEnumerator()
                While .MoveNext()
                  Dim entry As DictionaryEntry = .Current
                  SS = entry.Value
                  If Not SS Is Nothing Then
                    If SS <> "" Then
                      ' Rebuilds 'name=value' from the stored parts, so the original spelling and
                      ' the spacing around '=' survive a save.
                      Strs = SS.Split(Chr(2))
                      StrBld.Append(Strs(0) & "=" & Strs(1) & vbCrLf)
                    End If
                  End If
                End While
              End With
            End If
          End While
        End With


        Dim intlocks As Integer
        Do      ' File/network operations should be treated as if they will timeout eventually
          Try
            ' The .bak copy gets the same text, and ReadINI falls back to it when the main file is
            ' missing. After 100 failed tries the loop gives up, and the date below is recorded
            ' anyway.
            System.IO.File.WriteAllText(strInI, StrBld.ToString)
            System.IO.File.WriteAllText(strInI & ".bak", StrBld.ToString)
            Exit Do
          Catch ex As Exception
            Threading.Thread.Sleep(50)
            intlocks += 1
            If intlocks >= 100 Then
              hsutil.WriteMon("Warning", "Could not write to INI file " & INIFile & ":" & ex.Message)
              Exit Do
            End If
          End Try
        Loop

        Try
          ' Recording the new write time keeps the cache entry valid, so a later ReadINI on this
          ' path reuses the maps instead of reparsing.
          Dim lastWriteTime = File.GetLastWriteTime(INIFile)

          If INIFileDates.ContainsKey(INIFile) Then
            Try
              INIFileDates.Remove(INIFile)
            Catch ex As Exception
              INIFileDates = New SortedList
            End Try

          End If
          INIFileDates.Add(INIFile, lastWriteTime)
        Catch ex As Exception
        End Try

      End SyncLock
    Catch ex As Exception
      hsutil.WriteMon("Error", "Saving INI file: " & ex.Message & " File:" & INIFile)
    End Try
  End Sub

End Class
