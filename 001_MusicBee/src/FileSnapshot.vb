''' <summary>
''' Holds one file's path, creation and modification times, attributes and byte size; the
''' parameterless constructor leaves these at their defaults, and afterwards only Location can
''' change.
''' </summary>
Friend NotInheritable Class FileSnapshot

    Public Location As FilePath2

    Public ReadOnly CreatedTime As DateTime
    Public ReadOnly ModifiedTime As DateTime
    Public ReadOnly Attributes As IO.FileAttributes
    Public ReadOnly Size As Long

    Public Sub New()
    End Sub

    Public Sub New(fp As FilePath2, created As DateTime, modified As DateTime, lengthBytes As Long, fileAttributes As IO.FileAttributes)
        Me.Location = fp
        Me.CreatedTime = created
        Me.ModifiedTime = modified
        Me.Size = lengthBytes
        Me.Attributes = fileAttributes
    End Sub
End Class
