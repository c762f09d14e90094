''' <summary>
''' Holds one conversion job: the constructor sets the source file, folder and sync action, and
''' leaves Target, Result and Error at their defaults.
''' </summary>
Friend Structure ConvertJob
    Public Source As MediaFile
    Public Folder As FilePath2
    Public Target As MediaFile
    Public Format As SyncAction
    Public Result As ConvertResult
    Public [Error] As Exception

    Public Sub New(folder As FilePath2, source As MediaFile, format As SyncAction)
        Me.Source = source
        Me.Folder = folder
        Me.Format = format
    End Sub

End Structure
