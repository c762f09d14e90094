' Implements the callbacks that plugins call into: showing visualisers and plugin views,
' uninstalling plugins, downloading files, running background tasks, adding menu items, tree nodes
' and panels, and reading settings, skin colours and library file tags. Most callbacks that touch
' the UI pass their work through MusicBeeApplication.Invoke. Several find the target plugin by
' scanning PluginManager.ActivePlugins from last to first and matching its file name
' case-insensitively. Each _Unmanaged variant returns a string allocated with
' Marshal.StringToHGlobalUni, which must be released with Marshal.FreeHGlobal. Field numbers are
' checked against 181 as the highest tag code, and in File_GetTag a negative number selects a file
' property instead of a tag.
Imports System.Net
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading
Imports MusicBee.Media

Partial Friend Class Plugin

#Region "Fields"
    ''' <summary>
    ''' Main window size captured on the first non-zero MB_SetWindowSize call; Size.Empty means
    ''' nothing is remembered. Being Shared, it is one value for all Plugin instances, so a restore
    ''' by one plugin also clears a size saved by another.
    ''' </summary>
    Private Shared windowSizeBeforePlugin As Size
#End Region ' Fields

#Region "MB_ Callbacks - ShowVisualiser, GetPluginViewInformation, ShowPluginView, DownloadFile"
    ''' <summary>
    ''' An empty name is accepted only for turning the visualiser off. A non-empty name must match a
    ''' visualiser plugin name ignoring case, and its id is stored in the panel settings even if the
    ''' state then stays the same. Returns True only when the state actually changes, so asking for
    ''' Off while already Off gives False.
    ''' </summary>
    Private Function MB_ShowVisualiser(ByVal visualiserName As String, ByVal state As VisualiserMode) As Boolean
        If String.IsNullOrEmpty(visualiserName) Then
            If state <> VisualiserMode.Off Then Return False
        Else
            Dim isFound As Boolean = False
            For i As Integer = 0 To visualiserPlugins.Count - 1
                If String.Compare(visualiserPlugins(i).Name, visualiserName, StringComparison.OrdinalIgnoreCase) = 0 Then
                    isFound = True
                    Settings.PanelConfiguration.VisualiserPanel.VisualiserId = visualiserPlugins(i).Id
                    Exit For
                End If
            Next
            If Not isFound Then Return False
        End If
        If state <> MusicBeeMain.VisualiserState Then
            Try
                ' The state is set on the UI thread; an exception from Invoke is logged and falls
                ' through to the False below.
                MusicBeeApplication.Invoke(Sub() MusicBeeMain.VisualiserState = state)
                Return True
            Catch ex As Exception
                ErrorHandler.LogError(ex)
            End Try
        End If
        Return False
    End Function

    ''' <summary>
    ''' The first enabled plugin found from the end of the list that has a views proc answers. That
    ''' proc is called by reflection with a four-slot array it must fill, in order, with the view
    ''' names, the default view name, the default state and the current state. The casts below
    ''' expect exactly those types.
    ''' </summary>
    Private Function MB_GetPluginViewInformation(ByVal pluginFileName As String, ByRef viewNames() As String, ByRef defaultViewName As String, ByRef defaultState As Integer, ByRef currentState As Integer) As Boolean
        For i As Integer = PluginManager.ActivePlugins.Length - 1 To 0 Step -1
            Dim p As Plugin = PluginManager.ActivePlugins(i)
            If p.Enabled AndAlso Not p.managedGetViewsProc Is Nothing AndAlso String.Compare(p.Url.Filename, pluginFileName, StringComparison.OrdinalIgnoreCase) = 0 Then
                ' VB upper bounds are inclusive, so (3) gives the four slots 0 to 3.
                Dim viewInfo(3) As Object
                p.managedGetViewsProc.Invoke(p.managedPlugin, viewInfo)
                viewNames = DirectCast(viewInfo(0), String())
                defaultViewName = DirectCast(viewInfo(1), String)
                defaultState = DirectCast(viewInfo(2), Integer)
                currentState = DirectCast(viewInfo(3), Integer)
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Matches plugins the same way as MB_GetPluginViewInformation, so only a plugin exposing views
    ''' can have one shown. The view is then opened on the UI thread by the plugin's Id, not its
    ''' file name.
    ''' </summary>
    Private Function MB_ShowPluginView(ByVal pluginFileName As String, ByVal viewName As String, ByVal state As Integer) As Boolean
        Try
            For i As Integer = PluginManager.ActivePlugins.Length - 1 To 0 Step -1
                Dim p As Plugin = PluginManager.ActivePlugins(i)
                If p.Enabled AndAlso Not p.managedGetViewsProc Is Nothing AndAlso String.Compare(p.Url.Filename, pluginFileName, StringComparison.OrdinalIgnoreCase) = 0 Then
                    MusicBeeApplication.Invoke(Sub()
                                                   MusicBeeMain.ShowPluginView(p.Id, viewName, state)
                                               End Sub)
                    Return True
                End If
            Next
        Catch ex As Exception
            ErrorHandler.LogError(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Nothing is looked up unless the password equals the fixed string. Any active plugin with the
    ''' file name matches, enabled or not. If Uninstall throws, the error is logged and the scan
    ''' goes on to earlier entries.
    ''' </summary>
    Private Function MB_UninstallPlugin(ByVal pluginFileName As String, ByVal password As String) As Boolean
        If password = "<uninstall-password>" Then
            For i As Integer = PluginManager.ActivePlugins.Length - 1 To 0 Step -1
                Dim activePlugin = PluginManager.ActivePlugins(i)
                If String.Compare(activePlugin.Url.Filename, pluginFileName, StringComparison.OrdinalIgnoreCase) = 0 Then
                    Try
                        MusicBeeApplication.Invoke(Sub() PluginManager.Uninstall(activePlugin))
                        Return True
                    Catch ex As Exception
                        ErrorHandler.LogError(ex)
                    End Try
                End If
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' With cancelDownload set, the URL leaves downloadingUrls and the queued job for the file is
    ''' removed; this gives False only when no job exists. Otherwise target 0 always uses the
    ''' internet downloads folder. Target 1 uses the primary music root when the library is kept
    ''' organised, and the downloads folder when it is not. Any other target keeps the folder passed
    ''' in. The result is True when FileHelper.DownloadFile returns an object.
    ''' </summary>
    Private Function MB_DownloadFile(ByVal fileUrl As String, ByVal target As Integer, ByVal targetFolder As String, ByVal cancelDownload As Boolean) As Boolean
        ' GetFile also adds an uncached web URL to the web history cache.
        Dim mediaFile As MediaFile = GetFile(CType(fileUrl, Url))
        If cancelDownload Then
            downloadingUrls.Remove(mediaFile.Url)
            Dim job = Media.DownloadManager.GetJobFromFile(mediaFile)
            If job Is Nothing Then Return False
            Media.DownloadManager.RemoveQueuedJob(job.JobId)
            Return True
        Else
            downloadingUrls.Add(mediaFile.Url)
            Select Case target
                Case 0 ' cached track
                    targetFolder = Settings.EnvironmentConfiguration.Internet.DownloadsMusicEffectiveFolderPath
                Case 1 ' music library
                    If Not Library.KeepOrganised Then
                        targetFolder = Settings.EnvironmentConfiguration.Internet.DownloadsMusicEffectiveFolderPath
                    Else
                        targetFolder = Library.PrimaryRootFolder(MediaCategory.Music)
                    End If
            End Select
            Return FileHelper.DownloadFile(mediaFile, CType(target, DownloadTargetContentType), targetFolder) IsNot Nothing
        End If
    End Function
    ''' <summary>
    ''' Each call makes its own task thread owned by the form and queues MB_ExecuteTask with the
    ''' callback as its parameter; it returns without waiting for the task.
    ''' </summary>
    Private Sub MB_CreateBackgroundTask(ByVal taskCallback As ThreadStart, ByVal owner As Form)
        Dim taskThread As TaskManager.TaskThread = TaskManager.CreateTaskThread(owner, Nothing)
        taskThread.Enqueue(AddressOf MB_ExecuteTask, taskCallback)
    End Sub

    ''' <summary>
    ''' Runs on the task thread. The task item is logged before the callback runs, so a failure can
    ''' be recorded against the same item id. A ThreadAbortException is swallowed, so an aborted
    ''' task logs nothing. Any other exception is recorded on the task, logged, and shown in the
    ''' status bar as translated error text.
    ''' </summary>
    Private Sub MB_ExecuteTask(ByVal parameters As Object)
        Dim p As TaskManager.TaskParameters = CType(parameters, TaskManager.TaskParameters)
        Dim taskCallback As ThreadStart = CType(p.Parameters, System.Threading.ThreadStart)
        Dim itemId As Integer
        Dim task As TaskManager.TaskThread = p.Task
        Try
            itemId = task.LogNewTaskItem(Nothing)
            taskCallback.Invoke()
            task.LogTaskStatus(itemId, TaskManager.TaskItemStatus.Completed, False)
        Catch ex As System.Threading.ThreadAbortException

        Catch ex As System.Exception
            task.LogTaskException(itemId, ex)
            ErrorHandler.LogError(ex)
            MB_SetBackgroundTaskMessage(String.Format(Localisation.GetTranslation("Org.msg.Er-0", "Error - {0}"), ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' The queue carries one parameter object, so the callback and its argument travel as a
    ''' two-element array. MB_ExecuteParameterisedTask reads them back by position: callback at 0,
    ''' argument at 1.
    ''' </summary>
    Private Sub MB_CreateParameterisedBackgroundTask(ByVal taskCallback As ParameterizedThreadStart, ByVal parameters As Object, ByVal owner As Form)
        Dim taskThread As TaskManager.TaskThread = TaskManager.CreateTaskThread(owner, Nothing)
        taskThread.Enqueue(AddressOf MB_ExecuteParameterisedTask, New Object() {taskCallback, parameters})
    End Sub

    ''' <summary>
    ''' Same flow as MB_ExecuteTask, except that args(1) is passed to the callback.
    ''' </summary>
    Private Sub MB_ExecuteParameterisedTask(ByVal parameters As Object)
        Dim p As TaskManager.TaskParameters = CType(parameters, TaskManager.TaskParameters)
        Dim args() As Object = CType(p.Parameters, Object())
        Dim taskCallback As ParameterizedThreadStart = CType(args(0), System.Threading.ParameterizedThreadStart)
        Dim itemId As Integer
        Dim task As TaskManager.TaskThread = p.Task
        Try
            itemId = task.LogNewTaskItem(Nothing)
            taskCallback.Invoke(args(1))
            task.LogTaskStatus(itemId, TaskManager.TaskItemStatus.Completed, False)
        Catch ex As System.Threading.ThreadAbortException

        Catch ex As Exception
            task.LogTaskException(itemId, ex)
            ErrorHandler.LogError(ex)
            MB_SetBackgroundTaskMessage(String.Format(Localisation.GetTranslation("Org.msg.Er-0", "Error - {0}"), ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' A message starting with a null character goes, minus that character, to the status summary
    ''' text. Everything else, including Nothing or an empty string, goes to the activity text.
    ''' Example: ChrW(0) &amp; "Done" shows "Done" as the summary.
    ''' </summary>
    Private Sub MB_SetBackgroundTaskMessage(ByVal message As String)
        If String.IsNullOrEmpty(message) OrElse message(0) <> ChrW(0) Then
            MusicBeeMain.SetStatusActivityText(message)
        Else
            MusicBeeMain.SetStatusSummaryText(message.Substring(1))
        End If
    End Sub

    Private Sub ExecuteGetWindowHandle()
        ' Takes the handle of whichever window is active at the time, which need not be the main
        ' window.
        Me.windowHandle = MusicBeeApplication.ActiveWindow.Handle
    End Sub

#End Region ' MB_ Callbacks

#Region "MB_ Callbacks - AddTreeNode, AddMenuItem"
    ''' <summary>
    ''' The flag is cleared before album ratings are reset. changedFiles is copied and cleared under
    ''' fileUpdateLock so that threads adding files cannot race the copy. Files added after the lock
    ''' is released wait for the next refresh. The change notification and the panel refresh then
    ''' run on the UI thread using the copy.
    ''' </summary>
    Private Sub MB_RefreshPanels()
        If Me.ratingInvalidated Then
            Me.ratingInvalidated = False
            Media.Library.Stats.ResetAlbumRatings()
        End If
        Dim updatedFiles As List(Of MediaFile)
        SyncLock Me.fileUpdateLock
            updatedFiles = New List(Of MediaFile)(Me.changedFiles)
            Me.changedFiles.Clear()
        End SyncLock
        MusicBeeApplication.Invoke(
            Sub()
                If updatedFiles.Count > 0 Then MusicBeeApplication.OnNotifyFilesUpdated(updatedFiles, TagCode.None)
                MusicBeeMain.RefreshPanels()
            End Sub)
    End Sub

    Private Function MB_AddMenuItem(menuPath As String, command As String, handler As EventHandler) As ToolStripItem
        Return PluginManager.AddMenuAndCommand(Me, menuPath, command, handler)
    End Function

    Private Function MB_AddTreeNode(treePath As String, nodeName As String, icon As Bitmap, openHandler As EventHandler, closeHandler As EventHandler) As Boolean
        ' Blocks the calling thread until the display is ready, then waits a further half second.
        MusicBeeApplication.DisplayReady.WaitOne()
        Thread.Sleep(500)  ' give brower control time to init itself fully

        ' Both handlers are kept in panelHandlers as well as being passed to the tree node.
        Me.panelHandlers = {openHandler, closeHandler}
        ' An icon already at the display icon size only has its resolution set to the display DPI;
        ' any other size is replaced by a scaled copy.
        If icon.Size = New Size(Display.IconSize, Display.IconSize) Then
            icon.SetResolution(Display.Dpi, Display.Dpi)
        Else
            icon = ImagingHelper.GetScaledImage(icon, Nothing)
        End If
        ' Kept so that MB_RemovePanel can tell whether this plugin's node is the active one.
        Me.treeNode = MusicBeeMain.AddPluginTreeNode(treePath, nodeName, icon, openHandler, closeHandler)
        Return True
    End Function

    Private Sub MB_RegisterCommand(command As String, handler As EventHandler)
        PluginManager.AddCommand(command, handler)
    End Sub

#End Region ' MB_ Callbacks

#Region "MB_ Callbacks - GetPanelBounds, SetPanelScrollableArea, AddPanel, RemovePanel"
    Private Function MB_GetPanelBounds(ByVal dock As PluginPanelDock) As Rectangle
        ' Only the application window dock has bounds; every other dock gives Rectangle.Empty.
        Select Case dock
            Case PluginPanelDock.ApplicationWindow
                Return MusicBeeMain.CustomViewClientRectangle
            Case Else
                Return Rectangle.Empty
        End Select
    End Function

    Private Function MB_SetPanelScrollableArea(pluginPanel As Control, scrollArea As Size, alwaysShowScrollBar As Boolean) As Boolean
        ' Only the host's own Controls.Panel type takes a scroll size; any other control gives
        ' False and nothing changes.
        If TypeOf pluginPanel Is Controls.Panel Then
            MusicBeeApplication.Invoke(
                Sub()
                    DirectCast(pluginPanel, Controls.Panel).AutoScrollSize = scrollArea
                End Sub)
            Return True
        End If
        Return False
    End Function

    Private Function MB_AddPanel(pluginPanel As Control, dock As PluginPanelDock) As Control
        ' A panel for the application window covers the main window's client area less its menu
        ' bar (the bounds MB_GetPanelBounds gives) until it leaves the window again.
        If dock = PluginPanelDock.ApplicationWindow Then
            MusicBeeApplication.Invoke(Sub() PluginManager.ShowApplicationPanel(Me, pluginPanel))
        End If
        ' The context menu is attached when the main window is active, or for text box and combo
        ' box docks whatever window is active. In other cases the control comes back unchanged.
        If MusicBeeApplication.ActiveWindow Is MusicBeeApplication.MainWindow OrElse (dock = PluginPanelDock.TextBox OrElse dock = PluginPanelDock.ComboBox) Then
            Dim openPanel As MethodInvoker = Sub()
                                                 pluginPanel.ContextMenuStrip = PluginManager.PluginContextMenu
                                             End Sub
            MusicBeeApplication.Invoke(Sub() openPanel.Invoke())
        End If
        Return pluginPanel
    End Function

    ''' <summary>
    ''' Closes the plugin stored in the application panel's Tag without unloading it; nothing
    ''' happens when no application panel is showing. The Tag must hold a Plugin for the cast to
    ''' work.
    ''' </summary>
    Private Sub closeButton_Click(sender As Object, e As EventArgs)
        If PluginManager.PluginApplicationPanel IsNot Nothing Then
            DirectCast(PluginManager.PluginApplicationPanel.Tag, Plugin).Close(PluginCloseReason.StopNoUnload)
        End If
    End Sub

    Private Sub MB_RemovePanel(ByVal pluginPanel As Control)
        MusicBeeApplication.Invoke(
            Sub()
                ' The application panel is only taken out of the main window's controls; the tree
                ' selection and the view are left as they are.
                If pluginPanel Is PluginManager.PluginApplicationPanel Then
                    MusicBeeApplication.MainWindow.Controls.Remove(pluginPanel)
                    Exit Sub
                End If
                ' The selection is cleared and the default view shown only when this plugin's node
                ' is the active one, so removing a panel behind an inactive node leaves the
                ' current view alone.
                If Me.treeNode Is Nothing OrElse MusicBeeMain.ActiveTreeNode IsNot Me.treeNode Then
                    Exit Sub
                End If
                MusicBeeMain.ActiveTreeNode = Nothing
                MusicBeeMain.ShowDefaultView()
            End Sub)
    End Sub

#End Region ' MB_ Callbacks, GetPanelBounds, SetPanelScrollableArea, AddPanel, RemovePanel

#Region "MB_ Callbacks - GetFieldName, GetCustomSort1Name (non-ui)"
    Private Function MB_Setting_GetFieldName_Unmanaged(ByVal type As Integer) As IntPtr
        ' A Nothing from the managed version becomes IntPtr.Zero.
        Return Marshal.StringToHGlobalUni(MB_Setting_GetFieldName_Managed(type))
    End Function

    Private Function MB_Setting_GetFieldName_Managed(ByVal type As Integer) As String
        ' Accepts 0 to 181. MB_OpenFilterInTab's first field and Setting_GetDataType both reject
        ' 0.
        If type < 0 OrElse type > 181 Then Return Nothing
        Return Fields.GetDisplayTitle(CType(type, TagCode))
    End Function

#End Region ' MB_ Callbacks - GetFieldName, GetCustomSort1Name

#Region "Setting_ Callbacks"
    Private Function Setting_GetPersistentStoragePath_Unmanaged() As IntPtr
        Return Marshal.StringToHGlobalUni(Settings.EnvironmentSettings.ApplicationDataPath)
    End Function

    Private Function Setting_GetPersistentStoragePath_Managed() As String
        Return Settings.EnvironmentSettings.ApplicationDataPath
    End Function

    Private Function MB_GetLocalisationManaged(textId As String, defaultText As String) As String
        Return Localisation.GetTranslation(textId, defaultText)
    End Function

    Private Function MB_ShowNowPlayingAssistant() As Boolean
        ' Always reports True; the command's own result is not looked at.
        MusicBeeApplication.Commands.Invoke(ApplicationCommand.ViewJumpList, Nothing, Nothing)
        Return True
    End Function

    ''' <summary>
    ''' Command numbers 1 to 5 are handled; any other number returns False with no action.
    ''' Command 5 returns the result of saving settings on the UI thread. Exceptions are logged
    ''' and give False.
    ''' </summary>
    Private Function MB_InvokeCommand(ByVal command As Integer, ByVal parameter As Object) As Boolean
        Try
            Select Case command
                Case 1
                    ' The parameter must be a string, which is converted to a Url and opened.
                    Net.WebClient.OpenLink(CType(DirectCast(parameter, String), Url), True)

                Case 2
                    MusicBeeApplication.Commands.Invoke(ApplicationCommand.DeviceSynchronise, DirectCast(parameter, String), Nothing)

                Case 3
                    InvokeCommand(ApplicationCommand.GeneralReload)

                Case 4
                    MusicBeeApplication.Invoke(Sub() MusicBeeMain.InvalidateMediaFilePanels(True))

                Case 5
                    Dim saved As Boolean = False
                    MusicBeeApplication.Invoke(Sub() saved = MusicBeeMain.SaveSettings())
                    Return saved
                Case Else
                    Return False
            End Select
            Return True
        Catch ex As Exception
            ErrorHandler.LogError(ex)
        End Try
        Return False
    End Function

    Private Function MB_OpenFilterInTab(ByVal field1 As Integer, ByVal comparison1 As Integer, ByVal value1 As String, ByVal field2 As Integer, ByVal comparison2 As Integer, ByVal value2 As String) As Boolean
        ' field1 must be 1 to 181. field2 may be 0 to 181, and 0 means no second condition.
        If field1 <= 0 OrElse field1 > 181 OrElse field2 < 0 OrElse field2 > 181 Then Return False
        Dim filter As Query
        ' Comparison 20 ignores field1 and filters on artists whose artist role is in the list of
        ' artists similar to value1, at or above the AutoDj minimum similarity rating. Any other
        ' comparison builds one or two conditions from the fields and values alone.
        If comparison1 = 20 Then
            filter = New Query(New QueryCondition(TagCode.ArtistsWithArtistRole, QueryComparisonType.IsIn, New List(Of String)(ArtistManager.Recommendations.GetSimilarArtists(value1, Settings.PlayerSettings.AutoDj.MinimumSimilarityRating))))
        Else
            filter = New Query(New QueryCondition(CType(field1, TagCode), value1))
            If field2 <> 0 Then filter.AddCondition(New QueryCondition(CType(field2, TagCode), value2))
        End If
        MusicBeeApplication.Commands.Invoke(ApplicationCommand.GeneralSetFilter, New Object() {filter}, Nothing)
        Return True
    End Function

    ''' <summary>
    ''' Example: with the window at 1200x900, (800, 600) saves 1200x900 and resizes the window. A
    ''' later (1000, 700) keeps 1200x900 saved, and (0, 0) then restores 1200x900 and clears the
    ''' saved size. A (0, 0) call with nothing saved changes nothing.
    ''' </summary>
    Private Function MB_SetWindowSize(ByVal width As Integer, ByVal height As Integer) As Boolean
        ' (0, 0) gives the main window back the size it had before a plugin first set one.
        MusicBeeApplication.Invoke(Sub()
                                       Dim window As Form = MusicBeeApplication.MainWindow
                                       If width = 0 AndAlso height = 0 Then
                                           If Not windowSizeBeforePlugin.IsEmpty Then window.Size = windowSizeBeforePlugin
                                           windowSizeBeforePlugin = Size.Empty
                                       Else
                                           If windowSizeBeforePlugin.IsEmpty Then windowSizeBeforePlugin = window.Size
                                           window.Size = New Size(width, height)
                                       End If
                                   End Sub)
        Return True
    End Function

    Private Function Setting_GetSkin_Unmanaged() As IntPtr
        Return Marshal.StringToHGlobalUni(Setting_GetSkin_Managed())
    End Function

    Private Function Setting_GetSkin_Managed() As String
        ' A skin name starting with a backslash lives under the application data Skins folder,
        ' with the backslash stripped. Any other name is taken from the Skins folder under the
        ' startup path.
        If Not Settings.GuiSettings.SkinFilename.StartsWith("\") Then
            Return FileLocation.BuildUrl(Settings.EnvironmentSettings.StartupPath, "Skins", Settings.GuiSettings.SkinFilename)
        Else
            Return FileLocation.BuildUrl(Settings.EnvironmentSettings.ApplicationDataPath, "Skins", Settings.GuiSettings.SkinFilename.Substring(1))
        End If
    End Function

    ''' <summary>
    ''' Element -1 or 0 reads the sub-panel body colours, 7 the input control colours, and 10 or 14
    ''' the input panel colours. The component then picks the border, background or foreground
    ''' colour as an ARGB integer, and a component not listed gives 0.
    ''' </summary>
    Private Function Setting_GetSkinElementColor(ByVal element As Integer, ByVal state As ControlElementState, ByVal component As ColorComponent) As Integer
        Dim c As ColorElement

        Select Case element
            Case -1, 0
                c = Settings.CurrentTheme.Colors.Panel.SubPanelBody.Default
            Case 7
                c = Settings.CurrentTheme.Colors.Controls.InputControl.Default
            Case 10, 14
                c = Settings.CurrentTheme.Colors.InputPanel.Default
        End Select

        Select Case component
            Case ColorComponent.Border
                Return c.BorderColor.ToArgb()
            Case ColorComponent.Background
                Return c.BackColor.ToArgb()
            Case ColorComponent.Foreground
                Return c.ForeColor.ToArgb()
        End Select
        Return 0
    End Function

    Private Function Setting_IsWindowBordersSkinned() As Boolean
        Return Not Settings.GuiSettings.EffectiveUseNativeWindowBorders
    End Function

    Private Function Setting_GetDefaultFont() As Font
        Return Fonts.Default
    End Function

    Private Function Setting_GetDataType([field] As Integer) As PluginDataType
        ' Only codes 1 to 181 are looked up; Date and Time both map to DateTime. Every other data
        ' type, and every out-of-range code, gives String.
        If [field] > 0 AndAlso [field] <= 181 Then
            Select Case Fields.GetDataType(CType([field], TagCode))
                Case DataType.Number
                    Return PluginDataType.Number
                Case DataType.Date, DataType.Time
                    Return PluginDataType.DateTime
                Case DataType.Rating
                    Return PluginDataType.Rating
            End Select
        End If
        Return PluginDataType.String

    End Function

    Private Function Setting_GetLastFmId_Managed() As String
        Return Media.WebServices.LastFm.Username
    End Function

    Private Function Setting_GetWebProxy_Managed() As String
        ' Gives Nothing when no proxy is in use. Otherwise the result is the address, a null
        ' character, and then either one more null when there are no credentials, or user name,
        ' null, password.
        If Not Net.ConnectionManager.UseProxy OrElse Net.ConnectionManager.Proxy Is Nothing Then Return Nothing
        Dim credentials As NetworkCredential = DirectCast(Net.ConnectionManager.Proxy.Credentials, NetworkCredential)
        Return Net.ConnectionManager.Proxy.Address.ToString & ChrW(0) & If(credentials Is Nothing, ChrW(0), credentials.UserName & ChrW(0) & credentials.Password)
    End Function

    ''' <summary>
    ''' Known ids set value and return True, unknown ids return False. Custom web link ids come in
    ''' two ranges that map onto the same 0-based slots.
    ''' </summary>
    Private Function Setting_GetValue(ByVal settingId As Integer, ByRef value As Object) As Boolean
        Select Case settingId
            Case 1
                value = Settings.PanelConfiguration.NowPlayingPanel.IncludeFlickrArtistPictures
            Case 2
                value = Settings.TaggingSettings.PreserveTimestamp
            Case 3
                value = Settings.EnvironmentConfiguration.Internet.LastDownloadMoveToDirectory.ToString()
            Case 4
                value = Settings.TaggingSettings.AutoTag.ArtistGenresOnly
            Case 5
                value = MediaFileComparer.IgnoreNamePrefixes
            Case 6
                value = MediaFileComparer.IgnoreNameChars
            Case 7
                value = Settings.PlayerSettings.PlayCountRules.PlayPercent
            Case 8
                value = Settings.PlayerSettings.PlayCountRules.PlaySecs
            Case 9
                value = Settings.PlayerSettings.PlayCountRules.SkipPercent
            Case 10
                value = Settings.PlayerSettings.PlayCountRules.SkipSecs
            Case 11 To 16, 29 To 32
                ' Ids 11 to 16 map to slots 0 to 5 and ids 29 to 32 to slots 6 to 9 (29 − 23 = 6).
                ' An empty name still sets value but returns False.
                value = Settings.EnvironmentConfiguration.Internet.CustomWebLinkName(settingId - If(settingId < 29, 11, 23))
                Return Not String.IsNullOrEmpty(DirectCast(value, String))
            Case 17 To 22, 33 To 36
                ' Ids 17 to 22 map to slots 0 to 5 and ids 33 to 36 to slots 6 to 9 (33 − 27 = 6);
                ' an empty link returns False.
                value = Settings.EnvironmentConfiguration.Internet.CustomWebLink(settingId - If(settingId < 33, 17, 27))
                Return Not String.IsNullOrEmpty(DirectCast(value, String))
            Case 23 To 28, 37 To 40
                ' Ids 23 to 28 and 37 to 40 use slots 0 to 5 and 6 to 9 (37 − 31 = 6), with the
                ' link filled in from the playing track. They give False when nothing is playing.
                Dim playingFile As Media.MediaFile = Media.Player.CurrentMedia
                If playingFile Is Nothing Then Return False
                ' Tags go to a fresh file so the search artist can replace Artist without changing
                ' the playing file itself.
                Dim linkFile As New Media.MediaFile()
                playingFile.CopyTagsTo(linkFile)
                linkFile(TagCode.Artist) = playingFile.GetSearchArtist
                value = Media.NamingConvention.GetFormatedValue(Settings.EnvironmentConfiguration.Internet.CustomWebLink(settingId - If(settingId < 37, 23, 31)), linkFile, NamingFieldFormat.FormatEscapeData)
            Case Else
                Return False
        End Select
        Return True

    End Function

    Private Function Setting_GetFileConvertCommandLine(ByVal codec As Integer, ByVal encodeQuality As Integer) As String
        Dim profile As FileSupportProfile = Nothing
        ' A profile from the conversion settings takes priority; only when none is stored is the
        ' default from File.GetProfile used. A missing or disabled profile gives Nothing.
        If Not Settings.FileConversionSettings.TryGetValue(CType(codec, FileCodec), profile) Then profile = File.GetProfile(CType(codec, FileCodec))
        If Not profile Is Nothing AndAlso profile.Enabled Then
            Dim exePath As String = profile.EncoderExePath
            ' A relative encoder path is resolved under the Codec folder of the startup path. The
            ' result is the quoted exe path, a space, then the encoding parameters for the quality
            ' category.
            If Not Win32.NativeIO.Path.IsPathRooted(exePath) Then exePath = Settings.EnvironmentSettings.StartupPath & "\Codec\" & exePath
            Return ControlChars.Quote & exePath & ControlChars.Quote & " " & profile.GetEncodingProfile(CType(encodeQuality, FileEncodingCategory)).EncodingParameters
        Else
            Return Nothing
        End If
    End Function
#End Region

#Region "Library_ Callbacks"
    Private Function GetFile(fileUrl As Url) As MediaFile
        Dim mediaFile As MediaFile = FileManager.GetFile(fileUrl)
        ' Web URLs not yet in the web history get the fetched file added to its cache; other
        ' schemes are returned as fetched.
        If fileUrl.Scheme = UrlScheme.Web AndAlso Not FileManager.WebHistory.IsCached(fileUrl) Then
            FileManager.WebHistory.UpdateCache(mediaFile)
        End If
        Return mediaFile
    End Function

    Private Function Library_GetFileTag_Unmanaged(ByVal fileUrl As String, ByVal [field] As Integer) As IntPtr
        Return Marshal.StringToHGlobalUni(Library_GetFileTag_Managed(fileUrl, [field]))
    End Function

    Private Function Library_GetFileTag_Managed(ByVal fileUrl As String, ByVal [field] As Integer) As String
        If String.IsNullOrEmpty(fileUrl) Then Return Nothing
        Dim mediaFile As MediaFile
        ' Cue track URLs end in "#idx#". Example: for "x.cue#3#" (length 8), the search back from
        ' index 6 finds '#' at 5. The one character at 6 parses to 3, and "x.cue" is the base URL.
        ' A non-numeric index leaves idx at 0.
        If Not fileUrl.EndsWith("#") Then
            mediaFile = GetFile(CType(GetParsedUrlString(fileUrl), Url))
        Else 'cue track url has #idx# suffix
            Dim p As Integer = fileUrl.LastIndexOf("#"c, fileUrl.Length - 2)
            Dim idx As Integer
            Integer.TryParse(fileUrl.Substring(p + 1, fileUrl.Length - p - 2), idx)
            mediaFile = CueSheetManager.GetFile(GetFile(CType(fileUrl.Substring(0, p), Url)), idx)
        End If
        Return File_GetTag(mediaFile, [field])
    End Function

    Private Function Library_GetFileTags_Managed(ByVal fileUrl As String, ByVal fields() As Integer, ByRef results As String()) As Boolean
        If String.IsNullOrEmpty(fileUrl) Then Return False
        Dim mediaFile As MediaFile
        If Not fileUrl.EndsWith("#") Then
            mediaFile = GetFile(CType(GetParsedUrlString(fileUrl), Url))
        Else 'cue track url has #idx# suffix
            Dim p As Integer = fileUrl.LastIndexOf("#"c, fileUrl.Length - 2)
            Dim idx As Integer
            Integer.TryParse(fileUrl.Substring(p + 1, fileUrl.Length - p - 2), idx)
            ' Unlike Library_GetFileTag_Managed, the cue base is read with FileManager.GetFile
            ' directly, so the web cache is not updated. The track is then cloned and given the
            ' full suffixed URL, which leaves the shared track untouched and makes field 40's
            ' embedded case return the cue URL.
            mediaFile = CueSheetManager.GetFile(FileManager.GetFile(CType(fileUrl.Substring(0, p), Url)), idx).Clone
            mediaFile.Url = CType(fileUrl, Url)
        End If
        ' One result per requested field, in the same order; an empty fields array gives an empty
        ' results array.
        ReDim results(fields.Length - 1)
        For i As Integer = 0 To fields.Length - 1
            results(i) = File_GetTag(mediaFile, fields(i))
        Next
        Return True
    End Function

    Private Function File_GetTag(ByVal mediaFile As MediaFile, ByVal [field] As Integer) As String
        ' Zero or a negative number selects a file property by its negated value, for example -14
        ' for play count and -9 for sample rate. Zero and any negative number without a case give
        ' Nothing, as does anything above 181.
        If [field] <= 0 Then
            Select Case -[field]
                Case 14
                    Return mediaFile.PlayCount.ToString()
                Case 13
                    ' An unset date gives "0"; a set one gives local-time ticks. Date modified
                    ' below gives ticks without that conversion.
                    If mediaFile.DateLastPlayed = Nothing Then Return "0"
                    Return mediaFile.DateLastPlayed.ToLocalTime().Ticks.ToString()
                Case 7
                    Return mediaFile.FileSize.ToString()
                Case 16
                    ' 1 ms is 10,000 ticks, so a 2,500 ms track gives 25,000,000.
                    Return (mediaFile.DurationAdjusted.MilliSeconds * 10000L).ToString()
                Case 11
                    Return mediaFile.DateModified.Ticks.ToString()
                Case 12
                    If mediaFile.DateAdded = Nothing Then Return "0"
                    Return mediaFile.DateAdded.ToLocalTime().Ticks.ToString()
                Case 10
                    Return mediaFile.Bitrate.Value.ToString()
                Case 8
                    Return mediaFile.ChannelCount.ToString()
                Case 9
                    Return mediaFile.SampleRate.ToString()
                Case 94
                    Dim g As GainInformation = mediaFile.GetReplayGainValues(GainType.Track)
                    ' Empty gain information gives an empty string; otherwise the dB adjustment is
                    ' returned as a linear factor.
                    Return If(g.IsEmpty, "", WaveForm.DecibelToAmplication(g.AdjustmentDb).ToString())
                Case 95
                    Dim g As GainInformation = mediaFile.GetReplayGainValues(GainType.Album)
                    Return If(g.IsEmpty, "", WaveForm.DecibelToAmplication(g.AdjustmentDb).ToString())
                Case 32
                    Return ArtistManager.Biography.RetrieveText(mediaFile.GetSearchArtist(), False)
                Case Else
                    Return Nothing
            End Select
        ElseIf [field] > 181 Then
            Return Nothing
        Else
            Select Case [field]
                Case 39
                    ' Gives the title alone when artist and album artist match ignoring case,
                    ' otherwise "Artist - Title".
                    If String.Compare(mediaFile(TagCode.Artist), mediaFile(TagCode.AlbumArtist), StringComparison.OrdinalIgnoreCase) = 0 Then
                        Return mediaFile(TagCode.Title)
                    End If
                    Return mediaFile(TagCode.Artist) & " - " & mediaFile(TagCode.Title)
                Case 59
                    Return StringHelper.GetCombinedValue(mediaFile.GetTagValues(TagCode.Composer), True)
                Case 19
                    Return mediaFile.GetSearchArtist()
                Case 20
                    Dim collectionTitle As String = SoundtrackPictureManager.GetMovieTitle(mediaFile)
                    ' Prefers the soundtrack movie title and falls back to the album tag when none
                    ' is found.
                    Return If(String.IsNullOrEmpty(collectionTitle), mediaFile(TagCode.Album), collectionTitle)
                Case 21
                    Return mediaFile.Status.ToString()
                Case 40
                    ' Only the first artwork entry counts. Embedded art gives the file's own URL
                    ' and a linked picture gives its URL. With neither, folder.jpg in the file's
                    ' folder is given only when the folder thumb location flag is set, and Nothing
                    ' otherwise.
                    If mediaFile.Artwork.Count = 0 Then Return Nothing
                    If mediaFile.Artwork(0).EmbedInFile Then Return mediaFile.Url.ToString()
                    If mediaFile.Artwork(0).LinkedFileUrl.IsEmpty Then
                        If (mediaFile.Artwork(0).Locations And PictureLocations.FolderThumb) = PictureLocations.None Then Return Nothing
                        Return FileLocation.BuildUrl(mediaFile.Url.FolderPath, "folder.jpg")
                    End If
                    Return mediaFile.Artwork(0).LinkedFileUrl.ToString()
                Case Else
                    Return mediaFile(CType([field], TagCode))
            End Select
        End If

    End Function

#End Region ' Library_ Callbacks

End Class
