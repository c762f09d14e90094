Partial Friend NotInheritable Class PictureChooserDialog
    Inherits FormBase

    Private ReadOnly m_LibrarySelector As LibrarySelectForm

End Class
