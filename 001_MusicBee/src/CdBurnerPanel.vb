' Runs the disc-burning panel: the user collects media files in a virtual list, chooses audio-CD
' or data-disc mode and options, and the panel burns the files across one or more discs. Adding,
' reordering, checking or renaming files restarts background threads that estimate sizes, split
' items into discs and build target paths. Those threads hand their results back through
' MusicBeeApplication.Invoke. Mode and option state lives in the shared BurnParameters fields,
' which both the UI handlers and the worker threads read. The action button confirms a usable
' disc, saves settings and queues ExecuteBurn on a task thread. ExecuteBurn converts or decodes
' files, fills each disc up to capacity, prompts for the next disc and finally reports through
' OnBurnCompleted.
Imports MusicBee.Media
Imports MusicBeeBurner
Imports MusicBeeBurner.DiscBurner
Imports MusicBee.Controls

Partial Class CdBurnerPanel
    
    ''' <summary>
    ''' Shared (static) state rather than per-instance, so every panel and every worker thread reads
    ''' the same mode and options. The checkbox handlers write Mp3Cd, PlaylistFolders, SaveArtwork
    ''' and IsAudioCd as soon as they change; the remaining fields are filled only just before a
    ''' burn starts.
    ''' </summary>
    Private Class BurnParameters
        
        Public Shared VolumeLabel As String
        Public Shared WriteSpeed As DiscWriteSpeed
        Public Shared Gap As Integer
        Public Shared LevelVolume As Boolean
        Public Shared LevelVolumeType As GainType
        Public Shared EjectMedia As Boolean
        Public Shared Mp3Cd As Boolean
        Public Shared PlaylistFolders As Boolean
        Public Shared SaveArtwork As Boolean
        ''' <summary>
        ''' Starts as True, so size estimates made before the mode radio buttons fire are worked out
        ''' as audio.
        ''' </summary>
        Public Shared IsAudioCd As Boolean = True
        
    End Class
    
    ''' <summary>
    ''' One entry in the burn list. It wraps a source file with the values the background passes
    ''' compute for it: disc and track numbers from CalculateFileSummary, estimated sizes, and the
    ''' target path and validity flags from ExecuteAssessFileNaming.
    ''' </summary>
    Private Class BurnInfo
        
        Public File As MediaFile
        Public SourcePlaylist As PlaylistInfo               ' files added straight from playlists are placed in subfolder of playlist name when options are selected
        Public Mp3TempUrl As Url                           ' only used when converting non-mp3 files to mp3
        ''' <summary>
        ''' DiscNo and TrackNo are 1-based and written by CalculateFileSummary. A DiscNo of 0 means
        ''' no summary has covered this item yet, and the disc column shows it blank.
        ''' </summary>
        Public DiscNo As Byte
        Public TrackNo As Short
        ''' <summary>
        ''' Estimated PCM byte count at 176400 bytes per second of play time, set by
        ''' ExecuteEstimatePlaybackSize; every size figure in audio mode comes from it.
        ''' </summary>
        Public WaveFileLength As Integer
        ''' <summary>
        ''' 0 means not measured yet, -1 means measured with no usable artwork (see GetArtworkSize),
        ''' and anything else is the picture's byte length. ExecuteCalculateArtworkSize fills only
        ''' entries still at 0.
        ''' </summary>
        Public ArtworkFileLength As Integer
        ''' <summary>
        ''' Path on the data disc, rooted at a backslash. It is also the key for duplicate detection
        ''' and for grouping artwork by folder.
        ''' </summary>
        Public TargetUrl As Url
        Public OverrideUrl As Url                           ' user may specify a different name and this is stored here
        ''' <summary>
        ''' Bit set of FlagBits; a new item starts with only Checked set.
        ''' </summary>
        Private flags As Byte
        
        Public Sub New(ByVal sourceFile As MediaFile, ByVal sourcePlaylist As PlaylistInfo)
            Me.File = sourceFile
            Me.SourcePlaylist = sourcePlaylist
            Me.flags = FlagBits.Checked
        End Sub
        
        ''' <summary>
        ''' Raw byte count: the estimated wave length in audio mode, otherwise the source file's
        ''' size on disk.
        ''' </summary>
        Public ReadOnly Property FileSize As Long
            Get
                If CdBurnerPanel.BurnParameters.IsAudioCd Then Return WaveFileLength Else Return File.FileSizeInBytes
            End Get
        End Property
        
        ''' <summary>
        ''' Size rounded to whole 2048-byte blocks by adding one block after integer division. Audio
        ''' mode first divides the wave length into 2352-byte frames: a 10-second track estimated at
        ''' 1,764,000 bytes gives 750 frames, so (750 + 1) * 2048 = 1,538,048. Data mode uses the
        ''' file size. A lossless file being converted to MP3 instead uses its size divided by
        ''' 12288, which comes to about a sixth of it once multiplied back by 2048.
        ''' </summary>
        Public ReadOnly Property FileSizeOnDisc As Long
            Get
                If CdBurnerPanel.BurnParameters.IsAudioCd Then
                    Return ((WaveFileLength \ 2352) + 1) * 2048
                ElseIf CdBurnerPanel.BurnParameters.Mp3Cd AndAlso Media.File.IsLosslessCodec(Media.File.GetCodec(Me.File)) Then
                    ' an estimate only given that mp3 data will be reduced, very difficult to calculate average size
                    Return ((File.FileSizeInBytes \ (512 * 24)) + 1) * 2048
                Else
                    ' For example, 5000 bytes gives (2 + 1) * 2048 = 6144.
                    Return ((File.FileSizeInBytes \ 2048) + 1) * 2048
                End If
            End Get
        End Property
        
        ''' <summary>
        ''' Artwork uses the same block rounding. The -1 (no artwork) and 0 (unknown) markers both
        ''' count as zero bytes.
        ''' </summary>
        Public ReadOnly Property ArtworkSizeOnDisc As Integer
            Get
                If ArtworkFileLength > 0 Then Return ((ArtworkFileLength \ 2048) + 1) * 2048
                Return 0
            End Get
        End Property
        
        ''' <summary>
        ''' Checked, Duplicate and TooLong each set or clear one bit of flags without touching the
        ''' others. The CByte conversions keep the result within the Byte field.
        ''' </summary>
        Public Property Checked As Boolean
            Get
                Return (flags And FlagBits.Checked) = FlagBits.Checked
            End Get
            Set
                If Value Then Me.flags = CByte(Me.flags Or FlagBits.Checked) Else Me.flags = CByte(Me.flags And (Not FlagBits.Checked))
            End Set
        End Property
        
        Public Property Duplicate As Boolean
            Get
                Return (flags And FlagBits.Duplicate) = FlagBits.Duplicate
            End Get
            Set
                If Value Then Me.flags = CByte(Me.flags Or FlagBits.Duplicate) Else Me.flags = CByte(Me.flags And (Not FlagBits.Duplicate))
            End Set
        End Property
        
        Public Property TooLong As Boolean
            Get
                Return (flags And FlagBits.TooLong) = FlagBits.TooLong
            End Get
            Set
                If Value Then Me.flags = CByte(Me.flags Or FlagBits.TooLong) Else Me.flags = CByte(Me.flags And (Not FlagBits.TooLong))
            End Set
        End Property
        
        ''' <summary>
        ''' Compares the whole byte, so an item qualifies only when Checked is set and both
        ''' Duplicate and TooLong are clear.
        ''' </summary>
        Public ReadOnly Property ValidForBurn As Boolean
            Get
                ' check that it's also checked and no duplicate filename issues
                Return Me.flags = FlagBits.Checked
            End Get
        End Property
        
        ''' <summary>
        ''' Each value is a distinct power of two, so the values combine freely in the flags byte.
        ''' </summary>
        <Flags()>
        Private Enum FlagBits As Byte
            Checked = 1
            Duplicate = 2
            TooLong = 4
        End Enum
        
    End Class
    
    ''' <summary>
    ''' True while ExecuteBurn runs; it is cleared in ExecuteBurn's Finally, in OnBurnCompleted and
    ''' in Abort. While it is set, media-change events are ignored and disc prompts ask for the next
    ''' disc.
    ''' </summary>
    Public IsActive As Boolean = False
    Private ReadOnly parentDialog As CdBurnerDialog
    ''' <summary>
    ''' The order of this list is the burn order, and it matches the virtual list's rows index for
    ''' index. CalculateFileSummary locks the list while walking it.
    ''' </summary>
    Private ReadOnly burnList As New List(Of CdBurnerPanel.BurnInfo)
    Private fileNaming() As NamingRule
    Private namingTemplate As FileNamingConvention
    ''' <summary>
    ''' Set by ExecuteAssessFileNaming when any checked item is a duplicate or too long; it drives
    ''' the duplicates warning label.
    ''' </summary>
    Private anyNotValidForBurn As Boolean = False
    Private sizeEstimatorThread As Threading.Thread = Nothing
    Private artworkThread As Threading.Thread = Nothing
    ''' <summary>
    ''' totalSize, totalDuration and totalDiscs are rebuilt by CalculateFileSummary over checked
    ''' items only and shown by SetFileSummary. totalDiscs also decides whether progress messages
    ''' include a disc number.
    ''' </summary>
    Private totalSize As Long = 0
    Private totalDuration As Duration = Duration.Zero
    Private totalDiscs As Integer = 0
    Private currentRecorder As DiscRecorder = Nothing
    Private currentMedia As DiscMediaInfo = Nothing
    Private assessmentThread As Threading.Thread = Nothing
    Private burnException As Exception
    ''' <summary>
    ''' 1-based number of the disc being written; ExecuteBurn advances it each time it moves on to a
    ''' new disc.
    ''' </summary>
    Private burnDiscNo As Integer
    ''' <summary>
    ''' Byte capacity of the chosen audio CD size, set by capacity_SelectedIndexChanged. Data discs
    ''' use the media's own TotalSpace instead.
    ''' </summary>
    Private audioCdCapacity As Long
    ''' <summary>
    ''' Set when the user cancels, either through the task's abort handler or by cancelling the
    ''' next-disc prompt. ExecuteBurn, OnBurnProgress and OnBurnCompleted all check it.
    ''' </summary>
    Private cancelButtonClicked As Boolean = False
    Private isMinimised As Boolean = False                              ' when true, status text is not shown in the panel
    Private task As TaskManager.TaskThread = Nothing
    Private ReadOnly selectColumn As New ListView.ColumnHeader
    Private ReadOnly indexColumn As New ListView.ColumnHeader
    Private ReadOnly pathColumn As New ListView.ColumnHeader
    Private ReadOnly artistAndTitleColumn As New ListView.ColumnHeader
    Private ReadOnly sizeColumn As New ListView.ColumnHeader
    Private ReadOnly durationColumn As New ListView.ColumnHeader
    Private statusMessage As String
    ''' <summary>
    ''' Signalled by ExecuteEraseDisc when erasing ends, whether it succeeded or failed. This lets
    ''' the burn thread prepare files while the erase runs and then wait for it.
    ''' </summary>
    Private eraseCompleted As Threading.ManualResetEvent
    Private eraseException As Exception
    
    ''' <summary>
    ''' Builds the columns and layout, fills the recorder list, wires handlers and then loads saved
    ''' settings. The wiring order matters: handlers attached before the settings are loaded fire
    ''' while the fields are populated. That is how BurnParameters, the audio capacity and the
    ''' current media get their first values.
    ''' </summary>
    Public Sub New(ByVal parent As CdBurnerDialog)
        MyBase.New
        Me.parentDialog = parent
        Me.SuspendLayout()
        Me.InitializeComponent()
        Me.selectColumn.Text = ""
        Me.selectColumn.Width = 20
        Me.selectColumn.MaximumWidth = 20
        Me.selectColumn.MinimumWidth = 20
        Me.indexColumn.Tag = "indexColumn"
        Me.indexColumn.Text = "disc"
        Me.indexColumn.TextAlign = HorizontalAlignment.Center
        Me.indexColumn.Width = 40
        Me.pathColumn.Tag = "pathColumn"
        Me.pathColumn.Text = "path"
        Me.pathColumn.Width = 270
        Me.artistAndTitleColumn.Tag = "artistColumn"
        Me.artistAndTitleColumn.Text = "artist - title"
        Me.artistAndTitleColumn.Width = 217
        Me.sizeColumn.Tag = "sizeColumn"
        Me.sizeColumn.Text = "size"
        Me.sizeColumn.Width = 63
        Me.durationColumn.Tag = "durationColumn"
        Me.durationColumn.Text = "time"
        Me.durationColumn.Width = 63
        Me.fileList.Columns = New ListView.ColumnHeader() {Me.selectColumn, Me.indexColumn, Me.pathColumn, Me.artistAndTitleColumn, Me.sizeColumn, Me.durationColumn}
        Localisation.SetTranslatedValues("Burn", Me.Controls)
        ' colors
        Me.infoDiscsRequired.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        Me.dragDropLabel.Colors = Settings.CurrentTheme.Colors.FileListContent
        Me.discStatusLabel.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        Me.infoPlayTime.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        Me.infoFileSize.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        Me.duplicatesWarningLabel.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        Me.mp3FileEstimatesLabel.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        ' view mode
        Me.fileList.SetRetrieveHandlers(AddressOf Me.fileList_GetSubItemText, AddressOf Me.fileList_GetItemChecked, AddressOf Me.fileList_SetItemChecked)
        Me.fileNamingTemplate.IncludeTags = NamingTemplateFlags.FileNamingTags
        ' layout
        Me.ScaleToFont()
        ' The three summary labels line up by moving them left of infoFileSize by the widest
        ' label's width plus a 10-pixel margin.
        Dim labelWidth As Integer = MusicBee.Controls.Form.GetWidth(New Win32Control() {Me.fileSizeLabel, Me.discsRequiredLabel, Me.playTimeLabel})
        Me.fileSizeLabel.Left = (Me.infoFileSize.Left - labelWidth) - 10
        Me.discsRequiredLabel.Left = Me.fileSizeLabel.Left
        Me.playTimeLabel.Left = Me.fileSizeLabel.Left
        MusicBee.Controls.Form.FitToPrompts(New Win32Control() {Me.burnModeAudio}, New Win32Control() {Me.capacity})
        Me.capacity.AddItems(New String() {"650MB", "700MB", "750MB"})
        ' Attached before the saved index is applied, so audioCdCapacity gets set. The setting is
        ' stored one lower than the list index: a stored 0 selects the second entry (700MB) and -1
        ' selects the first.
        AddHandler Me.capacity.SelectedIndexChanged, AddressOf Me.capacity_SelectedIndexChanged
        Me.capacity.SelectedIndex = Settings.BurnSettings.AudioCdCapacity + 1
        Me.trackGap.AddItems(New String() {Localisation.GetTranslation("Burn.msg.2sec", "2 seconds"), Localisation.GetTranslation("Tag.msg.None", "None")})
        MusicBee.Controls.Form.FitToPrompts(New Win32Control() {Me.filenamingLabel}, New Win32Control() {Me.fileNamingTemplate})
        Me.mp3FileEstimatesLabel.Left = Me.fileNamingTemplate.Left
        Me.moveUpButton.Image = ImageGallery.MoveUpDownNull
        Me.moveUpButton.ToolTipText = Localisation.GetTranslation("aNum.msg.Rf-safftlb", "Re-order files - select a file from the list below and click up or down to move it")
        Me.moveDownButton.Image = ImageGallery.MoveUpDownNull
        Me.moveDownButton.ToolTipText = Me.moveUpButton.ToolTipText
        Me.selectColumn.MinimumWidth = 20
        Me.selectColumn.MaximumWidth = 20
        Me.fileList.FitColumns()
        Me.fileList.FitHeight(10, Me.ejectDisc)
        Me.fileList.AutoFit = True
        Me.duplicatesWarningLabel.Font = Fonts.Bold
        ' Centres the warning label across the panel width.
        Me.duplicatesWarningLabel.Left = (Me.Width - Me.duplicatesWarningLabel.Width) \ 2
        Me.discStatusLabel.Left = Me.autoMinimise.Right + 10
        Me.discStatusLabel.Width = (Me.actionButton.Left - Me.discStatusLabel.Left) - 20
        Me.discStatusLabel.Colors.Default = Settings.CurrentTheme.Colors.Controls.InputControl.Modified
        Me.discStatusLabel.Colors.Default.BackColor = Settings.CurrentTheme.Colors.InputPanel.[Default].BackColor
        Me.discStatusLabel.Font = Fonts.Bold
        Me.closeButton.Text = Localisation.CloseValue
        Me.ActiveControl = Me.burnModeAudio
        Me.ResumeLayout()
        ' control event handlers
        AddHandler Me.driveSelector.SelectedIndexChanged, AddressOf Me.driveSelector_SelectedIndexChanged
        ' populate disc recorder dropdown
        For Each recorder As DiscRecorder In GetDiscRecorders()
            Me.driveSelector.AddItem(recorder)
        Next
        ' Selecting the first recorder raises driveSelector_SelectedIndexChanged, which reads that
        ' recorder's media and fills the speed list.
        If (Me.driveSelector.ItemCount > 0) Then
            Me.driveSelector.SelectedIndex = 0
            Me.driveSelector.MaxDropDownItems = Me.driveSelector.ItemCount
        End If
        ' control events
        AddHandler Me.burnModeAudio.CheckedChanged, AddressOf Me.burnMode_CheckedChanged
        AddHandler Me.burnModeData.CheckedChanged, AddressOf Me.burnMode_CheckedChanged
        AddHandler Me.levelVolumeCheck.CheckedChanged, AddressOf Me.levelVolumeCheck_CheckedChanged
        AddHandler Me.convertMp3Check.CheckedChanged, AddressOf Me.convertMp3Check_CheckedChanged
        AddHandler Me.createPlaylistFoldersCheck.CheckedChanged, AddressOf Me.createPlaylistFoldersCheck_CheckedChanged
        AddHandler Me.saveArtwork.CheckedChanged, AddressOf Me.saveArtwork_CheckedChanged
        AddHandler Me.moveUpButton.Paint, AddressOf Me.moveUpButton_Paint
        AddHandler Me.moveUpButton.Click, AddressOf Me.moveUpButton_Click
        AddHandler Me.moveDownButton.Paint, AddressOf Me.moveDownButton_Paint
        AddHandler Me.moveDownButton.Click, AddressOf Me.moveDownButton_Click
        AddHandler Me.fileList.DrawItem, AddressOf Me.fileList_DrawItem
        AddHandler Me.fileList.SelectedIndexChanged, AddressOf Me.fileList_SelectedIndexChanged
        AddHandler Me.fileList.ItemCheck, AddressOf Me.fileList_ItemCheck
        AddHandler Me.fileList.BeforeEdit, AddressOf Me.fileList_BeforeEdit
        AddHandler Me.fileList.AfterEdit, AddressOf Me.fileList_AfterEdit
        AddHandler Me.fileList.DragStarting, AddressOf Me.fileList_DragStarting
        AddHandler Me.fileList.QueryDragOver, AddressOf Me.fileList_QueryDragOver
        AddHandler Me.fileList.DragEnter, AddressOf Me.fileList_DragEnter
        AddHandler Me.fileList.DragOver, AddressOf Me.fileList_DragOver
        AddHandler Me.fileList.DragDrop, AddressOf Me.fileList_DragDrop
        AddHandler Me.closeButton.Click, AddressOf Me.closeButton_Click
        AddHandler Me.actionButton.Click, AddressOf Me.actionButton_Click
        AddHandler StorageManager.CdMediaStatusChange, AddressOf Me.StorageManager_CdMediaStatusChange
        ' populate fields
        Me.burnModeAudio.Checked = Not Settings.BurnSettings.DataDisc
        Me.trackGap.SelectedIndex = If(Settings.BurnSettings.NoGap, 1, 0)
        Me.levelVolumeCheck.Checked = Settings.BurnSettings.LevelVolume
        Me.levelVolumeByTrack.Checked = (Settings.BurnSettings.LevelMode = GainType.Track)
        Me.levelVolumeByAlbum.Checked = (Settings.BurnSettings.LevelMode = GainType.Album)
        Me.burnModeData.Checked = Settings.BurnSettings.DataDisc
        Me.convertMp3Check.Checked = Settings.BurnSettings.Mp3Cd
        Me.fileNamingTemplate.Text = Settings.BurnSettings.FileNameTemplate.ToString
        ' Attached only after the saved template text is in place, so loading the text does not
        ' start a naming assessment.
        AddHandler Me.fileNamingTemplate.TextChanged, AddressOf Me.fileNamingTemplate_TextChanged
        Me.createPlaylistFoldersCheck.Checked = Settings.BurnSettings.PlaylistSubFolders
        Me.saveArtwork.Checked = Settings.BurnSettings.SaveArtwork
        Me.ejectDisc.Left = (Me.onCompletionLabel.Right + 10)
        Me.playSound.Left = (Me.ejectDisc.Right + 10)
        Me.deleteSourceFiles.Left = (Me.playSound.Right + 10)
        Me.ejectDisc.Checked = Settings.BurnSettings.EjectDisc
        Me.playSound.Checked = Settings.BurnSettings.PlaySound
        Me.autoMinimise.Checked = Settings.GuiSettings.AutoMinimiseDialogWindow
        
    End Sub
    
    ''' <summary>
    ''' Stops every background estimator that is still alive, plus the running burn task through its
    ''' dialog-based abort. Each reference is cleared so later checks see no thread, and the panel
    ''' is marked inactive.
    ''' </summary>
    Private Sub Abort()
        
        If ((Not Me.artworkThread Is Nothing)  _
                    AndAlso Me.artworkThread.IsAlive) Then
            Me.artworkThread.Abort
            Me.artworkThread = Nothing
        End If
        
        If ((Not Me.sizeEstimatorThread Is Nothing)  _
                    AndAlso Me.sizeEstimatorThread.IsAlive) Then
            Me.sizeEstimatorThread.Abort
            Me.sizeEstimatorThread = Nothing
        End If
        
        If ((Not Me.assessmentThread Is Nothing)  _
                    AndAlso Me.assessmentThread.IsAlive) Then
            Me.assessmentThread.Abort
            Me.assessmentThread = Nothing
        End If
        
        If (Not Me.task Is Nothing) Then
            Me.task.AbortWithDialog
            Me.task = Nothing
        End If
        
        Me.IsActive = False
    End Sub
    
    ''' <summary>
    ''' Runs after construction. With an empty recorder list there is nothing to burn to, so the
    ''' user is told and the panel closes with Cancel.
    ''' </summary>
    Public Sub CompleteInitialisation()
        If (Me.driveSelector.ItemCount = 0) Then
            ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Burn.msg.Ndbdet", "No disc burners detected"))
            Me.OnPanelClosing(DialogResult.Cancel)
        End If
    End Sub
    
    ''' <summary>
    ''' Inserts new entries at the given row in both the burn list and the virtual list view, then
    ''' re-estimates sizes on a fresh background thread. Only the new items are estimated, unless an
    ''' older estimator was still running. The naming template is refreshed before the thread starts
    ''' because ExecuteEstimatePlaybackSize builds target paths in data mode.
    ''' </summary>
    Private Sub AddFiles(ByVal row As Integer, ByVal files As List(Of MediaFile), ByVal sourcePlaylist As PlaylistInfo)
        
        Dim items As New List(Of BurnInfo)
        
        For i As Integer = 0 To (files.Count - 1)
            items.Add(New BurnInfo(files.Item(i), sourcePlaylist))
        Next
        
        Me.burnList.InsertRange(row, items)
        Me.actionButton.Enabled = True
        ' The list view holds only a count and fetches row text through fileList_GetSubItemText,
        ' so the burn list must be updated first.
        Me.fileList.AddItems(files.Count)
        
        If ((Not Me.sizeEstimatorThread Is Nothing)  _
                    AndAlso Me.sizeEstimatorThread.IsAlive) Then
            Me.sizeEstimatorThread.Abort
            ' the aborted estimate may not have finished its own items, so estimate the whole list
            items = New List(Of BurnInfo)(Me.burnList)
        End If
        
        Me.SetNamingTemplate
        
        ' start another calculation thread
        Me.sizeEstimatorThread = New Threading.Thread(AddressOf Me.ExecuteEstimatePlaybackSize)
        Me.sizeEstimatorThread.IsBackground = True
        Me.sizeEstimatorThread.Start(items)
    End Sub
    
    ''' <summary>
    ''' Runs on a background thread. In data mode the summary and target paths do not depend on wave
    ''' lengths, so they are produced and shown before the slower per-file loop. In audio mode the
    ''' summary waits for the loop because sizes come from WaveFileLength. Any exception, including
    ''' the abort used to restart the pass, ends it silently.
    ''' </summary>
    Private Sub ExecuteEstimatePlaybackSize(ByVal parameters As Object)
        
        Dim items As List(Of CdBurnerPanel.BurnInfo) = CType(parameters, List(Of CdBurnerPanel.BurnInfo))
        
        Try
            
            If Not CdBurnerPanel.BurnParameters.IsAudioCd Then  ' calculate quick estimates for non-audio first
                Me.CalculateFileSummary
                ' False keeps this pass away from the list view and warning label; it only
                ' refreshes flags and paths. CalculateFileSummary runs first because naming
                ' restarts track numbers whenever DiscNo changes.
                Me.ExecuteAssessFileNaming(False)
                MusicBeeApplication.Invoke(New MethodInvoker(AddressOf Me.EstimatePlaybackSizeCompleted))
            End If
            
            For i As Integer = 0 To (items.Count - 1)
                
                ' 176400 bytes per second is the CD audio rate (44100 samples, 2 channels, 2 bytes
                ' each). Three minutes (180000 ms) gives 176400 * 180000 \ 1000 = 31,752,000
                ' bytes.
                Dim sourceFile As MediaFile = items(i).File
                ' calculating the exact size of a wave file is quite resource intensive - estimate only
                items.Item(i).WaveFileLength = CInt((176400L * sourceFile.DurationAdjusted.MilliSeconds) \ 1000L)
                ' source file has to be read to know its size
                If CdBurnerPanel.BurnParameters.SaveArtwork Then items(i).ArtworkFileLength = Me.GetArtworkSize(sourceFile)
            Next
            
            If CdBurnerPanel.BurnParameters.IsAudioCd Then
                Me.CalculateFileSummary
                MusicBeeApplication.Invoke(New MethodInvoker(AddressOf Me.EstimatePlaybackSizeCompleted))
            End If
            
        Catch
        End Try
    End Sub
    
    ''' <summary>
    ''' Reads the primary picture only when the file lists artwork. No picture data, or any failure,
    ''' gives -1, so ExecuteCalculateArtworkSize does not retry the file and ArtworkSizeOnDisc
    ''' counts it as zero.
    ''' </summary>
    Private Function GetArtworkSize(ByVal sourceFile As MediaFile) As Integer
        
        If (sourceFile.Artwork.Count > 0) Then
            
            Try
                Dim artwork As BufferedData = sourceFile.GetPrimaryPictureData
                
                If artwork.HasValue Then
                    Return artwork.Length
                End If
                
            Catch
            End Try
        End If
        
        Return -1
    End Function
    
    ''' <summary>
    ''' Background pass started when artwork saving is switched on. It walks the list from the end,
    ''' fills sizes for entries still at 0, then recomputes the totals and shows them through
    ''' CalculateArtworkSizeCompleted.
    ''' </summary>
    Private Sub ExecuteCalculateArtworkSize()
        
        Try
            
            For i As Integer = (Me.burnList.Count - 1) To 0 Step -1
                
                If (Me.burnList.Item(i).ArtworkFileLength = 0) Then
                    Me.burnList.Item(i).ArtworkFileLength = Me.GetArtworkSize(Me.burnList.Item(i).File)
                End If
                
            Next
            
            Me.CalculateFileSummary
            MusicBeeApplication.Invoke(New MethodInvoker(AddressOf Me.CalculateArtworkSizeCompleted))
            
        Catch
        End Try
    End Sub
    
    Private Sub CalculateArtworkSizeCompleted()
        Me.SetFileSummary
    End Sub
    
    ''' <summary>
    ''' Walks checked items in list order, summing duration and on-disc size, and assigns disc and
    ''' track numbers by filling each disc until the next item would exceed capacity. Example: with
    ''' a capacity of 700 bytes and two 400-byte items, the first gets disc 1 track 1. The second
    ''' pushes usage to 800, so it starts disc 2 as track 1 with 400 used. Capacity is 0 when no
    ''' media is known, which keeps everything on disc 1. Both UI handlers and background threads
    ''' call this, hence the lock.
    ''' </summary>
    Private Sub CalculateFileSummary()
        
        Dim countedFolderLocations As HashSet(Of FolderLocation) = Nothing
        
        ' Artwork is written only on data discs, once per target folder; this set records the
        ' folders already charged.
        If (Not CdBurnerPanel.BurnParameters.IsAudioCd AndAlso CdBurnerPanel.BurnParameters.SaveArtwork) Then
            countedFolderLocations = New HashSet(Of FolderLocation)(FolderLocationComparer.OrdinalIgnoreCase)
        End If
        
        SyncLock Me.burnList
        Me.totalDuration = Duration.Zero
        Me.totalSize = 0
        
        ' Data media use the media's TotalSpace, while audio media use the chosen CD capacity.
        Dim discCapacity As Long = If(Me.currentMedia Is Nothing, 0, If(Me.currentMedia.IsDataDisc, Me.currentMedia.TotalSpace, Me.audioCdCapacity))
        Dim discUsed As Long
        Dim totalDisc As Byte = 1
        Dim trackNo As Short
        
        For i As Integer = 0 To (Me.burnList.Count - 1)
            
            Dim burnItem As CdBurnerPanel.BurnInfo = Me.burnList.Item(i)
            
            If burnItem.Checked Then
                totalDuration.MilliSeconds += burnItem.File.DurationAdjusted.MilliSeconds
                Dim fileSize As Long = burnItem.FileSizeOnDisc
                
                ' The first checked item in each folder carries that folder's artwork size, so the
                ' disc split accounts for it.
                If ((Not CdBurnerPanel.BurnParameters.IsAudioCd  _
                            AndAlso (CdBurnerPanel.BurnParameters.SaveArtwork AndAlso (Not countedFolderLocations.Contains(burnItem.TargetUrl.FolderPath))))) Then
                    fileSize += burnItem.ArtworkSizeOnDisc
                    countedFolderLocations.Add(burnItem.TargetUrl.FolderPath)
                End If
                
                totalSize = (totalSize + fileSize)
                discUsed = (discUsed + fileSize)
                
                If ((discCapacity > 0) AndAlso (discUsed > discCapacity)) Then
                    ' start next cd
                    totalDisc = CType((totalDisc + 1), Byte)
                    trackNo = 0
                    ' The overflowing item opens the new disc, so its size becomes that disc's
                    ' starting usage.
                    discUsed = fileSize
                End If
                
                burnItem.DiscNo = totalDisc
                trackNo = CType((trackNo + 1), Short)
                burnItem.TrackNo = trackNo
            End If
            
        Next
        
        Me.totalDiscs = totalDisc
        End SyncLock
    End Sub
    
    ''' <summary>
    ''' Runs through MusicBeeApplication.Invoke after an estimate. It repaints rows for the new
    ''' sizes and disc numbers before updating the totals.
    ''' </summary>
    Private Sub EstimatePlaybackSizeCompleted()
        Me.fileList.Refresh
        Me.SetFileSummary
    End Sub
    
    ''' <summary>
    ''' Ignored during a burn, when PromptForDisc and ExecuteBurn poll the media themselves. On
    ''' insertion the media is polled up to 40 times, 250 ms apart (up to 10 seconds), until it
    ''' reports ready; other events read it once. Totals are recomputed because capacity depends on
    ''' the media, and the labels are updated through MusicBeeApplication.Invoke.
    ''' </summary>
    Private Sub StorageManager_CdMediaStatusChange(ByVal e As CdMediaStatusChangeEventArgs)
        
        If Not Me.IsActive Then
            
            If (e.EventType = CdMediaStatusChangeType.CdInserted) Then
                Dim i As Integer = 1
                
                Do While (i <= 40)
                    Me.currentMedia = GetCurrentMedia(Me.currentRecorder)
                    
                    If Me.currentMedia.IsReady Then
                        Exit Do
                    End If
                    
                    Threading.Thread.Sleep(250)
                    i = (i + 1)
                Loop
                
            Else
                Me.currentMedia = GetCurrentMedia(Me.currentRecorder)
            End If
            
            Me.CalculateFileSummary
            MusicBeeApplication.Invoke(New MethodInvoker(AddressOf Me.OnNewMediaDetected))
        End If
        
    End Sub
    
    ''' <summary>
    ''' Refreshes everything that depends on the current media: volume label, status text, totals,
    ''' rows and the speed list. Index 0 of the speed list is Maximum, and the media's speeds follow
    ''' from index 1.
    ''' </summary>
    Private Sub OnNewMediaDetected()
        
        Me.discVolumeLabel.Text = Me.currentMedia.VolumeLabel
        Me.SetMediaStatus
        Me.SetFileSummary
        Me.fileList.Refresh
        With Me.burnSpeed
            .BeginUpdate
            .Clear
            .AddItem(Localisation.GetTranslation("Burn.msg.Max", "Maximum"))
            
            If (Not Me.currentMedia.WriteSpeed Is Nothing) Then
                For i As Integer = 0 To (Me.currentMedia.WriteSpeed.Length - 1)
                    .AddItem(Me.currentMedia.WriteSpeed(i))
                Next
            End If
            
            ' The saved offset counts back from the end of the list (see actionButton_Click).
            ' Example: with 4 speeds (5 items) and index 2 chosen, the saved offset is 5 - 2 = 3,
            ' and 1 + (4 - 3) = 2 restores it. An offset of 0 or one outside the range falls back
            ' to Maximum.
            If ((Settings.BurnSettings.BurnSpeedOffset > 0)  _
                        AndAlso ((Not Me.currentMedia.WriteSpeed Is Nothing)  _
                        AndAlso (Settings.BurnSettings.BurnSpeedOffset < Me.currentMedia.WriteSpeed.Length))) Then
                .SelectedIndex = (1 + (Me.currentMedia.WriteSpeed.Length - Settings.BurnSettings.BurnSpeedOffset))
            Else
                .SelectedIndex = 0
            End If
            
            .EndUpdate
        End With
    End Sub
    
    ''' <summary>
    ''' Checks run in priority order: no ready disc, then a non-blank data disc in audio mode, then
    ''' any non-blank disc (which the burn will erase), and otherwise no message.
    ''' </summary>
    Private Sub SetMediaStatus()
        If ((Me.currentMedia Is Nothing)  _
                    OrElse Not Me.currentMedia.IsReady) Then
            Me.discStatusLabel.Text = Localisation.GetTranslation("Burn.msg.Ndii", "No disc is inserted")
        ElseIf (Me.burnModeAudio.Checked AndAlso (Me.currentMedia.IsDataDisc AndAlso Not Me.currentMedia.IsBlank)) Then
            Me.discStatusLabel.Text = Localisation.GetTranslation("Burn.msg.NisaCD", "Disc is not a CD")
        ElseIf Not Me.currentMedia.IsBlank Then
            Me.discStatusLabel.Text = Localisation.GetTranslation("Burn.msg.Ninbawbe", "Disc is not blank and will be erased")
        Else
            Me.discStatusLabel.Text = ""
        End If
    End Sub
    
    ''' <summary>
    ''' Shows n/a and no disc count when nothing is sized; otherwise the disc label reads 1 disc or
    ''' n discs. Play time switches from minutes to hours at 7,200,000 ms (two hours): 5,400,000 ms
    ''' shows 90.0 mins, and 9,000,000 ms shows 2.5 hours.
    ''' </summary>
    Private Sub SetFileSummary()
        
        If (Me.totalSize <= 0) Then
            Me.infoFileSize.Text = Localisation.NaValue
        Else
            Me.infoFileSize.Text = StringHelper.FileSizeToString(Me.totalSize)
        End If
        
        Me.infoDiscsRequired.Text = If(((Me.totalSize <= 0)  _
                        OrElse (Me.totalDiscs = 1)), If((Me.totalSize <= 0), "", Localisation.GetTranslation("Burn.msg.1disc", "1 disc")), String.Format(Localisation.GetTranslation("Burn.msg.9discs", "{0} discs"), Me.totalDiscs))
        
        If (Me.totalDuration.MilliSeconds < 7200000) Then
            Me.infoPlayTime.Text = ((Me.totalDuration.MilliSeconds / 60000).ToString("0.0") & (" " & Localisation.GetTranslation("Main.msg.mins", "mins")))
        Else
            Me.infoPlayTime.Text = ((Me.totalDuration.MilliSeconds / 3600000).ToString("0.0") & (" " & Localisation.GetTranslation("Main.msg.hours", "hours")))
        End If
        
    End Sub
    
    ''' <summary>
    ''' Picks up the newly selected recorder and reads its media. OnNewMediaDetected is called
    ''' directly from this control event rather than through Invoke.
    ''' </summary>
    Private Sub driveSelector_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        Me.currentRecorder = CType(Me.driveSelector.SelectedItem, DiscRecorder)
        Me.currentMedia = GetCurrentMedia(Me.currentRecorder)
        Me.OnNewMediaDetected
    End Sub
    
    ''' <summary>
    ''' Both radio buttons raise this, including the one being cleared, so only the one becoming
    ''' checked acts. The shared IsAudioCd is written first because CalculateFileSummary and the
    ''' size properties read it.
    ''' </summary>
    Private Sub burnMode_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        
        If CType(sender, MusicBee.Controls.RadioButton).Checked Then
            CdBurnerPanel.BurnParameters.IsAudioCd = Me.burnModeAudio.Checked
            ' mode change resets burn ability
            Me.SetMediaStatus
            ' mode change may alter total size (e.g. disc space is used up by artwork on data discs)
            Me.CalculateFileSummary
            Me.SetFileSummary
            
            If Me.burnModeAudio.Checked Then
                ' enable audio options
                Me.audioCdPanel.Enabled = True
                Me.capacity.Enabled = True
                Me.dataCdPanel.Enabled = False
                Me.discVolumeLabel.Enabled = False
                
                ' Name-length and duplicate rules apply only to data paths. Audio mode therefore
                ' clears those flags, and ValidForBurn falls back to the Checked bit alone.
                For i As Integer = (Me.burnList.Count - 1) To 0 Step -1
                    Me.burnList.Item(i).TooLong = False
                    Me.burnList.Item(i).Duplicate = False
                Next
                
                Me.fileList.Refresh
            Else
                ' enable data options
                Me.AssessFileNaming
                Me.audioCdPanel.Enabled = False
                Me.capacity.Enabled = False
                Me.dataCdPanel.Enabled = True
                Me.discVolumeLabel.Enabled = True
            End If
            
        End If
        
    End Sub
    
    ''' <summary>
    ''' Maps the three capacity choices to fixed byte counts, which CalculateFileSummary and
    ''' ExecuteBurn use as the audio disc capacity. Any other index leaves the value unchanged.
    ''' </summary>
    Private Sub capacity_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        
        Select Case Me.capacity.SelectedIndex
            Case 0
                Me.audioCdCapacity = 681574400
            Case 1
                Me.audioCdCapacity = 734969629
            Case 2
                Me.audioCdCapacity = 787317893
        End Select
        
    End Sub
    
    Private Sub levelVolumeCheck_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        Me.levelVolumeByTrack.Enabled = Me.levelVolumeCheck.Checked
        Me.levelVolumeByAlbum.Enabled = Me.levelVolumeCheck.Checked
    End Sub
    
    ''' <summary>
    ''' Turning MP3 conversion on is refused when the MP3 encoder is not available. The shared flag
    ''' changes the size estimate for lossless files and the extension in target paths, so totals
    ''' and naming are redone.
    ''' </summary>
    Private Sub convertMp3Check_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        
        If (Me.convertMp3Check.Checked AndAlso Not File.GetProfile(FileCodec.Mp3).IsEncodingSupported) Then
            Me.convertMp3Check.Checked = False
            ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Cvt.msg.MerLwcbdwM", "MP3 encoding requires LAME.EXE which cannot be distributed with MusicBee due to license restrictions. However you can download LAME for personal use - see http://www.player-support.example/help.html"))
        End If
        
        CdBurnerPanel.BurnParameters.Mp3Cd = Me.convertMp3Check.Checked
        Me.CalculateFileSummary
        Me.SetFileSummary
        Me.AssessFileNaming
        Me.mp3FileEstimatesLabel.Visible = Me.convertMp3Check.Checked
    End Sub
    
    Private Sub createPlaylistFoldersCheck_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        CdBurnerPanel.BurnParameters.PlaylistFolders = Me.createPlaylistFoldersCheck.Checked
        Me.AssessFileNaming
    End Sub
    
    ''' <summary>
    ''' Turning artwork on starts a background sizing pass, unless one is already running; in that
    ''' case the totals are just recomputed with the sizes known so far. Turning it off only needs
    ''' the totals recomputed, because artwork then counts for nothing.
    ''' </summary>
    Private Sub saveArtwork_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        CdBurnerPanel.BurnParameters.SaveArtwork = Me.saveArtwork.Checked
        
        If ((Not CdBurnerPanel.BurnParameters.SaveArtwork  _
                    OrElse ((Not Me.artworkThread Is Nothing)  _
                    AndAlso Me.artworkThread.IsAlive))) Then
            Me.CalculateFileSummary
            Me.SetFileSummary
        Else
            Me.artworkThread = New Threading.Thread(AddressOf Me.ExecuteCalculateArtworkSize)
            Me.artworkThread.IsBackground = True
            Me.artworkThread.Start
        End If
        
    End Sub
    
    Private Sub fileNamingTemplate_TextChanged(ByVal sender As Object, ByVal e As MusicBee.Controls.TextChangedEventArgs)
        Me.AssessFileNaming
    End Sub
    
    ''' <summary>
    ''' Restarts the naming pass: any running pass is aborted, the template is rebuilt from the
    ''' current text, and a new background thread runs ExecuteAssessFileNaming with True. That
    ''' argument makes it repaint the rows and update the warning label, which stays hidden in the
    ''' meantime.
    ''' </summary>
    Private Sub AssessFileNaming()
        Me.duplicatesWarningLabel.Visible = False
        
        If ((Not Me.assessmentThread Is Nothing)  _
                    AndAlso Me.assessmentThread.IsAlive) Then
            Me.assessmentThread.Abort
        End If
        
        Me.SetNamingTemplate
        Me.assessmentThread = New Threading.Thread(AddressOf Me.ExecuteAssessFileNaming)
        Me.assessmentThread.IsBackground = True
        Me.assessmentThread.Start(True)
    End Sub
    
    ''' <summary>
    ''' The template is trimmed and loses one leading backslash; ExecuteAssessFileNaming supplies
    ''' the "\" root itself when formatting paths.
    ''' </summary>
    Private Sub SetNamingTemplate()
        Dim tempTemplate As String = Me.fileNamingTemplate.Text.Trim
        
        If tempTemplate.StartsWith("\") Then
            tempTemplate = tempTemplate.Substring(1)
        End If
        
        Me.fileNaming = NamingConvention.GetRules(tempTemplate)
        Me.namingTemplate = New FileNamingConvention(True, "\", True, Me.fileNaming, False)
    End Sub
    
    ''' <summary>
    ''' Rebuilds each checked item's TargetUrl and its TooLong and Duplicate flags in list order,
    ''' and recomputes anyNotValidForBurn. Track numbers passed to the template start at 0 and
    ''' restart whenever DiscNo changes, so this pass depends on CalculateFileSummary having
    ''' numbered the discs. When playlist folders are on, items from a playlist get their own
    ''' 0-based counter per playlist and a Playlists subfolder.
    ''' </summary>
    Private Sub ExecuteAssessFileNaming(ByVal parameters As Object)
        Dim showDuplicates As Boolean = CType(parameters, Boolean)
        
        Try
            ' assess each burn info's artist/title info and update its potential file naming
            Dim playlistFolderPrefixLength As Integer = 0
            Dim playlistEntriesAdded As Dictionary(Of String, Integer)
            
            If CdBurnerPanel.BurnParameters.PlaylistFolders Then
                
                ' The playlist folder is spliced in after the template's fixed leading text. The
                ' lengths of the rules before the first tag or conditional rule are summed: 6 for
                ' a template starting with a six-character fixed folder, 0 for one that starts
                ' with a tag.
                For i As Integer = 0 To (Me.namingTemplate.Rules.Length - 1)
                    
                    If ((Me.namingTemplate.Rules(i).Field <> TagCode.None) OrElse (Not Me.namingTemplate.Rules(i).ConditionalRules Is Nothing)) Then
                        ' first variable encountered- get length of static text up till that point
                        Exit For
                    End If
                    
                    playlistFolderPrefixLength = (playlistFolderPrefixLength + Me.namingTemplate.Rules(i).Text.Length)
                Next
                
                playlistEntriesAdded = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            End If
            
            Me.anyNotValidForBurn = False
            Dim uniqueUrls As New HashSet(Of Url)(UrlComparer.OrdinalIgnoreCase)
            Dim currentDisc As Byte = 1
            Dim trackNo As Integer = 0
            
            For i As Integer = 0 To (Me.burnList.Count - 1)
                
                Dim burnItem As CdBurnerPanel.BurnInfo = Me.burnList.Item(i)
                    
                If burnItem.Checked Then
                    
                    If (currentDisc <> burnItem.DiscNo) Then
                        trackNo = 0
                        currentDisc = burnItem.DiscNo
                    End If
                    
                    ' A user-entered path replaces the formatted one but still advances the shared
                    ' counter, so later items keep the numbers they would otherwise have had.
                    If Not burnItem.OverrideUrl.IsEmpty Then
                        burnItem.TargetUrl = burnItem.OverrideUrl
                        
                        If ((Not CdBurnerPanel.BurnParameters.PlaylistFolders)  _
                                    OrElse (burnItem.SourcePlaylist Is Nothing)) Then
                            trackNo = (trackNo + 1)
                        End If
                        
                    ElseIf ((Not CdBurnerPanel.BurnParameters.PlaylistFolders)  _
                                OrElse (burnItem.SourcePlaylist Is Nothing)) Then
                        burnItem.TargetUrl = Me.namingTemplate.GetFormatedUrl(CType("\", FolderLocation), burnItem.File, If(CdBurnerPanel.BurnParameters.Mp3Cd, ".mp3", burnItem.File.Url.FilenameExtension), trackNo)
                        trackNo = (trackNo + 1)
                    Else
                        ' each playlist's track number starts from 0
                        Dim playlistName As String = burnItem.SourcePlaylist.ToString
                        Dim playlistTrack As Integer
                        
                        ' The first item of a playlist gets 0, and each later one gets the stored
                        ' value plus 1. Playlist keys ignore case.
                        If Not playlistEntriesAdded.TryGetValue(playlistName, playlistTrack) Then
                            playlistTrack = 0
                            playlistEntriesAdded.Add(playlistName, 0)
                        Else
                            playlistTrack = (playlistTrack + 1)
                            playlistEntriesAdded.Item(playlistName) = playlistTrack
                        End If
                        
                        burnItem.TargetUrl = CType(Me.namingTemplate.GetFormatedUrl(CType("\", FolderLocation), burnItem.File, If(CdBurnerPanel.BurnParameters.Mp3Cd, ".mp3", burnItem.File.Url.FilenameExtension), playlistTrack).Location.Insert(playlistFolderPrefixLength, "\Playlists\" & playlistName), Url)
                    End If
                    
                    burnItem.TooLong = False
                    
                    ' Paths up to 64 characters pass outright. A longer path fails if any folder
                    ' part exceeds 64 characters, or if the file part does and has no dot before
                    ' index 64. A 60-character name plus .flac is 65 characters, but its dot sits
                    ' at index 60, so it is allowed; a 70-character name without a dot fails.
                    If (burnItem.TargetUrl.Location.Length > 64) Then
                        
                        Dim splitElements() As String = burnItem.TargetUrl.Location.Split(New Char() {"\"c})
                        
                        For elementIndex As Integer = 0 To (splitElements.Length - 1)
                            ' too long only if folder or file is long
                            
                            If (splitElements(elementIndex).Length > 64) Then
                                
                                If (elementIndex < (splitElements.Length - 1)) Then
                                    burnItem.TooLong = True
                                    Me.anyNotValidForBurn = True
                                    Exit For
                                End If
                                
                                ' checking file - acceptable if filename without extension is < 65 chars
                                Dim extensionIndex As Integer = splitElements(elementIndex).LastIndexOf("."c)
                                
                                If ((extensionIndex <> -1)  _
                                            AndAlso (extensionIndex < 64)) Then
                                    Exit For
                                End If
                                
                                burnItem.TooLong = True
                                Me.anyNotValidForBurn = True
                                Exit For
                            End If
                            
                        Next
                        
                    End If
                    
                    ' The comparison ignores case. The first item with a given path keeps it, and
                    ' every later one is flagged Duplicate.
                    If uniqueUrls.Contains(burnItem.TargetUrl) Then
                        burnItem.Duplicate = True
                        Me.anyNotValidForBurn = True
                    Else
                        burnItem.Duplicate = False
                        uniqueUrls.Add(burnItem.TargetUrl)
                    End If
                    
                End If
                
            Next
            
            ' Callers that need only the flags, such as the estimator pass, stop here without
            ' touching controls.
            If Not showDuplicates Then Return
            
            MusicBeeApplication.Invoke(New MethodInvoker(Sub()
                                                             Me.fileList.InvalidateGrid
                                                             Me.duplicatesWarningLabel.Visible = Me.anyNotValidForBurn
                                                         End Sub))
            
        Catch
        End Try
    End Sub
    
    ''' <summary>
    ''' Supplies row text for the virtual list; column 0 is the checkbox. Column 1 shows - for
    ''' unchecked or invalid items, and blank while DiscNo is still 0. Column 2 shows a TrackNN.cda
    ''' name in audio mode (TrackNo 3 gives Track03.cda) and the data path otherwise. Rows past the
    ''' end of the burn list get empty text.
    ''' </summary>
    Private Function fileList_GetSubItemText(ByVal itemIndex As Integer, ByVal colIndex As Integer) As String
        
        If (itemIndex < Me.burnList.Count) Then
            
            Dim burnItem As CdBurnerPanel.BurnInfo = Me.burnList.Item(itemIndex)
            Select Case colIndex
                Case 1
                    Return If((Not burnItem.Checked OrElse Not burnItem.ValidForBurn), "-", If((burnItem.DiscNo = 0), "", burnItem.DiscNo.ToString))
                Case 2
                    Return If(Not burnItem.Checked, "-", If(Me.burnModeAudio.Checked, "Track" & burnItem.TrackNo.ToString("00") & ".cda", burnItem.TargetUrl.ToString))
                Case 3
                    Return burnItem.File(TagCode.ArtistAndTitle)
                Case 4
                    Return If((burnItem.FileSizeOnDisc <= 0), "", StringHelper.FileSizeToString(burnItem.FileSizeOnDisc))
                Case 5
                    Return burnItem.File(TagCode.FileDuration)
            End Select
        End If
        
        Return ""
    End Function
    
    ''' <summary>
    ''' An item that is checked but duplicate or too long shows as unchecked, even though its
    ''' Checked bit stays set.
    ''' </summary>
    Private Function fileList_GetItemChecked(ByVal itemIndex As Integer) As Boolean
        Return ((itemIndex < Me.burnList.Count)  _
                    AndAlso (Me.burnList.Item(itemIndex).ValidForBurn AndAlso Me.burnList.Item(itemIndex).Checked))
    End Function
    
    Private Sub fileList_SetItemChecked(ByVal itemIndex As Integer, ByVal checked As Boolean)
        
        If (itemIndex < Me.burnList.Count) Then
            Me.burnList.Item(itemIndex).Checked = checked
        End If
        
    End Sub
    
    ''' <summary>
    ''' Paints the background and checkbox, then the five text columns. The path of an item that is
    ''' checked but invalid is drawn in the low-light colour, so conflicting names stand out.
    ''' </summary>
    Private Sub fileList_DrawItem(ByVal sender As Object, ByVal e As ListViewDrawItemEventArgs)
        
        Dim fillColor As ColorElement = e.Colors
        fillColor.FillRectangle(e.Graphics, e.Bounds)
        Dim item As ListView.ListViewItem = Me.fileList(e.ItemIndex)
        Me.fileList.DrawCheckBox(e.Graphics, item(0).Bounds, e.ItemIndex)
        
        For i As Integer = 1 To 5
            
            Dim textColor As ColorElement = e.Colors
            
            If ((i = 2)  _
                        AndAlso (Not Me.burnList.Item(e.ItemIndex).ValidForBurn AndAlso Me.burnList.Item(e.ItemIndex).Checked)) Then
                textColor = Settings.CurrentTheme.Colors.Controls.InputControl.Lowlight
            End If
            
            textColor.DrawText(e.Graphics, item(i).Text, Fonts.[Default], item(i).Bounds, ContentAlignment.MiddleLeft, TextPaddingStyle.LeftAndRight, TextTrimStyle.EndEllipsis, 1)
        Next
        
    End Sub
    
    Private Sub fileList_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        Me.SetUpDownButton
    End Sub
    
    ''' <summary>
    ''' The move buttons need exactly one selected row. The first row can only move down, and only
    ''' when there is more than one row; the last row can only move up.
    ''' </summary>
    Private Sub SetUpDownButton()
        
        If (Me.fileList.SelectedIndices.Count <> 1) Then
            Me.moveUpButton.Enabled = False
            Me.moveDownButton.Enabled = False
        ElseIf (Me.fileList.SelectedIndex = 0) Then
            Me.moveUpButton.Enabled = False
            Me.moveDownButton.Enabled = (Me.fileList.ItemCount > 1)
        ElseIf (Me.fileList.SelectedIndex = (Me.fileList.ItemCount - 1)) Then
            Me.moveUpButton.Enabled = True
            Me.moveDownButton.Enabled = False
        Else
            Me.moveUpButton.Enabled = True
            Me.moveDownButton.Enabled = True
        End If
        
    End Sub
    
    ''' <summary>
    ''' Only the path column is editable, and only in data mode. The Validating handler attached
    ''' here is removed again in fileList_AfterEdit.
    ''' </summary>
    Private Sub fileList_BeforeEdit(ByVal sender As Object, ByVal e As EditEventArgs)
        
        If (Me.burnModeAudio.Checked OrElse (e.ColumnIndex <> 2)) Then
            e.Cancel = True
        Else
            
            Dim inputControl As MusicBee.Controls.TextBox = CType(e.InputControl, MusicBee.Controls.TextBox)
            inputControl.EditMask = StandardEditMask.FilePath
            inputControl.Tag = e.SubItem.Text
            AddHandler inputControl.Validating, AddressOf Me.inputControl_Validating
        End If
    End Sub
    
    ''' <summary>
    ''' A changed path becomes the item's OverrideUrl, and naming is reassessed so the duplicate
    ''' check includes it.
    ''' </summary>
    Private Sub fileList_AfterEdit(ByVal sender As Object, ByVal e As EditEventArgs)
        
        If (Not e.Cancel AndAlso e.IsChanged) Then
            Dim changedUrl As New Url(e.TextAfter)
            Me.burnList.Item(e.ItemIndex).OverrideUrl = changedUrl
            Me.AssessFileNaming
        End If
        
        RemoveHandler CType(e.InputControl, MusicBee.Controls.TextBox).Validating, AddressOf Me.inputControl_Validating
    End Sub
    
    ''' <summary>
    ''' Applies the same 64-character folder and file rules as ExecuteAssessFileNaming to the
    ''' trimmed text. Setting Cancel keeps the editor open, and an error message explains why.
    ''' </summary>
    Private Sub inputControl_Validating(ByVal sender As Object, ByVal e As ComponentModel.CancelEventArgs)
        
        Dim sourceControl As MusicBee.Controls.TextBox = CType(sender, MusicBee.Controls.TextBox)
        sourceControl.Text = sourceControl.Text.Trim
        
        If (sourceControl.Text.Length > 64) Then
            
            Dim splitElements() As String = sourceControl.Text.Split(New Char() {"\"c})
            
            For i As Integer = 0 To (splitElements.Length - 1)
                
                If (splitElements(i).Length > 64) Then
                    
                    If (i < (splitElements.Length - 1)) Then
                        e.Cancel = True
                        Exit For
                    End If
                    
                    Dim extensionIndex As Integer = splitElements(i).LastIndexOf("."c)
                    
                    If ((extensionIndex <> -1)  _
                                AndAlso (extensionIndex < 64)) Then
                        Exit For
                    End If
                    
                    e.Cancel = True
                    Exit For
                End If
                
            Next
            
            If e.Cancel Then ConfirmationDialog.ShowError(Localisation.GetTranslation("Burn.msg.Fafnce64", "Folder and file names cannot exceed 64 characters"))
        End If
        
    End Sub
    
    ''' <summary>
    ''' Checking an item changes sizes, the disc split and numbering, so the totals are redone. In
    ''' data mode, target paths and duplicates also depend on which items are checked.
    ''' </summary>
    Private Sub fileList_ItemCheck(ByVal sender As Object, ByVal e As ItemCheckEventArgs)
        Me.burnList.Item(e.Index).Checked = (e.NewValue = CheckState.Checked)
        Me.CalculateFileSummary
        Me.SetFileSummary
        
        If Me.burnModeAudio.Checked Then
            Me.fileList.Refresh
        Else
            Me.AssessFileNaming
        End If
    End Sub
    
    ''' <summary>
    ''' Internal reordering carries the dragged row's index as text; fileList_DragOver and
    ''' fileList_DragDrop recognise it by parsing it as an integer.
    ''' </summary>
    Private Sub fileList_DragStarting(ByVal sender As Object, ByVal e As DragStartingEventArgs)
        
        If (Me.fileList.SelectedIndex <> -1) Then
            e.DragObject = New DataObject(DataFormats.Text, Me.fileList.SelectedIndex.ToString)
        End If
        
    End Sub
    
    Private Sub fileList_QueryDragOver(ByVal sender As Object, ByVal e As ListViewQueryDragOverEventArgs)
        e.Underline = True
    End Sub
    
    Private Sub fileList_DragEnter(ByVal sender As Object, ByVal e As DragEventArgs)
        Me.dragDropLabel.Visible = False
    End Sub
    
    ''' <summary>
    ''' Accepts two kinds of data: an integer index from an internal drag (Move) or dropped files
    ''' (Copy). Nothing is accepted outside the list. Over blank grid space the target becomes the
    ''' last row, and in the top 7 pixels of a row it becomes the row above. The base handler runs
    ''' only when an effect was chosen.
    ''' </summary>
    Private Sub fileList_DragOver(ByVal sender As Object, ByVal e As DragEventArgs)
        
        Dim oldIndex As Integer
        
        If (((e.Data.GetDataPresent(DataFormats.Text)  _
                        AndAlso Integer.TryParse(e.Data.GetData(DataFormats.Text).ToString, oldIndex))  _
                    OrElse e.Data.GetDataPresent(DataFormats.FileDrop))) Then
            Dim hitInfo As ListViewHitInfo = Me.fileList.GetHitInformation(e)
            
            If hitInfo.Region = ListViewHitInfo.Regions.OutOfBounds Then
                e.Effect = DragDropEffects.None
            Else
                
                If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                    e.Effect = DragDropEffects.Copy
                Else
                    e.Effect = DragDropEffects.Move
                End If
                
                
                If hitInfo.Region = ListViewHitInfo.Regions.Grid Then
                    
                    If hitInfo.ItemIndex = -1 Then
                        hitInfo.ItemIndex = (Me.fileList.ItemCount - 1)
                    ElseIf (hitInfo.SubItemMousePosition.Y < 7) Then
                        hitInfo.ItemIndex -= 1
                    End If
                    
                End If
                
            End If
        End If
        
        If e.Effect <> DragDropEffects.None Then MyBase.OnDragOver(e)
    End Sub
    
    ''' <summary>
    ''' Dropped files go in after the row under the cursor, or at the top when no row was hit (-1 +
    ''' 1 = 0). An internal move shifts the row one swap at a time.
    ''' </summary>
    Private Sub fileList_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs)
        
        Dim hitInfo As ListViewHitInfo = Me.fileList.GetHitInformation(e)
        Dim insertIndex As Integer = hitInfo.ItemIndex
        Dim oldIndex As Integer
        
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            
            Dim droppedFiles As List(Of Url) = DataHelper.ParseUrlsFromDataObject(e.Data, False)
            Dim sourcePlaylist As PlaylistInfo = Nothing
            
            ' A single dropped playlist becomes the source playlist of every file it yields, so
            ' playlist-folder naming applies to them.
            If ((droppedFiles.Count = 1)  _
                        AndAlso FileHelper.IsAnyPlaylists(droppedFiles)) Then
                sourcePlaylist = Library.Playlists.GetPlaylist(droppedFiles(0))
            End If
            
            ' Files arrive through the callback, which inserts them at the row computed above.
            FileHelper.ProcessFilesFromDataObject(e.Data, False, Sub(parsedFiles As List(Of MediaFile))
                                                                     Me.AddFiles((insertIndex + 1), parsedFiles, sourcePlaylist)
                                                                 End Sub)
        ElseIf (e.Data.GetDataPresent(DataFormats.Text)  _
                    AndAlso Integer.TryParse(e.Data.GetData(DataFormats.Text).ToString, oldIndex)) Then
            
            If (insertIndex = -1) Then
                insertIndex = (Me.fileList.ItemCount - 1)
            End If
            
            ' Moving down leaves the row at the target index: from 1 to 4 the swaps are (1,2),
            ' (2,3) and (3,4). Moving up stops one short: from 4 to 1 the swaps are (4,3) and
            ' (3,2), leaving the row at index 2.
            If (oldIndex < insertIndex) Then
                
                For i As Integer = oldIndex To (insertIndex - 1)
                    Me.SwapFiles(i, (i + 1))
                Next
                
            Else
                
                For i As Integer = oldIndex To (insertIndex + 1) Step -1
                    Me.SwapFiles(i, (i - 1))
                Next
                
            End If
            
            Me.fileList.SelectedIndex = insertIndex
        End If
        
        Me.fileList.Focus
    End Sub
    
    Private Sub moveUpButton_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        e.Graphics.DrawImage(If(Me.moveUpButton.Selected, ImageGallery.MoveUpHighlight, ImageGallery.MoveUp), New Point(4, 3))
    End Sub
    
    ''' <summary>
    ''' Relies on SetUpDownButton having disabled this button on the first row, so currentIndex - 1
    ''' is a valid row.
    ''' </summary>
    Private Sub moveUpButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim currentIndex As Integer = Me.fileList.SelectedIndex
        Me.SwapFiles((currentIndex - 1), currentIndex)
        Me.fileList.SelectedIndex = (currentIndex - 1)
        Me.fileList.Focus
    End Sub
    
    Private Sub moveDownButton_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        e.Graphics.DrawImage(If(Me.moveDownButton.Selected, ImageGallery.MoveDownHighlight, ImageGallery.MoveDown), New Point(4, 3))
    End Sub
    
    Private Sub moveDownButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim currentIndex As Integer = Me.fileList.SelectedIndex
        ' Swapping (current + 1, current) is the same exchange as swapping in the other order.
        Me.SwapFiles((currentIndex + 1), currentIndex)
        Me.fileList.SelectedIndex = (currentIndex + 1)
        Me.fileList.Focus
    End Sub
    
    ''' <summary>
    ''' Exchanges two entries by index; both indexes must be in range.
    ''' </summary>
    Private Sub SwapFiles(ByVal index1 As Integer, ByVal index2 As Integer)
        
        Dim info As CdBurnerPanel.BurnInfo = Me.burnList.Item(index1)
        Me.burnList.Item(index1) = Me.burnList.Item(index2)
        Me.burnList.Item(index2) = info
        ' this has no effect on disc summary or playback length summary but may change track numbers/disc numbers
        Me.CalculateFileSummary
        
        ' Data paths carry track numbers, so naming is reassessed; audio rows only need
        ' repainting.
        If Me.burnModeData.Checked Then
            Me.AssessFileNaming
        Else
            Me.fileList.InvalidateGrid
        End If
        
    End Sub
    
    ''' <summary>
    ''' Does nothing unless PromptForDisc confirms a usable disc. It then saves the options, locks
    ''' the controls, turns the close button into Cancel, and fills the shared BurnParameters that
    ''' the burn thread reads. Finally it queues ExecuteBurn on a task thread whose completion goes
    ''' to OnBurnCompleted and whose abort goes to AbortTask.
    ''' </summary>
    Private Sub actionButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        
        If Me.PromptForDisc Then
            ' save settings
            Settings.BurnSettings.BurnSpeedOffset = If((Me.burnSpeed.SelectedIndex <= 0), 0, (Me.burnSpeed.ItemCount - Me.burnSpeed.SelectedIndex))
            Settings.BurnSettings.DataDisc = Me.burnModeData.Checked
            Settings.BurnSettings.AudioCdCapacity = Me.capacity.SelectedIndex - 1
            Settings.BurnSettings.NoGap = (Me.trackGap.SelectedIndex = 1)
            Settings.BurnSettings.LevelVolume = Me.levelVolumeCheck.Checked
            Settings.BurnSettings.LevelMode = If(Me.levelVolumeByTrack.Checked, GainType.Track, GainType.Album)
            Settings.BurnSettings.Mp3Cd = Me.convertMp3Check.Checked
            Dim formatTemplate As New FileNamingConvention
            formatTemplate.Parse(Me.fileNamingTemplate.Text, False)
            Settings.BurnSettings.FileNameTemplate = formatTemplate
            Settings.BurnSettings.PlaylistSubFolders = Me.createPlaylistFoldersCheck.Checked
            Settings.BurnSettings.SaveArtwork = Me.saveArtwork.Checked
            Settings.BurnSettings.EjectDisc = Me.ejectDisc.Checked
            Settings.BurnSettings.PlaySound = Me.playSound.Checked
            Settings.GuiSettings.AutoMinimiseDialogWindow = Me.autoMinimise.Checked
            Me.driveSelector.Enabled = False
            Me.discVolumeLabel.Enabled = False
            Me.burnSpeed.Enabled = False
            Me.burnModeAudio.Enabled = False
            Me.audioCdPanel.Enabled = False
            Me.burnModeData.Enabled = False
            Me.dataCdPanel.Enabled = False
            Me.fileMoverToolBar.Enabled = False
            Me.ejectDisc.Enabled = False
            Me.playSound.Enabled = False
            Me.deleteSourceFiles.Enabled = False
            Me.autoMinimise.Enabled = False
            Me.discStatusLabel.Width = ((Me.closeButton.Left - Me.discStatusLabel.Left) - 20)
            Me.actionButton.Visible = False
            Me.closeButton.Text = Localisation.CancelValue
            Me.discStatusLabel.Text = ""
            Me.parentDialog.MinimizeBox = True
            Me.Cursor = Cursors.WaitCursor
            Me.closeButton.Cursor = Cursors.Default
            ' start burn task
            Me.burnDiscNo = 1
            CdBurnerPanel.BurnParameters.VolumeLabel = Me.discVolumeLabel.Text
            ' Gap choice 0 means a 2-second gap between audio tracks; choice 1 means no gap.
            CdBurnerPanel.BurnParameters.Gap = If((Me.trackGap.SelectedIndex = 0), 2, 0)
            CdBurnerPanel.BurnParameters.LevelVolume = Me.levelVolumeCheck.Checked
            CdBurnerPanel.BurnParameters.LevelVolumeType = If(Me.levelVolumeByTrack.Checked, GainType.Track, GainType.Album)
            
            ' Nothing stands for Maximum, the first list entry.
            If (Me.burnSpeed.SelectedIndex <= 0) Then
                CdBurnerPanel.BurnParameters.WriteSpeed = Nothing
            Else
                CdBurnerPanel.BurnParameters.WriteSpeed = CType(Me.burnSpeed.SelectedItem, DiscWriteSpeed)
            End If
            
            CdBurnerPanel.BurnParameters.EjectMedia = Me.ejectDisc.Checked
            
            ' With auto-minimise on, the dialog is hidden and the main window activated.
            ' ExecuteBurnPrompt shows the dialog again when another disc is needed.
            If Me.autoMinimise.Checked Then
                Me.parentDialog.Visible = False
                MusicBeeApplication.ActiveWindow.Activate
            End If
            
            Me.task = TaskManager.CreateTaskThread(Me.parentDialog, New TaskCompletionHandler(AddressOf Me.OnBurnCompleted))
            Me.task.AbortHandler = New MethodInvoker(AddressOf Me.AbortTask)
            Me.task.Enqueue(New Threading.ParameterizedThreadStart(AddressOf Me.ExecuteBurn), Nothing)
        End If
        
    End Sub
    
    ''' <summary>
    ''' Sets the cancel flag before aborting, so progress messages stop and ExecuteBurn and
    ''' OnBurnCompleted treat the end as a cancel. The task is given 500 ms and the cancelled
    ''' message.
    ''' </summary>
    Private Sub AbortTask()
        Me.cancelButtonClicked = True
        Me.task.Abort(500, Localisation.GetTranslation("Burn.msg.canc", "Burn Cancelled"))
        
        If Me.IsActive Then
            RemoveHandler MusicBeeBurner.DiscBurner.Progress, AddressOf Me.OnBurnProgress
        End If
        
    End Sub
    
    ''' <summary>
    ''' Loops until the current media is ready, suits the mode and is writeable; if the user
    ''' cancels, it returns False. After each OK the media is polled up to 40 times, 250 ms apart.
    ''' Only during a burn (IsActive) is a non-blank disc confirmed for erasing; before the first
    ''' disc, the status label already warns about it.
    ''' </summary>
    Private Function PromptForDisc() As Boolean
        ' prompt for write disc
        Do
            
            If Not Me.currentMedia.IsReady Then
                
                If ConfirmationDialog.ShowPrompt(Localisation.GetTranslation("Burn.msg.DiscBurn", "Disc Burner"), MessageBoxIcon.Asterisk, If(Me.IsActive, Localisation.GetTranslation("Burn.msg.ItndacOK", "Insert the next disc and click OK to proceed"), Localisation.GetTranslation("Burn.msg.IadatcOK", "Insert a disc and then click OK to proceed")), MessageBoxButtons.OKCancel, DialogResult.Yes) <> DialogResult.Yes Then
                    Return False
                End If
                
                Me.Update
                Dim i As Integer = 1
                
                Do While (i <= 40)
                    Me.currentMedia = GetCurrentMedia(Me.currentRecorder)
                    
                    If Me.currentMedia.IsReady Then
                        Exit Do
                    End If
                    
                    Threading.Thread.Sleep(250)
                    i = (i + 1)
                Loop
                
                Continue Do
            End If
            
            If (Me.burnModeAudio.Checked AndAlso Me.currentMedia.IsDataDisc) Then
                
                ' OK re-reads the media and repeats every check from the top; Cancel abandons the
                ' burn.
                If (ConfirmationDialog.ShowPrompt(Localisation.GetTranslation("Burn.msg.DiscBurn", "Disc Burner"), MessageBoxIcon.Exclamation, Localisation.GetTranslation("Burn.msg.TidisaCD", "The inserted disc is not a CD and cannot be burnt as an Audio CD - insert another disc and then click OK to proceed"), MessageBoxButtons.OKCancel, DialogResult.Yes) = DialogResult.Yes) Then
                    Me.currentMedia = GetCurrentMedia(Me.currentRecorder)
                    Continue Do
                End If
                
                Return False
            End If
            
            If (Not Me.currentMedia.IsWriteable) Then
                
                If (ConfirmationDialog.ShowPrompt(Localisation.GetTranslation("Burn.msg.DiscBurn", "Disc Burner"), MessageBoxIcon.Exclamation, Localisation.GetTranslation("Burn.msg.Tidinwr", "The inserted disc is not writeable - insert another disc and then click OK to proceed"), MessageBoxButtons.OKCancel, DialogResult.Yes) = DialogResult.Yes) Then
                    Me.currentMedia = GetCurrentMedia(Me.currentRecorder)
                    Continue Do
                End If
                
                Return False
            End If
            
            Exit Do
        Loop
        
        If (Me.IsActive AndAlso (Not Me.currentMedia.IsBlank)) Then
            
            If (ConfirmationDialog.ShowPrompt(Localisation.GetTranslation("Burn.msg.DiscBurn", "Disc Burner"), MessageBoxIcon.Question, Localisation.GetTranslation("Burn.msg.CTidinb", "CONFIRMATION: The inserted disc is not blank - click OK to proceed (it will be erased)"), MessageBoxButtons.OKCancel, DialogResult.No) <> DialogResult.Yes) Then
                Return False
            End If
            
        End If
        
        Return True
    End Function
    
    ''' <summary>
    ''' Sends the message to the task's status. Unless the panel is minimised, it also stores the
    ''' message in statusMessage and shows it through the parameterless overload via
    ''' MusicBeeApplication.Invoke.
    ''' </summary>
    Private Sub ShowStatus(ByVal message As String)
        Me.task.SetStatusMessage(message)
        
        If Not Me.isMinimised Then
            Me.statusMessage = message
            MusicBeeApplication.Invoke(New MethodInvoker(AddressOf Me.ShowStatus))
        End If
        
    End Sub
    
    ''' <summary>
    ''' Same as the single-argument overload, but passes endEllipsis on to the task status.
    ''' </summary>
    Private Sub ShowStatus(ByVal message As String, ByVal endEllipsis As Boolean)
        Me.task.SetStatusMessage(message, endEllipsis)
        
        If Not Me.isMinimised Then
            Me.statusMessage = message
            MusicBeeApplication.Invoke(New MethodInvoker(AddressOf Me.ShowStatus))
        End If
    End Sub
    
    ''' <summary>
    ''' Shows the last stored message in the disc status label; Nothing shows as empty text.
    ''' </summary>
    Private Sub ShowStatus()
        Me.discStatusLabel.Text = If((Me.statusMessage Is Nothing), "", Me.statusMessage)
    End Sub
    
    ''' <summary>
    ''' Runs on the burn task thread. It first prepares MP3 copies when needed, then walks valid
    ''' items in list order, filling a disc until the next item would overflow it. At that point it
    ''' burns the disc and prompts for another before continuing; the remainder is burned at the
    ''' end. A thread abort cancels the burner, and other exceptions are kept in burnException for
    ''' OnBurnCompleted. The Finally always clears IsActive, detaches the progress handler and
    ''' restores the power state.
    ''' </summary>
    Private Sub ExecuteBurn(ByVal parameters As Object)
        
        Dim threadParams As TaskManager.TaskParameters = CType(parameters, TaskManager.TaskParameters)
        Dim taskId As Integer = threadParams.Task.LogNewTaskItem(Localisation.GetTranslation("Burn.msg.Init", "Burn: Initialising"))
        Me.IsActive = True
        Me.burnException = Nothing
        AddHandler MusicBeeBurner.DiscBurner.Progress, AddressOf Me.OnBurnProgress
        Dim totalTempFileSize() As Long = Nothing
        
        Try
            
            ' Keeps the system from sleeping during the burn; the Finally resets the execution
            ' state.
            Win32.SetThreadExecutionState(Win32.EXECUTION_STATE.ES_CONTINUOUS Or Win32.EXECUTION_STATE.ES_SYSTEM_REQUIRED)
            ' start mp3 conversion process (if necessary)
            Dim convertToMp3 As Boolean = ((CdBurnerPanel.BurnParameters.Mp3Cd AndAlso (Not CdBurnerPanel.BurnParameters.IsAudioCd)))
            
            If convertToMp3 Then
                
                Dim encodingProfile As EncodingProfile = File.GetProfile(FileCodec.Mp3).GetEncodingProfile(FileEncodingCategory.Portable)
                ' This first loop only counts the files that need encoding, for the "n of m"
                ' status.
                Dim totalFiles As Integer = 0
                
                For i As Integer = 0 To (Me.burnList.Count - 1)
                    
                    If (Me.burnList.Item(i).ValidForBurn AndAlso (File.GetCodec(Me.burnList.Item(i).File) <> FileCodec.Mp3)) Then
                        totalFiles = (totalFiles + 1)
                    End If
                    
                Next
                
                ' Sizes are indexed like burnList so the split loop can look them up by i; items
                ' not valid for burn keep 0.
                ReDim totalTempFileSize((Me.burnList.Count - 1))
                Dim filesEncoded As Integer = 0
                
                For i As Integer = 0 To (Me.burnList.Count - 1)
                    
                    Dim burnItem As CdBurnerPanel.BurnInfo = Me.burnList.Item(i)
                    Dim sourceFile As MediaFile = burnItem.File
                    
                    If burnItem.ValidForBurn Then
                        
                        If (File.GetCodec(sourceFile) = FileCodec.Mp3) Then
                            ' don't re-encode mp3 files - use existing one
                            burnItem.Mp3TempUrl = Url.Empty
                            ' Reused MP3 files count with their block-rounded FileSizeOnDisc.
                            totalTempFileSize(i) = burnItem.FileSizeOnDisc
                        Else
                            filesEncoded = (filesEncoded + 1)
                            Me.ShowStatus(String.Format(Localisation.GetTranslation("Burn.msg.Encode", "Burn: MP3 Encoding...  {0} of {1}"), filesEncoded, totalFiles))
                            burnItem.Mp3TempUrl = File.Encode(sourceFile, encodingProfile, False, GainType.Track, True).Url
                            Dim tempFileInfo As FileInfo = Win32.NativeIO.File.GetFileInformation(burnItem.Mp3TempUrl)
                            ' Encoded files count with their real length rounded to 2048-byte
                            ' blocks; for example, 5000 bytes gives 6144.
                            totalTempFileSize(i) = (CInt(tempFileInfo.Length \ 2048) + 1) * 2048
                        End If
                        
                    End If
                Next
                
            Else
                
                ' An empty Mp3TempUrl tells ExecuteBurnDataDisc to burn the original file and
                ' keeps the cleanup loops from deleting it.
                For i As Integer = 0 To (Me.burnList.Count - 1)
                    Me.burnList.Item(i).Mp3TempUrl = Url.Empty
                Next
                
            End If
            
            ' Same capacity rule as CalculateFileSummary, except that media is expected to be
            ' present here.
            Dim discCapacity As Long = If(Me.currentMedia.IsDataDisc, Me.currentMedia.TotalSpace, Me.audioCdCapacity)
            Dim discUsed As Long = 0
            Dim discItemList As New List(Of CdBurnerPanel.BurnInfo)
            ' Artwork temp files for the disc being filled, one per target folder. A folder with
            ' no usable picture maps to an empty Url, so it is not tried again.
            Dim artwork As New Dictionary(Of FolderLocation, Url)(FolderLocationComparer.OrdinalIgnoreCase)
            
            For i As Integer = 0 To (Me.burnList.Count - 1)
                
                Dim burnItem As CdBurnerPanel.BurnInfo = Me.burnList.Item(i)
                
                If burnItem.ValidForBurn Then
                    Dim fileSize As Long = If(convertToMp3, totalTempFileSize(i), burnItem.FileSizeOnDisc)
                    Dim addedArtwork As Boolean = False
                    ' The first item in each folder exports the primary picture as a temporary
                    ' JPEG and adds its rounded size to this item's size.
                    If ((CdBurnerPanel.BurnParameters.SaveArtwork AndAlso Not CdBurnerPanel.BurnParameters.IsAudioCd) AndAlso Not artwork.ContainsKey(burnItem.TargetUrl.FolderPath)) Then
                        Dim artworkDestination As Url = Url.Empty
                        
                        If (burnItem.File.Artwork.Count > 0) Then
                            
                            Try
                                Dim artworkData As BufferedData = burnItem.File.GetPrimaryPictureData
                                
                                If artworkData.HasValue Then
                                    artworkDestination = FileLocation.GetTempUrl(".jpg")
                                    artworkData = ImagingHelper.GetImageData(artworkData, Drawing.Imaging.ImageFormat.Jpeg, Drawing.Size.Empty)
                                    ImagingHelper.Save(artworkData, artworkDestination)
                                    burnItem.ArtworkFileLength = artworkData.Length
                                    fileSize = (fileSize + burnItem.ArtworkSizeOnDisc)
                                End If
                                
                            Catch
                            End Try
                        End If
                        
                        artwork.Add(burnItem.TargetUrl.FolderPath, artworkDestination)
                        addedArtwork = True
                    End If
                    
                    ' When this item would overflow the disc, the disc is burned without it. Its
                    ' folder artwork, just added, is taken out of this disc's set and put back
                    ' after the reset, so it goes on the next disc.
                    If ((discUsed + fileSize) > discCapacity) Then
                        
                        ' This item's folder artwork belongs on the next disc.
                        Dim itemArtwork As Url = Url.Empty
                        If addedArtwork Then
                            itemArtwork = artwork(burnItem.TargetUrl.FolderPath)
                            artwork.Remove(burnItem.TargetUrl.FolderPath)
                        End If
                        
                        If CdBurnerPanel.BurnParameters.IsAudioCd Then
                            Me.ExecuteBurnAudioCd(discItemList)
                        Else
                            Me.ExecuteBurnDataDisc(discItemList, artwork)
                        End If
                        
                        If Not CdBurnerPanel.BurnParameters.EjectMedia Then
                            
                            ' When the burner is not ejecting on its own, the disc is ejected here
                            ' for data discs and for audio discs with a gap.
                            If (Not CdBurnerPanel.BurnParameters.IsAudioCd OrElse (CdBurnerPanel.BurnParameters.Gap <> 0)) Then
                                Eject(Me.currentRecorder)
                            End If
                            
                        End If
                        
                        ' Marking the media not ready makes PromptForDisc ask for a new disc.
                        ' ExecuteBurnPrompt runs through MusicBeeApplication.Invoke, and the
                        ' cancel flag it sets is checked right after.
                        Me.currentMedia.IsReady = False
                        Me.ShowStatus(Nothing)
                        MusicBeeApplication.Invoke(New MethodInvoker(AddressOf Me.ExecuteBurnPrompt))
                        
                        ' On cancel, the MP3 temp files of this and every later valid item, and
                        ' this item's artwork, are deleted here, because the per-disc cleanup only
                        ' covers items already placed on a burned disc.
                        If Me.cancelButtonClicked Then
                            For j As Integer = i To (Me.burnList.Count - 1)
                                If (Me.burnList.Item(j).ValidForBurn AndAlso Not Me.burnList.Item(j).Mp3TempUrl.IsEmpty) Then
                                    StorageManager.DeleteFile(Me.burnList.Item(j).Mp3TempUrl, True, True)
                                End If
                            Next
                            If Not itemArtwork.IsEmpty Then
                                StorageManager.DeleteFile(itemArtwork, True, True)
                            End If
                            threadParams.Task.LogTaskException(taskId, Nothing)
                            Return
                        End If
                        
                        Me.ShowStatus(Localisation.GetTranslation("Burn.msg.Init", "Burn: Initialising"))
                        discItemList.Clear
                        artwork.Clear
                        If addedArtwork Then
                            artwork.Add(burnItem.TargetUrl.FolderPath, itemArtwork)
                        End If
                        Me.burnDiscNo = (Me.burnDiscNo + 1)
                        discUsed = 0
                    End If
                    
                    discItemList.Add(burnItem)
                    discUsed = (discUsed + fileSize)
                End If
                
            Next
            
            ' The last, partly filled disc is burned here.
            If CdBurnerPanel.BurnParameters.IsAudioCd Then
                Me.ExecuteBurnAudioCd(discItemList)
            Else
                Me.ExecuteBurnDataDisc(discItemList, artwork)
            End If
            
            threadParams.Task.LogTaskStatus(taskId, TaskManager.TaskItemStatus.Completed, True)
            
        Catch ex As Threading.ThreadAbortException
            ' An abort arrives when the task is cancelled. The burner is told to stop, and any
            ' error while doing so is ignored.
            Try
                CancelBurn()
            Catch
            End Try
            
        Catch ex As Exception
            ' Kept so OnBurnCompleted can show the error message.
            Me.burnException = ex
            threadParams.Task.LogTaskException(taskId, ex)
        Finally
            Me.IsActive = False
            RemoveHandler MusicBeeBurner.DiscBurner.Progress, AddressOf Me.OnBurnProgress
            Win32.SetThreadExecutionState(Win32.EXECUTION_STATE.ES_CONTINUOUS)
        End Try
        
    End Sub
    
    ''' <summary>
    ''' Burns one data disc. Only a finalised disc is erased, on a separate thread, while the file
    ''' list is built. The list pairs each source path (the temp MP3 or the original) with its
    ''' target path minus the leading backslash, plus a folder.jpg for each folder with artwork. The
    ''' erase is awaited, and its exception rethrown here, before writing. The Finally aborts a
    ''' still-running erase and deletes this disc's temp MP3 and artwork files.
    ''' </summary>
    Private Sub ExecuteBurnDataDisc(ByVal discItems As List(Of CdBurnerPanel.BurnInfo), ByVal artworkLookup As IEnumerable(Of KeyValuePair(Of FolderLocation, Url)))
        
        Dim eraseThread As Threading.Thread = Nothing
        
        Try
            
            Dim eraseDisc As Boolean = Me.currentMedia.IsFinalised
            
            If eraseDisc Then
                Me.ShowStatus(Localisation.GetTranslation("Burn.msg.Erase", "Burn: Erasing Disc"))
                Me.eraseCompleted = New Threading.ManualResetEvent(False)
                eraseThread = New Threading.Thread(AddressOf Me.ExecuteEraseDisc)
                eraseThread.IsBackground = True
                eraseThread.Start
            End If
            
            Dim burnFiles As New List(Of KeyValuePair(Of String, String))
            
            For Each burnItem As CdBurnerPanel.BurnInfo In discItems
                burnFiles.Add(New KeyValuePair(Of String, String)(CType(If(burnItem.Mp3TempUrl.IsEmpty, burnItem.File.Url, burnItem.Mp3TempUrl), String), burnItem.TargetUrl.Location.Substring(1)))
            Next
            
            For Each folderPath As KeyValuePair(Of FolderLocation, Url) In artworkLookup
                
                If Not folderPath.Value.IsEmpty Then
                    burnFiles.Add(New KeyValuePair(Of String, String)(CType(folderPath.Value, String), folderPath.Key.Location.Substring(1) & "folder.jpg"))
                End If
                
            Next
            
            If eraseDisc Then
                ' Waiting only after the list is built lets the erase overlap that work.
                Me.eraseCompleted.WaitOne
                Me.eraseCompleted.Dispose
                Me.eraseCompleted = Nothing
                
                If (Not Me.eraseException Is Nothing) Then
                    Throw Me.eraseException
                End If
                
            End If
            
            Me.ShowStatus(Localisation.GetTranslation("Burn.msg.Prep", "Burn: Preparing Files"))
            DiscBurner.BurnDataDisc(Me.currentRecorder, CdBurnerPanel.BurnParameters.VolumeLabel, burnFiles, CdBurnerPanel.BurnParameters.WriteSpeed, True, CdBurnerPanel.BurnParameters.EjectMedia)
            
        Finally
            
            If ((Not eraseThread Is Nothing)  _
                        AndAlso eraseThread.IsAlive) Then
                eraseThread.Abort
            End If
            
            For Each burnItem As CdBurnerPanel.BurnInfo In discItems
                
                If Not burnItem.Mp3TempUrl.IsEmpty Then
                    StorageManager.DeleteFile(burnItem.Mp3TempUrl, True, True)
                End If
                
            Next
            
            For Each keyValue As KeyValuePair(Of FolderLocation, Url) In artworkLookup
                StorageManager.DeleteFile(keyValue.Value, True, True)
            Next
            
        End Try
        
    End Sub
    
    ''' <summary>
    ''' Burns one audio CD. Any non-blank disc is erased on a separate thread while each file is
    ''' decoded to a temporary PCM wave file, optionally scaled by its ReplayGain. The erase is
    ''' awaited before writing. The Finally deletes every temp wave file and aborts a still-running
    ''' erase.
    ''' </summary>
    Private Sub ExecuteBurnAudioCd(ByVal discItems As List(Of CdBurnerPanel.BurnInfo))
        
        Dim eraseThread As Threading.Thread = Nothing
        Dim burnFiles As New List(Of String)
        
        Try
            
            Dim eraseDisc As Boolean = Not Me.currentMedia.IsBlank
            
            If eraseDisc Then
                Me.ShowStatus(Localisation.GetTranslation("Burn.msg.Erase", "Burn: Erasing Disc"))
                Me.eraseCompleted = New Threading.ManualResetEvent(False)
                eraseThread = New Threading.Thread(AddressOf Me.ExecuteEraseDisc)
                eraseThread.IsBackground = True
                eraseThread.Start
            Else
                Me.ShowStatus(Localisation.GetTranslation("Burn.msg.Prep", "Burn: Preparing Files"))
            End If
            
            For Each burnItem As CdBurnerPanel.BurnInfo In discItems
                Dim sourceFile As MediaFile = burnItem.File
                Dim tempUrl As Url = FileLocation.GetTempUrl(".wav")
                burnFiles.Add(CType(tempUrl, String))
                Dim levelVolumeLevel As Double = 1
                
                ' Album gain is used when album levelling is chosen and an album value exists,
                ' otherwise track gain if present. Without a matching gain value the level stays
                ' 1, leaving the audio unchanged.
                If CdBurnerPanel.BurnParameters.LevelVolume Then
                    Dim gainValues As GainCollection = sourceFile.GetReplayGainValues(True)
                    
                    If (gainValues.Count = 0) Then
                        levelVolumeLevel = 1
                    ElseIf ((CdBurnerPanel.BurnParameters.LevelVolumeType = GainType.Album)  _
                                AndAlso gainValues.ContainsKey(GainType.Album)) Then
                        levelVolumeLevel = gainValues(GainType.Album).AdjustmentAmplification
                    ElseIf gainValues.ContainsKey(GainType.Track) Then
                        levelVolumeLevel = gainValues(GainType.Track).AdjustmentAmplification
                    End If
                    
                End If
                
                FileEncoder.Encode(sourceFile, FileCodec.Pcm, 0, CType(tempUrl, String), Nothing, levelVolumeLevel)
                Dim tempFileInfo As FileInfo = Win32.NativeIO.File.GetFileInformation(tempUrl)
                
                If ((tempFileInfo.Length Mod 2352) <> 0) Then  ' wav file may not be writable to an Audio cd if not exactly 2352 bytes 
                    ' Pads with zero bytes up to the next multiple of 2352: a 10000-byte file has
                    ' 592 bytes left over, so 1760 are added for 11760 = 5 * 2352. If opening or
                    ' writing throws, padding is retried up to 5 times, 100 ms apart; after that
                    ' the file is left unpadded.
                    Dim streamLength As Long = tempFileInfo.Length
                    Dim attempt As Integer = 1
                    
                    Do While (attempt <= 5)
                        
                        Try
                            
                            Using cdStream As IO.FileStream = Win32.NativeIO.File.OpenWriteStream(tempUrl, IO.FileMode.Open, IO.FileAccess.Write, IO.FileShare.None, 4096, False)
                                Dim numPaddingBytes As Integer = (2352 - CType((streamLength Mod 2352), Integer))
                                cdStream.SetLength((streamLength + numPaddingBytes))
                                cdStream.Seek(streamLength, IO.SeekOrigin.Begin)
                                
                                For i As Integer = 1 To numPaddingBytes
                                    cdStream.WriteByte(0)
                                Next
                                
                                cdStream.Close
                            End Using
                            
                            Exit Do
                            
                        Catch
                        End Try
                        
                        Threading.Thread.Sleep(100)
                        attempt = (attempt + 1)
                    Loop
                    
                End If
            Next
            
            If eraseDisc Then
                Me.eraseCompleted.WaitOne
                Me.eraseCompleted.Dispose
                Me.eraseCompleted = Nothing
                
                If (Not Me.eraseException Is Nothing) Then
                    Throw Me.eraseException
                End If
                
            End If
            
            Me.ShowStatus(Localisation.GetTranslation("Burn.msg.Write", "Burn: Writing"))
            ' Gap is 0 or 2 seconds, as set in BurnParameters. Ejection is left to the burner when
            ' EjectMedia is set.
            DiscBurner.BurnAudioCd(Me.currentRecorder, burnFiles, CdBurnerPanel.BurnParameters.WriteSpeed, CdBurnerPanel.BurnParameters.Gap, CdBurnerPanel.BurnParameters.EjectMedia)
            
        Finally
            
            For Each tempFile As String In burnFiles
                StorageManager.DeleteFile(CType(tempFile, Url), True, True)
            Next
            
            If ((Not eraseThread Is Nothing)  _
                        AndAlso eraseThread.IsAlive) Then
                eraseThread.Abort
            End If
            
        End Try
        
    End Sub
    
    ''' <summary>
    ''' Runs on its own thread. The exception is stored rather than thrown, so the waiting burn
    ''' thread can rethrow it, and the event is set in Finally so the waiter always wakes.
    ''' </summary>
    Private Sub ExecuteEraseDisc()
        
        Me.eraseException = Nothing
        
        Try
            DiscBurner.Erase(Me.currentRecorder)
            Me.currentMedia = DiscBurner.GetCurrentMedia(Me.currentRecorder)
        Catch ex As Exception
            Me.eraseException = ex
        Finally
            
            If Not Me.eraseCompleted Is Nothing Then
                Me.eraseCompleted.Set
            End If
            
        End Try
        
    End Sub
    
    ''' <summary>
    ''' Runs through MusicBeeApplication.Invoke between discs. A dialog hidden by auto-minimise is
    ''' shown, with its minimise box off, so the prompt has its owner on screen, and it is hidden
    ''' again after OK. Cancelling sets cancelButtonClicked, which ExecuteBurn checks, and turns the
    ''' button label back to Close.
    ''' </summary>
    Private Sub ExecuteBurnPrompt()
        
        Dim hiddenByUser As Boolean = Not Me.parentDialog.Visible
        
        If hiddenByUser Then
            Me.parentDialog.MinimizeBox = False
            Me.parentDialog.Visible = True
        End If
        
        Me.cancelButtonClicked = Not Me.PromptForDisc
        
        If Me.cancelButtonClicked Then
            Me.closeButton.Text = Localisation.CloseValue
        ElseIf hiddenByUser Then
            Me.parentDialog.Visible = False
            MusicBeeApplication.ActiveWindow.Activate
        End If
        
    End Sub
    
    ''' <summary>
    ''' Turns burner progress events into status messages, and shows nothing after a cancel. Erase
    ''' progress is reported in either mode. Audio CDs without gaps report disc-level percentages;
    ''' with gaps they report per-track writing and finishing. Data discs report preparing (task
    ''' "Add") or writing and finishing. Disc numbers appear only when totalDiscs is above 1, as in
    ''' "Burn: Writing Track 2-05...  40%".
    ''' </summary>
    Private Sub OnBurnProgress(ByVal taskId As String, ByVal subTask As String, ByVal trackNumber As Integer, ByVal percentCompleted As Integer, ByVal elapsedTime As Integer, ByVal remainingTime As Integer)
        
        If Me.cancelButtonClicked Then
            Return
        ElseIf (taskId = "Erase") Then
            Me.ShowStatus(String.Format(Localisation.GetTranslation("Burn.msg.Erase9", "Burn: Erasing Disc...  {0}%"), percentCompleted), False)
            Return
        End If
        
        If CdBurnerPanel.BurnParameters.IsAudioCd Then
            
            If CdBurnerPanel.BurnParameters.Gap = 0 Then
                Me.ShowStatus(String.Format(Localisation.GetTranslation("Burn.msg.Write9", "Burn: Writing Disc{0}...  {1}%"), If((Me.totalDiscs = 1), "", (" " & CStr(Me.burnDiscNo))), percentCompleted), False)
            Else
                
                Select Case subTask
                    Case "Writing"
                        Me.ShowStatus(String.Format(Localisation.GetTranslation("Burn.msg.WriteTr", "Burn: Writing Track {0}...  {1}%"), (If((Me.totalDiscs = 1), "", (CStr(Me.burnDiscNo) & "-")) & trackNumber.ToString("00")), percentCompleted), False)
                    Case "Finishing"
                        Me.ShowStatus(String.Format(Localisation.GetTranslation("Burn.msg.WriteFin", "Burn: Finishing Disc{0}"), If((Me.totalDiscs = 1), "", (" " & CStr(Me.burnDiscNo)))))
                End Select
                
            End If
            
        Else
            
            If (taskId = "Add") Then
                Me.ShowStatus(String.Format(Localisation.GetTranslation("Burn.msg.Prep9", "Burn: Preparing Files...  {0}%"), percentCompleted), False)
            Else
                
                Select Case subTask
                    Case "Writing"
                        Me.ShowStatus(String.Format(Localisation.GetTranslation("Burn.msg.Write9", "Burn: Writing Disc{0}...  {1}%"), If((Me.totalDiscs = 1), "", (" " & CStr(Me.burnDiscNo))), percentCompleted), False)
                    Case "Finishing"
                        Me.ShowStatus(String.Format(Localisation.GetTranslation("Burn.msg.WriteFin", "Burn: Finishing Disc{0}"), If((Me.totalDiscs = 1), "", (" " & CStr(Me.burnDiscNo)))))
                End Select
                
            End If
            
        End If
        
    End Sub
    
    ''' <summary>
    ''' Called by the task manager when the burn task ends. Success and cancel both close the panel
    ''' with OK, and source files are deleted only after a completed burn. Any other ending restores
    ''' the dialog and reports burnException, showing Unknown when none was kept and a
    ''' write-protection message for NotSupportedException.
    ''' </summary>
    Private Sub OnBurnCompleted(ByVal sender As TaskManager.TaskThread, ByVal normalCompletion As Boolean)
        Me.IsActive = False
        Me.task = Nothing
        Win32.FlashTaskBar(MusicBeeApplication.ActiveWindow.Handle)
        
        If Me.playSound.Checked Then
            
            If Settings.RipSettings.PlaySoundUrl.IsEmpty Then
                System.Media.SystemSounds.Asterisk.Play
            Else
                Player.PlaySound(Settings.RipSettings.PlaySoundUrl)
            End If
            
        End If
        
        If (normalCompletion OrElse Me.cancelButtonClicked) Then
            
            If (Me.deleteSourceFiles.Checked AndAlso Not Me.cancelButtonClicked) Then
                
                ' Only items valid for burn were written, so only those source files are deleted.
                For Each item As CdBurnerPanel.BurnInfo In Me.burnList
                    
                    If item.ValidForBurn Then
                        StorageManager.DeleteFile(item.File.Url, False, True)
                    End If
                    
                Next
                
            End If
            
            
            If Not Me.cancelButtonClicked Then
                MusicBeeMain.StatusActivityText = Localisation.GetTranslation("Burn.msg.compl", "Burn Completed")
            End If
            
            Me.OnPanelClosing(DialogResult.OK)
        Else
            Me.Cursor = Cursors.Default
            Me.actionButton.Visible = False
            Me.parentDialog.MinimizeBox = False
            Me.parentDialog.Visible = True
            ConfirmationDialog.ShowError((Localisation.GetTranslation("Burn.msg.Bfwtfe", "Burn failed with the following error:") _
                            & (Environment.NewLine & If((Me.burnException Is Nothing), "Unknown", If((TypeOf (Me.burnException) Is NotSupportedException), "Disc is write protected", Me.burnException.Message)))))
        End If
        
    End Sub
    
    ''' <summary>
    ''' Closes the panel with a Cancel result.
    ''' </summary>
    Private Sub closeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.OnPanelClosing(DialogResult.Cancel)
    End Sub
    
 End Class
