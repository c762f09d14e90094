''' <summary>
''' Lets the user type a file path or internet URL, or pick a music file with a file selector, and
''' returns the choice in the public Url field together with the DialogResult. The OK button is
''' enabled only while the text box is non-empty. When focus leaves the text box, validation checks
''' through StorageManager that the location exists; if it does not, an error icon is shown and
''' validation is cancelled. OK stores the typed text as Url and returns OK, while Cancel empties
''' Url and returns Cancel.
''' </summary>
Friend NotInheritable Class OpenMusicFileDialog
    Inherits MusicBee.Controls.Form

    Public Url As Url

    Private ReadOnly mainPanel As New MusicBee.Controls.Panel()
    Private ReadOnly fileUrl As New MusicBee.Controls.TextBox()
    Private ReadOnly urlLabel As New MusicBee.Controls.Label()
    Private ReadOnly actionButton As New MusicBee.Controls.Button()
    Private ReadOnly closeButton As New MusicBee.Controls.Button()
    Private ReadOnly errorProvider As New System.Windows.Forms.ErrorProvider()
    Private ReadOnly fileSelector As New System.Windows.Forms.OpenFileDialog()

    Public Sub New()
        MyBase.New()
        MyBase.SuspendLayout()

        Me.Text = Localisation.GetTranslation("OFU.msg.OFoU", "Open File or URL")

        Me.mainPanel.SuspendLayout()
        Me.mainPanel.ShowBorders = True
        ' The sizes and positions below are unscaled pixel values that ScaleToFont adjusts after
        ' the controls are added.
        Me.mainPanel.Size = New Size(372, 133)

        Me.fileUrl.Bounds = New Rectangle(17, 43, 334, 19)
        ' The right padding of 22 leaves room inside the text box for the selector button.
        Me.fileUrl.Padding = New Padding(2, 2, 22, 2)
        Me.fileUrl.TabIndex = 1
        Me.fileUrl.EnableSelectorButton(AddressOf Me.fileSelectorButton_Click)

        Me.urlLabel.Location = New Point(16, 23)
        Me.urlLabel.Text = Localisation.GetTranslation("OFU.msg.etfpoiUott", "enter the file path or internet URL of the track you want to open:")

        Me.actionButton.Enabled = False
        Me.actionButton.Bounds = New Rectangle(201, 97, 70, 21)
        Me.actionButton.Text = Localisation.GetTranslation("Main.btn.OK", "OK")

        Me.closeButton.DialogResult = DialogResult.Cancel
        Me.closeButton.Bounds = New Rectangle(281, 97, 70, 21)
        Me.closeButton.Text = Localisation.CancelValue

        Me.errorProvider.BlinkStyle = ErrorBlinkStyle.NeverBlink
        Me.errorProvider.ContainerControl = Me

        Me.fileSelector.Filter = Media.FileHelper.GetMusicFileFilters(False)
        Me.fileSelector.Title = Localisation.GetTranslation("OFU.msg.OpMuFi", "Open Music File")

        Me.mainPanel.Controls.AddRange({Me.fileUrl, Me.urlLabel, Me.actionButton, Me.closeButton})
        MyBase.Controls.Add(Me.mainPanel)
        Me.mainPanel.ScaleToFont()

        ' The client area is sized from the panel after scaling, so it matches the panel's scaled
        ' size.
        Me.mainPanel.Location = MyBase.SetClientSize(Me.mainPanel.Size)
        Me.errorProvider.SetIconAlignment(Me.fileUrl, ErrorIconAlignment.MiddleLeft)
        Me.mainPanel.ResumeLayout(False)

        MyBase.AcceptButton = Me.actionButton
        ' A failed validation does not trap focus, so the Cancel button can still be reached.
        MyBase.AutoValidate = AutoValidate.EnableAllowFocusChange
        MyBase.CancelButton = Me.closeButton
        ' The default of Cancel means that closing through the title bar reports Cancel.
        MyBase.DialogResult = DialogResult.Cancel
        MusicBee.Controls.Form.SetBoundedLocation(Me, MusicBeeApplication.DefaultWindowLocation, True)
        MyBase.ResumeLayout(False)

        AddHandler fileUrl.TextChanged, AddressOf Me.fileUrl_TextChanged
        AddHandler fileUrl.Validating, AddressOf Me.fileUrl_Validating
        AddHandler closeButton.Click, AddressOf Me.closeButton_Click
        AddHandler actionButton.Click, AddressOf Me.actionButton_Click
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' These components are not in the Controls collection, so they are disposed here
        ' explicitly.
        Me.fileSelector.Dispose()
        Me.errorProvider.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        fileUrl.Focus()
    End Sub

    Private Sub fileUrl_TextChanged(sender As Object, e As MusicBee.Controls.TextChangedEventArgs)
        Me.errorProvider.SetError(Me.fileUrl, "")
        ' This only checks for emptiness; whether the location exists is checked in
        ' fileUrl_Validating.
        Me.actionButton.Enabled = (Me.fileUrl.Text.Length > 0)
    End Sub

    Private Sub fileUrl_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs)
        Dim target As New Url(Me.fileUrl.Text.Trim())
        ' If the text is empty after trimming, nothing is checked, and the button and error stay
        ' as fileUrl_TextChanged left them.
        If Not target.IsEmpty Then
            If Not Media.StorageManager.FileExists(target) Then
                Me.actionButton.Enabled = False
                e.Cancel = True
                Me.errorProvider.SetError(Me.fileUrl, Localisation.GetTranslation("OFU.msg.Nfeatl", "No file exists at this location"))
                Exit Sub
            End If
            Me.actionButton.Enabled = True
            Me.errorProvider.SetError(Me.fileUrl, "")
        End If
    End Sub

    Private Sub fileSelectorButton_Click(sender As Object, e As System.EventArgs)
        'initialise the initial folder selection of the file selector
        Dim target As New Url(Me.fileUrl.Text)

        ' The starting folder comes from the typed text's folder, otherwise My Music if no path
        ' was remembered, otherwise the remembered path.
        If Not target.IsEmpty Then
            Me.fileSelector.InitialDirectory = target.FolderPath
        ElseIf Settings.EnvironmentConfiguration.InitialFileOpenPath.IsEmpty Then
            Me.fileSelector.InitialDirectory = FolderLocation.GetSpecialFolder(System.Environment.SpecialFolder.MyMusic)
        Else
            Me.fileSelector.InitialDirectory = Settings.EnvironmentConfiguration.InitialFileOpenPath
        End If

        If (Me.fileSelector.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK) Then
            target = New Url(Me.fileSelector.FileName)
            ' Setting Text raises TextChanged, which clears any error and enables OK.
            Me.fileUrl.Text = target
            ' The chosen folder is remembered as the starting folder for the next use of the
            ' selector.
            Settings.EnvironmentConfiguration.InitialFileOpenPath = target.FolderPath
        End If
    End Sub

    Private Sub closeButton_Click(sender As Object, e As System.EventArgs)
        Me.Url = MusicBee.Url.Empty
        MyBase.DialogResult = DialogResult.Cancel
        MyBase.Close()
    End Sub

    Private Sub actionButton_Click(sender As Object, e As System.EventArgs)
        ' Url is built from the untrimmed text.
        Me.Url = New Url(Me.fileUrl.Text)
        MyBase.DialogResult = DialogResult.OK
        MyBase.Close()
    End Sub

End Class
