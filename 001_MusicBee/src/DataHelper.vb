' Converts drag-and-drop data into `Url` and `FolderLocation` values, and adds small parsing
' helpers for numbers and window-message coordinates. Each `Parse...FromDataObject` method checks
' for the `FileDrop` format first. The folder and playlist variants accept only a single dropped
' path and return their type's `Empty` value for anything else. `ParseUrl` handles paths that end
' in a `#...#` suffix.
Imports System.Runtime.InteropServices
Imports MusicBee.Media

Friend Class DataHelper

    Public Shared Function ParseUrlsFromDataObject(data As IDataObject, Optional consolidateVirtualFiles As Boolean = False) As List(Of Url)

        Dim list As New List(Of Url)()

        ' Without a `FileDrop` entry, the data is read as one plain string, so this branch always
        ' returns a list with exactly one item.
        If data.GetDataPresent(DataFormats.FileDrop) Then
            Dim fileList As String() = CType(data.GetData(DataFormats.FileDrop), String())
            For Each file As String In fileList
                ' Without consolidation, a path is cast straight to `Url` and keeps any `#...#`
                ' suffix. With consolidation, `ParseUrl` strips that suffix.
                If Not consolidateVirtualFiles Then
                    list.Add(CType(file, Url))
                Else
                    list.Add(DataHelper.ParseUrl(file))
                End If
            Next
        Else
            list.Add(DataHelper.ParseUrl(CStr(data.GetData(GetType(String)))))
        End If

        Return list
    End Function

    Public Shared Function ParseUrl(value As String) As Url

        ' A value such as `C:\a.cue#3#` ends in `#`, and the previous `#` sits at index 8, so the
        ' result is `C:\a.cue`. A value with only one `#` is kept whole.
        If value.EndsWith("#") Then
            Dim refPos As Integer = value.LastIndexOf("#"c, value.Length - 2)
            If refPos <> -1 Then
                Return New Url(value.Substring(0, refPos))
            End If
        End If

        Return New Url(value)
    End Function

    Public Shared Function ParseFolderPathFromDataObject(data As IDataObject) As FolderLocation

        If Not data.GetDataPresent(DataFormats.FileDrop) Then
            Return FolderLocation.Empty
        End If

        Dim fileList As String() = CType(data.GetData(DataFormats.FileDrop), String())

        ' A folder is accepted only if it is the single dropped item, is neither a media file nor
        ' a playlist, and exists in storage.
        If fileList.Length <> 1 OrElse File.IsSupportedMediaFile(CType(fileList(0), Url)) OrElse File.IsPlaylistFile(CType(fileList(0), Url)) OrElse StorageManager.FolderExists(CType(fileList(0), FolderLocation)) = False Then
            Return FolderLocation.Empty
        End If

        Return New FolderLocation(fileList(0))
    End Function

    Public Shared Function ParsePlaylistUrlFromDataObject(data As IDataObject) As Url

        If Not data.GetDataPresent(DataFormats.FileDrop) Then
            Return Url.Empty
        End If

        Dim fileList As String() = CType(data.GetData(DataFormats.FileDrop), String())

        If fileList.Length <> 1 OrElse File.IsPlaylistFile(CType(fileList(0), Url)) = False Then
            Return Url.Empty
        End If

        ' ASX redirection files pass the playlist check above, but they are still rejected here.
        If File.IsAsxRedirectionFile(CType(fileList(0), Url)) Then
            Return Url.Empty
        End If

        Return New Url(fileList(0))
    End Function


    Public Shared Function TryParseDouble(text As String, ByRef result As Double) As Boolean

        If Settings.EnvironmentSettings.NumberDecimalSeparator = "."c Then
            Return Double.TryParse(text, result)
        Else
            ' Swaps `.` for the configured separator before parsing, so with `,` configured, `1.5`
            ' is parsed as `1,5`.
            Return Double.TryParse(text.Replace("."c, Settings.EnvironmentSettings.NumberDecimalSeparator), result)
        End If
    End Function

    Public Shared Function GetPointFromMessageParam(param As IntPtr) As Point

        Return New HiWordLowWord(param).ToPoint()
    End Function

    ''' <summary>
    ''' The fields overlap in memory: the 32-bit value shares its bytes with two signed 16-bit
    ''' halves. On little-endian x86/x64, offset 0 holds the low word (x) and offset 2 holds the
    ''' high word (y).
    ''' </summary>
    <StructLayout(LayoutKind.Explicit)>
    Private Structure HiWordLowWord
        Public Sub New(value As IntPtr)
            ' Shifting left and then arithmetically right by 32 keeps only the low 32 bits,
            ' sign-extended, so `CInt` cannot overflow on 64-bit handles.
            Me.value = CInt((value.ToInt64() << 32) >> 32)
        End Sub
        <FieldOffset(0)> Private value As Int32
        <FieldOffset(0)> Private lowWord As Short
        <FieldOffset(2)> Private highWord As Short

        Public Function ToPoint() As Point
            ' Signed halves keep negative coordinates: `&H0020FFF6` gives x = -10, y = 32.
            Return New Point(lowWord, highWord)
        End Function
    End Structure
End Class
