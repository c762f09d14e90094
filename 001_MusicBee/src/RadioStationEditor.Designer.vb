<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Friend NotInheritable Class RadioStationEditor
    Inherits ThemedUserControl

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Private genreComboBox As ComboBoxControl
    Private genreLabel As TextLabel
    Private commentTextBox As TextBoxControl
    Private commentLabel As TextLabel
    Private titleTextBox As TextBoxControl
    Private titleLabel As TextLabel
    Private urlTextBox As TextBoxControl
    Private okButton As MessageButton
    Private cancelButton As MessageButton
    Private urlErrorProvider As ErrorProvider
    Private artworkBox As ImageBox
    Private bitrateTextBox As TextBoxControl
    Private bitrateLabel As TextLabel
    Private fileFormatTextBox As TextBoxControl
    Private fileFormatLabel As TextLabel
    Private urlLabel As TextLabel
    Private optionsLabel As StaticStateControl
    Private scrobbleCheckBox As CheckBoxControl2
    Private categoryLabel As TextLabel
    Private categoryComboBox As ComboBoxControl
    Private originTextBox As TextBoxControl
    Private originLabel As TextLabel
    Private rememberPositionCheckBox As CheckBoxControl2

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If checkThread IsNot Nothing AndAlso checkThread.IsAlive Then
            checkThread.Abort()
            checkThread = Nothing
        End If
        components.Dispose()
        MyBase.Dispose(disposing)
    End Sub

End Class
