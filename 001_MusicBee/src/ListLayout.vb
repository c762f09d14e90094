''' <summary>
''' Groups the settings of one list view: its source, grouping, sort, style, per-column tags, fonts
''' and widths, and flags for grid, reordering, dragging and editing. As a structure, assigning it
''' copies the fields, but a copy shares the same arrays. Three helpers answer questions from these
''' fields: whether the source is a now-playing list or a playlist, whether a tag has a column, and
''' whether the style shows albums with their tracks.
''' </summary>
Friend Structure ListLayout

	Public Source As ApplicationPanelId
	Public SourceInfo As ViewKey
	Public Grouping As MediaNode2
	Public Filter As ContentLayoutKey
	Public IsVisible As Boolean
	Public Sort As ItemDrawMode2
	Public Style As ThumbnailMode
	Public Header As RowStyle
	Public PrimaryTag As MusicBee.Media.TagCode
	Public ShowHeaders As Boolean
	Public SecondaryTag As MusicBee.Media.TagCode
	Public Scale As Double
	Public RowHeight As Integer
	Public Theme As ColumnTemplate
	Public Sortable As Boolean
	Public Columns() As ColumnDefinition
	Public ColumnTags() As MusicBee.Media.TagCode
	Public ColumnFonts() As System.Drawing.Font
	Public ColumnWidths() As Integer
	Public GroupTags() As MusicBee.Media.TagCode
	Public GroupFonts() As System.Drawing.Font
	Public GroupWidths() As Integer
	Public ShowGrid As Boolean
	Public AllowReorder As Boolean
	Public Padding As SortMode
	Public Wrap As Boolean
	Public Items() As ColumnSort
	Public Selectable As Boolean
	Public Expanded As Boolean
	Public Checkable As Boolean
	Public Indent As Integer
	Public Hidden As Boolean
	Public DropEffect As System.Windows.Forms.DragDropEffects
	Public Dragging As Boolean
	Public Editable As Boolean

	Public Function IsNowPlayingOrPlaylist() As Boolean
		Return SourceInfo.Kind = PlaylistKind.NowPlaying OrElse SourceInfo.Kind = PlaylistKind.Playlist
	End Function

	''' <summary>
	''' Scans Columns from the start and returns True at the first column whose Code matches. An
	''' empty array gives False, and Columns must be assigned before the call or the loop throws.
	''' </summary>
	Public Function HasColumn(tc As MusicBee.Media.TagCode) As Boolean
		Dim i As Integer
		For i = 0 To Me.Columns.Length - 1
			If Me.Columns(i).Code = tc Then Return True
		Next i
		Return False
	End Function

	Public Function IsAlbumAndTracksLayout() As Boolean
		Return Style = ThumbnailMode.SmallAlbumAndTracks OrElse Style = ThumbnailMode.LargeAlbumAndTracks
	End Function

End Structure
