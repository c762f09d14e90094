''' <summary>
''' Provides the field-list control and the data types that media lists pass around: event arguments
''' for dropped media files, a hit record for a field, and the settings structure for a list's
''' layout and sorting. FieldsListView starts with empty field and sort arrays, so it shows no
''' columns until SetColumns supplies fields. MinimumColumnIndex must be set before SetColumns,
''' because SetColumns reads it to decide which leading columns to lock to a fixed width.
''' </summary>
Friend NotInheritable Class FieldsListView
  Inherits MediaListView

  Public Sub New(containerId As PanelContainer)
    MyBase.New(containerId, ControlClassId.Control)
    Me.Colors.Default = Global.MusicBee.Settings.CurrentTheme.Colors.Controls.InputControl.Default
    Me.ShowBorders = True

    ' The control is made exactly as tall as a column header.
    Me.Height = Global.MusicBee.Controls.ListView.ColumnsHeaderHeight
    Me.AllowHeaderRightClick = True

    ' Empty arrays are used rather than Nothing, so code that reads Fields.Length, such as
    ' FieldsContains, works before any columns are set.
    Me.Settings.Fields = New Media.Field() {}
    Me.AllowColumnSorting = False
    Me.Settings.SortColumns = New ColumnSortOrder() {}
    Me.Settings.ListType = MediaListType.TrackDetail
  End Sub
  ''' <summary>
  ''' Stored in dragColumnStartIndex, the same value SetColumns uses as the count of leading columns
  ''' whose width is locked.
  ''' </summary>
  Public Property MinimumColumnIndex() As Integer
    Get
      Return Me.dragColumnStartIndex
    End Get
    Set(value As Integer)
      Me.dragColumnStartIndex = value
    End Set
  End Property
  Public Sub SetColumns(fields As System.Collections.Generic.List(Of Media.Field))
    Me.Settings.Fields = fields.ToArray
    ' The loop below indexes Columns after this call, so it relies on the column collection
    ' matching the new fields.
    Me.UpdateConfiguration(False)
    For i As Integer = 0 To fields.Count - 1
      ' For example, with MinimumColumnIndex 2 and four fields, columns 0 and 1 have their minimum
      ' and maximum pinned to their current width, and columns 2 and 3 stay resizable.
      If i < Me.dragColumnStartIndex Then
        With Me.Columns(i)
          .MinimumWidth = .Width
          .MaximumWidth = .Width
        End With
      End If
    Next
    Me.FitColumns()
  End Sub
  Protected Overrides ReadOnly Property HeaderColumnPadding As System.Windows.Forms.Padding
    Get
      ' The right padding is 2 DPI-scaled pixels, less the padding that text rendering already
      ' adds.
      Return New System.Windows.Forms.Padding(0, 0, Display.DpiScaledPx(2) - TextRendering.TextPadding, 0)
    End Get
  End Property
  Protected Overrides Sub CreateContextMenu()
    Me.contextMenu = New Global.MusicBee.Controls.CustomContextMenuStrip
    Me.setFieldsMenuItem = New Global.MusicBee.Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.DispFields", "Set Displayed Fields") & "...", AddressOf setFieldsMenuItem_Click)
    Me.contextMenu.Items.Add(Me.setFieldsMenuItem)
  End Sub
  ''' <summary>
  ''' Left empty, so the base initialisation never runs for this single-item menu.
  ''' </summary>
  Protected Overrides Sub InitialiseContextMenu()
  End Sub
End Class

Friend Class MediaFileDragDropEventArgs
  Inherits System.Windows.Forms.DragEventArgs
  ''' <summary>
  ''' The original event's data, key state, position and effects are copied into the new event.
  ''' PlaylistFiles is Nothing when the caller omits it.
  ''' </summary>
  Public Sub New(e As DragEventArgs, targetLocation As ContentLocation, droppedFiles As List(Of Media.MediaFile), Optional playlistFiles As List(Of Media.MediaFile) = Nothing)
    MyBase.New(e.Data, e.KeyState, e.X, e.Y, e.AllowedEffect, e.Effect)
    Me.TargetLocation = targetLocation
    Me.DroppedFiles = droppedFiles
    Me.PlaylistFiles = playlistFiles
  End Sub
  Public ReadOnly TargetLocation As ContentLocation
  Public ReadOnly DroppedFiles As List(Of Media.MediaFile)
  Public ReadOnly PlaylistFiles As List(Of Media.MediaFile)
End Class

Friend Class FieldHitInfo
  Public Sub New(field As Media.TagCode, text As String, bounds As Rectangle)
    Me.Field = field
    Me.Text = text
    Me.Bounds = bounds
  End Sub
  Public ReadOnly Field As Media.TagCode
  Public ReadOnly Text As String
  Public ReadOnly Bounds As Rectangle
End Class

''' <summary>
''' This is a value type, so assigning it copies the fields. The array fields still refer to the
''' same arrays after the copy.
''' </summary>
Friend Structure MediaListViewSettings
  Public ParentPanelId As ApplicationPanelId
  Public ContentLocation As ContentLocation
  Public ContentSourceFolder As Media.FolderInfo
  Public ContentView As ContentView
  Public HideHeader As Boolean
  Public ListType As MediaListType
  Public TrackDetailLayout As Global.MusicBee.Settings.TrackDetailLayoutOptions
  Public ConsolidateAlbums As Boolean
  Public CompressVerticalSpacing As Boolean
  Public GroupingField As Media.TagCode
  Public TextShadowWeight As Double
  Public SliderAlpha As Integer
  Public AlbumAndTracksLayout As Global.MusicBee.Settings.AlbumAndTracksLayoutOptions
  Public AllowArtworkHeader As Boolean
  Public Fields() As Media.Field
  Public ThumbListFieldsLeft() As Media.TagCode
  Public ThumbListFontLeft() As Font
  Public ThumbListContrastLeft() As Integer
  Public ThumbListFieldsRight() As Media.TagCode
  Public ThumbListFontRight() As Font
  Public ThumbListContrastRight() As Integer
  Public ThumbListAllowGrouping As Boolean
  Public SortOverride As Media.DefinedSortOrder
  Public AllowSortOverride As Boolean
  Public SortColumns() As ColumnSortOrder
  Public RankUsingPosition As Boolean

  Public NowPlayingShowUpcoming As Boolean

  Public RowPadding As Integer
  Public OnClickRaiseSelectedIndexChange As Boolean

  Public ExternalFileDragDropEffect As DragDropEffects

  Public ShowSummaryBar As Boolean
  Public ShowSummaryStats As Boolean

  Public ReadOnly Property ContentIsPlaylist As Boolean
    Get
      Return Me.ContentLocation.Type = ContentType.NowPlaying OrElse
             Me.ContentLocation.Type = ContentType.Playlist
    End Get
  End Property
  ''' <summary>
  ''' Scans linearly and returns on the first matching code. Fields must not be Nothing when this is
  ''' called.
  ''' </summary>
  Public Function FieldsContains(key As Media.TagCode) As Boolean
    Dim lastIndex As Integer = Me.Fields.Length - 1
    For i As Integer = 0 To lastIndex
      If Me.Fields(i).Code = key Then Return True
    Next
    Return False
  End Function
  Public ReadOnly Property ArtworkOrientedListType As Boolean
    Get
      Return Me.ListType = MediaListType.SmallAlbumAndTracks OrElse Me.ListType = MediaListType.LargeAlbumAndTracks
    End Get
  End Property
End Structure
