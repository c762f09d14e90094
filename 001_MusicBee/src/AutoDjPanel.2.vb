' Hosts a controls panel stacked above a media list view that shows auto DJ preview tracks, and
' adds each track to the list as the controls panel reports it. When a preview list completes, a
' flag is set, so the next reported file clears the old list before it is added. Column reorders
' and field changes in the list are written back to the same layout configuration entry the fields
' were loaded from.
Imports MusicBee.Controls
Imports MusicBee.Media

Friend NotInheritable Class AutoDjPanel
    Inherits Win32Control

    Public Sub New()
        fileList = New MediaListView(PanelContainer.None, ControlClassId.Control)
        Colors = Settings.CurrentTheme.Colors.Panel.Body
        fileList.Width = 400

        fileList.Settings.ContentLocation = New ContentLocation(ContentType.AutoDj)
        fileList.Settings.ContentView = New ContentView(ContentLayout.Thumbnails)

        fileList.Settings.ListType = MediaListType.TrackDetail
        fileList.Settings.AllowSortOverride = False
        ' Same ContentView(13, 0) entry that both column handlers write back to, so the user's
        ' column setup persists.
        fileList.Settings.Fields = Settings.LayoutConfiguration.ContentView(13, 0).Fields
        fileList.Settings.SortColumns = New ColumnSortOrder() {}
        fileList.UpdateConfiguration(False)
        ' controlsPanel comes from its field initializer, which runs before this constructor body,
        ' so it already exists here.
        Me.Controls.AddRange(New Control() {controlsPanel, fileList})
        AddHandler controlsPanel.PreviewFileAdded, AddressOf Me.controlsPanel_PreviewFileAdded
        AddHandler controlsPanel.PreviewListCompleted, AddressOf Me.controlsPanel_PreviewListCompleted
        AddHandler fileList.ColumnsReordered, AddressOf Me.fileList_ColumnsReordered
        AddHandler fileList.FieldsConfigurationChanged, AddressOf Me.fileList_FieldsConfigurationChanged
    End Sub

    Protected Overrides Sub OnLayoutSizeChanged()
        controlsPanel.Width = Width
        ' The list fills the space below the controls panel, e.g. Height 600 with the panel's
        ' Bottom at 80 gives a list 520 high.
        fileList.Bounds = New Rectangle(0, controlsPanel.Bottom, Width, Height - controlsPanel.Bottom)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Colors.Default.FillRectangle(e.Graphics, e.ClipRectangle)
    End Sub


    Private Sub controlsPanel_PreviewFileAdded(ByVal file As MediaFile)
        MusicBeeApplication.Invoke(Sub()
                                       ' Clearing waits for the first file of the next run, so the
                                       ' finished preview stays visible until new results arrive.
                                       If resetFileList Then
                                           fileList.Clear(True)
                                           resetFileList = False
                                           fileList.InvalidateGrid()
                                       End If
                                       fileList.AddFile(file)
                                       ' After AddFile the new row is last, at ItemCount - 1, so
                                       ' only that row is repainted.
                                       fileList.InvalidateGridItem(fileList.ItemCount - 1)
                                   End Sub)
    End Sub

    Private Sub controlsPanel_PreviewListCompleted()
        resetFileList = True
    End Sub

    Private Sub fileList_ColumnsReordered(ByVal sender As Object, ByVal e As ColumnsReorderedEventArgs)
        Settings.LayoutConfiguration.ContentView(13, 0).Fields = fileList.Settings.Fields
    End Sub

    Private Sub fileList_FieldsConfigurationChanged(ByVal sender As Object, ByVal e As EventArgs)
        Settings.LayoutConfiguration.ContentView(13, 0).Fields = fileList.Settings.Fields
    End Sub

    ''' <summary>
    ''' Starts True so the very first reported file also clears the list.
    ''' </summary>
    Private resetFileList As Boolean = True
    Private ReadOnly controlsPanel As AutoDjControlsPanel = New AutoDjControlsPanel(), fileList As MediaListView
End Class
