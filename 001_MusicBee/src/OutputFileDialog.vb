' A modal dialog that asks for a path, checks it when the box loses focus and returns it through
' SelectedPath. OK returns the trimmed text; Cancel returns Nothing. The browse button starts from
' the typed path's folder, then the saved InitialFileOpenPath, then the Music folder, and saves
' the chosen folder back.
#Region "Imports"

Imports System.ComponentModel

#End Region

Partial Friend NotInheritable Class OutputFileDialog

#Region "Fields"

    ''' <summary>
    ''' Set only by the OK and Cancel handlers, for the caller to read after Close.
    ''' </summary>
    Public SelectedPath As String

#End Region

#Region "Methods"

#Region "Sub Class Methods"

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        pathTextBox.FocusControl()
    End Sub

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Any edit clears the old error. OK is enabled for any non-empty text, even whitespace alone.
    ''' </summary>
    Private Sub PathTextChanged(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        If pathErrorProvider IsNot Nothing Then
            pathErrorProvider.SetError(DirectCast(pathTextBox, Control), "")
        End If
        okButton.EnabledFlag = pathTextBox.Text.Length > 0
    End Sub

    ''' <summary>
    ''' Blank text passes unchanged. Text that DeviceRegistry.IsDirectory rejects cancels
    ''' validation, which keeps focus in the box, and disables OK.
    ''' </summary>
    Private Sub PathValidating(ByVal sender As Object, ByVal e As CancelEventArgs)
        Dim filePath As New FilePath2(pathTextBox.Text.Trim())
        If Not filePath.IsEmpty() Then
            If Not DeviceRegistry.IsDirectory(filePath) Then
                okButton.EnabledFlag = False
                e.Cancel = True
                pathErrorProvider.SetError(DirectCast(pathTextBox, Control), Localiser.GetText("OFU.msg.Nfeatl", "No file exists at this location"))
                Return
            End If
            okButton.EnabledFlag = True
            pathErrorProvider.SetError(DirectCast(pathTextBox, Control), "")
        End If
    End Sub

    Private Sub BrowseClicked(ByVal sender As Object, ByVal e As EventArgs)
        Dim filePath As New FilePath2(pathTextBox.Text)
        If Not filePath.IsEmpty() Then
            fileDialog.InitialDirectory = CStr(filePath.GetDirectory())
        ElseIf AppSettings2.InitialFileOpenPath.IsEmpty() Then
            fileDialog.InitialDirectory = FolderPath.GetSpecialFolderPath(Environment.SpecialFolder.MyMusic)
        Else
            fileDialog.InitialDirectory = CStr(AppSettings2.InitialFileOpenPath)
        End If
        If fileDialog.ShowDialog(Me) = DialogResult.OK Then
            filePath = New FilePath2(fileDialog.FileName)
            pathTextBox.Text = CStr(filePath)
            AppSettings2.InitialFileOpenPath = filePath.GetDirectory()
        End If
    End Sub

    Private Sub CancelClicked(ByVal sender As Object, ByVal e As EventArgs)
        SelectedPath = Nothing
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    Private Sub OkClicked(ByVal sender As Object, ByVal e As EventArgs)
        ' Trimmed here, so leading and trailing spaces never reach the caller.
        SelectedPath = pathTextBox.Text.Trim()
        DialogResult = DialogResult.OK
        Close()
    End Sub

#End Region

#End Region

End Class
