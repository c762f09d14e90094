Partial Friend NotInheritable Class LanguageSelectionForm
    Inherits System.Windows.Forms.Form

    Private ReadOnly background As System.Windows.Forms.Panel
    Private ReadOnly lblSelectLang As System.Windows.Forms.Label
    Private ReadOnly cboLang As System.Windows.Forms.ComboBox
    Private ReadOnly btnOk As System.Windows.Forms.Button
End Class
