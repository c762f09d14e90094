' Holds several separate helpers: a playlist-criteria dialog, a read-only HTTP stream, a bag of
' column display settings, a case-insensitive folder path value, and drag-and-drop arguments
' carrying media files. The dialog hands editing to an AutoPlaylistEditor made in its constructor
' and passes that editor's notifications on through its own Changed and ItemAction events.
' RemoteFileStream tracks position and length itself because the response stream cannot seek, and
' its Seek opens a fresh ranged GET. FolderPath's string constructor adds a trailing backslash,
' and its equality, ordering and containment tests all ignore case.
Imports System.IO
Imports System.Runtime.InteropServices

Partial Friend NotInheritable Class SearchDialog
    Inherits DialogFormBase
    ''' <summary>
    ''' Raised when the editor reports acceptance, with this dialog as the sender in place of the
    ''' editor.
    ''' </summary>
    Public Event Changed As EventHandler
    ''' <summary>
    ''' Raised with saved=False when the dialog closes after Confirm, and with saved=True when the
    ''' editor reports a saved preset.
    ''' </summary>
    Public Event ItemAction As ItemActionHandler
    Private ReadOnly _editor As AutoPlaylistEditor
    ''' <summary>
    ''' Chooses which stored bounds key OnLocationChanged writes.
    ''' </summary>
    Private _isCustomSearch As Boolean = False
    Private _criteria As PlaylistCriteria
    ''' <summary>
    ''' When True, moving the window does not store its bounds.
    ''' </summary>
    Private _suppressBoundsSave As Boolean = False
    ''' <summary>
    ''' Set by Confirm. It decides whether a close other than No counts as Accepted or only Closed.
    ''' </summary>
    Private _confirmed As Boolean = False
    ''' <summary>
    ''' The base constructor receives a new editor as presenter, and the editor's saved and accepted
    ''' notifications are then wired to this dialog's events.
    ''' </summary>
    Public Sub New(location As Point)
        MyBase.New(New AutoPlaylistEditor(), Nothing, location, False)
        ' EnableAllowFocusChange lets focus leave a control that failed validation, so the user is
        ' not trapped in an invalid field.
        AutoValidate = System.Windows.Forms.AutoValidate.EnableAllowFocusChange
        ' _presenter is filled by the base constructor, so this cast only works after MyBase.New
        ' has run.
        _editor = DirectCast(_presenter, AutoPlaylistEditor)
        _editor.AddResultSaved(New AutoPlaylistEditor.PresetSavedHandler(AddressOf OnPresetSaved))
        _editor.AddAccepted(New EventHandler(Sub(sender As Object, e As EventArgs) RaiseEvent Changed(Me, e)))
    End Sub
    ''' <summary>
    ''' No maps to Cancelled. Any other choice maps to Accepted only if Confirm ran first, and to
    ''' Closed otherwise. For example, OK pressed without Confirm gives Closed and raises no event.
    ''' </summary>
    Protected Overrides Sub ApplyDialogResult(choice As System.Windows.Forms.DialogResult)
        Select Case choice
            Case DialogResult.No
                Me.Result = DialogOutcome.Cancelled
            Case Else
                If _confirmed Then
                    Me.Result = DialogOutcome.Accepted
                    ' saved=False separates an accepted close from a preset save, which
                    ' OnPresetSaved raises with True.
                    RaiseEvent ItemAction(_criteria, False)
                Else
                    Me.Result = DialogOutcome.Closed
                End If
        End Select
    End Sub
    Public Sub Show2(playlist As SmartPlaylist2)
        ' Passes the playlist, no second argument, and the localised save caption.
        acni(playlist, Nothing, Localiser.SaveButtonText)
    End Sub
    ''' <summary>
    ''' Must run before the dialog closes for ApplyDialogResult to report Accepted and raise
    ''' ItemAction.
    ''' </summary>
    Public Sub Confirm()
        _confirmed = True
        _editor.EnableAutoClose()
    End Sub
    Public Sub ShowItem(playlist As SmartPlaylist2, rename As Boolean)
        _editor.BeginRename(playlist, rename)
    End Sub

    Protected Overrides Sub OnLocationChanged(e As EventArgs)
        ' The handle check keeps moves that happen before the window exists out of the store, and
        ' the mode flag keeps custom-search and playlist bounds apart.
        If (Me.IsHandleCreated AndAlso Not _suppressBoundsSave) Then
            DialogStateStore.SetState(Of Rectangle)((If(_isCustomSearch, "CustSearch.Bounds", "AP.Bounds")), amne())
        End If
    End Sub

    Private Sub OnPresetSaved(criteria As PlaylistCriteria)
        RaiseEvent ItemAction(criteria, True)
    End Sub

    Public Delegate Sub ItemActionHandler(criteria As PlaylistCriteria, saved As Boolean)
End Class

''' <summary>
''' A forward-only download exposed as a Stream. Reads pull from the live response, and Seek swaps
''' in a new response that starts at the requested byte.
''' </summary>
Friend NotInheritable Class RemoteFileStream : Inherits Stream
  ''' <summary>
  ''' Set once from the first response's MIME type. Seek does not update it.
  ''' </summary>
  Public ContentType As String
  Dim _request As Net.HttpWebRequest
  Dim _response As Net.HttpWebResponse
  Dim _path As FilePath2
  Dim _stream As Stream = Nothing
  ''' <summary>
  ''' Integer counters: CInt throws OverflowException when ContentLength exceeds Integer.MaxValue,
  ''' and an unknown length (-1) surfaces as Length -1.
  ''' </summary>
  Private _length As Integer
  Private _position As Integer
  ''' <summary>
  ''' The request runs synchronously here. GetResponse throws WebException on connection failure or
  ''' an error status, so no instance is created in that case.
  ''' </summary>
  Public Sub New(ByVal path As FilePath2)
    _path = path
    _request = DirectCast(Net.WebRequest.Create(New Uri(CStr(_path))), Net.HttpWebRequest)
    If NetworkState.UseProxy Then _request.Proxy = NetworkState.Proxy
    _request.UserAgent = "Mozilla/5.0 (compatible; MSIE 10.0; Windows NT 6.1; Trident/6.0)"
    _request.Method = "GET"
    ' 20000 ms, a 20-second wait for the response.
    _request.Timeout = 20000
    _request.Accept = "*/*"
    _response = DirectCast(_request.GetResponse, Net.HttpWebResponse)
    _length = CInt(_response.ContentLength)
    _stream = _response.GetResponseStream
    _position = 0
    ContentType = _response.ContentType
  End Sub
  ''' <summary>
  ''' Routes disposal through Close so both paths release the response and its stream.
  ''' </summary>
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    Me.Close()
    MyBase.Dispose(disposing)
  End Sub
  Public Overrides Sub Close()
    ' The colons chain all three statements under the one If, so they run only while _request is
    ' set.
    If _request IsNot Nothing Then _response.Close() : _response = Nothing : _request = Nothing
    If _stream IsNot Nothing Then _stream.Dispose() : _stream = Nothing
  End Sub
  Public Overrides ReadOnly Property CanRead As Boolean
    Get
      Return True
    End Get
  End Property
  Public Overrides ReadOnly Property CanSeek As Boolean
    Get
      Return False
    End Get
  End Property
  Public Overrides ReadOnly Property CanWrite As Boolean
    Get
      Return False
    End Get
  End Property
  Public Overrides Sub Flush()
    _stream.Flush()
  End Sub
  Public Overrides ReadOnly Property Length As Long
    Get
      Return _length
    End Get
  End Property
  Public Overrides Property Position As Long
    Get
      Return _position
    End Get
    Set(ByVal value As Long)
      Throw New InvalidOperationException
    End Set
  End Property
  ''' <summary>
  ''' A network stream may return fewer bytes than asked for, so this loops until count bytes arrive
  ''' or a read returns 0. With count 8192 and chunks of 4000 and 4192, it returns 8192. If the body
  ''' ends after 4000, the next read gives 0 and it returns 4000.
  ''' </summary>
  Public Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
    Dim remaining As Integer = count, bytesRead As Integer
    Do
      bytesRead = _stream.Read(buffer, offset, remaining)
      offset += bytesRead
      _position += bytesRead
      remaining -= bytesRead
    Loop While (bytesRead <> 0 AndAlso remaining <> 0)
    ' A zero-byte read marks the end of the body. Clearing _request makes a later Close skip its
    ' response branch.
    If bytesRead = 0 Then _request = Nothing
    Return count - remaining
  End Function
  ''' <summary>
  ''' Drops the current response and requests the file again from the target byte. Current origin is
  ''' not supported, and End adds the known length, so End with -100 on a 1000-byte file requests
  ''' from byte 900.
  ''' </summary>
  Public Overrides Function Seek(ByVal offset As Long, ByVal origin As SeekOrigin) As Long
    Me.Dispose(False)
    Dim request As Net.HttpWebRequest = DirectCast(Net.WebRequest.Create(New Uri(CStr(_path))), Net.HttpWebRequest)
    If NetworkState.UseProxy Then request.Proxy = NetworkState.Proxy
    request.UserAgent = "Mozilla/5.0 (compatible; MSIE 10.0; Windows NT 6.1; Trident/6.0)"
    request.Method = "GET"
    Select Case origin
      Case IO.SeekOrigin.Current : Throw New NotSupportedException()
      Case IO.SeekOrigin.End : offset += _length
      Case IO.SeekOrigin.Begin
    End Select
    ' A single positive value asks the server for bytes from that offset to the end.
    request.AddRange(CInt(offset))
    request.Timeout = 20000
    _response = DirectCast(request.GetResponse, Net.HttpWebResponse)
    _stream = _response.GetResponseStream
    ' Position is set to the requested offset whatever range the server actually returned.
    _position = CInt(offset)
    ' The ranged response counts only the bytes from offset on, so offset is added back: seeking
    ' to 400 in a 1000-byte file keeps Length at 1000 if the server honours the range.
    _length = CInt(offset + _response.ContentLength)
    Return _position
  End Function
  Public Overrides Sub SetLength(ByVal value As Long)
    Throw New InvalidOperationException
  End Sub
  Public Overrides Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
    Throw New InvalidOperationException
  End Sub
End Class

	''' <summary>
	''' Plain mutable settings. VB array sizes are upper bounds, so HeaderTags holds 2 entries,
	''' DetailTags 7, SummaryTags 4 and ColumnFlags 11.
	''' </summary>
	Friend NotInheritable Class ColumnTemplate
		Public HasHeaderRow As Boolean
		Public HasFooterRow As Boolean
		Public HeaderTags(1) As MusicBee.Media.TagCode
		Public HeaderFonts(1) As Font
		Public HeaderColours(1) As Integer
		Public TitleTag As MusicBee.Media.TagCode
		Public TitleFont As Font
		Public TitleColour As Integer
		Public DetailTags(6) As MusicBee.Media.TagCode
		Public DetailFonts(6) As Font
		Public DetailColours(6) As Integer
		Public ShowImage As Boolean
		Public ImageSize As Integer
		Public ShowBorder As Boolean
		Public ShowRating As Boolean
		Public ShowDuration As Boolean
		Public ShowTrackNumber As Boolean
		Public Formatter As ColumnFormatter
		Public ShowCount As Boolean
		Public ShowTotal As Boolean
		Public ShowSeparator As Boolean
		Public GroupTag As MusicBee.Media.TagCode
		Public GroupFont As Font
		Public GroupColour As Integer
		Public ShowGroup As Boolean
		Public SummaryTags(3) As MusicBee.Media.TagCode
		Public SummaryFont As Font
		Public SummaryColour As Integer
		Public RowHeight As Integer
		Public ShowLines As Boolean
		Public AlternateRows As Boolean
		Public WrapText As Boolean
		Public SortTag As MusicBee.Media.TagCode
		Public ColumnFlags(10) As Boolean
		''' <summary>
		''' MemberwiseClone copies fields shallowly, so each array is cloned again to keep element
		''' edits on the copy away from the original. Font objects, including those inside the
		''' cloned font arrays, and Formatter stay shared between both instances.
		''' </summary>
		Public Function Clone() As ColumnTemplate
			Dim this As ColumnTemplate = DirectCast(Me.MemberwiseClone(), ColumnTemplate)
			this.HeaderTags = DirectCast(Me.HeaderTags.Clone(), MusicBee.Media.TagCode())
			this.HeaderFonts = DirectCast(Me.HeaderFonts.Clone(), Font())
			this.HeaderColours = DirectCast(Me.HeaderColours.Clone(), Integer())
			this.DetailTags = DirectCast(Me.DetailTags.Clone(), MusicBee.Media.TagCode())
			this.DetailFonts = DirectCast(Me.DetailFonts.Clone(), Font())
			this.DetailColours = DirectCast(Me.DetailColours.Clone(), Integer())
			this.SummaryTags = DirectCast(Me.SummaryTags.Clone(), MusicBee.Media.TagCode())
			this.ColumnFlags = DirectCast(Me.ColumnFlags.Clone(), Boolean())
			Return this
		End Function
	End Class
	''' <summary>
	''' Comparisons use ordinal case-insensitive matching, so "C:\Music\" and "c:\music\" are equal
	''' and sort together.
	''' </summary>
	Friend Structure FolderPath
		Implements IComparable(Of FolderPath), IEquatable(Of FolderPath)
		Public ReadOnly Path As String
		''' <summary>
		''' Filled by the shared constructor from the known-folder call. Both this and Desktop stay
		''' at their defaults if that constructor throws.
		''' </summary>
		Public Shared ReadOnly KnownDesktop As FolderPath
		Public Shared ReadOnly Desktop As FolderPath
		Public Shared Empty As FolderPath = New FolderPath("")
		''' <summary>
		''' The invalid file-name set includes path separators, so IsValidName rejects any name
		''' containing a backslash.
		''' </summary>
		Private Shared ReadOnly InvalidChars() As Char = System.IO.Path.GetInvalidFileNameChars()
		<DllImport("shell32.dll", EntryPoint:="SHGetFolderPath")>
		<System.Security.SuppressUnmanagedCodeSecurity>
		Private Shared Function SHGetFolderPath(ByVal owner As IntPtr, ByVal folder As Integer, ByVal token As IntPtr, ByVal flags As Integer, ByVal buffer As System.Text.StringBuilder) As Integer
		End Function
		<DllImport("shell32.dll", EntryPoint:="SHGetKnownFolderPath")>
		<System.Security.SuppressUnmanagedCodeSecurity>
		Private Shared Function SHGetKnownFolderPath(<MarshalAs(UnmanagedType.LPStruct)> ByVal folderId As Guid, ByVal flags As UInteger, ByVal token As IntPtr, ByRef result As IntPtr) As Integer
		End Function
		''' <summary>
		''' Null or "" become "", and anything else gains a trailing backslash, so "C:\Music"
		''' becomes "C:\Music\".
		''' </summary>
		Public Sub New(ByVal value As String)
			Path = value
			If String.IsNullOrEmpty(Path) Then Path = "" : Return
			If Not Path.EndsWith("\") Then Path &= "\"
		End Sub
		''' <summary>
		''' The return code is ignored, so a failed lookup leaves the buffer and Path empty.
		''' </summary>
		Public Sub New(ByVal folder As Environment.SpecialFolder)
			Dim buffer As New System.Text.StringBuilder(260)
			SHGetFolderPath(IntPtr.Zero, CInt(folder), IntPtr.Zero, 0, buffer)
			If buffer.Length > 0 AndAlso buffer(buffer.Length - 1) <> "\"c Then buffer.Append("\"c)
			Path = buffer.ToString()
		End Sub
		Public Function IsEmpty() As Boolean
			Return String.IsNullOrEmpty(Path)
		End Function
		''' <summary>
		''' "C:\Music\" gives "C:\", "\\server\share\x\" gives "\\server\", and a single leading
		''' backslash such as "\x\" gives "".
		''' </summary>
		Public Function GetRoot() As String
			If IsEmpty() Then Return ""
			Dim index As Integer = Path.IndexOf("\"c)
			If index = 0 Then
				If Not Path.StartsWith("\\", StringComparison.Ordinal) Then
					Return ""
				Else
					Return Path.Substring(0, Path.IndexOf("\"c, 2) + 1)
				End If
			End If
			Return Path.Substring(0, index + 1)
		End Function
		Public Function GetCanonicalPath() As String
			Return FileServices.FileServices.PathUtility.ypb(Path)
		End Function
		''' <summary>
		''' Returns the last segment without its trailing backslash: "C:\Music\Rock\" gives "Rock"
		''' because the search starts before the final backslash.
		''' </summary>
		Public Function GetFileName() As String
			If IsEmpty() OrElse Path = "\" Then Return ""
			If Path.Length = 1 Then Return Path
			Dim index As Integer = Path.LastIndexOf("\"c, Path.Length - 2)
			Return Path.Substring(index + 1, Path.Length - index - 2)
		End Function
		''' <summary>
		''' "C:\Music\Rock\" finds the backslash at 8 and returns "C:\Music\". "C:\Music\" finds 2
		''' and returns "C:\". "C:\" finds none and returns Empty.
		''' </summary>
		Public Function GetParent() As FolderPath
			If IsEmpty() Then Return Empty
			Dim index As Integer = Path.LastIndexOf("\"c, Path.Length - 2)
			If index < 2 Then Return Empty
			Return New FolderPath(Path.Substring(0, index))
		End Function
		''' <summary>
		''' Strips a matching base prefix, ignoring case: "C:\Music\Rock\" relative to "C:\Music\"
		''' is "Rock\". A base that is not a prefix returns this path unchanged.
		''' </summary>
		Public Function GetRelativeTo(ByVal baseFolder As FolderPath) As FolderPath
			If IsEmpty() Then Return Empty
			If baseFolder.IsEmpty() OrElse Not Path.StartsWith(baseFolder.Path, StringComparison.OrdinalIgnoreCase) Then Return New FolderPath(Path)
			Return New FolderPath(Path.Substring(baseFolder.Path.Length))
		End Function
		''' <summary>
		''' A plain prefix test that is true for equal paths. The trailing backslash keeps
		''' "C:\Music2\" from counting as under "C:\Music\".
		''' </summary>
		Public Function IsUnder(ByVal baseFolder As FolderPath) As Boolean
			If IsEmpty() OrElse baseFolder.IsEmpty() Then Return False
			Return Path.StartsWith(baseFolder.Path, StringComparison.OrdinalIgnoreCase)
		End Function
		Public Function IsUnderPathString(ByVal file As FilePath2) As Boolean
			If IsEmpty() OrElse file.IsEmpty() Then Return False
			Return file.GetRaw().StartsWith(Path, StringComparison.OrdinalIgnoreCase)
		End Function
		Public Function IsReservedName() As Boolean
			Return FileServices.FileServices.PathUtility.ypa(Path)
		End Function
		''' <summary>
		''' Paths of up to three characters such as "C:\" qualify. Longer ones qualify only if they
		''' start with a backslash and stop at the share level, as in "\\server\" or
		''' "\\server\share\".
		''' </summary>
		Public Function IsRootLike() As Boolean
			If Path Is Nothing Then Return False
			If Path.Length <= 3 Then Return True
			If Path(0) <> "\"c Then Return False
			Dim index As Integer = Path.IndexOf("\"c, 2)
			If index = -1 OrElse index = Path.Length - 1 Then Return True
			Return Path.IndexOf("\"c, index + 1) = Path.Length - 1
		End Function
		Public Function IsAbsolute() As Boolean
			Return Path IsNot Nothing AndAlso Path.Length >= 2 AndAlso (Path(1) = ":"c OrElse Path(0) = "\"c)
		End Function
		''' <summary>
		''' Also rejects names ending in a dot.
		''' </summary>
		Public Shared Function IsValidName(ByVal name As String) As Boolean
			Return Not String.IsNullOrEmpty(name) AndAlso name.IndexOfAny(InvalidChars) = -1 AndAlso Not name.EndsWith(".")
		End Function
		Public Shared Function Combine(ByVal folder As String, ByVal name As String) As FolderPath
			Return New FolderPath(FileServices.FileServices.PathUtility.ypd(folder, name))
		End Function
		Public Shared Function Combine(ByVal key As ViewKey, ByVal name As String) As FolderPath
			Return Combine(key.Source.GetRaw(), name)
		End Function
		Public Shared Function Combine(ByVal folder As FolderPath, ByVal name As String) As FolderPath
			Return New FolderPath(FileServices.FileServices.PathUtility.ypd(CStr(folder), name))
		End Function
		''' <summary>
		''' Unlike the constructor, this adds a backslash only after a bare drive such as "C:".
		''' Deeper folders come back without one until they are turned into a FolderPath.
		''' </summary>
		Public Shared Function GetSpecialFolderPath(ByVal folder As Environment.SpecialFolder) As String
			Dim buffer As New System.Text.StringBuilder(260)
			SHGetFolderPath(IntPtr.Zero, CInt(folder), IntPtr.Zero, 0, buffer)
			If buffer.Length > 0 AndAlso buffer(buffer.Length - 1) = ":"c Then buffer.Append("\"c)
			Return buffer.ToString()
		End Function
		''' <summary>
		''' Only when an invalid character is present, it replaces the listed characters and every
		''' character up to and including space. It then trims leading and trailing spaces and dots,
		''' so " ..song." becomes "song" and "." becomes "". A null name throws
		''' NullReferenceException.
		''' </summary>
		Public Shared Function SanitizeName(ByVal name As String) As String
			Dim buffer As New System.Text.StringBuilder(name)
			If name.IndexOfAny(InvalidChars) <> -1 Then
				For index As Integer = 0 To buffer.Length - 1
					Dim c As Char = buffer(index)
					If c = ":"c OrElse c = "/"c OrElse c = "*"c OrElse c = "?"c OrElse c = """"c OrElse c = "<"c OrElse c = ">"c OrElse c = "|"c OrElse c <= " "c Then buffer(index) = TempFiles.GetReplacementChar(c)
				Next
			End If
			Dim start As Integer = 0
			Do While start < buffer.Length AndAlso (buffer(start) = " "c OrElse buffer(start) = "."c)
				start += 1
			Loop
			Dim finish As Integer = buffer.Length - 1
			Do While finish > 0 AndAlso (buffer(finish) = " "c OrElse buffer(finish) = "."c)
				finish -= 1
			Loop
			If finish < start Then Return ""
			Return buffer.ToString(start, finish + 1 - start)
		End Function
		Public Shared Function IsWellKnown(ByVal folder As FolderPath) As Boolean
			' Goes through the = operator, so an empty argument matches only when the compared
			' field is also empty.
			Return folder = Desktop OrElse folder = KnownDesktop
		End Function
		Private Function EqualsPath(ByVal other As FolderPath) As Boolean Implements IEquatable(Of FolderPath).Equals
			Return String.Compare(Path, other.Path, StringComparison.OrdinalIgnoreCase) = 0
		End Function
		Public Overrides Function ToString() As String
			Return Path
		End Function
		''' <summary>
		''' Keeps everything up to the second backslash plus the last segment. "C:\Music\Rock\Live\"
		''' becomes "C:\Music\...\Live\", and the result is used only when it is shorter than the
		''' path.
		''' </summary>
		Public Function GetShortenedPath(ByVal shorten As Boolean) As String
			If Path Is Nothing Then Return ""
			If Not shorten OrElse Path.Length < 5 Then Return Path
			Dim lastIndex As Integer = Path.LastIndexOf("\"c, Path.Length - 2)
			If lastIndex = -1 Then Return Path
			Dim index As Integer = Path.IndexOf("\"c)
			If index = lastIndex Then Return Path
			index = Path.IndexOf("\"c, index + 1)
			If index = lastIndex Then Return Path
			Dim shortened As String = Path.Substring(0, index + 1) & "..." & Path.Substring(lastIndex)
			If shortened.Length < Path.Length Then Return shortened
			Return Path
		End Function
		Public Overloads Shared Operator =(ByVal left As FolderPath, ByVal right As FolderPath) As Boolean
			' Two empty values are equal, and an empty value never equals a non-empty one. A null
			' Path counts as empty.
			If left.IsEmpty() OrElse right.IsEmpty() Then Return left.IsEmpty() AndAlso right.IsEmpty()
			Return String.Compare(left.Path, right.Path, StringComparison.OrdinalIgnoreCase) = 0
		End Operator
		Public Overloads Shared Operator =(ByVal left As String, ByVal right As FolderPath) As Boolean
			Return String.Compare(left, right.Path, StringComparison.OrdinalIgnoreCase) = 0
		End Operator
		Public Overloads Shared Operator =(ByVal left As FolderPath, ByVal right As String) As Boolean
			Return String.Compare(left.Path, right, StringComparison.OrdinalIgnoreCase) = 0
		End Operator
		''' <summary>
		''' If the file string has no trailing backslash, the folder's backslash is dropped before
		''' comparing, so "C:\Music" equals "C:\Music\". The empty check above keeps the Substring
		''' in range.
		''' </summary>
		Public Overloads Shared Operator =(ByVal left As FilePath2, ByVal right As FolderPath) As Boolean
			If left.IsEmpty() OrElse right.IsEmpty() Then Return left.IsEmpty() AndAlso right.IsEmpty()
			If left.GetRaw().EndsWith("\") Then Return String.Compare(left.GetRaw(), right.Path, StringComparison.OrdinalIgnoreCase) = 0
			Return String.Compare(left.GetRaw(), right.Path.Substring(0, right.Path.Length - 1), StringComparison.OrdinalIgnoreCase) = 0
		End Operator
		Public Overloads Shared Operator =(ByVal left As FolderPath, ByVal right As FilePath2) As Boolean
			Return right = left
		End Operator
		Public Overloads Shared Operator <>(ByVal left As FolderPath, ByVal right As FolderPath) As Boolean
			Return Not (left = right)
		End Operator
		Public Overloads Shared Operator <>(ByVal left As String, ByVal right As FolderPath) As Boolean
			Return Not (left = right)
		End Operator
		Public Overloads Shared Operator <>(ByVal left As FolderPath, ByVal right As String) As Boolean
			Return Not (left = right)
		End Operator
		Public Overloads Shared Operator <>(ByVal left As FilePath2, ByVal right As FolderPath) As Boolean
			Return Not (left = right)
		End Operator
		Public Overloads Shared Operator <>(ByVal left As FolderPath, ByVal right As FilePath2) As Boolean
			Return Not (left = right)
		End Operator
		Public Overloads Shared Operator &(ByVal left As FolderPath, ByVal right As String) As String
			Return left.Path & right
		End Operator
		Public Overloads Shared Operator &(ByVal left As String, ByVal right As FolderPath) As String
			Return left & right.Path
		End Operator
		Public Function CompareTo(ByVal other As FolderPath) As Integer Implements IComparable(Of FolderPath).CompareTo
			Return String.Compare(Path, other.Path, StringComparison.OrdinalIgnoreCase)
		End Function
		''' <summary>
		''' Goes through the string constructor, so converted strings gain the trailing backslash.
		''' </summary>
		Public Shared Widening Operator CType(ByVal value As String) As FolderPath
			Return New FolderPath(value)
		End Operator
		Public Shared Widening Operator CType(ByVal value As FolderPath) As String
			Return value.Path
		End Operator
		Public Shared Widening Operator CType(ByVal value As FilePath2) As FolderPath
			Return New FolderPath(CStr(value))
		End Operator
		Public Shared Widening Operator CType(ByVal value As FolderPath) As FilePath2
			Return New FilePath2(value.ToString())
		End Operator
		''' <summary>
		''' The known-folder API allocates the string with CoTaskMemAlloc, so it is freed with
		''' FreeCoTaskMem after copying, and only on success. A negative result leaves KnownDesktop
		''' empty, and any exception leaves both fields at default values.
		''' </summary>
		Shared Sub New()
			Dim buffer As IntPtr
			Try
				If SHGetKnownFolderPath(New Guid("374DE290-123F-4565-9164-39C4925E467B"), 0UI, IntPtr.Zero, buffer) < 0 Then
					KnownDesktop = Empty
				Else
					KnownDesktop = New FolderPath(Marshal.PtrToStringUni(buffer))
					Marshal.FreeCoTaskMem(buffer)
				End If
				' The returned string goes through the widening conversion, which adds the
				' trailing backslash.
				Desktop = GetSpecialFolderPath(Environment.SpecialFolder.DesktopDirectory)
			Catch ex As Exception
			End Try
		End Sub
	End Structure
    ''' <summary>
    ''' Copies data, key state, coordinates and effects from an existing drag event and adds the
    ''' source view plus the dragged media. ExtraItems is Nothing unless supplied.
    ''' </summary>
    Friend NotInheritable Class FileDropEventArgs
        Inherits DragEventArgs
        Public ReadOnly Source As ViewKey
        Public ReadOnly Items As List(Of MediaFile)
        Public ReadOnly ExtraItems As List(Of MediaFile)
        Public Sub New(e As DragEventArgs, source As ViewKey, items As List(Of MediaFile), Optional extraItems As List(Of MediaFile) = Nothing)
            MyBase.New(e.Data, e.KeyState, e.X, e.Y, e.AllowedEffect, e.Effect)
            Me.Source = source
            Me.Items = items
            Me.ExtraItems = extraItems
        End Sub
    End Class
