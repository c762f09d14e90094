''' <summary>
''' Identifies a view by its PlaylistKind, an optional source path and an optional key, and converts
''' between PlaylistKind, MediaKind and integer codes. The MediaKinds table is indexed by
''' PlaylistKind's integer value. ToNodeType reads it directly and FromNodeType searches it, so both
''' rely on the enum values lining up with the slots the shared constructor fills. Equality compares
''' all three fields.
''' </summary>
Friend Structure ViewKey
	Public Kind As PlaylistKind
	Public Source As FilePath2
	''' <summary>
	''' A non-Nothing Key makes GetCategory return Device and lets IsFolder look the item up by
	''' name.
	''' </summary>
	Public Key As String

	Public Sub New(viewKind As PlaylistKind)
		Me.Kind = viewKind
		Me.Source = FilePath2.Empty
	End Sub

	Public Sub New(viewKind As PlaylistKind, viewSource As FilePath2)
		Me.Kind = viewKind
		Me.Source = viewSource
	End Sub

	Public Sub New(viewKind As PlaylistKind, viewSource As FilePath2, viewKey As String)
		Me.Kind = viewKind
		Me.Source = viewSource
		Me.Key = viewKey
	End Sub

	Public Function IsNone() As Boolean
		Return Me.Kind = PlaylistKind.None
	End Function

	Public Function IsFolder() As Boolean
		Return Me.Key IsNot Nothing AndAlso DeviceRegistry.GetItemByName(Me.Key).afpg = DeviceKind.Folder
	End Function

	Public Shared ReadOnly Empty As New ViewKey
	''' <summary>
	''' A bound of 27 gives 28 entries. A PlaylistKind value above 27 makes ToNodeType throw
	''' IndexOutOfRangeException.
	''' </summary>
	Private Shared ReadOnly MediaKinds(27) As MediaKind

	Shared Sub New()
		MediaKinds(1) = MediaKind.Music
		MediaKinds(2) = MediaKind.AudioBook
		MediaKinds(3) = MediaKind.Video
		MediaKinds(4) = MediaKind.Radio
		MediaKinds(5) = MediaKind.Podcast
		MediaKinds(6) = MediaKind.Bookmark
		MediaKinds(7) = MediaKind.Inbox
		MediaKinds(8) = MediaKind.History
		MediaKinds(13) = MediaKind.Playlist
	End Sub

	Public Function ToNodeType() As MediaKind
		Return MediaKinds(Me.Kind)
	End Function

	Public Shared Function FromNodeType(nodeType As MediaKind) As PlaylistKind
		' For any other value, the first matching index is returned; for example,
		' MediaKind.Playlist gives the PlaylistKind whose value is 13.
		If nodeType = MediaKind.None Then Return PlaylistKind.None
		Dim lastIndex As Integer = MediaKinds.Length - 1
		For index As Integer = 0 To lastIndex
			If MediaKinds(index) = nodeType Then Return CType(index, PlaylistKind)
		Next
		Return PlaylistKind.None
	End Function

	Public Shared Function ToNodeType(viewKind As PlaylistKind) As MediaKind
		Return MediaKinds(viewKind)
	End Function

	Public Function GetCategory() As ViewCategory
		' The Key check comes first, so a keyed view is Device whatever its Kind.
		If Me.Key IsNot Nothing Then
			Return ViewCategory.Device
		Else
			Select Case (Me.Kind)
				Case _
					PlaylistKind.Music,
					PlaylistKind.AudioBooks,
					PlaylistKind.Video,
					PlaylistKind.Radio,
					PlaylistKind.Podcast,
					PlaylistKind.Inbox,
					PlaylistKind.History
					Return ViewCategory.Library
				Case _
					PlaylistKind.NowPlaying,
					PlaylistKind.Playlist
					Return ViewCategory.Playlist
				Case _
					PlaylistKind.UpcomingReleases,
					PlaylistKind.MusicExplorer
					Return ViewCategory.Discovery
				Case Else
					Return ViewCategory.Other
			End Select
		End If
	End Function

	''' <summary>
	''' Codes without a case, such as 5, 7, 13 or anything above 25, give PlaylistKind.None. For
	''' example, 21 gives Video.
	''' </summary>
	Public Shared Function FromCode(code As Integer) As PlaylistKind
		Select Case (code)
			Case 1
				Return PlaylistKind.Music
			Case 2
				Return PlaylistKind.Podcast
			Case 3
				Return PlaylistKind.AudioBooks
			Case 4
				Return PlaylistKind.Radio
			Case 6
				Return PlaylistKind.Inbox
			Case 8
				Return PlaylistKind.NowPlaying
			Case 9
				Return PlaylistKind.Playlist
			Case 12
				Return PlaylistKind.ComputerFiles
			Case 14
				Return PlaylistKind.AutoDj
			Case 15
				Return PlaylistKind.History
			Case 16
				Return PlaylistKind.UpcomingReleases
			Case 18
				Return PlaylistKind.Bookmarks
			Case 19
				Return PlaylistKind.Visualiser
			Case 20
				Return PlaylistKind.ArtistInfo
			Case 21
				Return PlaylistKind.Video
			Case 22
				Return PlaylistKind.SearchResults
			Case 25
				Return PlaylistKind.Plugin
			Case Else
				Return PlaylistKind.None
		End Select
	End Function

	Public Shared Operator =(left As ViewKey, right As ViewKey) As Boolean
		' Key is compared with VB string equality, under which Nothing and an empty string compare
		' equal.
		Return left.Kind = right.Kind AndAlso left.Source = right.Source AndAlso left.Key = right.Key
	End Operator

	Public Shared Operator <>(left As ViewKey, right As ViewKey) As Boolean
		Return left.Kind <> right.Kind OrElse left.Source <> right.Source OrElse left.Key <> right.Key
	End Operator
End Structure
