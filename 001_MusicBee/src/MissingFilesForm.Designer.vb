Partial Class MissingFilesForm
    Private ReadOnly table As MissingFileLocatorDialog
End Class
