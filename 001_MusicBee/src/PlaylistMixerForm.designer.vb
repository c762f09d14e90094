Friend NotInheritable Class PlaylistMixerForm
    Inherits DialogFormBase

    Private lst_Items As SmartPlaylist

    Public Sub New(location As Point)
        MyBase.New(New MixerCriteriaPanel(), "RPL.Bounds", location, False)
    End Sub

    Public Sub SetPlaylist(ByVal sourcePlaylist As SmartPlaylist)

        Text = Localiser.GetText("RPL.frm.7542BFD3", "Playlist Mixer") & " - " & DirectCast(sourcePlaylist, PlaylistFile).GetDisplayName()

        lst_Items = sourcePlaylist

        DirectCast(CObj(_presenter), MixerCriteriaPanel).ebn(sourcePlaylist)

    End Sub

    Protected Overrides Sub ApplyDialogResult(ByVal e As System.Windows.Forms.DialogResult)

        MyBase.ApplyDialogResult(e)

        If e = System.Windows.Forms.DialogResult.No Then

            Dim originalList As New SmartPlaylist(lst_Items.GetPath())

            originalList.EnsureLoaded()

            lst_Items.GlobalRule = originalList.GlobalRule

            lst_Items.Rules.Clear()
            lst_Items.Rules.AddRange(originalList.Rules)
        End If

    End Sub

End Class
