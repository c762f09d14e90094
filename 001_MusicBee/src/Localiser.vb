' Loads a table of interface translations from a compiled binary file or a plain text file and
' keeps it in one shared dictionary. It answers text lookups from that table and falls back to the
' English text the caller passes in. GetAvailableLanguages lists the names a user can pick.
' LoadLanguage takes one of those names, or a path ending in ".dat", and replaces the dictionary.
' It then refreshes all the cached text fields, so they hold English defaults when no language is
' loaded or a key is absent. ApplyTranslations walks a form's control tree and overwrites captions
' whose hashed-name keys appear in the table.
Imports System.Runtime.CompilerServices
Imports MusicBee.Media

Friend NotInheritable Class Localiser
  ''' <summary>
  ''' Starts as True and is put back to True at the start of each LoadLanguage call, so a setting
  ''' from one language file does not carry over to the next.
  ''' </summary>
  Public Shared AllowLowerCase As Boolean = True
  ''' <summary>
  ''' This field and those below stay Nothing until LoadLanguage first runs, and they are reassigned
  ''' at the end of every load.
  ''' </summary>
  Public Shared UnknownText As String
  Public Shared NotAvailableText As String
  Public Shared EmptyText As String
  Public Shared LoadingText As String
  Public Shared PlayingTrackText As String
  Public Shared CloseButtonText As String
  Public Shared CancelButtonText As String
  Public Shared SaveButtonText As String
  Public Shared UpdateButtonText As String
  Public Shared ApplyButtonText As String
  Public Shared NoMatchText As String
  Public Shared OrText As String
  Public Shared ListSeparatorText As String
  Public Shared MusicNodeText As String
  Public Shared AudiobooksNodeText As String
  Public Shared InboxNodeText As String
  Public Shared PlaylistsNodeText As String
  Public Shared PrimarySoundDriverText As String
  Public Shared ScanningProgressText As String
  Public Shared DownloadInProgressText As String
  Public Shared DefaultText As String
  Public Shared CustomisePanelMenuText As String
  Public Shared TrackDetailsMenuText As String
  Public Shared AlbumAndTracksMenuText As String
  Public Shared JukeboxText As String
  Public Shared TrackWithThumbnailMenuText As String
  Public Shared PlayNowMenuText As String
  Public Shared QueueNextMenuText As String
  Public Shared QueueLastMenuText As String
  Public Shared QueueRandomMenuText As String
  Public Shared HidePanelMenuText As String
  Public Shared ShowPanelMenuText As String

  ''' <summary>
  ''' Nothing means English, and every lookup then returns its default text. When a language is
  ''' loaded, keys are matched ordinally and case-sensitively.
  ''' </summary>
  Private Shared translations As Dictionary(Of String, String)

  Public Shared Function GetAvailableLanguages() As String()
    Dim languageFolder As FolderPath = FolderPath.Combine(AppEnvironment.ApplicationFolder, "Localisation")
    ' Without the folder, English is the only choice, and it is built in, so no file is needed for
    ' it.
    If Not FileServices.FileServices.FileSearch.FolderExists(languageFolder) Then
      Return New String() {"English"}
    Else
      ' English is seeded first and then sorted along with the file names, so it is not guaranteed
      ' to end up first.
      Dim languages As New List(Of String) From {"English"}
      For Each file As FilePath2 In FileServices.FileServices.FileSearch.GetFiles(languageFolder, Nothing, FileServices.SearchOption.TopDirectoryOnly, False)
        ' The prefix test accepts both ".lng" text files and ".lngc" compiled files.
        If file.GetExtension().StartsWith(".lng", StringComparison.OrdinalIgnoreCase) Then
          Dim languageName As String = file.GetNameWithoutExtension()
          ' Only compiled files are shown under native display names. LoadLanguage maps these same
          ' names back to the English file names.
          If String.Compare(file.GetExtension(), ".lngc", StringComparison.OrdinalIgnoreCase) = 0 Then
            Select Case languageName
              Case "Russian" : languageName = "Русский"
              Case "Simplified Chinese" : languageName = "简体中文"
              Case "Portuguese (BR)" : languageName = "Português (BR)"
              Case "Portuguese (PT)" : languageName = "Português (PT)"
              Case "French" : languageName = "Français"
              Case "Traditional Chinese" : languageName = "繁体中文"
              Case "Japanese" : languageName = "日本語"
              Case "Spanish" : languageName = "Español"
            End Select
          End If
          ' The check is only against the most recently added name, so a duplicate is dropped only
          ' when the file listing returns it right after its twin. The Count = 0 test never holds
          ' here, because English is already in the list.
          If languages.Count = 0 OrElse String.Compare(languageName, languages(languages.Count - 1), StringComparison.OrdinalIgnoreCase) <> 0 Then
            languages.Add(languageName)
          End If
        End If
      Next
      languages.Sort(AppEnvironment.PathComparer)
      Return languages.ToArray()
    End If
  End Function

  Public Shared Sub LoadLanguage(ByVal language As String)
    Dim line As String = Nothing
    AllowLowerCase = True
    If language Is Nothing OrElse String.Compare(language, "English", StringComparison.OrdinalIgnoreCase) = 0 Then
      translations = Nothing
    Else
      Try
        Dim englishName As String
        Dim isCompiled As Boolean
        Dim fileExists As Boolean
        Dim path As FilePath2
        ' A value ending in ".dat" is taken as a full file path and is always parsed as text.
        If language.EndsWith(".dat", StringComparison.Ordinal) Then
          path = CType(language, FilePath2)
          isCompiled = False
          fileExists = True
        Else
          'convert from old names to new
          Select Case language
            Case "Русский" : englishName = "Russian"
            Case "简体中文" : englishName = "Simplified Chinese"
            Case "Português (BR)" : englishName = "Portuguese (BR)"
            Case "Português (PT)" : englishName = "Portuguese (PT)"
            Case "Français" : englishName = "French"
            Case "繁体中文" : englishName = "Traditional Chinese"
            Case "日本語" : englishName = "Japanese"
            Case "Español" : englishName = "Spanish"
            Case Else : englishName = language
          End Select
          ' The English file name is tried first. If it is missing, the name exactly as passed in
          ' is tried, so a file named in its native language can still be found.
          path = TempFiles.ResolveFile(AppEnvironment.ApplicationFolder, "localisation", englishName & ".lngc")
          isCompiled = True
          fileExists = FileServices.FileServices.FileService.FileExists(path)
          If Not fileExists AndAlso language <> englishName Then
            path = TempFiles.ResolveFile(AppEnvironment.ApplicationFolder, "localisation", language & ".lngc")
            fileExists = FileServices.FileServices.FileService.FileExists(path)
          End If
        End If

        ' When no ".lngc" file exists, control falls through to the text parser below using the
        ' ".lng" path.
        If isCompiled AndAlso fileExists Then
          Using stream As IO.FileStream = FileServices.FileServices.FileService.OpenFile(path, IO.FileShare.Read, IO.FileOptions.SequentialScan, False)
            Using reader As IO.BinaryReader = New IO.BinaryReader(stream)
              ' The first integer of the compiled header is read only to move past it. The second
              ' integer gives the number of key/value string pairs.
              reader.ReadInt32()
              Dim count As Integer = reader.ReadInt32
              translations = New Dictionary(Of String, String)(count, System.StringComparer.Ordinal)
              For i As Integer = 1 To count
                Dim key As String = reader.ReadString
                Dim value As String = reader.ReadString
                ' Image entries are never kept. Setting entries only switch flags; they are never
                ' stored as translations.
                If key.StartsWith("Image.", StringComparison.Ordinal) Then Continue For
                If key.StartsWith("Setting.", StringComparison.Ordinal) Then
                  ' AllowLowerCase is set to False only here and below. Every load starts by
                  ' setting it back to True.
                  If key = "Setting.AllowLowerCase" Then AllowLowerCase = False
                  Continue For
                End If
                ' Add throws on a duplicate key. That lands in the outer Catch, and any pairs
                ' already added stay in the dictionary.
                translations.Add(key, value)
              Next
              reader.Close()
            End Using
          End Using
        Else
          ' Dropping the final character turns the ".lngc" path into the ".lng" text file path,
          ' for example "French.lngc" becomes "French.lng".
          If Not language.EndsWith(".dat", StringComparison.Ordinal) Then path = New FilePath2(path.GetRaw().Substring(0, path.GetRaw().Length - 1))
          translations = New Dictionary(Of String, String)(System.StringComparer.Ordinal)
          Dim imageData As New Text.StringBuilder(256)
          Using stream As IO.FileStream = FileServices.FileServices.FileService.OpenFile(path, IO.FileShare.Read, IO.FileOptions.SequentialScan, False)
            Using reader As IO.StreamReader = New IO.StreamReader(stream)
              While Not reader.EndOfStream
                line = reader.ReadLine()
                ' Lines starting with "!" or "'" are comments. The first character of a data line
                ' is not part of the key.
                If Not String.IsNullOrEmpty(line) AndAlso Not line.StartsWith("!") AndAlso Not line.StartsWith("'") AndAlso line.Length > 1 Then
                  ' The key runs from index 1 up to the first "#", and the value starts after that
                  ' "#" once any tabs are skipped. For example, "+Main.btn.Close#\t\tShut" gives
                  ' the key "Main.btn.Close" and the value "Shut".
                  Dim separatorIndex As Integer = line.IndexOf("#"c, 1)
                  Dim valueStart As Integer = separatorIndex + 1
                  Do While valueStart < line.Length AndAlso line(valueStart) = vbTab
                    valueStart += 1
                  Loop
                  Dim key As String
                  Try
                    ' With no "#", separatorIndex is -1, so Substring throws and the line is
                    ' skipped.
                    key = line.Substring(1, separatorIndex - 1)
                  Catch
                    Continue While
                  End Try
                  ' A line with an empty image value clears the accumulated image text. Other
                  ' image lines append to it, and none of them reach the dictionary.
                  If key.StartsWith("Image.", StringComparison.Ordinal) Then
                    Dim imageText As String = line.Substring(valueStart)
                    If imageText.Length = 0 Then
                      imageData.Length = 0
                    Else
                      imageData.Append(imageText)
                    End If
                  ElseIf key.StartsWith("Setting.", StringComparison.Ordinal) Then
                    ' Any line with this key sets the flag to False, whatever its value.
                    If key = "Setting.AllowLowerCase" Then AllowLowerCase = False
                  Else
                    Dim value As String = line.Substring(valueStart)
                    ' Empty values are skipped so the caller's default still applies. A later line
                    ' with the same key overwrites an earlier one.
                    If value.Length > 0 Then
                      translations(key) = value
                    End If
                  End If
                End If
              End While
            End Using
          End Using
        End If
      Catch
        ' For a text file, line holds the last line read, which helps locate the fault. On the
        ' compiled path it is still Nothing. The cached fields below are refreshed even after this
        ' error.
        MsgBox("Error reading localisation file: " & line)
      End Try
    End If

    ' These assignments have to come after the dictionary is replaced, because each one reads the
    ' current translations.
    UnknownText = GetText("dSum.msg.Unknown", "Unknown")
    NotAvailableText = GetText("dSum.msg.N/A", "N/A")
    EmptyText = GetText("Main.msg.[Empty]", "[Empty]")
    LoadingText = GetText("UC.msg.Loading...", "Loading...")
    CloseButtonText = GetText("Main.btn.Close", "Close")
    CancelButtonText = GetText("Main.btn.Cancel", "Cancel")
    SaveButtonText = GetText("Main.btn.Save", "Save")
    UpdateButtonText = GetText("Main.btn.Update", "Update")
    ApplyButtonText = GetText("Main.btn.Apply", "Apply")
    NoMatchText = GetText("tTag.msg.Nomafo", "No match found")
    PlayingTrackText = GetText("Main.msg.playtrack", "[playing track]")
    OrText = GetText("Main.msg.or", "or")

    ListSeparatorText = GetText("Main.msg., ", ", ")
    ' A separator without a trailing space gets one, for example a translated "," becomes ", ".
    If Not ListSeparatorText.EndsWith(" ") Then ListSeparatorText &= " "

    ' The first key wins when it is present. Otherwise the second key is tried, and then the
    ' English text.
    MusicNodeText = GetTextWithFallback("Main.tree.Music", "Main.tree.MuLi", "Music")
    InboxNodeText = GetText("Main.tree.Inbox", "Inbox")
    AudiobooksNodeText = GetText("Main.tree.AuBo", "Audiobooks")
    PlaylistsNodeText = GetText("Main.tree.Playlists", "Playlists")
    PrimarySoundDriverText = GetText("Sys.msg.PrSoDr", "Primary Sound Driver")
    ScanningProgressText = GetText("Scan.msg.So", "Scanning... {0} of {1}")
    DownloadInProgressText = GetText("Main.status.Doinpr", "Download in progress")
    DefaultText = GetText("AP.msg.Default", "Default")
    CustomisePanelMenuText = GetTextWithEllipsis("Main.menu.CuPaSe", "Customise Panel")
    TrackDetailsMenuText = GetText("Main.menu.TrDe", "Track Details")
    AlbumAndTracksMenuText = GetText("Main.menu.AlanTr", "Album and Tracks")
    JukeboxText = GetText("Main.msg.Cards", "Jukebox")
    TrackWithThumbnailMenuText = GetText("Main.menu.TrWithThu", "Track with Thumbnail")
    PlayNowMenuText = GetText("Main.menu.PlNo", "Play Now")
    QueueNextMenuText = GetText("Main.menu.QuNe", "Queue Next")
    QueueLastMenuText = GetText("Main.menu.QuLa.2", "Queue Last")
    QueueRandomMenuText = GetText("Main.menu.QueRand", "Queue Random")
    HidePanelMenuText = GetText("Main.menu.HidePanel", "Hide Panel")
    ShowPanelMenuText = GetText("Main.menu.ShowPanel", "Show Panel")
  End Sub

  Public Shared Function IsLargeTranslation() As Boolean
    ' True only when a language is loaded and it has more than 256 entries.
    Return translations IsNot Nothing AndAlso translations.Count > 256
  End Function

  <MethodImpl(MethodImplOptions.NoInlining)>
  Public Shared Function GetText(ByVal key As String, ByVal defaultText As String) As String
    Dim result As String
    Dim value As String = Nothing
    ' When no language is loaded, or the key is absent, the caller's default is returned
    ' unchanged, including Nothing.
    If translations IsNot Nothing AndAlso translations.TryGetValue(key, value) Then
      result = value
    Else
      result = defaultText
    End If
    Return result
  End Function

  <MethodImpl(MethodImplOptions.NoInlining)>
  Public Shared Function GetTextWithEllipsis(ByVal key As String, ByVal text As String) As String
    Dim value As String = Nothing
    If translations IsNot Nothing AndAlso translations.TryGetValue(key, value) Then
      text = value
    End If
    ' The ellipsis is added to both translated and default text unless it is already there, for
    ' example "Customise Panel" becomes "Customise Panel...".
    If Not text.EndsWith("...", StringComparison.Ordinal) Then
      Return text & "..."
    End If
    Return text
  End Function

  Public Shared Function GetPluralText(ByVal key As String, ByVal defaultText As String, ByVal count As Integer, ByVal placeholder As String) As String
    If translations Is Nothing Then
      ' With no language loaded, the English default is returned as given, with no plural form or
      ' placeholder handling.
      GetPluralText = defaultText
    Else
      Dim value As String = Nothing

      ' For any count other than 1, the key with ".n" added is preferred, and its placeholder is
      ' replaced by the count formatted with group separators. For example, 1500 becomes "1,500"
      ' under a culture that uses commas. The plain key is returned with no substitution.
      If count <> 1 AndAlso translations.TryGetValue(key + ".n", value) Then
        GetPluralText = value.Replace(placeholder, count.ToString("#,##0"))
      ElseIf translations.TryGetValue(key, value) Then
        GetPluralText = value
      Else
        GetPluralText = defaultText
      End If
    End If
  End Function

  <MethodImpl(MethodImplOptions.NoInlining)>
  Public Shared Function GetTextWithFallback(ByVal key As String, ByVal fallbackKey As String, ByVal defaultText As String) As String
    ' GetText with a Nothing default returns Nothing on a miss, so If() moves on to the fallback
    ' key and then to defaultText.
    Return If(GetText(key, Nothing), GetText(fallbackKey, defaultText))
  End Function

  <MethodImpl(MethodImplOptions.NoInlining)>
  Public Shared Function GetFieldLabel(ByVal field As TagCode, ByVal defaultText As String) As String
    If translations Is Nothing Then Return defaultText
    Dim value As String = Nothing
    ' The key is "Main.field." followed by CStr of the field value.
    If translations.TryGetValue("Main.field." & CStr(field), value) Then Return value
    ' When these three fields have no label of their own, they borrow another field's translated
    ' label. YearOnly adds " (yyyy)". The two album fields add the translated Album label in
    ' parentheses.
    If field = TagCode.YearOnly AndAlso translations.TryGetValue("Main.field.88", value) Then Return value & " (yyyy)"
    If field = TagCode.AlbumDateAdded AndAlso translations.TryGetValue("Main.field.12", value) Then Return value & " (" & GetFieldLabel(TagCode.Album, "Album") & ")"
    If field = TagCode.AlbumLastPlayed AndAlso translations.TryGetValue("Main.field.13", value) Then Return value & " (" & GetFieldLabel(TagCode.Album, "Album") & ")"
    Return defaultText
  End Function

  Public Shared Sub ApplyTranslations(ByVal formKey As String, ByVal controls As Control.ControlCollection)
    ' Passing Nothing as the form means the window title is left alone and only the controls are
    ' translated.
    ApplyControlTranslations(formKey, Nothing, controls)
  End Sub

  <MethodImpl(MethodImplOptions.NoInlining)>
  Public Shared Sub ApplyControlTranslations(ByVal formKey As String, ByVal form As Form, ByVal controls As Control.ControlCollection)
    Dim formText As String = Nothing
    If translations IsNot Nothing Then
      ' Keys end in the uppercase hex of the case-insensitive hash of a name, so a key only
      ' matches when that hash equals the one in the file. Only the top call receives the form, so
      ' nested calls never touch the title.
      If form IsNot Nothing AndAlso translations.TryGetValue(formKey & ".frm." & Hex(System.StringComparer.OrdinalIgnoreCase.GetHashCode(form.Name)), formText) Then form.Text = formText
      For Each control As Control In controls
        ' Containers are checked first, so their own text is never translated. Only their child
        ' controls are visited.
        If TypeOf control Is ScrollHost OrElse TypeOf control Is Panel OrElse (TypeOf control Is UserControl AndAlso control.Controls.Count > 0) Then
          ApplyControlTranslations(formKey, Nothing, control.Controls)
        ElseIf TypeOf control Is GridControlBase AndAlso CType(control, GridControlBase).DrawMode <> ItemDrawMode2.Custom Then
          Dim columns() As ListColumn = CType(control, GridControlBase).Columns
          For index As Integer = 0 To columns.Length - 1
            Dim column As ListColumn = columns(index)
            Dim columnText As String = Nothing
            If Not String.IsNullOrEmpty(column.HeaderText) AndAlso column.HeaderKey IsNot Nothing AndAlso Not String.IsNullOrEmpty(column.HeaderKey.ToString) AndAlso translations.TryGetValue(formKey & ".col." & Hex(System.StringComparer.OrdinalIgnoreCase.GetHashCode(column.HeaderKey.ToString)), columnText) Then
              column.HeaderText = columnText
            End If
          Next
        ElseIf TypeOf control Is StyledTabControl Then
          For Each page As FocusTabPage In CType(control, StyledTabControl).TabPages
            Dim tabText As String = Nothing
            ' The tab caption is translated first, and then the recursion reaches the controls
            ' placed on that page.
            If translations.TryGetValue(formKey & ".tab." + Hex(System.StringComparer.OrdinalIgnoreCase.GetHashCode(page.Name)), tabText) Then page.Text = tabText
            ApplyControlTranslations(formKey, Nothing, page.Controls)
          Next
        ElseIf control.Text.Length > 0 Then
          If TypeOf control Is TextLabel OrElse TypeOf control Is AttachedButton OrElse TypeOf control Is CheckBoxControl OrElse TypeOf control Is CheckBoxControl2 Then
            Dim controlText As String = Nothing
            If translations.TryGetValue(formKey & ".ctl." & Hex(System.StringComparer.OrdinalIgnoreCase.GetHashCode(control.Name)), controlText) Then control.Text = controlText
          ElseIf TypeOf control Is MessageButton Then
            Dim buttonText As String = Nothing
            If translations.TryGetValue(formKey & ".btn." & Hex(System.StringComparer.OrdinalIgnoreCase.GetHashCode(control.Name)), buttonText) Then
              control.Text = buttonText
            ElseIf translations.TryGetValue("Main.btn." & control.Text, buttonText) Then
              control.Text = buttonText
            End If
          End If
        End If
      Next
    End If
  End Sub
End Class
