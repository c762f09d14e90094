' Hosts a LibraryEditDialog as its content. The constructor titles and places the form and
' registers a result callback that copies the button result into DialogResult. GetLibrary returns
' the edited FilterState from libEdit.aepr, and the default buttons are set when the form is
' shown.
Partial Friend NotInheritable Class AddLibraryDialog

    Public Sub New(location As Point)
        Me.libEdit = New LibraryEditDialog(Me)

        Text = Localiser.GetText("Lib.frm.6823ED3A", "Add Library")
        Me.AutoValidate = AutoValidate.EnableAllowFocusChange
        Controls.Add(Me.libEdit)
        libEdit.Location = ammi(libEdit.Size)
        Controls.Add(libEdit)
        FormBase.amod(Me, location)

        libEdit.AddResultHandler(AddressOf AddLibraryForm_ButtonClick)
    End Sub

    Public Function GetLibrary() As FilterState
        Return Me.libEdit.aepr
    End Function

    Protected Overrides Sub OnShown(e As EventArgs)
        libEdit.SetDefaultButtons()
    End Sub

    Private Sub AddLibraryForm_ButtonClick(result As DialogResult)
        Me.DialogResult = result
    End Sub
End Class
