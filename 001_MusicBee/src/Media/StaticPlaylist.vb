' Holds a playlist of media files in memory that can be filled from a stream in PLS, XSPF, ASX,
' WPL or M3U form. The stream constructor sniffs the first line to pick a reader, records the
' detected Format, and lets that reader append to the private files list. The view and sorting
' properties return fixed values and ignore assignment, so this playlist has no custom fields,
' sorting or grouping. Editing methods act directly on files, and Save writes that list to the
' playlist's content location.
Imports System.IO
Imports System.Text
Imports System.Xml

Namespace Media
    Friend NotInheritable Class StaticPlaylist
        Inherits PlaylistInfo

        ''' <summary>
        ''' Creates an empty playlist with the given name; files starts as an empty list.
        ''' </summary>
        Public Sub New(Optional ByVal name As String = Nothing)
            Me.Name = name
        End Sub

        Public Sub New(ByVal stream As Stream, Optional ByVal folderPath As FolderLocation = Nothing)
            ' The Using block disposes the caller's stream when construction ends, so the caller
            ' must not use it afterwards.
            Using stream
                ' attempt to detect file format
                Dim buffer(4095) As Byte
                Dim bufferIndex = 0
                ' Bytes are read one at a time so the stream is left just after the first line,
                ' and the chosen reader continues from there without the header.
                Do
                    Dim readByte = stream.Read(buffer, bufferIndex, 1)
                    If readByte <= 0 Then Exit Do
                    Dim newByte = buffer(bufferIndex)
                    If newByte = 10 Then
                        ' A trailing CR is dropped. For "[Playlist]\r\n" the LF arrives at index
                        ' 11, the CR at index 10 is stepped back over, and 10 bytes are decoded.
                        If bufferIndex > 0 AndAlso buffer(bufferIndex - 1) = 13 Then bufferIndex -= 1
                        Exit Do
                    End If
                    bufferIndex += 1
                    ' A first line longer than 4096 bytes is cut at the buffer size, and the rest
                    ' of that line stays in the stream.
                    If bufferIndex = 4096 Then Exit Do
                Loop
                Dim firstLine = Encoding.UTF8.GetString(buffer, 0, bufferIndex)
                buffer = Nothing
                ' An empty stream, or one starting with a line break, leaves Format unset and the
                ' playlist empty.
                If Not String.IsNullOrEmpty(firstLine) Then
                    ' The PLS header must match the whole line, ignoring case; the other formats
                    ' only need a matching prefix.
                    If String.Compare(firstLine, "[Playlist]", StringComparison.OrdinalIgnoreCase) = 0 Then
                        Format = PlaylistFormat.Pls
                        Using reader As New StreamReader(stream, Encoding.GetEncoding("ISO-8859-1"))
                            ReadPlsPlaylist(reader, files, QueryType.File)
                        End Using

                    ElseIf firstLine.StartsWith("<?xml ", StringComparison.OrdinalIgnoreCase) Then
                        Format = PlaylistFormat.Xspf
                        ReadXspfPlaylist(New XmlStreamReader(stream), files)

                    ElseIf firstLine.StartsWith("<asx ", StringComparison.OrdinalIgnoreCase) Then
                        Format = PlaylistFormat.Asx
                        Using reader As New StreamReader(stream, Encoding.GetEncoding("ISO-8859-1"))
                            ReadAsxPlaylist(reader, files, QueryType.File)
                        End Using

                    ElseIf firstLine.StartsWith("<wpl ", StringComparison.OrdinalIgnoreCase) Then
                        Format = PlaylistFormat.Wpl
                        Using reader As New XmlTextReader(stream)
                            ReadWplPlaylist(reader, files, QueryType.File)
                        End Using

                    Else
                        'm3u, extm3u, anything else
                        Format = PlaylistFormat.M3u
                        ' M3U is the fallback for any other first line. Because that line has
                        ' already been consumed, it is passed in so the reader still sees it.
                        ' folderPath goes only to this reader.
                        ReadM3uPlaylist(stream, Encoding.UTF8, folderPath, files, QueryType.File, firstLine)
                    End If
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Fixed value whose setter discards assignments; the other overridden header and view
        ''' properties below follow the same pattern.
        ''' </summary>
        Public Overrides Property Description() As String
            Get
                Return ""
            End Get
            Set(ByVal value As String)
            End Set
        End Property

        Public Overrides Property SaveStaticCopy() As Boolean
            Get
                Return False
            End Get
            Set(ByVal value As Boolean)
            End Set
        End Property

        Public Overrides Property FieldGroups() As List(Of KeyValuePair(Of String, List(Of Field)))
            Get
                Return Nothing
            End Get
            Set(ByVal value As List(Of KeyValuePair(Of String, List(Of Field))))
            End Set
        End Property

        Public Overrides Property SortOverride() As DefinedSortOrder
            Get
                Return DefinedSortOrder.None
            End Get
            Set(ByVal value As DefinedSortOrder)
            End Set
        End Property

        Public Overrides Property SortingFields() As FieldSortOrder()
            Get
                Return Nothing
            End Get
            Set(ByVal value As FieldSortOrder())
            End Set
        End Property

        Public Overrides Property GroupingField() As TagCode
            Get
                Return TagCode.None
            End Get
            Set(ByVal value As TagCode)
            End Set
        End Property

        Public Overrides Property ConsolidateAlbums() As Boolean
            Get
                Return False
            End Get
            Set(ByVal value As Boolean)
            End Set
        End Property

        Public Overrides Property View() As ContentView
            Get
                Return Nothing
            End Get
            Set(ByVal value As ContentView)
            End Set
        End Property

        Public Overrides ReadOnly Property AllowCustomFields() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property AllowCustomSorting() As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Reports writable even though the header and view properties above are fixed.
        ''' </summary>
        Public Overrides ReadOnly Property IsWriteable() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides Sub LoadHeader()
            ' nothing to load
        End Sub

        Public Sub Clear()
            ' Assigns a new list instead of clearing the old one, so a list previously returned by
            ' GetFiles keeps its items.
            files = New List(Of MediaFile)
        End Sub

        Public Overrides Function GetFolders() As List(Of FolderInfo)
            Return New List(Of FolderInfo)
        End Function

        Public Overrides Function GetLinks() As List(Of Url)
            Dim links As New List(Of Url)
            For Each file In files
                links.Add(file.Url)
            Next
            Return links
        End Function

        ' not including sub-folders
        Public Overrides Function GetFiles(Optional ByVal sortingOrder As SortOrder = System.Windows.Forms.SortOrder.None) As List(Of MediaFile)
            ' Returns the internal list itself and ignores sortingOrder, so changes the caller
            ' makes to the result change the playlist.
            Return files
        End Function

        ' returns all medias including that of sub-folders
        Public Overrides Function GetFiles(ByVal includeSubFolders As Boolean) As List(Of MediaFile)
            ' There are no sub-folders, so the flag is ignored and the same internal list is
            ' returned.
            Return files
        End Function

        Public Overrides Sub AddFiles(ByVal files As IList(Of MediaFile))
            Me.files.AddRange(files)
        End Sub

        Public Overrides Sub RemoveFiles(ByVal ParamArray files() As MediaFile)
            For Each file In files
                ' Matches by Url, so every entry with that Url is removed, duplicates included.
                ' Walking from the end keeps RemoveAt from skipping the element that slides down.
                For i = Me.files.Count - 1 To 0 Step -1
                    If Me.files(i).Url = file.Url Then Me.files.RemoveAt(i)
                Next
            Next
        End Sub

        Public Overrides Sub RemoveAt(ByVal index As Integer)
            files.RemoveAt(index)
        End Sub

        Public Overrides Sub RemoveRange(ByVal indices As List(Of Integer))
            ' Sorts the caller's list in place, then removes from the highest index so earlier
            ' removals do not shift the ones still pending. For indices {4, 1} on five files,
            ' index 4 goes first, then index 1.
            indices.Sort()
            For i = indices.Count - 1 To 0 Step -1
                Dim index = indices(i)
                ' Indices at or beyond the current count are skipped instead of raising an error.
                If index < files.Count Then files.RemoveAt(index)
            Next
        End Sub

        Public Overrides Sub Save()
            ' Creates the parent folder on demand so the first save to a new location can open its
            ' file.
            If Not StorageManager.FolderExists(Me.ContentLocation.Url.FolderPath) Then StorageManager.CreateFolder(Me.ContentLocation.Url.FolderPath)
            ' FileMode.Create overwrites any existing file. The list is always written through
            ' WriteMbpPlaylist, whatever Format was detected when reading.
            Using target = Win32.NativeIO.File.OpenWriteStream(Me.ContentLocation.Url, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None, 65536, False)
                WriteMbpPlaylist(target, files)
            End Using
        End Sub

        ''' <summary>
        ''' Only replaces the in-memory list, with a copy of the argument or an empty list for
        ''' Nothing. Nothing is written to disk, and later changes to the argument do not reach the
        ''' playlist.
        ''' </summary>
        Public Overrides Sub [Save](ByVal files As List(Of MediaFile))
            If files Is Nothing Then
                Me.files = New List(Of MediaFile)
            Else
                Me.files = New List(Of MediaFile)(files)
            End If
        End Sub

        ''' <summary>
        ''' Backing list for every read and edit method; Clear and Save(files) replace it rather
        ''' than clearing it.
        ''' </summary>
        Private files As New List(Of MediaFile)

    End Class
End Namespace
