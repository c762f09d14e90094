' Keeps named dialog values (Rectangle, Size, Point or Integer) in one shared dictionary. The
' dictionary is read from DialogStateSettings.dat on the first GetState call and written back by
' SaveStates. The file holds an Int32 entry count, then for each entry a BinaryWriter string key,
' an Int32 type tag from 0 to 3, and that type's Int32 fields. ReadData and SaveStates must
' therefore list tags and fields in the same order. SetState changes memory only.
Imports System.IO

Friend NotInheritable Class DialogStateStore
    ''' <summary>
    ''' Stays Nothing until the first GetState, and SaveStates treats Nothing as nothing to save.
    ''' </summary>
    Private Shared state As Dictionary(Of String, Object) = Nothing

    Private Shared Sub ReadData()
        Dim storageFile As FilePath2 = TempFiles.ResolveFile(AppEnvironment.adin, "DialogStateSettings.dat")
        ' Created before the Try, so even a failed read leaves an empty or partly filled
        ' dictionary and ReadData is not run again. Keys compare ordinally, so case matters.
        state = New Dictionary(Of String, Object)(StringComparer.Ordinal)
        ' Any read error ends loading silently, and the entries read before it are kept.
        Try
            If FileServices.FileServices.FileService.ypv(storageFile) Then
                Using stream As FileStream = FileServices.FileServices.FileService.yqj(storageFile, FileShare.Read, FileOptions.SequentialScan, False)
                    Using reader As New BinaryReader(stream)
                        Dim count As Integer = reader.ReadInt32()
                        ' A later duplicate key overwrites the earlier one through the indexer.
                        For i As Integer = 1 To count
                            Dim key As String = reader.ReadString()
                            Dim type As Integer = reader.ReadInt32()
                            Select Case type
                                Case 0
                                    Dim rect As New Rectangle() With { _
                                     .X = reader.ReadInt32(), _
                                     .Y = reader.ReadInt32(), _
                                     .Width = reader.ReadInt32(), _
                                     .Height = reader.ReadInt32() _
                                    }
                                    state(key) = rect
                                Case 1
                                    Dim size As New Size() With { _
                                     .Width = reader.ReadInt32(), _
                                     .Height = reader.ReadInt32() _
                                    }
                                    state(key) = size
                                Case 2
                                    Dim point As New Point() With { _
                                     .X = reader.ReadInt32(), _
                                     .Y = reader.ReadInt32() _
                                    }
                                    state(key) = point
                                Case 3
                                    state(key) = reader.ReadInt32()
                            End Select
                        Next
                    End Using
                End Using
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub SaveStates()
        ' Skipping when nothing was loaded avoids replacing the file with an empty entry list.
        If state Is Nothing Then
            Return
        End If
        Dim storageFile As FilePath2 = TempFiles.ResolveFile(AppEnvironment.adin, "DialogStateSettings.dat")
        ' Write errors are swallowed and leave the in-memory values unchanged.
        Try
            ' FileMode.Create replaces any existing file, so the whole dictionary is rewritten on
            ' each save.
            Using stream As FileStream = FileServices.FileServices.FileService.yqk(storageFile, FileMode.Create, FileAccess.Write, FileShare.None, 4096, False)
                Using writer As New BinaryWriter(stream)
                    writer.Write(state.Count)
                    For Each element As KeyValuePair(Of String, Object) In state
                        writer.Write(element.Key)
                        If TypeOf element.Value Is Rectangle Then
                            writer.Write(0)
                            Dim rect As Rectangle = DirectCast(element.Value, Rectangle)
                            writer.Write(rect.X)
                            writer.Write(rect.Y)
                            writer.Write(rect.Width)
                            writer.Write(rect.Height)
                        ElseIf TypeOf element.Value Is Size Then
                            writer.Write(1)
                            Dim size As Size = DirectCast(element.Value, Size)
                            writer.Write(size.Width)
                            writer.Write(size.Height)
                        ElseIf TypeOf element.Value Is Point Then
                            writer.Write(2)
                            Dim point As Point = DirectCast(element.Value, Point)
                            writer.Write(point.X)
                            writer.Write(point.Y)
                        ElseIf TypeOf element.Value Is Integer Then
                            writer.Write(3)
                            writer.Write(DirectCast(element.Value, Integer))
                        End If
                    Next
                End Using
            End Using
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Function GetState(Of T)(ByVal key As String) As T
        If state Is Nothing Then
            ReadData()
        End If
        Dim value As Object = Nothing
        ' A null or unknown key returns Nothing, which for a structure T is its default, such as a
        ' Rectangle of all zeros.
        If key Is Nothing OrElse Not state.TryGetValue(key, value) Then
            Return Nothing
        End If
        ' DirectCast needs the stored type to match T exactly. For example, asking for a Size
        ' under a key saved as a Rectangle throws InvalidCastException.
        Return DirectCast(value, T)
    End Function

    Public Shared Sub SetState(Of T)(ByVal key As String, ByVal value As T)
        ' Relies on state having been created by an earlier GetState, and the value reaches disk
        ' only on the next SaveStates.
        state(key) = value
    End Sub
End Class
