''' <summary>
''' Dialog hosting the library selection control
''' </summary>
Partial Friend NotInheritable Class PictureChooserDialog

    ''' <summary>Constructor</summary>
    Public Sub New()
        ' The selector's result events set this form's DialogResult, which closes the form when it
        ' is shown modally.
        m_LibrarySelector = New LibrarySelectForm(Me)
        Me.Text = "MusicBee"
        ' TopMost brings the dialog to the front when it first appears; OnShown then clears it so
        ' the dialog does not stay above other windows.
        Me.TopMost = True
        Me.IsDialog = True
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Icon = IconResources.AppIcon

        m_LibrarySelector.Location = ComputeCenterLocation(m_LibrarySelector.Size)
        Me.Controls.Add(m_LibrarySelector)
        m_LibrarySelector.AddResultHandler(New ThemedUserControl.DialogResultHandler(AddressOf OnDialogResultChanged))
    End Sub

    ''' <summary>Accessor for the selected library</summary>
    Public Function GetResult() As FilterState
        Return m_LibrarySelector.SelectedLibrary
    End Function

    Private Sub OnDialogResultChanged(ByVal _value As DialogResult)
        Me.DialogResult = _value
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        Me.TopMost = False
        MyBase.OnShown(e)
    End Sub

End Class
