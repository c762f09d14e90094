' Keeps the application's own copy/cut state for media files next to the system clipboard, and
' moves pictures to and from it. Copy records the action first, then SetClipboardInformation
' stores the source files and publishes their paths as a file drop, so other programs see the
' paths while IsPasteValid checks the in-app state. For images, SetImage puts the bitmap on the
' clipboard, saves the data to a temp file and remembers the clipboard sequence number. GetImage
' and GetImageData read the temp file while that number is unchanged, otherwise the clipboard
' bitmap or the first picture in a file drop.
Imports System.IO
Imports System.Drawing.Imaging
Imports MusicBee.Media

Class ClipboardManager
    ''' <summary>
    ''' Shared state read by IsPasteValid; Copy sets it and Clear resets it, but Clear leaves the
    ''' system clipboard untouched.
    ''' </summary>
    Public Shared Action As ClipboardAction = ClipboardAction.None
    Public Shared SourceCategory As ContentType
    Public Shared SourceFiles As List(Of MediaFile) = Nothing
    Private Shared tempPictureUrl As Url
    ''' <summary>
    ''' Clipboard sequence number taken right after SetImage, used to tell whether the clipboard
    ''' still holds that image.
    ''' </summary>
    Private Shared lastWindowsSequenceNumber As Integer

    Public Shared Sub Clear()
        Action = ClipboardAction.None
        SourceFiles = Nothing
    End Sub

    Public Shared Sub Copy(ByVal copyAction As ClipboardAction, ByVal folderCategory As ContentType, ByVal files As List(Of MediaFile))
        ' Must be set before SetClipboardInformation, which reads Action to choose between
        ' clearing and publishing.
        Action = copyAction
        SetClipboardInformation(folderCategory, files)
    End Sub

    Private Shared Sub SetClipboardInformation(ByVal folderCategory As ContentType, ByVal files As List(Of MediaFile))
        SourceCategory = folderCategory
        SourceFiles = files
        ' Copy and move actions publish file paths to the system clipboard. With no action the
        ' system clipboard is emptied, and the files stay only in SourceFiles.
        If Action = ClipboardAction.None Then
            Clipboard.Clear()
            Return
        End If

        Dim urls(files.Count - 1) As String, i As Integer = 0
        For i = 0 To files.Count - 1
            urls(i) = CStr(files(i).Url)
        Next

        Dim data As New DataObject(DataFormats.FileDrop, urls)
        ' Four-byte little-endian DWORD for the shell's "Preferred DropEffect" format: Copy
        ' becomes Copy Or Link (1 Or 4 = 5) and any other action becomes Move (2), so paste
        ' targets can tell copy from cut.
        Dim effect As Byte() = New Byte() {(If(Action = ClipboardAction.Copy, CByte(DragDropEffects.Copy Or DragDropEffects.Link), CByte(DragDropEffects.Move))), &H0, &H0, &H0}
        Dim dropEffect As New MemoryStream(4)

        dropEffect.Write(effect, 0, effect.Length)
        data.SetData("Preferred DropEffect", dropEffect)

        Clipboard.SetDataObject(data)
    End Sub


    Public Shared Function IsCopyValid(ByVal fromFolderCategory As ContentType) As Boolean
        Select Case fromFolderCategory
            ' Podcast is accepted as a copy source here but not as a paste target in IsPasteValid.
            Case ContentType.Music, ContentType.AudioBooks, ContentType.Video, ContentType.Podcast, ContentType.Inbox, _
                 ContentType.SearchResults, ContentType.NowPlaying, ContentType.Playlist, ContentType.ComputerFiles
                Return True
            Case Else
                Return False
        End Select
    End Function

    Public Shared Function IsPasteValid(ByVal toFolderCategory As ContentType) As Boolean
        ' Paste needs an earlier Copy with a non-None action, and Clear turns it off.
        If Action = ClipboardAction.None OrElse SourceFiles Is Nothing Then Return False

        Select Case toFolderCategory
            Case ContentType.Music, ContentType.AudioBooks, ContentType.Video, ContentType.Inbox, _
                 ContentType.SearchResults, ContentType.NowPlaying, ContentType.Playlist, ContentType.ComputerFiles
                Return True
            Case Else
                Return False
        End Select
    End Function

    Public Shared ReadOnly Property ContainsImage As Boolean
        Get
            ' Any failure while reading the clipboard is swallowed and reported as no image.
            Try
                If Clipboard.ContainsImage Then Return True

                If Clipboard.GetDataObject.GetDataPresent(DataFormats.FileDrop) Then
                    Dim files As String() = Clipboard.GetDataObject.GetData(DataFormats.FileDrop)
                    For Each file As String In files
                        If ImagingHelper.IsPictureUrl(file) Then Return True
                    Next
                End If
            Catch
            End Try

            Return False
        End Get
    End Property

    Public Shared Sub SetImage(ByVal imageData As BufferedData)
        ' Not disposed: Mono's clipboard keeps the bitmap itself and reads it only when asked for it.
        Clipboard.SetImage(ImagingHelper.GetBitmap(imageData))
        ' Taken after the bitmap is set, so a later read that sees the same number knows the
        ' clipboard is unchanged and can use the temp file.
        lastWindowsSequenceNumber = Win32.GetClipboardSequenceNumber()

        ' The temp file is created once and then overwritten by each later SetImage.
        If tempPictureUrl.IsEmpty Then tempPictureUrl = FileLocation.GetTempUrl(".dat")

        ImagingHelper.Save(imageData, tempPictureUrl)
    End Sub

    Public Shared Function GetImage() As Bitmap
        Try
            If Clipboard.GetDataObject.GetDataPresent(DataFormats.Bitmap) Then
                ' An unchanged sequence number means the bitmap is the one SetImage placed, so it
                ' is rebuilt from the saved data instead.
                If Win32.GetClipboardSequenceNumber = lastWindowsSequenceNumber Then Return ImagingHelper.CreateBitmapFromFile(tempPictureUrl)
                Return Clipboard.GetImage()
            End If

            If Clipboard.GetDataObject.GetDataPresent(DataFormats.FileDrop) Then
                ' Each path is converted to Url and the first picture file wins; a drop with no
                ' picture falls through to Nothing.
                For Each file As Url In Clipboard.GetFileDropList
                    If ImagingHelper.IsPictureUrl(file) Then Return ImagingHelper.CreateBitmapFromFile(file)
                Next
            End If
        Catch
        End Try
        Return Nothing
    End Function

    Public Shared Function GetImageData() As BufferedData
        Try
            If Clipboard.ContainsImage Then
                If Win32.GetClipboardSequenceNumber = lastWindowsSequenceNumber Then Return ImagingHelper.GetData(tempPictureUrl)

                ' The clipboard bitmap is disposed once it has been encoded as JPEG.
                Using bmp As Bitmap = Clipboard.GetImage
                    Return ImagingHelper.GetImageData(bmp, ImageFormat.Jpeg, Size.Empty)
                End Using
            End If

            If Clipboard.GetDataObject.GetDataPresent(DataFormats.FileDrop) Then
                For Each file As Url In Clipboard.GetFileDropList
                    If ImagingHelper.IsPictureUrl(file) Then Return ImagingHelper.GetData(file)
                Next
            End If
        Catch
        End Try

        Return Nothing
    End Function
End Class
