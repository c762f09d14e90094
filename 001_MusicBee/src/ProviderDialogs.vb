''' <summary>
''' Builds text summaries of, and ordering dialogs for, the lyrics and tag provider lists.
''' ShowProviderDialog lists the enabled providers first in their saved order, checked, then the
''' remaining candidates unchecked. On OK it rewrites the passed list with the checked ones. The
''' lyrics dialog edits the settings list directly. The tag dialog edits a copy and copies it back
''' only on OK, adding MusicBrainz when nothing is left enabled.
''' </summary>
Friend NotInheritable Class ProviderDialogs

    Public Shared Function GetLyricsProvidersSummary() As String
        Return FormatProviderList(TagSettings.LyricsSettings.LyricsProviders)
    End Function

    Public Shared Function ShowLyricsProviderDialog(ByVal parent As Form) As DialogOutcome
        ' The candidates are the four built-in lyrics sources followed by the panel plugins.
        Dim all As New List(Of ArtworkSourceKind)({ArtworkSourceKind.LyricsOvh, ArtworkSourceKind.LyricsLibPlain, ArtworkSourceKind.LyricsLibSynch, ArtworkSourceKind.ChartLyrics})
        all.AddRange(PluginManager.GetPanelPlugins())

        ' The settings list itself is passed, so on OK it is rewritten in place.
        Return ProviderDialogs.ShowProviderDialog(parent, Localiser.GetText("Main.msg.Lyrics", "Lyrics Providers"), _
                              Localiser.GetText("Main.msg.lyar", "enable and order the priority where lyrics are retrieved from:"), _
                              all.ToArray(), TagSettings.LyricsSettings.LyricsProviders)
    End Function

    Public Shared Function GetTagProvidersSummary() As String
        Dim enabled As New List(Of ArtworkSourceKind)
        enabled.AddRange(TagSettings.TagWriteSettings.MetadataProviders)

        Return FormatProviderList(enabled)
    End Function


    Public Shared Function ShowTagProviderDialog(ByVal parent As Form) As DialogOutcome
        Dim enabled As New List(Of ArtworkSourceKind)
        enabled.AddRange(TagSettings.TagWriteSettings.MetadataProviders)

        Dim all As New List(Of ArtworkSourceKind)({ArtworkSourceKind.MusicBrainz})
        all.AddRange(PluginManager.GetLibraryPlugins())

        Dim result As DialogOutcome = ProviderDialogs.ShowProviderDialog(parent, Localiser.GetText("Main.msg.Tag", "Tag Providers"), _
                                           Localiser.GetText("Main.msg.taar", "enable and order the priority where tags are retrieved from:"), _
                                           all.ToArray(), enabled)

        If result = DialogOutcome.[OK] Then
            TagSettings.TagWriteSettings.MetadataProviders.Clear()
            TagSettings.TagWriteSettings.MetadataProviders.AddRange(enabled)

            ' The tag provider list is never left empty after OK: MusicBrainz is put back when
            ' every provider was unchecked.
            If TagSettings.TagWriteSettings.MetadataProviders.Count = 0 Then
                TagSettings.TagWriteSettings.MetadataProviders.Add(ArtworkSourceKind.MusicBrainz)
            End If
        End If


        Return result

    End Function

    '   Creates String containing all specified providers
    Public Shared Function FormatProviderList(ByVal providers As List(Of ArtworkSourceKind)) As String
        Dim temp As String = ""
        ' Numbers entries from 1 and separates them with "; ". Providers A and B give "1. A; 2.
        ' B", and an empty list gives an empty string.
        For i As Integer = 0 To providers.Count - 1
            If i > 0 Then
                temp += "; "
            End If
            temp += String.Concat((i + 1), ". ", ProviderEntry.GetProviderDisplayName(providers(i)))
        Next
        Return temp
    End Function

    Public Shared Function ShowProviderDialog(ByVal parent As Form, ByVal title As String, ByVal label As String, ByVal all() As ArtworkSourceKind, ByVal enabled As List(Of ArtworkSourceKind)) As DialogOutcome

        Dim ar() As CheckedItem
        Dim viewDialog As New ItemOrderDialog(New Point(parent.Left + 100, parent.Top + 50))
        Try

            Dim allCopy As New List(Of ArtworkSourceKind)(all)
            ReDim ar(all.Length - 1)
            Dim index As Integer = 0
            Dim ent As ArtworkSourceKind
            ' Enabled providers come first in their saved order, checked. Ones not among the
            ' candidates are skipped, and each candidate entry is used at most once.
            For i As Integer = 0 To enabled.Count - 1
                ent = enabled(i)
                If allCopy.Contains(ent) Then
                    allCopy.Remove(ent)
                    ar(index) = New CheckedItem(True, New ProviderEntry(ent))
                    index += 1
                End If
            Next

            Dim p As Integer = 0
            ' The remaining slots take the leftover candidates unchecked, in candidate order.
            ' Example: candidates A, B, C with enabled C, X, A give C and A checked, then B.
            For i As Integer = index To all.Length - 1
                ar(i) = New CheckedItem(False, New ProviderEntry(allCopy(p)))
                p += 1
            Next

            viewDialog.LoadItems(title, label, ar)

            Dim result As DialogOutcome = viewDialog.ShowModal(parent)
            If result = DialogOutcome.[OK] Then
                enabled.Clear()
                ' On OK, the list is rebuilt from the entries of ar whose pyv is set, in ar's
                ' order after the dialog closes.
                For i As Integer = 0 To all.Length - 1
                    If ar(i).pyv Then
                        enabled.Add(DirectCast(ar(i).pyw, ProviderEntry).Provider)
                    End If
                Next
            End If
            Return result
        Finally
            viewDialog.Dispose()
        End Try
    End Function

End Class
