''' <summary>
''' Builds the "Auto-Tag by Track" submenu. Each of its five children pairs a translated caption
''' with an application command, so choosing one dispatches that command and no code here runs. The
''' constructor creates all the children before adding them, and it keeps no other state beyond
''' these read-only references.
''' </summary>
Friend NotInheritable Class AutoTagByTrackMenuItem : Inherits Controls.CustomToolStripMenuItem

    Private ReadOnly autoTagAllMenuItem As ToolStripCommandItem
    Private ReadOnly autoTagPicturesMenuItem As ToolStripCommandItem
    Private ReadOnly autoTagLyricsMenuItem As ToolStripCommandItem
    Private ReadOnly autoTagKeywordsMenuItem As ToolStripCommandItem
    Private ReadOnly autoTagInferMenuItem As ToolStripCommandItem

    Public Sub New()
        autoTagAllMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.ITaUT", "Identify Track and Update Tags"), ApplicationCommand.ToolsAutoTagAll)
        autoTagPicturesMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.UpMiAr", "Update Missing Artwork"), ApplicationCommand.ToolsAutoTagMissingPictures)
        autoTagLyricsMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.UpMiLy", "Update Missing Lyrics"), ApplicationCommand.ToolsAutoTagMissingLyrics)
        autoTagKeywordsMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.UTuLTC", "Update Tags using Last.fm Tag Cloud"), ApplicationCommand.ToolsAutoTagUsingTagCloud)
        autoTagInferMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.IaUTfF", "Infer and Update Tags from Filename"), ApplicationCommand.ToolsAutoTagInfer)

        Me.Text = Localisation.GetTranslation("Main.menu.AubyTr", "Auto-Tag by Track")
        ' The order of this array is the order the items appear in the submenu.
        Me.DropDownItems.AddRange(New ToolStripItem() {Me.autoTagAllMenuItem, Me.autoTagPicturesMenuItem, Me.autoTagLyricsMenuItem, Me.autoTagKeywordsMenuItem, Me.autoTagInferMenuItem})
    End Sub
End Class
