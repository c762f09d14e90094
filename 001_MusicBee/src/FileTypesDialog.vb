' Lets the user choose which supported audio extensions are included. The choice is stored as the
' inverse: a list of excluded extensions. The constructor lists the supported extensions without
' their dots and leaves out cue and playlist types. It ticks every item whose dotted, upper-case
' form is not already excluded. Update rewrites the exclusion list from the unticked items.
' Closing or cancelling leaves the settings untouched and reports Cancel.
#Region "Imports"
Imports MusicBee.Controls
#End Region

Friend NotInheritable Class FileTypesDialog
    Inherits Controls.Form

#Region "Private Data"
    Private isLoadCompleted As Boolean = False

    Private ReadOnly mainPanel As Panel
    Private ReadOnly valuesLabel As Label
    Private ReadOnly fileTypesList As ListBox
    Private ReadOnly toggleButton As Button
    Private ReadOnly actionButton As Button
    Private ReadOnly closeButton As Button
#End Region

#Region "Initialisation"
    Public Sub New(ByVal location As Point)
        MyBase.New()
        mainPanel = New Panel
        valuesLabel = New Label
        fileTypesList = New ListBox
        toggleButton = New Button
        actionButton = New Button
        closeButton = New Button

        Me.SuspendLayout()
        mainPanel.SuspendLayout()

        Me.ClientSize = New Size(250, 393)
        Text = Localisation.GetTranslation("RFT.msg.ReFiTy", "Restrict File Types")

        ' These coordinates are unscaled; ScaleToFont adjusts them once every child has been
        ' added.
        mainPanel.Bounds = New Rectangle(DefaultPanelLocation, New Size(238, 356))

        valuesLabel.Location = New Point(17, 22)
        valuesLabel.Text = Localisation.GetTranslation("RFT.msg.infity", "include file types:")

        fileTypesList.CheckBoxes = True
        fileTypesList.Bounds = New Rectangle(17, 40, 200, 270)
        fileTypesList.SelectionMode = SelectionMode.MultiExtended

        ' Sorting is ordinal and happens before upper-casing, so the order follows the extensions
        ' as supplied.
        Dim extensions As New List(Of String)(Media.FileHelper.GetSupportedAudioExtensions)
        extensions.Sort(StringComparer.Ordinal)
        For Each t As String In extensions
            t = t.ToUpper()
            ' The test runs on the upper-cased value, so ".cue" or ".Pls" are excluded as well.
            If t <> ".CUE" AndAlso t <> ".M3U" AndAlso t <> ".PLS" AndAlso t <> ".WPL" AndAlso t <> ".XSPF" Then
                fileTypesList.AddItem(t.Substring(1))
                ' The item is stored without its dot, for example "FLAC" from ".flac". The
                ' exclusion check uses the dotted upper-case form ".FLAC", which matches what
                ' actionButton_Click writes back. ItemCount - 1 is the index of the item just
                ' added.
                If Not Settings.OrganisationSettings.ExcludeFileTypes.Contains(t) Then fileTypesList.ItemChecked(fileTypesList.ItemCount - 1) = True
            End If
        Next

        toggleButton.Bounds = New Rectangle(fileTypesList.Right - 68, 21, 68, 17)
        toggleButton.Font = Fonts.Small
        toggleButton.Text = Localisation.GetTranslation("RFT.btn.SeNo", "Select None")

        actionButton.Bounds = New Rectangle(70, 323, 70, 21)
        actionButton.Text = Localisation.GetTranslation("Main.btn.Update", "Update")

        closeButton.DialogResult = DialogResult.Cancel
        closeButton.Bounds = New Rectangle(150, 323, 70, 21)
        closeButton.Text = Localisation.CloseValue

        mainPanel.Controls.AddRange(New Control() {valuesLabel, toggleButton, fileTypesList, actionButton, closeButton})
        ' Scaling runs before SetClientSize so that the client size fits the panel after scaling.
        mainPanel.ScaleToFont()

        mainPanel.Location = SetClientSize(mainPanel.Size)
        Me.Controls.Add(mainPanel)

        mainPanel.ResumeLayout(False)

        AcceptButton = actionButton
        CancelButton = closeButton
        ' Cancel is the default, so closing from the title bar never applies changes.
        DialogResult = DialogResult.Cancel

        SetBoundedLocation(Me, location, True)
        Me.ResumeLayout(False)

        AddHandler toggleButton.Click, AddressOf toggleButton_Click
        AddHandler actionButton.Click, AddressOf actionButton_Click
        AddHandler closeButton.Click, AddressOf closeButton_Click
    End Sub
#End Region

#Region "Event Handlers"
    Private Sub toggleButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The action is chosen from the button's current caption. "Select All" ticks every item;
        ' any other caption unticks them all. The caption then flips to the opposite action.
        If toggleButton.Text = Localisation.GetTranslation("RFT.btn.SeAl", "Select All") Then
            For c As Integer = 0 To fileTypesList.ItemCount - 1
                fileTypesList.ItemChecked(c) = True
            Next
            toggleButton.Text = Localisation.GetTranslation("RFT.btn.SeNo", "Select None")
        Else
            For c As Integer = 0 To fileTypesList.ItemCount - 1
                fileTypesList.ItemChecked(c) = False
            Next
            toggleButton.Text = Localisation.GetTranslation("RFT.btn.SeAl", "Select All")
        End If
        ' Refresh makes the changed checkboxes repaint straight away.
        fileTypesList.Refresh()
    End Sub

    Private Sub actionButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim tickedCount As Integer = 0
        For c As Integer = 0 To fileTypesList.ItemCount - 1
            If fileTypesList.ItemChecked(c) Then tickedCount += 1
        Next
        ' An empty selection keeps the dialog open and leaves the settings unchanged.
        If tickedCount = 0 Then
            ConfirmationDialog.ShowError(Localisation.GetTranslation("RFT.msg.Ynttaloft", "You need to tick at least one file type"))
            Return
        End If
        ' The list is rebuilt from scratch, so afterwards it holds only this dialog's unticked
        ' types. For example, with MP3 ticked and FLAC unticked it becomes {".FLAC"}, and any
        ' earlier entry not shown in the list is dropped.
        Settings.OrganisationSettings.ExcludeFileTypes.Clear()
        For c As Integer = 0 To fileTypesList.ItemCount - 1
            If Not fileTypesList.ItemChecked(c) Then Settings.OrganisationSettings.ExcludeFileTypes.Add(String.Concat(".", fileTypesList(c).ToString()))
        Next
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub closeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' DialogResult is still the Cancel set in the constructor.
        Close()
    End Sub
#End Region
End Class
