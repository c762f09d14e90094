Imports MusicBee.Controls

Partial Friend NotInheritable Class TagSearchAndReplaceDialog

    Private ReadOnly mainPanel As Panel
    Private ReadOnly searchForLabel As Label
    Private ReadOnly searchFor As ComboBox
    Private ReadOnly inFieldLabel As Label
    Private ReadOnly fieldSelector As ComboBox
    Private ReadOnly replaceWithLabel As Label
    Private ReadOnly replaceWith As ComboBox
    Private ReadOnly fileCountLabel As Label
    Private ReadOnly changesWarning As Label
    Private ReadOnly fileList As ListView
    Private ReadOnly checkboxCol As ListView.ColumnHeader
    Private ReadOnly filenameCol As ListView.ColumnHeader
    Private ReadOnly fieldCol As ListView.ColumnHeader
    Private ReadOnly beforeCol As ListView.ColumnHeader
    Private ReadOnly afterCol As ListView.ColumnHeader
    Private ReadOnly matchCaseCheck As CheckBox
    Private ReadOnly matchWholeWordCheck As CheckBox
    Private ReadOnly useRegEx As CheckBox
    Private ReadOnly actionButton As Button
    Private ReadOnly closeButton As Button

End Class
