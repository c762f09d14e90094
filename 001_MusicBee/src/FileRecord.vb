' Stores a version number, two file URLs and a UTC save time, and round-trips them through a
' binary stream. The reader constructor consumes fields in exactly the order Save writes them:
' Int32 version, two length-prefixed strings, then Int64 ticks.
Imports System.IO

Friend NotInheritable Class FileRecord
    Public _version As Integer
    Public _filePath As Url
    Public _backupPath As Url
    Public _savedAt As DateTime

    Public Sub New()
    End Sub

    Public Sub New(version As Integer, filePath As Url, backupPath As Url, savedAt As DateTime)
        _version = version
        _filePath = filePath
        _backupPath = backupPath
        _savedAt = savedAt
    End Sub

    Public Sub New(reader As BinaryReader)
        _version = reader.ReadInt32()
        _filePath = New Url(reader.ReadString())
        _backupPath = New Url(reader.ReadString())
        ' Ticks are reread as UTC, whatever kind the saved value had.
        _savedAt = New DateTime(reader.ReadInt64(), DateTimeKind.Utc)
    End Sub

    Public Sub Save(writer As BinaryWriter)
        writer.Write(_version)
        writer.Write(_filePath.ToString())
        writer.Write(_backupPath.ToString())
        writer.Write(_savedAt.Ticks)
        writer.Flush()
    End Sub
End Class
