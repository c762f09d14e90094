' Shows and edits the tags of one or more selected media files in a themed panel. The constructor
' builds a seven-page tab control (skipped for the SameTab placement) and creates each control
' group. Tab changes attach that page's controls first and load its data afterwards. ShowFiles is
' the entry point for a new selection: it bumps the shared load counter, tears down or first-time
' themes the panel, loads the selection and moves the rows between the non-qualified and
' qualified-track layouts. Dispose bumps the same counter before releasing each control group, and
' event subscribers are kept in two delegate fields updated with lock-free compare-and-swap loops.
Imports System.Threading
Imports MusicBee.Media

Partial Friend NotInheritable Class TagEditorPanel2
    Inherits ThemedUserControl

    ''' <summary>
    ''' Subscribers added through AddChanged and removed through RemoveChanged; both swap the whole
    ''' delegate list atomically, so two threads subscribing at once cannot drop each other's
    ''' handler.
    ''' </summary>
    Private _changed As EventHandler
    ''' <summary>
    ''' Subscribers of type LyricsCallback, kept with the same compare-and-swap pattern as the
    ''' change handlers, through AddSaving and RemoveSaving.
    ''' </summary>
    Private _saving As LyricsCallback
    ''' <summary>
    ''' When more than one track is selected, GetDisplayTitle uses this flag to choose between the
    ''' "Album File with Cuesheet" and "Multiple Files" captions.
    ''' </summary>
    Public _isAlbumFile As Boolean = False
    ''' <summary>
    ''' Set to the stored-title box at the end of the constructor.
    ''' </summary>
    Public _primaryControl As Control = Nothing
    ''' <summary>
    ''' The selection's file. Clear sets it to Nothing, and ConfirmDiscardChanges, ShowFiles and the
    ''' info-tab handler all check for Nothing before using it.
    ''' </summary>
    Private _currentFile As MediaFile = Nothing
    Private ReadOnly _loadedNodes As List(Of PictureInfo) = New List(Of PictureInfo)()
    Private ReadOnly _changedTags As HashSet(Of TagCode) = New HashSet(Of TagCode)()
    ''' <summary>
    ''' When set and the panel has its own tabs, Dispose releases the lyrics and settings pages
    ''' directly. It also short-circuits the storage check in IsTagEditable.
    ''' </summary>
    Private _restrictedMode As Boolean = False
    ''' <summary>
    ''' True while the rows are shifted down for a qualified track. ShowFiles flips it at the same
    ''' moment it shifts, so the offset is applied once per change of layout and never stacks across
    ''' calls.
    ''' </summary>
    Private _isAudioLayout As Boolean = False
    Private _hasMixedSource As Boolean = False
    Private _showing As Boolean = False
    Private _firstTrack As MediaFile = Nothing
    ''' <summary>
    ''' Read by GetDisplayTitle; Nothing or an empty list yields an empty title.
    ''' </summary>
    Private _selectedTracks As IList(Of MediaFile) = Nothing
    Private _displayIndex As Integer
    ''' <summary>
    ''' IsTagEditable reads its sync and device-kind fields, so it must be set whenever that
    ''' method's first condition can hold.
    ''' </summary>
    Private _firstFormat As SyncDevice = Nothing
    Private _lyricsMode As FileType
    ''' <summary>
    ''' Starts True. SetActive acts only when the requested value differs from this one.
    ''' </summary>
    Private _active As Boolean = True
    Private ReadOnly _pendingPaths As List(Of FilePath2) = New List(Of FilePath2)()
    Private _pathsChanged As Boolean
    Private _lastFocused As Control = Nothing
    Private _selectedPicture As PictureInfo = Nothing
    Private _selectedPictureIndex As Integer = 0
    Private _pictureChanged As Boolean = False
    Private _pictureLoading As Boolean = False
    ''' <summary>
    ''' Stopped by StopBackgroundWork and again during Dispose.
    ''' </summary>
    Private ReadOnly _updateChecker As FileUpdateChecker = New FileUpdateChecker()
    ''' <summary>
    ''' Aborted and cleared by StopBackgroundWork, which then skips it on later calls.
    ''' </summary>
    Private _workerThread As Thread = Nothing
    Private ReadOnly _loadSignal As ManualResetEvent = New ManualResetEvent(False)
    Private _picturesLoaded As Boolean
    Private _initialized As Boolean = False
    ''' <summary>
    ''' Incremented atomically by ShowFiles and by Dispose. Comparing a value captured earlier with
    ''' the current one tells whether a new selection or disposal has happened since.
    ''' </summary>
    Private _loadGeneration As Integer = 0
    Private _loadedGeneration As Integer
    ''' <summary>
    ''' Filled by the artwork load. The artwork-tab handler reports it once in a message and then
    ''' sets it back to zero.
    ''' </summary>
    Private _corruptPictureCount As Integer
    ''' <summary>
    ''' Closed on Dispose. ShowFiles closes it when the panel is inactive and otherwise hands it the
    ''' new tracks.
    ''' </summary>
    Private _changeNotifier As InspectorForm = Nothing
    Private _artistEditor As ArtistEditorDialog = Nothing
    Private _artistEditorOpen As Boolean = False
    Private _suppressEvents As Boolean = False
    Private _pendingSkips As Integer
    Private _accumulatedSkips As Integer
    Private _playCountStart As Long
    Private _lastPlayedStart As Long
    Private _hoverControl As Control
    Private _anchor As FileServices.Anchor
    Private ReadOnly _placement As PanelPlacement = PanelPlacement.ContentPane
    Private ReadOnly _sortControlList As List(Of TooltipControl) = New List(Of TooltipControl)()
    ''' <summary>
    ''' VB array bounds are upper indexes, so this array and the next one each hold 20 slots (0 to
    ''' 19).
    ''' </summary>
    Private ReadOnly _leftLabels As CheckBoxControl2() = New CheckBoxControl2(19) {}
    Private ReadOnly _rightControls As TooltipControl() = New TooltipControl(19) {}
    Private ReadOnly _tabs As StyledTabControl
    Private ReadOnly _infoTab As FocusTabPage
    Private ReadOnly _tagsTab As FocusTabPage
    Private ReadOnly _contentTab As FocusTabPage
    Private ReadOnly _sortTab As FocusTabPage
    Private ReadOnly _artworkGroup As FocusTabPage
    Private ReadOnly _lyricsTab As FocusTabPage
    Private ReadOnly _settingsTab As FocusTabPage
    Private ReadOnly _errorProvider As ErrorProvider = New ErrorProvider()
    Private ReadOnly _explicitTags As HashSet(Of TagCode) = New HashSet(Of TagCode)()
    Private ReadOnly _editedControls As HashSet(Of Control) = New HashSet(Of Control)()
    Private ReadOnly _tagRowIndex As Dictionary(Of TagCode, Integer) = New Dictionary(Of TagCode, Integer)()
    Private _infoControls As TooltipControl()
    Private _infoRowCount As Integer
    Private ReadOnly _infoLabel1 As TextLabel = New TextLabel()
    Private ReadOnly _infoButton1 As AttachedButton = New AttachedButton()
    Private ReadOnly _formatLabel As TextLabel = New TextLabel()
    Private ReadOnly _formatButton As AttachedButton = New AttachedButton()
    Private ReadOnly _infoLabel3 As TextLabel = New TextLabel()
    Private ReadOnly _infoButton3 As AttachedButton = New AttachedButton()
    Private ReadOnly _infoLabel4 As TextLabel = New TextLabel()
    Private ReadOnly _infoButton4 As AttachedButton = New AttachedButton()
    Private ReadOnly _infoCheck1 As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _infoBox1 As TextBoxControl = New TextBoxControl()
    Private ReadOnly _infoLabel5 As TextLabel = New TextLabel()
    Private ReadOnly _infoButton5 As AttachedButton = New AttachedButton()
    Private ReadOnly _infoLabel6 As TextLabel = New TextLabel()
    Private ReadOnly _infoButton6 As AttachedButton = New AttachedButton()
    Private ReadOnly _infoLabel7 As TextLabel = New TextLabel()
    Private ReadOnly _infoBox2 As TextBoxControl = New TextBoxControl()
    Private ReadOnly _infoLabel8 As TextLabel = New TextLabel()
    Private ReadOnly _infoBox3 As TextBoxControl = New TextBoxControl()
    Private ReadOnly _infoLabel9 As TextLabel = New TextLabel()
    Private ReadOnly _infoButton9 As AttachedButton = New AttachedButton()
    Private ReadOnly _infoLabel10 As TextLabel = New TextLabel()
    Private ReadOnly _infoButton10 As AttachedButton = New AttachedButton()
    Private ReadOnly _infoLabel11 As TextLabel = New TextLabel()
    Private ReadOnly _infoButton11 As AttachedButton = New AttachedButton()
    Private ReadOnly _infoLabel12 As TextLabel = New TextLabel()
    Private ReadOnly _infoButton12 As AttachedButton = New AttachedButton()
    Private ReadOnly _infoLabel13 As TextLabel = New TextLabel()
    Private ReadOnly _infoButton13 As AttachedButton = New AttachedButton()
    Private ReadOnly _infoState As StaticStateControl = New StaticStateControl()
    Private ReadOnly _field1Label As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _field1Box As TextBoxControl = New TextBoxControl()
    Private ReadOnly _field2Label As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _field2Box As TextBoxControl = New TextBoxControl()
    Private ReadOnly _pictureCheck As CheckBoxControl2 = New CheckBoxControl2(True)
    Private ReadOnly _artworkImage As ImageBox = New ImageBox()
    ''' <summary>
    ''' VB runs field initialisers in declaration order, so the artwork image must stay declared
    ''' above this line or the menu would receive Nothing for both image arguments.
    ''' </summary>
    Private ReadOnly _trackMenu As TrackContextMenu = New TrackContextMenu(_artworkImage, New SessionEventHandler(AddressOf OnSearchStarted), New ItemEventHandler(AddressOf OnSearchCompleted), _artworkImage)
    Private ReadOnly _field3Label As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _field3Combo As ComboBoxControl = New ComboBoxControl()
    Private ReadOnly _titleLabel As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _storedTitle As TextBoxControl = New TextBoxControl()
    Private ReadOnly _field4Label As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _field4Box As TextBoxControl = New TextBoxControl()
    Private ReadOnly _field5Label As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _field5Box As TextBoxControl = New TextBoxControl()
    Private ReadOnly _field6Label As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _field6Box As TextBoxControl = New TextBoxControl()
    Private ReadOnly _field7Label As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _field7Box As TextBoxControl = New TextBoxControl()
    Private ReadOnly _field8Label As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _field8Box As TextBoxControl = New TextBoxControl()
    Private ReadOnly _tagsHeaderLabel As TextLabel = New TextLabel()
    Private ReadOnly _albumCaption As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _storedAlbum As TextBoxControl = New TextBoxControl()
    Private ReadOnly _albumEditor As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _field9Box As TextBoxControl = New TextBoxControl()
    Private ReadOnly _field10Label As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _field10Box As TextBoxControl = New TextBoxControl()
    Private ReadOnly _field11Label As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _field11Box As TextBoxControl = New TextBoxControl()
    Private ReadOnly _field12Label As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _field12Box As TextBoxControl = New TextBoxControl()
    Private ReadOnly _field13Label As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _field13Box As TextBoxControl = New TextBoxControl()
    Private ReadOnly _field14Label As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _field14Box As TextBoxControl = New TextBoxControl()
    Private ReadOnly _field15Label As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _field15Box As TextBoxControl = New TextBoxControl()
    Private ReadOnly _field16Label As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _field16Box As TextBoxControl = New TextBoxControl()
    Private ReadOnly _field17Label As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _field17Box As TextBoxControl = New TextBoxControl()
    Private ReadOnly _field18Label As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _composerLabel As TextBoxControl = New TextBoxControl()
    Private ReadOnly _field19Label As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _field19Box As TextBoxControl = New TextBoxControl()
    Private ReadOnly _field20Box As TextBoxControl = New TextBoxControl()
    Private ReadOnly _field21Label As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _field22Label As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _field22Box As TextBoxControl = New TextBoxControl()
    Private ReadOnly _field23Label As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _field23Box As TextBoxControl = New TextBoxControl()
    Private ReadOnly _ratingLabel As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _rating As RatingControl2 = New RatingControl2()
    Private ReadOnly _albumRatingLabel As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _albumRating As RatingControl2 = New RatingControl2()
    Private ReadOnly _moreButton As MessageButton = New MessageButton()
    Private _layoutPending As Boolean = False
    Private _fieldsLoaded As Boolean = False
    Private _tagControls As TooltipControl()
    Private _cachedText As String
    Private _extraControls As TooltipControl()
    Private _hiddenControls As TooltipControl()
    Private _tagsScrollHost As ScrollHost
    Private ReadOnly _detail1Label As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _detail1Box As TextBoxControl = New TextBoxControl()
    Private ReadOnly _detail2Label As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _detail2Box As TextBoxControl = New TextBoxControl()
    Private ReadOnly _detail3Label As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _detail3Box As TextBoxControl = New TextBoxControl()
    Private ReadOnly _detail4Label As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _detail4Combo As ComboBoxControl = New ComboBoxControl()
    Private ReadOnly _detail5Label As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _detail5Combo As ComboBoxControl = New ComboBoxControl()
    Private ReadOnly _detail6Label As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _detail6Box As TextBoxControl = New TextBoxControl()
    Private ReadOnly _detail7Label As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _detail7Combo As ComboBoxControl = New ComboBoxControl()
    Private ReadOnly _detail8Combo As ComboBoxControl = New ComboBoxControl()
    Private ReadOnly _detail8Label As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _detail9Label As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _detail9Box As TextBoxControl = New TextBoxControl()
    Private ReadOnly _languageLabel As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _languageBox As TextBoxControl = New TextBoxControl()
    Private _sortControlsAll As TooltipControl()
    Private ReadOnly _enableCustomSortCheck As CheckBoxControl2 = New CheckBoxControl2()
    Private ReadOnly _trackTitleLabel As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _trackTitleBox As TextBoxControl = New TextBoxControl()
    Private ReadOnly _titleSortLabel As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _titleSortBox As TextBoxControl = New TextBoxControl()
    Private ReadOnly _albumLabel As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _albumBox As TextBoxControl = New TextBoxControl()
    Private ReadOnly _albumSortLabel As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _albumSortBox As TextBoxControl = New TextBoxControl()
    Private ReadOnly _albumArtistLabel As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _albumArtistBox As TextBoxControl = New TextBoxControl()
    Private ReadOnly _albumArtistSortLabel As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _albumArtistSortBox As TextBoxControl = New TextBoxControl()
    Private ReadOnly _artistLabel As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _artistBox As TextBoxControl = New TextBoxControl()
    Private ReadOnly _artistSortLabel As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _artistSortBox As TextBoxControl = New TextBoxControl()
    Private ReadOnly _composerCaption As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _composerBox As TextBoxControl = New TextBoxControl()
    Private ReadOnly _composerSortLabel As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _composerSortBox As TextBoxControl = New TextBoxControl()
    Private ReadOnly _sortNoteLabel As TextLabel = New TextLabel()
    Private ReadOnly _editSortValuesButton As MessageButton = New MessageButton()
    Private _sortAsForm As SortAsForm
    Private _albumSortOverrides As Dictionary(Of String, String)
    Private _artistSortOverrides As Dictionary(Of String, String)
    ''' <summary>
    ''' The three sort messages are built once per instance from localised text, with line breaks so
    ''' that a value can sit between the prefix and the suffix.
    ''' </summary>
    Private ReadOnly _sortErrorPrefix As String = Localiser.GetText("aSort.msg.Tvincwtsv", "This value is not consistent with the custom sort value used by MusicBee for sorting the artist:") & Environment.NewLine
    Private ReadOnly _sortErrorSuffix As String = Environment.NewLine & Localiser.GetText("aSort.msg.YcetMdvbc", "You can edit the MusicBee database values by clicking the ""Edit Custom Sort Values..."" button.")
    Private ReadOnly _sortSaveNote As String = Localiser.GetText("aSort.msg.TnsvwbsMd", "The new custom sort value will be saved in the MusicBee database and used to sort all files for this artist")
    Private _enumLabels As List(Of EnumLabel)
    Private _enumIndex As Integer = 0
    Private ReadOnly _childPanels As List(Of ThemedUserControl) = New List(Of ThemedUserControl)()
    Private ReadOnly _pictureScrollHost As ScrollHost = New ScrollHost()
    ''' <summary>
    ''' Shared fields are initialised before any instance field, so the row height is ready here.
    ''' For example, a line height of 33 gives a row height of 20 and a spacing of 170 + 11 × 20 =
    ''' 390.
    ''' </summary>
    Private ReadOnly _pictureSpacing As Integer = 170 + 11 * _rowHeight
    Private _pictureControls As TooltipControl()
    Private _picturesDirty As Boolean
    Private _pictureDragging As Boolean
    Private ReadOnly _picture1Label As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _picture1Box As TextBoxControl = New TextBoxControl()
    Private ReadOnly _pictureOption1 As CheckBoxControl = New CheckBoxControl()
    Private ReadOnly _pictureOption2 As CheckBoxControl = New CheckBoxControl()
    Private ReadOnly _picture2Label As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _picture2Box As TextBoxControl = New TextBoxControl()
    Private ReadOnly _pictureCaption As CheckBoxControl2 = New CheckBoxControl2()
    Private ReadOnly _pictureButton As MessageButton = New MessageButton()
    Private _lyricsLoaded As Boolean
    Private _lyricsChanged As Boolean
    Private _dragBounds As Rectangle
    Private _lyricsThread As Thread
    Private _lyricsControls As Control()
    Private ReadOnly _lyricsCheck As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _volumeTrackBar As TrackBar = New TrackBar()
    Private ReadOnly _volumeLabel As TextLabel = New TextLabel()
    Private ReadOnly _volumeMinLabel As TextLabel = New TextLabel()
    Private ReadOnly _volumeMaxLabel As TextLabel = New TextLabel()
    Private ReadOnly _toolTip As ToolTip = New ToolTip()
    Private ReadOnly _setting1Label As CheckBoxControl2 = New CheckBoxControl2(False)
    Private ReadOnly _setting1Combo As ComboBoxControl = New ComboBoxControl()
    Private ReadOnly _setting2Label As CheckBoxControl2 = New CheckBoxControl2()
    Private ReadOnly _setting2Combo As ComboBoxControl = New ComboBoxControl()
    Private ReadOnly _setting3Label As CheckBoxControl2 = New CheckBoxControl2()
    Private ReadOnly _setting3Combo As ComboBoxControl = New ComboBoxControl()
    Private ReadOnly _setting4Label As CheckBoxControl2 = New CheckBoxControl2()
    Private ReadOnly _setting4Combo As ComboBoxControl = New ComboBoxControl()
    Private ReadOnly _setting5Label As CheckBoxControl2 = New CheckBoxControl2()
    Private ReadOnly _setting5Combo As ComboBoxControl = New ComboBoxControl()
    Private ReadOnly _setting6Label As CheckBoxControl2 = New CheckBoxControl2()
    Private ReadOnly _setting6Combo As ComboBoxControl = New ComboBoxControl()
    Private ReadOnly _setting7Label As CheckBoxControl2 = New CheckBoxControl2()
    Private ReadOnly _setting7Box As TextBoxControl = New TextBoxControl()
    Private ReadOnly _setting7Button As MessageButton = New MessageButton()
    Private ReadOnly _setting8Label As CheckBoxControl2 = New CheckBoxControl2()
    Private ReadOnly _setting8Box As TextBoxControl = New TextBoxControl()
    Private ReadOnly _setting8Button As MessageButton = New MessageButton()
    Private ReadOnly _playbackRanges As List(Of PlaybackTime()) = New List(Of PlaybackTime())()

    ''' <summary>
    ''' Shared across all instances, so the tab last chosen in any panel is the one ShowFiles
    ''' reopens. The default of 1 is the tags page.
    ''' </summary>
    Private Shared _lastTabIndex As Integer = 1
    ''' <summary>
    ''' Only the right inset is scaled to the display; the other three sides stay at 2 pixels.
    ''' </summary>
    Private Shared ReadOnly _fieldPadding As Padding = New Padding(2, 2, DisplayScale.ScaleTable(22), 2)
    Private Shared ReadOnly _ofText As String = Localiser.GetText("Tag.ctl.of", "of")
    ''' <summary>
    ''' Derived from the display line height; for example, 33 gives 20 here and 10 for the half row
    ''' below (integer division).
    ''' </summary>
    Private Shared ReadOnly _rowHeight As Integer = DisplayScale.LineHeight - 13
    Private Shared ReadOnly _halfRowHeight As Integer = (DisplayScale.LineHeight - 13) \ 2
    Private Shared ReadOnly _dropArtworkText As String = Localiser.GetText("Tag.ctl.dahorctp", "drag artwork here or right click to paste")
    ''' <summary>
    ''' Localised caption, loaded once and shared by every instance.
    ''' </summary>
    Private Shared ReadOnly _mixedText As String = Localiser.GetText("Tag.msg.Mixed", "Mixed")

    ''' <summary>
    ''' Builds the whole control tree inside one suspended layout pass. In SameTab placement no tab
    ''' control or pages are created, so those fields stay Nothing and every later use of them first
    ''' checks the placement.
    ''' </summary>
    Public Sub New(placement As PanelPlacement)
        Me.SuspendLayout()

        ' Automatic scaling is switched off; sizes in this class come from DisplayScale values
        ' instead.
        Me.AutoScaleMode = AutoScaleMode.None

        Me.Font = Fonts.BaseFont

        If placement <> PanelPlacement.SameTab Then
            ' Hidden until ShowFiles makes it visible for the first selection.
            Me.Visible = False

            _tabs = New StyledTabControl()
            _infoTab = New FocusTabPage()
            _tagsTab = New FocusTabPage()
            _contentTab = New FocusTabPage()
            _sortTab = New FocusTabPage()
            _artworkGroup = New FocusTabPage()
            _lyricsTab = New FocusTabPage()
            _settingsTab = New FocusTabPage()

            ' The order here fixes the tab indexes: info 0, tags 1, content 2, sort 3, artwork 4,
            ' lyrics 5, settings 6. The selected index below and the shared last-tab index rely on
            ' it.
            _tabs.Controls.AddRange(New Control() {_infoTab, _tagsTab, _contentTab, _sortTab, _artworkGroup, _lyricsTab, _settingsTab})

            _tabs.SizeMode = TabSizeMode.Normal
            _tabs.SelectedIndex = 1

            _tabs.AddClickHandler(New StyledTabControl.TabClickHandler(AddressOf OnTabClick))
            ' Handles a tab change in two passes: first the page's controls are attached, then the
            ' panel repaints, and only afterwards is the slower data loaded. This way the page
            ' appears before its values arrive.
            AddHandler _tabs.SelectedIndexChanged,
                New EventHandler(Sub(sender As Object, e As EventArgs)
                                     If _tabs.SelectedTab Is _infoTab Then
                                         AttachInfoControls()
                                     ElseIf _tabs.SelectedTab Is _contentTab Then
                                         ShowContentPane()
                                     ElseIf _tabs.SelectedTab Is _sortTab Then
                                         AttachSortControls()
                                     ElseIf _tabs.SelectedTab Is _lyricsTab Then
                                         AttachLyricsControls()
                                     ElseIf _tabs.SelectedTab Is _settingsTab Then
                                         AttachSettingsControls()
                                     End If
                                     ' Forces the attached controls to paint before the loading
                                     ' below blocks the UI thread.
                                     Me.Update()

                                     ' Info values are loaded only when a file is present, because
                                     ' the info page has nothing to show for an empty selection.
                                     If _tabs.SelectedTab Is _infoTab Then
                                         If _currentFile IsNot Nothing Then
                                             LoadInfoValues()
                                         End If
                                     ElseIf _tabs.SelectedTab Is _artworkGroup Then
                                         ' After the artwork load, any pictures that could not be
                                         ' read are reported in one message. A count of 1 uses the
                                         ' singular text; a count of 3 fills "{0}" with "3".
                                         RunLoad()
                                         Dim count As Integer = _corruptPictureCount
                                         If count <> 0 Then
                                             If count = 1 Then
                                                 MessageDialog.ShowInformation(Localiser.GetText("Tag.msg.Apicnleoii", "A picture is corrupted, no longer exists or is inaccessible."))
                                             Else
                                                 MessageDialog.ShowInformation(String.Format(Localiser.GetText("Tag.msg.pacnleoai", "{0} pictures are corrupted, no longer exist or are inaccessible."), _corruptPictureCount.ToString()))
                                             End If
                                         End If
                                         ' Cleared even when it is already zero, so revisiting the
                                         ' tab never repeats an old report.
                                         _corruptPictureCount = 0
                                     ElseIf _tabs.SelectedTab Is _lyricsTab Then
                                         LoadLyrics()
                                     End If
                                     ' The page takes focus first; on the tags page focus then
                                     ' moves to the title box with its text selected, ready to be
                                     ' overtyped.
                                     _tabs.SelectedTab.Focus()

                                     If _tabs.SelectedTab Is _tagsTab Then
                                         _storedTitle.FocusControl()
                                         _storedTitle.SelectText()
                                     ElseIf _tabs.SelectedTab Is _sortTab Then
                                         ResetSortFields()
                                     End If

                                     ' Saved in the shared field so that the next ShowFiles, on
                                     ' any instance, reopens this tab.
                                     _lastTabIndex = _tabs.SelectedIndex
                                 End Sub)
        End If

        Me.TabStop = False
        ' The read-only placement can still be assigned here because this is the constructor; it
        ' overrides the ContentPane default from the field initialiser.
        _placement = placement
        ' Each control group is created in turn. ApplyTabLayout runs after the main field controls
        ' exist and before the sort controls are built.
        InitializeInfoControls()
        InitializeFields()
        ApplyTabLayout()
        InitializeSortControls()
        LoadPictures()
        InitLyricsControls()
        InitVolumeControls()

        ' The tab control is added only when it was created above.
        If placement <> PanelPlacement.SameTab Then
            Me.Controls.AddRange(New Control() {_tabs})
        End If

        ' Pairs with the SuspendLayout at the top, so all the controls are laid out once.
        Me.ResumeLayout()

        _errorProvider.BlinkStyle = ErrorBlinkStyle.NeverBlink
        _primaryControl = _storedTitle
        ' Marks construction as complete; Clear resets this flag and ShowFiles sets it again.
        _initialized = True
    End Sub

    ''' <summary>
    ''' Lock-free subscribe: reads the current list, builds a new combined list, and stores it only
    ''' if the field still holds the list that was read. If another thread swapped it in between,
    ''' CompareExchange returns that newer list and the loop retries with it. Combining with Nothing
    ''' just yields the other delegate.
    ''' </summary>
    Public Sub AddChanged(handler As EventHandler)
        Dim current As EventHandler = _changed
        Dim previous As EventHandler
        Do
            previous = current
            Dim combined As EventHandler = CType([Delegate].Combine(previous, handler), EventHandler)
            current = Interlocked.CompareExchange(_changed, combined, previous)
        Loop While current IsNot previous
    End Sub

    ''' <summary>
    ''' Same retry loop as AddChanged but with Delegate.Remove. Removing a handler that is not
    ''' subscribed leaves the list as it was, and removing the last one leaves the field Nothing.
    ''' </summary>
    Public Sub RemoveChanged(handler As EventHandler)
        Dim current As EventHandler = _changed
        Dim previous As EventHandler
        Do
            previous = current
            Dim remaining As EventHandler = CType([Delegate].Remove(previous, handler), EventHandler)
            current = Interlocked.CompareExchange(_changed, remaining, previous)
        Loop While current IsNot previous
    End Sub

    ''' <summary>
    ''' Compare-and-swap subscribe for the saving callbacks, with the same retry rule as AddChanged.
    ''' </summary>
    Public Sub AddSaving(handler As LyricsCallback)
        Dim current As LyricsCallback = _saving
        Dim previous As LyricsCallback
        Do
            previous = current
            Dim combined As LyricsCallback = CType([Delegate].Combine(previous, handler), LyricsCallback)
            current = Interlocked.CompareExchange(_saving, combined, previous)
        Loop While current IsNot previous
    End Sub

    ''' <summary>
    ''' Compare-and-swap unsubscribe for the saving callbacks, with the same retry rule as
    ''' RemoveChanged.
    ''' </summary>
    Public Sub RemoveSaving(handler As LyricsCallback)
        Dim current As LyricsCallback = _saving
        Dim previous As LyricsCallback
        Do
            previous = current
            Dim remaining As LyricsCallback = CType([Delegate].Remove(previous, handler), LyricsCallback)
            current = Interlocked.CompareExchange(_saving, remaining, previous)
        Loop While current IsNot previous
    End Sub

    ''' <summary>
    ''' Bumps the load counter before anything is released, so work started for the current
    ''' selection can see it is stale. Any exception in the steps is swallowed, which skips the
    ''' remaining steps, but the Finally block always runs the base Dispose.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            Interlocked.Increment(_loadGeneration)
            _updateChecker.StopWorker()

            If _changeNotifier IsNot Nothing Then
                _changeNotifier.Close()
            End If

            ' Only in restricted mode with its own tabs are these two pages released here; in
            ' SameTab placement they were never created.
            If _restrictedMode AndAlso _placement <> PanelPlacement.SameTab Then
                _lyricsTab.Dispose()
                _settingsTab.Dispose()
            End If

            If _trackMenu IsNot Nothing Then
                _trackMenu.Dispose()
            End If

            DisposeInfoControls()
            DisposeControls()
            DisposeSortControls()
            ReloadPictures()
            DisposeLyricsControls()
            DisposeSettingsControls()
            _loadSignal.Dispose()
            _errorProvider.Dispose()
        Catch ex As Exception
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ''' <summary>
    ''' Only acts when an anchor is set. Each label or check box is told its position offset by the
    ''' parent's location; for example, a parent at (100, 50) and a child at (10, 20) give (110,
    ''' 70). The DirectCast requires both types to derive from TooltipControl, and Parent must not
    ''' be Nothing at this point.
    ''' </summary>
    Public Sub LayoutChildren()
        Dim origin As Point
        If _anchor IsNot Nothing Then
            origin = Me.Parent.Location
            For Each child As Control In Me.Controls
                If TypeOf child Is TextLabel OrElse TypeOf child Is CheckBoxControl2 Then
                    DirectCast(child, TooltipControl).SetOrigin(_anchor, New Point(origin.X + child.Left, origin.Y + child.Top))
                End If
            Next
            ' Repaints the panel and its children, but only once a window handle exists.
            If Me.IsHandleCreated Then
                Me.Invalidate(True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Bit 2 of the warning setting records that this hint has been shown. A value of 1 gives 1 And
    ''' 2 = 0, so the hint shows and the setting becomes 3; afterwards the test fails and the hint
    ''' is skipped.
    ''' </summary>
    Public Sub ShowMusicianCreditsHint()
        If (AppSettings2.MusicianCreditsWarning And 2) = 0 Then
            AppSettings2.MusicianCreditsWarning = AppSettings2.MusicianCreditsWarning Or 2
            MessageDialog.ShowInformation(Localiser.GetText("Tag.msg.MuscCred", "The Musician Credits custom field is edited using the Artist Splitter dialog (click ... on the artist field) and displayed using the ""Artists: Performers"" tag"))
        End If

        ' Puts the caret at the start of the title box with nothing selected, then focuses it.
        _storedTitle.SelectText(0, 0)
        _storedTitle.FocusControl()
    End Sub

    Public Function IsActive() As Boolean
        Return _active
    End Function

    ''' <summary>
    ''' In SameTab placement the whole control is enabled or disabled at once. Otherwise each
    ''' control group is switched separately.
    ''' </summary>
    Public Sub SetActive(active As Boolean)
        If active <> _active Then
            _active = active
            If _placement = PanelPlacement.SameTab Then
                Me.Enabled = _active
                Return
            End If

            SetInfoEnabled(_active)
            SetFieldsEnabled(_active)
            SetFieldsEnabled2(_active)
            SetSortControlsEnabled(_active)
            SetLyricsEnabled(_active)
            SetPictureControlsEnabled(_active)
            SetSettingsEnabled(_active)
        End If
    End Sub

    ''' <summary>
    ''' In VB, AndAlso binds tighter than OrElse, so the test reads (not restricted and the field
    ''' cannot be stored) or external writes are off. Only then does a sync-refresh format allow
    ''' editing, and even then not on a locked device; every other path returns False. The file path
    ''' is evaluated only when not in restricted mode.
    ''' </summary>
    Public Function IsTagEditable() As Boolean
        If Not _restrictedMode AndAlso Not AppState.CanStoreField(MediaKind.Music, _currentFile.Path) OrElse Not AppState.WriteExternalFiles Then
            If _firstFormat._refreshAfterSync Then
                Return Not (_firstFormat._deviceKind = DeviceKind.Locked)
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Judged by the first track only. Given operator precedence, it is a video, or it is an
    ''' external format whose tags are not supported.
    ''' </summary>
    Public Function IsVideoSelection() As Boolean
        If _firstTrack Is Nothing Then
            Return False
        End If
        Return _firstTrack.Category = MediaKind.Video OrElse TagReader.IsExternalFormat(_firstTrack.Path) AndAlso Not TagReader.IsExternalTagSupported(_firstTrack.Path)
    End Function

    ''' <summary>
    ''' Empty for no selection. For several tracks it returns an album-with-cuesheet or
    ''' multiple-files caption. For one track it returns its title tag, or the file name when that
    ''' tag is absent.
    ''' </summary>
    Public Function GetDisplayTitle() As String
        If _selectedTracks Is Nothing OrElse _selectedTracks.Count = 0 Then
            Return ""
        End If
        If _selectedTracks.Count > 1 Then
            If Not _isAlbumFile Then
                Return Localiser.GetText("Tag.msg.MuFi", "Multiple Files")
            End If
            Return Localiser.GetText("Tag.msg.AFwEC", "Album File with Cuesheet")
        End If
        If Not _selectedTracks(0).HasTagValue(TagCode.Title) Then
            Return _selectedTracks(0).Path.GetFileName()
        End If
        Return _selectedTracks(0).GetTagValue(TagCode.Title)
    End Function

    ''' <summary>
    ''' Returns No when there is nothing to save, clearing the dirty state. With autoSaving, the
    ''' user gets Yes or No: No discards, while Yes saves and returns Yes only if the save succeeds.
    ''' Otherwise the user gets Yes, No or Cancel; any result other than Yes or No, such as closing
    ''' the box, returns Cancel.
    ''' </summary>
    Public Function ConfirmDiscardChanges(autoSaving As Boolean, defaultAction As DialogResult) As DialogResult
        If Not HasChanges() OrElse _currentFile Is Nothing Then
            SetDirty(False)
            Return DialogResult.No
        End If
        If autoSaving Then
            If MessageDialog.ShowMessageBox(MessageDialog.ConfirmationTitle, MessageBoxIcon.Question, Localiser.GetText("Main.msg.Oomvhba-dy", "One or more values have been amended - do you want to save the changes?"), MessageBoxButtons.YesNo, defaultAction) = DialogResult.No Then
                SetDirty(False)
                Return DialogResult.No
            End If
            ' A failed save returns No and leaves the dirty state set.
            If Not SaveTags(True, False) Then
                Return DialogResult.No
            End If
            SetDirty(False)
            Return DialogResult.Yes
        End If
        Dim buttonClicked As DialogResult = MessageDialog.ShowMessageBox(MessageDialog.ConfirmationTitle, MessageBoxIcon.Question, Localiser.GetText("Main.msg.Oomvhba-dy", "One or more values have been amended - do you want to save the changes?"), MessageBoxButtons.YesNoCancel, defaultAction)
        If buttonClicked = DialogResult.Yes Then
            If Not SaveTags(True, False) Then
                Return DialogResult.No
            End If
            Return DialogResult.Yes
        ElseIf buttonClicked = DialogResult.No Then
            SetDirty(False)
            Return DialogResult.No
        End If
        Return DialogResult.Cancel
    End Function

    ''' <summary>
    ''' Drops the initialised flag before resetting, then forgets the file; ShowFiles sets the flag
    ''' again.
    ''' </summary>
    Public Sub Clear()
        _initialized = False
        ResetState()
        _currentFile = Nothing
    End Sub

    ''' <summary>
    ''' Returns every control group and the selection state to empty, and finishes by clearing the
    ''' dirty state. The current file is left alone here; Clear drops it separately.
    ''' </summary>
    Public Sub ResetState()
        _showing = False
        _hasMixedSource = False
        _selectedPicture = Nothing
        _selectedPictureIndex = 0
        _picturesLoaded = False
        _lastFocused = Nothing
        _pendingPaths.Clear()
        _pathsChanged = False
        ResetInfoControls()
        ClearFields()
        ClearFields2()
        ApplyEnabledState()
        ClearPictureFlow()
        ResetLyricsControls()
        ResetSettingsControls()
        ' In SameTab placement the controls sit directly on this panel, so their edited check
        ' boxes are unticked here.
        If _placement = PanelPlacement.SameTab Then
            ResetEditedFlags(Me.Controls)
        End If
        SetDirty(False)
    End Sub

    ''' <summary>
    ''' Unticks only the check boxes that carry a Tag, and only among the direct children passed in;
    ''' nested controls are not visited. Every item must be a Control, or the loop cast fails.
    ''' </summary>
    Private Sub ResetEditedFlags(items As IEnumerable)
        For Each item As Control In items
            Dim field As CheckBoxControl2 = TryCast(item, CheckBoxControl2)
            If field IsNot Nothing AndAlso field.Tag IsNot Nothing Then
                field.Checked = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Enables every group regardless of the active flag, and leaves that flag unchanged.
    ''' </summary>
    Public Sub RefreshAll()
        SetInfoEnabled(True)
        SetFieldsEnabled(True)
        SetFieldsEnabled2(True)
        SetSortControlsEnabled(True)
        SetPictureControlsEnabled(True)
        SetLyricsEnabled(True)
        SetSettingsEnabled(True)
    End Sub

    Public Sub RefreshLayout()
        RefreshLabels()
    End Sub

    ''' <summary>
    ''' Aborts the worker thread and clears the reference, so a second call does nothing for it.
    ''' </summary>
    Public Sub StopBackgroundWork()
        _updateChecker.StopWorker()
        If _workerThread IsNot Nothing Then
            _workerThread.Abort()
            _workerThread = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Single-file form: wraps the file in a one-element array and never forces a reload.
    ''' </summary>
    Public Sub ShowFiles(file As MediaFile, focus As Boolean)
        ShowFiles(New MediaFile() {file}, focus, False)
    End Sub

    Public Sub ShowFiles(files As IList(Of MediaFile), focus As Boolean, reload As Boolean)
        ' Marks any earlier load as stale before the new selection starts.
        Interlocked.Increment(_loadGeneration)
        ' Remembered so focus can be handed back afterwards when the caller did not ask for focus.
        Dim focusedControl As Control = FileServices.GetFocusedControl()
        ' On later calls the previous selection's background work and open drop-downs are shut
        ' down. On the first call the placement layout and theme are applied instead.
        If _isThemeApplied Then
            StopBackgroundWork()
            ComboBoxControl.CloseAllDropDowns()
        Else
            ApplyPlacementLayout(_placement)
            ApplyTheme()
        End If
        LoadSelection(files, reload)
        ' With no file or a non-qualified track, any downward shift is undone. In ContentPane the
        ' offset is one text row plus 2 pixels, otherwise plus 3; for example, a row height of 20
        ' gives 22 or 23 pixels.
        If _currentFile Is Nothing OrElse Not TagReader.IsQualifiedTrack(_currentFile) Then
            _formatLabel.Text = Localiser.GetText("Tag.ctl.tave", "tag version:")
            _albumCaption.Text = Localiser.GetText("Tag.ctl.album:", "album:")
            If _isAudioLayout Then
                _isAudioLayout = False
                OffsetControls(-(If(_placement = PanelPlacement.ContentPane, TextBoxControl.RowHeight + 2, TextBoxControl.RowHeight + 3)))
                _albumEditor.SetEnabled(True)
                _field9Box.SetEnabled(True)
                _field19Label.SetEnabled(True)
                _field19Box.SetEnabled(True)
            End If
            _field3Label.SetEnabled(False)
            _field3Combo.SetEnabled(False)
            _field10Label.SetEnabled(False)
            _field10Box.SetEnabled(False)
            _field11Label.SetEnabled(False)
            _field11Box.SetEnabled(False)
        ElseIf Not _isAudioLayout Then
            _isAudioLayout = True
            _formatLabel.Text = Localiser.GetText("Tag.ctl.vformat:", "format:")
            OffsetControls(If(_placement = PanelPlacement.ContentPane, TextBoxControl.RowHeight + 2, TextBoxControl.RowHeight + 3))
            _field3Label.SetEnabled(True)
            _field3Combo.SetEnabled(True)
            _field19Label.SetEnabled(False)
            _field19Box.SetEnabled(False)
        End If

        ' The notifier follows the selection: it is closed while the panel is inactive, and
        ' otherwise receives all the files or just the current one.
        If _changeNotifier IsNot Nothing Then
            If Not IsActive() Then
                _changeNotifier.Close()
            ElseIf files.Count > 1 Then
                _changeNotifier.AddTracks(files)
            Else
                _changeNotifier.AddTrack(_currentFile)
            End If
        End If
        Me.Visible = True
        ' Reopens the tab last chosen in any instance.
        If _placement <> PanelPlacement.SameTab Then
            _tabs.SelectedIndex = _lastTabIndex
        End If
        If focus Then
            Me.Focus()
            ' The title box gets focus only when the tag fields are visible: in SameTab placement,
            ' or when the tags page is selected.
            If _placement = PanelPlacement.SameTab OrElse _tabs.SelectedTab Is _tagsTab Then
                _storedTitle.FocusControl()
                _storedTitle.SelectText()
            End If
        End If
        ' The album rating can be edited only while automatic album ratings are off.
        _albumRating.EnabledFlag = Not TagSettings.TagWriteSettings.AutoCalcAlbumRatings
        ' When focus was not requested, the control that held it before the update gets it back.
        If Not focus AndAlso focusedControl IsNot Nothing Then
            focusedControl.Focus()
        End If
        _initialized = True
    End Sub
End Class
