Partial Friend NotInheritable Class DuplicateDialog
    Inherits FormBase

    Private ReadOnly _duplicatesView As DuplicateFilesForm

End Class
