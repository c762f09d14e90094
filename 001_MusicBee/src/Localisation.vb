' Holds the user-interface text for the chosen language and supplies it to the rest of the
' program. GetLanguages lists English plus the language files in the Localisation folder, showing
' display names for some binary .lngc files. Load takes one of those names or a .dat path, fills
' the shared lookup table from a binary .lngc file or a text file, and then refreshes the cached
' common strings. Every GetTranslation overload and SetTranslatedValues read that table. They fall
' back to the caller's default text when the table is Nothing or lacks the key, so Load must run
' before they return translated text.
Imports System.IO
Imports System.Text
Imports System.Runtime.CompilerServices
Imports MusicBee.Media
Imports MusicBee.Settings

Friend Class Localisation

    Public Const Arg1 = "{1}"

    ''' <summary>
    ''' Reset to True at the start of each Load and cleared when the loaded file contains the key
    ''' Setting.AllowLowerCase.
    ''' </summary>
    Public Shared AllowLowerCase As Boolean = True
    ''' <summary>
    ''' These cached strings start in English and are overwritten by Load from the table, so they
    ''' stay English until Load runs.
    ''' </summary>
    Public Shared UnknownValue As String = "Unknown"
    Public Shared NaValue As String = "N/A"
    Public Shared EmptyValue As String = "[Empty]"
    Public Shared LoadingValue As String = "Loading..."
    Public Shared PlayingTrackValue As String = "[playing track]"
    Public Shared CloseValue As String = "Close"
    Public Shared CancelValue As String = "Cancel"
    Public Shared SaveValue As String = "Save"
    Public Shared ApplyValue As String = "Apply"
    Public Shared NoMatch As String = "No match found"
    Public Shared OrValue As String = "or"
    Public Shared Separator As String = ", "
    Public Shared Music As String = "Music"
    Public Shared Audiobooks As String = "Audiobooks"
    Public Shared Inbox As String = "Inbox"
    Public Shared Playlists As String = "Playlists"
    Public Shared DefaultDeviceName As String = "Primary Sound Driver"
    Public Shared Scanning As String = "Scanning... {0} of {1}"
    Public Shared DownloadingMessage As String = "Download in progress"

    ''' <summary>
    ''' Maps key to translated text, compared ordinally; Nothing means English, so every lookup
    ''' falls back to the caller's default.
    ''' </summary>
    Private Shared lookup As Dictionary(Of String, String)

    ''' <summary>
    ''' Eight fixed display names built from character codes. GetLanguages shows each in place of
    ''' one .lngc file name and Load maps it back, so both Select Case blocks must stay paired with
    ''' these indexes.
    ''' </summary>
    Private Shared mappings(7) As String

    Shared Sub New()
        mappings(0) = ChrW(1056) & ChrW(1091) & ChrW(1089) & ChrW(1089) & ChrW(1082) & ChrW(1080) & ChrW(1081)
        mappings(1) = ChrW(31616) & ChrW(20307) & ChrW(20013) & ChrW(25991)
        mappings(2) = "Portugu" & ChrW(234) & "s (BR)"
        mappings(3) = "Portugu" & ChrW(234) & "s (PT)"
        mappings(4) = "Fran" & ChrW(231) & "ais"
        mappings(5) = ChrW(32321) & ChrW(20307) & ChrW(20013) & ChrW(25991)
        mappings(6) = ChrW(26085) & ChrW(26412) & ChrW(35486)
        mappings(7) = "Espa" & ChrW(241) & "ol"
    End Sub

    Public Shared Function GetLanguages() As String()
        Dim localisationFolder = FolderLocation.BuildPath(EnvironmentSettings.StartupPath, "Localisation")
        ' Without the folder only English is offered.
        If Not Win32.NativeIO.Directory.Exists(localisationFolder) Then Return New String() {"English"}
        Dim languages = New List(Of String)
        languages.Add("English")

        'find all localisation files in the localisation folder
        For Each fp In Win32.NativeIO.Directory.EnumerateUrls(localisationFolder, Nothing, Win32.DirectorySearchOption.TopDirectoryOnly, False)
            ' Accepts any extension starting with .lng, ignoring case, so both .lng and .lngc
            ' files are listed; only .lngc names are swapped for display names.
            If Not fp.FilenameExtension.StartsWith(".lng", StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim f = fp.FilenameWithoutExtension
            If String.Compare(fp.FilenameExtension, ".lngc", StringComparison.OrdinalIgnoreCase) = 0 Then
                'get localised name
                Select Case f
                    Case "Russian"
                        f = mappings(0)
                    Case "Simplified Chinese"
                        f = mappings(1)
                    Case "Portuguese (BR)"
                        f = mappings(2)
                    Case "Portuguese (PT)"
                        f = mappings(3)
                    Case "French"
                        f = mappings(4)
                    Case "Traditional Chinese"
                        f = mappings(5)
                    Case "Japanese"
                        f = mappings(6)
                    Case "Spanish"
                        f = mappings(7)
                End Select
            End If
            ' Skips a name equal, ignoring case, to the one added just before. An unmapped
            ' language present as both Foo.lng and Foo.lngc is therefore listed once when the two
            ' are enumerated consecutively.
            If languages.Count = 0 OrElse String.Compare(f, languages(languages.Count - 1), StringComparison.OrdinalIgnoreCase) <> 0 Then languages.Add(f)
        Next
        ' English is added first but takes its sorted place here.
        languages.Sort(EnvironmentSettings.StringComparerCaseInsensitive)
        Return languages.ToArray
    End Function

    Public Shared Sub Load(ByVal language As String)
        Dim line As String
        Dim key As String, value As String
        AllowLowerCase = True
        ' Nothing, "" (English chosen in Preferences) or English clears the table, so every
        ' GetTranslation call returns its default.
        If String.IsNullOrEmpty(language) OrElse String.Compare(language, "English", StringComparison.OrdinalIgnoreCase) = 0 Then
            lookup = Nothing
        Else
            Try
                Dim fp As Url
                Dim useLngc As Boolean
                Dim fpLngcExists As Boolean

                ' A name ending in .dat is taken as a full path to a text-format file; the flags
                ' send it to the text reader below without trimming its path.
                If language.EndsWith(".dat", StringComparison.Ordinal) Then
                    fp = language
                    useLngc = False
                    fpLngcExists = True
                Else
                    Dim englishName As String

                    Select Case language
                        Case mappings(0)
                            englishName = "Russian"
                        Case mappings(1)
                            englishName = "Simplified Chinese"
                        Case mappings(2)
                            englishName = "Portuguese (BR)"
                        Case mappings(3)
                            englishName = "Portuguese (PT)"
                        Case mappings(4)
                            englishName = "French"
                        Case mappings(5)
                            englishName = "Traditional Chinese"
                        Case mappings(6)
                            englishName = "Japanese"
                        Case mappings(7)
                            englishName = "Spanish"
                        Case Else
                            englishName = language
                    End Select
                    fp = FileLocation.BuildUrl(EnvironmentSettings.StartupPath, "Localisation", englishName & ".lngc")
                    useLngc = True
                    fpLngcExists = Win32.NativeIO.File.Exists(fp)
                    ' When the English name's .lngc is missing and the given name differs from it,
                    ' the given name itself is tried as the file name.
                    If Not fpLngcExists AndAlso language <> englishName Then
                        fp = FileLocation.BuildUrl(EnvironmentSettings.StartupPath, "Localisation", language & ".lngc")
                        fpLngcExists = Win32.NativeIO.File.Exists(fp)
                    End If
                End If

                ' Binary layout: one Int32 that is read and skipped, an Int32 entry count, then
                ' that many key and value pairs as length-prefixed strings.
                If useLngc AndAlso fpLngcExists Then
                    Using fs = Win32.NativeIO.File.OpenReadStream(fp, FileShare.Read, FileOptions.SequentialScan, False)
                        Using br = New BinaryReader(fs)
                            br.ReadInt32()
                            Dim entryCount = br.ReadInt32
                            lookup = New Dictionary(Of String, String)(entryCount, StringComparer.Ordinal)
                            For i = 1 To entryCount
                                key = br.ReadString()
                                value = br.ReadString()
                                ' Image. keys are dropped, Setting. keys only toggle
                                ' AllowLowerCase, and the rest are added. A repeated key makes Add
                                ' throw, which the outer Catch reports, leaving the table with the
                                ' entries read so far.
                                If Not key.StartsWith("Image.", StringComparison.Ordinal) Then
                                    If key.StartsWith("Setting.", StringComparison.Ordinal) Then
                                        ' Only the key's presence counts; its value is
                                        ' ignored.
                                        If key = "Setting.AllowLowerCase" Then
                                            AllowLowerCase = False
                                        End If
                                    Else
                                        lookup.Add(key, value)
                                    End If
                                End If
                            Next
                            br.Close()
                        End Using
                    End Using
                Else
                    ' Drops the last character to turn the .lngc path into the .lng path, e.g.
                    ' Localisation\French.lngc becomes Localisation\French.lng.
                    If Not language.EndsWith(".dat", StringComparison.Ordinal) Then fp.Location = fp.Location.Substring(0, fp.Location.Length - 1)
                    lookup = New Dictionary(Of String, String)(StringComparer.Ordinal)
                    Dim sb = New StringBuilder(256)
                    Using fs = Win32.NativeIO.File.OpenReadStream(fp, FileShare.Read, FileOptions.SequentialScan, False)
                        Using sr = New StreamReader(fs)
                            Do While Not sr.EndOfStream
                                line = sr.ReadLine
                                ' Blank lines and lines starting with ! or ' are skipped.
                                If String.IsNullOrEmpty(line) OrElse line.StartsWith("!") OrElse line.StartsWith("'") Then Continue Do
                                ' A line holds one leading character, the key up to the first #
                                ' after it, then tabs and the value; e.g.
                                ' "xMain.btn.Close#<tab><tab>Close" gives key Main.btn.Close and
                                ' value Close.
                                Dim keyEnd = line.IndexOf("#"c, 1)
                                Dim valueStart = keyEnd + 1
                                Do While valueStart < line.Length AndAlso line(valueStart) = ControlChars.Tab
                                    valueStart += 1
                                Loop
                                Try
                                    key = line.Substring(1, keyEnd - 1)
                                Catch ex As Exception
                                    Stop
                                End Try
                                If key.StartsWith("Image.", StringComparison.Ordinal) Then
                                    Dim ln = line.Substring(valueStart)
                                    If ln.Length = 0 Then
                                        sb.Length = 0
                                    Else
                                        sb.Append(ln)
                                    End If
                                ElseIf key.StartsWith("Setting.", StringComparison.Ordinal) Then
                                    If key = "Setting.AllowLowerCase" Then
                                        AllowLowerCase = False
                                    End If
                                Else
                                    ' Unlike the binary reader, a repeated key here overwrites the
                                    ' earlier value.
                                    lookup(key) = line.Substring(valueStart)
                                End If
                            Loop
                        End Using
                    End Using
                End If
            Catch ex As Exception
                ' Any read or parse failure is reported with the last text line read, if any, and
                ' the table keeps whatever was loaded before the failure.
                MsgBox("Error reading localisation file: " & line)
            End Try
        End If
        ' Runs for every language, English included, so the cached strings return to their
        ' defaults when the table is cleared.
        UnknownValue = GetTranslation("dSum.msg.Unknown", "Unknown")
        NaValue = GetTranslation("dSum.msg.N/A", "N/A")
        EmptyValue = GetTranslation("Main.msg.[Empty]", "[Empty]")
        LoadingValue = GetTranslation("UC.msg.Loading...", "Loading...")
        CloseValue = GetTranslation("Main.btn.Close", "Close")
        CancelValue = GetTranslation("Main.btn.Cancel", "Cancel")
        SaveValue = GetTranslation("Main.btn.Save", "Save")
        ApplyValue = GetTranslation("Main.btn.Apply", "Apply")
        NoMatch = GetTranslation("tTag.msg.Nomafo", "No match found")
        PlayingTrackValue = GetTranslation("Main.msg.playtrack", "[playing track]")
        OrValue = GetTranslation("Main.msg.or", "or")
        Separator = GetTranslation("Main.msg., ", ", ")
        ' Guarantees a trailing space, so a translated "," becomes ", ".
        If Not Separator.EndsWith(" ") Then Separator &= " "
        ' Tries Main.tree.Music first, then Main.tree.MuLi, before the default.
        Music = GetTranslation("Main.tree.Music", "Main.tree.MuLi", "Music")
        Inbox = GetTranslation("Main.tree.Inbox", "Inbox")
        Audiobooks = GetTranslation("Main.tree.AuBo", "Audiobooks")
        Playlists = GetTranslation("Main.tree.Playlists", "Playlists")
        DefaultDeviceName = GetTranslation("Sys.msg.PrSoDr", "Primary Sound Driver")
        Scanning = GetTranslation("Scan.msg.So", "Scanning... {0} of {1}")
        DownloadingMessage = GetTranslation("Main.status.Doinpr", "Download in progress")
    End Sub

    Public Shared ReadOnly Property IsLocalised() As Boolean
        Get
            ' True only when the table holds more than 256 entries, so a small file leaves this
            ' False.
            Return lookup IsNot Nothing AndAlso lookup.Count > 256
        End Get
    End Property

    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Shared Function GetTranslation(ByVal id As String, ByVal value As String) As String
        Dim localized As String
        If lookup IsNot Nothing AndAlso lookup.TryGetValue(id, localized) Then
            Return localized
        End If
        Return value
    End Function

    ''' <summary>
    ''' When count is not 1 and a plural entry id.n exists, its searchFor placeholder is replaced by
    ''' the count with digit grouping, e.g. "{0} files" with count 1234 gives "1,234 files" where
    ''' the culture groups with commas. Otherwise the singular entry or the default is returned
    ''' without substitution.
    ''' </summary>
    Public Shared Function GetTranslation(ByVal id As String, ByVal value As String, ByVal count As Integer, Optional ByVal searchFor As String = "{0}") As String
        If lookup IsNot Nothing Then
            Dim localized As String
            If count <> 1 AndAlso lookup.TryGetValue(String.Concat(id, ".n"), localized) Then Return localized.Replace(searchFor, count.ToString("#,##0"))
            If lookup.TryGetValue(id, localized) Then Return localized
        End If
        Return value
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Shared Function GetTranslation(ByVal id As String, ByVal fallbackId As String, ByVal value As String) As String
        ' Asking with a Nothing default makes a missing key detectable, so the fallback key is
        ' tried only then; with no table both lookups miss and value comes back.
        Dim translation = GetTranslation(id, Nothing)
        If translation Is Nothing Then Return GetTranslation(fallbackId, value)
        Return translation
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Shared Function GetTranslation(ByVal id As TagCode, ByVal value As String) As String
        Dim localized As String
        If lookup IsNot Nothing Then
            ' The key is Main.field. followed by the tag code's number. Three codes with no entry
            ' of their own borrow another field's text and add a suffix; the last two name the
            ' album through this same overload.
            If lookup.TryGetValue("Main.field." & id, localized) Then Return localized
            If id = TagCode.YearOnly AndAlso lookup.TryGetValue("Main.field.88", localized) Then Return localized & " (yyyy)"
            If id = TagCode.AlbumDateAdded AndAlso lookup.TryGetValue("Main.field.12", localized) Then Return localized & " (" & GetTranslation(TagCode.Album, "Album") & ")"
            If id = TagCode.AlbumLastPlayed AndAlso lookup.TryGetValue("Main.field.13", localized) Then Return localized & " (" & GetTranslation(TagCode.Album, "Album") & ")"
        End If
        Return value
    End Function

    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Shared Sub SetTranslatedValues(ByVal parent As String, ByVal panelControls As Control.ControlCollection)
        SetTranslatedValues(parent, Nothing, panelControls)
    End Sub

    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Shared Sub SetTranslatedValues(ByVal parent As String, ByVal owner As Form, ByVal panelControls As Control.ControlCollection)
        ' Does nothing for English, so designer text stays.
        If lookup Is Nothing Then Exit Sub
        Dim localized As String
        ' Keys are parent, a kind tag (.frm., .col., .tab., .ctl., .btn.) and the hex of a
        ' case-insensitive hash of the form, tab page or control name, or of a column's Tag; e.g.
        ' a button in parent Prefs is looked up under Prefs.btn. plus that hex.
        If owner IsNot Nothing AndAlso lookup.TryGetValue(parent & ".frm." & Hex(StringComparer.OrdinalIgnoreCase.GetHashCode(owner.Name)), localized) Then
            owner.Text = localized
        End If
        Dim ctls = panelControls.GetEnumerator
        Do While ctls.MoveNext
            Dim ctl = CType(ctls.Current, Control)
            ' Panels and tab pages are walked recursively with the same parent, so nested controls
            ' share one key prefix.
            If TypeOf ctl Is Controls.Panel OrElse TypeOf ctl Is Panel Then
                SetTranslatedValues(parent, Nothing, ctl.Controls)
            ElseIf TypeOf ctl Is Controls.ListView AndAlso CType(ctl, Controls.ListView).ShowHeader Then
                For Each cl In CType(ctl, Controls.ListView).Columns
                    ' Only columns with existing text and a non-empty Tag are renamed, and only
                    ' when the list view shows its header.
                    If Not String.IsNullOrEmpty(cl.Text) AndAlso cl.Tag IsNot Nothing AndAlso Not String.IsNullOrEmpty(cl.Tag.ToString) AndAlso lookup.TryGetValue(parent & ".col." & Hex(StringComparer.OrdinalIgnoreCase.GetHashCode(cl.Tag.ToString)), localized) Then cl.Text = localized
                Next
            ElseIf TypeOf ctl Is Controls.TabControl Then
                Dim tps = CType(ctl, Controls.TabControl).TabPages.GetEnumerator
                Do While tps.MoveNext
                    Dim tp = CType(tps.Current, Controls.TabPage)
                    If lookup.TryGetValue(parent & ".tab." & Hex(StringComparer.OrdinalIgnoreCase.GetHashCode(tp.Name)), localized) Then
                        tp.Text = localized
                    End If
                    SetTranslatedValues(parent, Nothing, tp.Controls)
                Loop
            ElseIf ctl.Text.Length > 0 Then
                If TypeOf ctl Is Controls.Label OrElse TypeOf ctl Is Controls.TextBoxLabel OrElse TypeOf ctl Is Controls.RadioButton OrElse TypeOf ctl Is Controls.CheckBox Then
                    If lookup.TryGetValue(parent & ".ctl." & Hex(StringComparer.OrdinalIgnoreCase.GetHashCode(ctl.Name)), localized) Then ctl.Text = localized
                ElseIf TypeOf ctl Is Controls.Button Then
                    If lookup.TryGetValue(parent & ".btn." & Hex(StringComparer.OrdinalIgnoreCase.GetHashCode(ctl.Name)), localized) Then
                        ctl.Text = localized
                    ElseIf lookup.TryGetValue("Main.btn." & ctl.Text, localized) Then
                        ctl.Text = localized
                    End If
                End If
            End If
        Loop
    End Sub

End Class
