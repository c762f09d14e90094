Partial Class ItemOrderDialog

    Protected ReadOnly NameBox As TextLabel
    Protected ReadOnly ItemList As ObjectListControl
    Protected ReadOnly ButtonStrip As ThemedToolStrip
    Protected ReadOnly UpButton As StatefulToolStripButton
    Protected ReadOnly DownButton As ImageToolStripButton
    Protected ReadOnly TitleLabel As MessageButton
    Protected ReadOnly DescriptionLabel As MessageButton

End Class
