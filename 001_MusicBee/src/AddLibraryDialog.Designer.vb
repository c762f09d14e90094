Partial Friend NotInheritable Class AddLibraryDialog
    Inherits FormBase

    Private ReadOnly libEdit As LibraryEditDialog
End Class
