' Imports tracks with their ratings and play counts from an external library, either the Windows
' Media library or an iTunes XML file, chosen by the ID passed to the constructor. The user
' chooses whether existing tracks get their counters overwritten and whether new files go to the
' Inbox or the Library. Proceed copies those choices into a field and a setting, locks the options
' and starts a background thread that runs the matching import. A progress event updates the
' status label through the UI thread, and completion notifies the main window and closes the
' dialog. While the import runs, the close button reads Cancel and asks before stopping the
' thread.
Imports System.Threading

Partial Friend NotInheritable Class ExternalLibraryImportDialog

    Private ReadOnly externLibraryId As String
    ''' <summary>
    ''' Read from the radio button on the UI thread before the worker starts, so the worker thread
    ''' never touches the control.
    ''' </summary>
    Private updateExistingCounters As Boolean
    ''' <summary>
    ''' Defaults to the standard iTunes library file in the Windows music folder; it changes only
    ''' when the user picks a file through Locate iTunes.
    ''' </summary>
    Private itunesUrl As Url = FileLocation.BuildUrl(Settings.EnvironmentSettings.WindowsMusicFolder, "iTunes", "iTunes Music Library.xml")
    ''' <summary>
    ''' Stays Nothing until Proceed starts the import; Abort sets it back to Nothing after stopping
    ''' a live thread.
    ''' </summary>
    Private workerThread As Thread = Nothing

    Public Sub New(ByVal libraryId As String)
        externLibraryId = libraryId

        SuspendLayout()

        Text = String.Format(Localisation.GetTranslation("IMP.msg.Imfr0", "Import from {0}"), libraryId)

        headerMessage.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        headerMessage.Location = New Point(12, 21)
        headerMessage.Font = Fonts.Bold

        existingFileOptionsPanel.Bounds = New Rectangle(12, 47, 458, 58)
        existingFileOptionsPanel.ShowBorders = False
        existingFileOptionsPanel.TabIndex = 1
        existingFileOptionsPanel.TabStop = False

        existingFileHandlingLabel.Location = New Point(2, 4)
        existingFileHandlingLabel.Name = "existingFileHandlingLabel"
        existingFileHandlingLabel.Text = "handling for existing files already in your MusicBee library:"

        existingNoSynch.Checked = True
        existingNoSynch.Location = New Point(2, 22)
        existingNoSynch.Name = "existingNoSynch"
        existingNoSynch.TabIndex = 1
        existingNoSynch.Text = "do not update"

        existingSynchCounters.Location = New Point(2, 41)
        existingSynchCounters.Name = "existingSynchCounters"
        existingSynchCounters.TabIndex = 2
        existingSynchCounters.Text = "overwrite rating and play counts only"

        existingFileOptionsPanel.Controls.AddRange(New Control() {existingSynchCounters, existingNoSynch, existingFileHandlingLabel})

        destinationLabel.Location = New Point(12, 116)
        destinationLabel.Name = "destinationLabel"
        destinationLabel.Text = "destination for new music files not in your MusicBee library:"

        addToInbox.Location = New Point(12, 134)
        addToInbox.Name = "addToInbox"
        addToInbox.TabIndex = 1
        addToInbox.Text = "add to the Inbox"

        addToLibrary.Location = New Point(12, 153)
        addToLibrary.Name = "addToLibrary"
        addToLibrary.TabIndex = 2
        addToLibrary.Text = "add to the Library - files will be linked to their existing location without re-organisation"

        processingMessage.AutoSize = False
        processingMessage.Bounds = New Rectangle(12, 222, 295, 13)

        locateItunesButton.Bounds = New Rectangle(14, 218, 80, 21)
        locateItunesButton.Name = "locateItunesButton"
        locateItunesButton.Text = "Locate iTunes"
        locateItunesButton.Visible = False

        actionButton.Bounds = New Rectangle(320, 218, 70, 21)
        actionButton.Text = "Proceed"

        closeButton.DialogResult = DialogResult.Cancel
        closeButton.Bounds = New Rectangle(400, 218, 70, 21)
        closeButton.Text = Localisation.CloseValue

        mainPanel.Size = New Size(485, 251)
        mainPanel.ShowBorders = True
        mainPanel.Controls.AddRange(New Control() {locateItunesButton, existingFileOptionsPanel, destinationLabel, addToLibrary, addToInbox, processingMessage, headerMessage, actionButton, closeButton})
        mainPanel.ScaleToFont()
        mainPanel.Location = SetClientSize(mainPanel.Size)
        Controls.Add(mainPanel)

        Localisation.SetTranslatedValues("IMP", Controls)

        SetBoundedLocation(Me, MusicBeeApplication.DefaultWindowLocation, True)
        AcceptButton = actionButton
        CancelButton = closeButton

        ' Only these two IDs get a header; any other ID leaves the header unset and the worker
        ' imports nothing before completing. Only iTunes shows the Locate button, and Proceed
        ' hides it again.
        Select Case libraryId
            Case "iTunes"
                headerMessage.Text = Localisation.GetTranslation("IMP.msg.Trapcwbifi", "Track, rating and play counts will be imported from iTunes")
                locateItunesButton.Visible = True
            Case "Windows Media Player"
                headerMessage.Text = Localisation.GetTranslation("IMP.msg.TrapcwbifW", "Track, rating and play counts will be imported from Windows Media library")
        End Select

        ' With automatic organisation on, the Library option's caption says files will be
        ' organised instead of left in place.
        If Media.Library.KeepOrganised Then addToLibrary.Text = Localisation.GetTranslation("Scan.msg.attL-fwbou", "add to the Library - files will be automatically organised")

        ' Restores the destination last chosen, since actionButton_Click saves the choice back
        ' into this same setting.
        If Settings.OrganisationSettings.AddNewImportedFilesToInbox Then
            addToInbox.Checked = True
            ActiveControl = addToInbox
        Else
            addToLibrary.Checked = True
            ActiveControl = addToLibrary
        End If

        ResumeLayout()

        ActiveControl = existingNoSynch
        DialogResult = DialogResult.Cancel
        AddHandler locateItunesButton.Click, New EventHandler(AddressOf Me.locateItunesButton_Click)
        AddHandler actionButton.Click, New EventHandler(AddressOf Me.actionButton_Click)
        AddHandler closeButton.Click, New EventHandler(AddressOf Me.closeButton_Click)
    End Sub

    Private Sub Abort()
        If workerThread IsNot Nothing AndAlso workerThread.IsAlive Then
            workerThread.Abort()
            workerThread = Nothing
        End If
    End Sub

    Private Sub locateItunesButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        LocateItunesXmlFile()
    End Sub

    Private Function LocateItunesXmlFile() As DialogResult
        Using ofd As New OpenFileDialog
            ofd.DefaultExt = ".xml"
            ofd.InitialDirectory = CStr(Settings.EnvironmentSettings.WindowsMusicFolder)
            ' Pre-selects the standard library file name inside the initial folder, so accepting
            ' the dialog straight away picks the default file.
            ofd.FileName = CStr(FileLocation.BuildUrl(CType(ofd.InitialDirectory, FolderLocation), "iTunes Music Library.xml"))
            ofd.Filter = "iTunes XML file|iTunes Music Library.xml|XML files (*.xml)|*.xml"
            ofd.FilterIndex = 0
            ofd.Title = Localisation.GetTranslation("IMP.msg.LiXF", "Locate iTunes XML File")
            ofd.ValidateNames = True
            ofd.CheckFileExists = True
            If ofd.ShowDialog(Me) = DialogResult.OK Then
                itunesUrl = ofd.FileName
                Return DialogResult.OK
            Else
                Return DialogResult.Cancel
            End If
        End Using
    End Function

    Private Sub actionButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Hidden so itunesUrl cannot be replaced while the worker thread is using it.
        locateItunesButton.Visible = False
        updateExistingCounters = existingSynchCounters.Checked
        actionButton.Enabled = False
        Cursor = Cursors.WaitCursor
        closeButton.Cursor = Cursors.Default
        existingFileOptionsPanel.Enabled = False
        addToInbox.Enabled = False
        addToLibrary.Enabled = False
        ' Saved before the thread starts because the worker passes this setting, not the radio
        ' button, to the import call; it also becomes the default next time the dialog opens.
        Settings.OrganisationSettings.AddNewImportedFilesToInbox = addToInbox.Checked
        ' The Cancel caption is the marker closeButton_Click checks to know that an import is
        ' running.
        closeButton.Text = Localisation.CancelValue

        workerThread = New Thread(AddressOf ExecuteImportLibrary)
        ' As a background thread it does not keep the process alive if the application exits
        ' during an import.
        workerThread.IsBackground = True
        workerThread.Start()
    End Sub

    Private Sub ExecuteImportLibrary()
        ' Subscribed only for the import's duration and removed in Finally, so this dialog stops
        ' receiving progress once the import ends, even when it throws.
        AddHandler Media.Library.Import.ReadFile, AddressOf Library_ImportReadFile
        Try
            Select Case externLibraryId
                Case "Windows Media Player"
                    Media.Library.Import.ImportWindowsMediaLibrary(False, updateExistingCounters, Settings.OrganisationSettings.AddNewImportedFilesToInbox)
                Case "iTunes"
                    Media.Library.Import.ImportItunesMediaLibrary(itunesUrl, False, updateExistingCounters, Settings.OrganisationSettings.AddNewImportedFilesToInbox)
            End Select
            ' Reached only when the import returns normally; completion work and Close must run on
            ' the UI thread, hence Invoke. An exception goes to the error handler instead.
            MusicBeeApplication.Invoke(New MethodInvoker(AddressOf Me.OnImportCompleted))
        Catch ex As Exception
            ErrorHandler.ReportError(ex, Nothing)
        Finally
            RemoveHandler Media.Library.Import.ReadFile, AddressOf Library_ImportReadFile
        End Try
    End Sub

    ''' <summary>
    ''' Called while the worker's import runs, so label changes are marshalled to the UI thread. An
    ''' empty URL marks the final stage of adding files to the library, where the close button is
    ''' disabled so the import cannot be stopped part way.
    ''' </summary>
    Private Sub Library_ImportReadFile(ByVal fileUrl As Url, ByVal scannedCount As Integer, ByVal totalCount As Integer)
        MusicBeeApplication.Invoke(New MethodInvoker(Sub()
                                                         If fileUrl.IsEmpty Then
                                                             closeButton.Enabled = False
                                                             processingMessage.Text = Localisation.GetTranslation("IMP.msg.AftL", "Adding files to Library...")
                                                         Else
                                                             processingMessage.Text = "Processing... " & fileUrl.Filename
                                                         End If
                                                     End Sub))
    End Sub

    Private Sub OnImportCompleted()
        ' Tells the main window that playlists and library content may have changed after the
        ' import.
        MusicBeeMain.OnNotifyPlaylistsAdded()
        MusicBeeMain.OnNotifyContentInvalidated(New ContentLocation)
        Close()
    End Sub

    Private Sub closeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Before Proceed the caption is the plain close text and the button simply closes; after
        ' it, the Cancel caption means a running import, so the user must confirm.
        If closeButton.Text = Localisation.CancelValue Then
            If MusicBee.Controls.ConfirmationDialog.ShowPrompt(MessageBoxIcon.Exclamation, Localisation.GetTranslation("IMP.msg.Fasbi-dywt", "Files are still being imported - do you want to abort the import process?"), MessageBoxButtons.YesNo, DialogResult.No) <> DialogResult.Yes Then
                ' Clears the button's automatic result and the form's result already set by the
                ' click, so the modal form stays open. The explicit DialogResult below covers
                ' the cases that do close.
                closeButton.DialogResult = DialogResult.None
                DialogResult = DialogResult.None
                Exit Sub
            End If
            ' Confirmed, so the worker is stopped before the dialog closes; Abort does nothing if
            ' the thread has already finished.
            Abort()
        End If
        ' Set explicitly because a declined prompt earlier may have left the button's own
        ' DialogResult at None.
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

End Class
