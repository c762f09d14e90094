''' <summary>
''' Hosts a LibraryBackupPanel, sizes its own client area to fit it, and passes the panel's
''' completion event on to its own listeners. When the panel asks to close, the dialog closes with
''' the result the panel supplies. While the panel reports an active backup, a close started by the
''' user or the owner window shows a confirmation prompt. The close is cancelled unless the user
''' answers Yes.
''' </summary>
Friend NotInheritable Class LibraryBackupDialog
    Inherits Controls.Form

#Region "Public events"

    ' Declare the backup completed event
    Public Event BackupCompleted As EventHandler

#End Region

#Region "Private variables"

    ''' <summary>
    ''' The panel gets this dialog so that it can set CancelButton, MinimizeBox and Visible on it
    ''' during a run.
    ''' </summary>
    Private ReadOnly mainPanel As New LibraryBackupPanel(Me)
#End Region

#Region "Constructors"

    '******************************************************************
    ' Constructors
    '******************************************************************

    Public Sub New()
        Me.Text = Localisation.GetTranslation("Main.menu.BaLi", "Backup Library")
        Me.AutoValidate = AutoValidate.EnableAllowFocusChange
        ' SetClientSize fits the client area to the panel's size, and the point it returns is used
        ' as the panel's location.
        Me.mainPanel.Location = MyBase.SetClientSize(Me.mainPanel.Size)
        Me.Controls.Add(Me.mainPanel)
        MusicBee.Controls.Form.SetBoundedLocation(Me, MusicBeeApplication.DefaultWindowLocation, True)

        ' Hookup panel events
        AddHandler mainPanel.BackupCompleted, AddressOf mainPanel_BackupCompleted
        AddHandler mainPanel.PanelClosing, AddressOf mainPanel_PanelClosing
    End Sub

#End Region

#Region "Private methods"
    Protected Overrides Sub OnFormClosing(ByVal e As System.Windows.Forms.FormClosingEventArgs)
        If Me.mainPanel.IsActive Then
            ' Only user- and owner-initiated closes prompt; any other close reason goes straight
            ' through, even mid-backup.
            If e.CloseReason = CloseReason.UserClosing OrElse e.CloseReason = CloseReason.FormOwnerClosing Then
                ' The prompt's default button is No, so anything other than an explicit Yes sets
                ' Cancel and keeps the form open.
                If MusicBee.Controls.ConfirmationDialog.ShowPrompt(Windows.Forms.MessageBoxIcon.Exclamation, Localisation.GetTranslation("LBck.msg.Fasbc-dywt", "Files are still being copied - do you want to abort the backup?"), Windows.Forms.MessageBoxButtons.YesNo, Windows.Forms.DialogResult.No) <> Windows.Forms.DialogResult.Yes Then
                    e.Cancel = True
                End If
            End If
        End If
        MyBase.OnFormClosing(e)
    End Sub
#End Region

#Region "Public properties"
    Public ReadOnly Property IsActive As Boolean
        Get
            Return Me.mainPanel.IsActive
        End Get
    End Property
#End Region

#Region "Event handlers"
    Private Sub mainPanel_BackupCompleted(sender As Object, e As EventArgs)
        RaiseEvent BackupCompleted(Me, e)
    End Sub

    ''' <summary>
    ''' DialogResult is set before Close so that a ShowDialog caller receives the panel's OK or
    ''' Cancel.
    ''' </summary>
    Private Sub mainPanel_PanelClosing(ByVal result As Windows.Forms.DialogResult, ByVal state As Object)
        Me.DialogResult = result
        Me.Close()
    End Sub

#End Region
End Class
