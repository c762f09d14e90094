/*
 * A player display control that lays out configurable elements, caches data about the playing
 * track and repaints itself as the player reports changes. Player notifications may arrive on any
 * thread, so RunOnPanelThread re-queues them on the control's thread; they then reload the track's
 * tags, artwork, lyrics, lists and sound graph before invalidating. PerformElementLayout turns
 * each element's settings into bounds and swaps in new active, click and auto-hide lists together
 * under activeElementsLock. Start creates the timers that Suspend, Resume and Close later stop,
 * restart or dispose. ShowFullScreen and ExitFullScreen move the control between its windowed
 * parent and a borderless form, saving and restoring its placement.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.IO;
using System.Threading;
using System.Windows.Forms;

namespace ObvaTo
{
    public partial class Plugin
    {
        internal sealed partial class TheatrePanel : Control
        {
            /// <summary>
            /// Cap on the rows of the now-playing list read in one call of
            /// SetCurrentNowPlayingList; with startIndex 10 and 100 tracks, indexes 10 to 57 are
            /// read.
            /// </summary>
            private const int TrackListWindow = 48;

            /// <summary>
            /// When set, Close does not ask the player to remove the panel, since the layout
            /// hosting it holds it.
            /// </summary>
            private readonly bool isEmbeded;
            /// <summary>
            /// Set by Suspend and cleared by Resume; only read through IsSuspended.
            /// </summary>
            private bool isSuspended;
            /// <summary>
            /// Every element of the loaded view, closed auto-hide panels included; the per-frame
            /// lists are built from it by PerformElementLayout.
            /// </summary>
            private Element[] elements;
            private Element[] defaultElements;
            /// <summary>
            /// Guards the joint swap of activeElements and the click and auto-hide lists;
            /// GetActiveElement copies the array reference instead of taking it.
            /// </summary>
            private readonly object activeElementsLock = new object();
            /// <summary>
            /// Each picture has its own lock, so replacing one never waits on another.
            /// </summary>
            private readonly object backgroundImageLock = new object();
            private readonly object albumCoverImageLock = new object();
            private readonly object artistPictureImageLock = new object();
            private readonly object galleryPictureImageLock = new object();
            /// <summary>
            /// Off-screen buffer for the background elements; its size stands in for the client
            /// size while the control has none, and Dispose releases it.
            /// </summary>
            private GdiBuffer background;
            private string defaultBackgroundImageFilename;
            /// <summary>
            /// All pictures of the rotation; rotationRemainingList holds those not yet shown in the
            /// current round and is refilled from this list once it runs empty.
            /// </summary>
            private List<string> rotationList = new List<string>();
            private List<string> rotationRemainingList = new List<string>();
            private readonly Random rotationRandom = new Random();

            private Color backgroundColor;
            private Color backgroundFillColor;
            private AspectStyle backgroundAspectRatio;
            private Color borderColor;
            /// <summary>
            /// The cover, its blurred copy and its size are replaced together under
            /// albumCoverImageLock, so they always describe the same picture.
            /// </summary>
            private Bitmap albumCover;
            private Bitmap blurredAlbumCover;
            private Size albumCoverSize;
            /// <summary>
            /// One entry per collage or album-picture element, in layout order, replaced as a whole
            /// list.
            /// </summary>
            private List<AlbumCoverItem> albumCoverList = new List<AlbumCoverItem>();
            /// <summary>
            /// Path of the artist picture file, or null when there is none on disk.
            /// </summary>
            private string artistPictureCacheUrl;

            private bool showSpectrumVisualiser;
            private bool defaultShowSpectrumVisualiser;
            private bool showSoundGraph;
            private bool defaultShowSoundGraph;
            private Color soundGraphFg;
            private Color soundGraphFg2;
            private Color soundGraphBg;
            private Color soundGraphBg2;
            private Color soundGraphBdr;
            private Color defaultSoundGraphFg;
            private Color defaultSoundGraphFg2;
            private Color defaultSoundGraphBg;
            private Color defaultSoundGraphBg2;
            private Color defaultSoundGraphBdr;
            /// <summary>
            /// Resized to the sound graph bitmap's width, at least 2 values, each time loading
            /// starts.
            /// </summary>
            private float[] soundGraphData = new float[0];
            private float[] peakSoundGraphData = new float[0];
            /// <summary>
            /// False until the sound graph data for the playing track is in; a new track, a resized
            /// graph bitmap or a new load clears it.
            /// </summary>
            private bool soundGraphLoaded;
            private int soundGraphPlayerIndex;
            private int soundGraphPlayerX;
            /// <summary>
            /// Set to tell the sound graph worker to stop; LoadSoundGraph clears it before starting
            /// a new worker.
            /// </summary>
            private bool isSoundGraphAborting;
            /// <summary>
            /// Fixed 1024 samples; the scaled arrays hold one value per bar and are sized by
            /// PerformElementLayout.
            /// </summary>
            private float[] fftData = new float[1024];
            private double[] scaledFftData = new double[0];
            /// <summary>
            /// Peak values kept beside each scaled bar.
            /// </summary>
            private double[] peakScaledFftData = new double[0];
            private int defaultFftBucketCount;

            private Rectangle spectrumVisualiserBounds;
            private Rectangle timeBounds;
            private Rectangle progressPositionBounds;
            private Rectangle progressPositionAndDurationBounds;
            private Rectangle playerBarPositionBounds;
            private Rectangle playerControlsBounds;
            private Rectangle progressBarBounds;

            private int progressButtonX;
            /// <summary>
            /// Set to -1000 on each track change, a value no playing position takes.
            /// </summary>
            private int progressPosition;
            /// <summary>
            /// " / " plus the formatted duration, or empty when the duration is unknown.
            /// </summary>
            private string durationText = "";
            private Bitmap progressSlider;
            private Font progressSliderFont;
            private Bitmap progressButtonImage;
            private readonly Dictionary<string, Font> cachedFonts = new Dictionary<string, Font>();
            private readonly Dictionary<string, int> cachedFontHeights = new Dictionary<string, int>();
            private Bitmap[] prevTrackImage;
            private Bitmap[] playImage;
            private Bitmap[] pauseImage;
            private Bitmap[] nextTrackImage;
            private Bitmap[] playerMenuButtonImage;
            private Bitmap playerSettingsImage;
            private Bitmap volumeSpeakerImage;
            private Bitmap volumeSpeakerMuteImage;
            private Bitmap volumeSliderImage;
            private Bitmap volumeButtonImage;
            /// <summary>
            /// True at first, forced false for panels that are not standalone, and reset to
            /// isStandAlonePanel whenever the player stops playing.
            /// </summary>
            private bool showPlayerControls = true;
            private bool playerMenuOpen;
            /// <summary>
            /// Forms timers, so their ticks run on the control's thread; null before Start and
            /// after Close.
            /// </summary>
            private System.Windows.Forms.Timer progressTimer;
            private System.Windows.Forms.Timer autoSwitchTimer;

            /// <summary>
            /// Built lazily by GetPlayerBarElement and reused when the view has no player bar.
            /// </summary>
            private Element defaultPlayerBarElement;
            /// <summary>
            /// Tags of the playing track cached by field; every access takes its lock, and a track
            /// change or tag notification clears it.
            /// </summary>
            private readonly Dictionary<MetaDataType, string> trackTags = new Dictionary<MetaDataType, string>();
            /// <summary>
            /// Non-null exactly while the panel is shown full screen; the three fields after it
            /// keep the windowed placement that ExitFullScreen restores.
            /// </summary>
            private Form fullScreenForm;
            private Control windowedParent;
            private Rectangle windowedBounds;
            private DockStyle windowedDock;

            /// <summary>
            /// isStandAlonePanel: a panel that takes the player's controls (menu and embedded
            /// panels); a screen-saver panel is not, and any click on it closes the windows.
            /// isEmbeded: a panel hosted in a player layout, with its views in
            /// Plugins\TheaterMode.Embeded.
            /// </summary>
            public TheatrePanel(Rectangle bounds, bool isStandAlonePanel, bool isEmbeded, string settingsFilename, string backgroundFilename, string rotationFolder)
            {
                // The control paints everything itself, double-buffered, and repaints whenever it
                // is resized.
                SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.UserPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw, true);

                this.isStandAlonePanel = isStandAlonePanel;
                this.isEmbeded = isEmbeded;

                lyricsPanel = new ScrollablePanel();
                tracksPanel = new ScrollablePanel();
                artistInfoPanel = new ScrollablePanel();
                playlistTracks = new List<string[]>();
                autoHideElements = new List<Element>();
                autoHideClickToOpen = new List<BoundedClickFunction>();
                autoSwitchFunctions = new List<FunctionDefinition>();
                clickFunctionList = new List<BoundedClickFunction>();
                characterMap = new Dictionary<string, char>();
                bitmapCache = new Dictionary<string, Bitmap>();
                // Starts empty rather than null so GetActiveElement can loop over it before the
                // first layout.
                activeElements = new Element[0];

                BackColor = Color.Black;

                // Empty bounds mean the panel fills its parent; otherwise it takes the given
                // rectangle.
                if (bounds.IsEmpty)
                    Dock = DockStyle.Fill;
                else
                    Bounds = bounds;

                // Created before the settings load, since PerformElementLayout falls back to its
                // size when the control has no client area yet.
                background = new GdiBuffer(this);
                playerSettingsImage = CreateSettingsImage();

                // Every path passes through LocalPath first, so backslash paths open on any
                // system.
                LoadDefaultSettings(bounds, LocalPath(settingsFilename), LocalPath(backgroundFilename), LocalPath(rotationFolder));

                // Only standalone panels start with the player controls shown.
                if (!isStandAlonePanel)
                    showPlayerControls = false;

                SetPlayerPanelElements();
                SetProgressBarImages();
            }

            /// <summary>
            /// The plug-in builds its paths with backslashes; pictures are opened by the graphics
            /// library, which takes only the system's own separator.
            /// </summary>
            private static string LocalPath(string path)
            {
                // A null path stays null; "Plugins\a.png" becomes "Plugins/a.png" where the
                // separator is a slash and is unchanged on Windows.
                return (path == null ? null : path.Replace('\\', Path.DirectorySeparatorChar));
            }

            public string ActiveSettingsFilename { get; set; }

            private string ActiveBackgroundFilename { get; set; }

            private string ActiveRotationFolder { get; set; }

            public bool IsSuspended
            {
                get { return isSuspended; }
            }

            public bool IsFullScreenMode
            {
                // True whenever the borderless full-screen form exists.
                get { return (fullScreenForm != null); }
            }

            #region Lifecycle

            /// <summary>
            /// Loads the playing track and starts the progress and auto-switch timers.
            /// </summary>
            public void Start()
            {
                // Progress ticks every 50 ms, twenty times a second; the auto-switch check runs
                // every 500 ms.
                progressTimer = new System.Windows.Forms.Timer();
                progressTimer.Interval = 50;
                progressTimer.Tick += progressTimer_Tick;

                autoSwitchTimer = new System.Windows.Forms.Timer();
                autoSwitchTimer.Interval = 500;
                autoSwitchTimer.Tick += autoSwitchTimer_Tick;

                // The track is loaded before the timers start, so the first tick already sees its
                // duration and position.
                SetCurrentTrackInfo();

                progressTimer.Start();
                autoSwitchTimer.Start();
            }

            /// <summary>
            /// Hides the panel and stops its timers, keeping its state for Resume.
            /// </summary>
            public void Suspend()
            {
                // Suspend and Resume skip timers that are null, so before Start they only toggle
                // visibility and state.
                isSuspended = true;

                if (progressTimer != null)
                    progressTimer.Stop();
                if (autoSwitchTimer != null)
                    autoSwitchTimer.Stop();

                Visible = false;
            }

            /// <summary>
            /// Shows a suspended panel again with the track now playing.
            /// </summary>
            public void Resume()
            {
                isSuspended = false;
                Visible = true;

                // The track may have changed while the panel was hidden, so everything is reloaded
                // before the timers restart.
                SetCurrentTrackInfo();

                if (progressTimer != null)
                    progressTimer.Start();
                if (autoSwitchTimer != null)
                    autoSwitchTimer.Start();
            }

            /// <summary>
            /// Stops the timers, leaves full screen, takes the panel out of the window and
            /// releases it.
            /// </summary>
            public void Close()
            {
                // Set first, so RunOnPanelThread drops queued notifications and OnResize and
                // ExitFullScreen skip the layout during teardown.
                isPanelClosing = true;
                // Stops a sound graph worker that may still be reading.
                isSoundGraphAborting = true;

                if (progressTimer != null)
                {
                    progressTimer.Dispose();
                    // Nulled so that Dispose, called at the end, does not dispose the timers a
                    // second time.
                    progressTimer = null;
                }

                if (autoSwitchTimer != null)
                {
                    autoSwitchTimer.Dispose();
                    autoSwitchTimer = null;
                }

                // Leaving full screen first returns the panel to its parent and disposes the
                // borderless form.
                if (fullScreenForm != null)
                    ExitFullScreen();

                // Embedded panels belong to the host layout, so only other panels are removed
                // through the player; a failure there is ignored so closing goes on.
                if (!isEmbeded && mbApiInterface.MB_RemovePanel != null)
                {
                    try
                    {
                        mbApiInterface.MB_RemovePanel(this);
                    }
                    catch (Exception)
                    {
                    }
                }

                if (Parent != null)
                    Parent.Controls.Remove(this);

                Dispose();
            }

            /// <summary>
            /// Releases the timers and the background buffer when disposing from code; the base
            /// class then releases the control itself.
            /// </summary>
            protected override void Dispose(bool disposing)
            {
                if (disposing)
                {
                    if (progressTimer != null)
                        progressTimer.Dispose();
                    if (autoSwitchTimer != null)
                        autoSwitchTimer.Dispose();
                    if (background != null)
                        background.Dispose();
                }

                base.Dispose(disposing);
            }

            /// <summary>
            /// Moves the panel into a borderless window over the screen that the dock setting
            /// chooses: the player's screen, the primary or the secondary one.
            /// </summary>
            public void ShowFullScreen()
            {
                // A second call while already full screen does nothing.
                if (fullScreenForm != null)
                    return;

                Screen screen;

                switch (fullScreenDock)
                {
                    case FullscreenDockType.PrimaryScreen:
                        screen = Screen.PrimaryScreen;
                        break;
                    // Takes the first screen that is not primary, or the primary one when only one
                    // screen exists.
                    case FullscreenDockType.SecondaryScreen:
                        screen = Screen.PrimaryScreen;
                        foreach (Screen s in Screen.AllScreens)
                        {
                            if (!s.Primary)
                            {
                                screen = s;
                                break;
                            }
                        }
                        break;
                    // By default the panel covers the screen that holds the player's main window.
                    default:
                        screen = Screen.FromHandle(mbApiInterface.MB_GetWindowHandle());
                        break;
                }

                // The windowed parent, bounds and dock are saved before the move so ExitFullScreen
                // can put the panel back.
                windowedParent = Parent;
                windowedBounds = Bounds;
                windowedDock = Dock;

                Form form = new Form();

                form.FormBorderStyle = FormBorderStyle.None;
                form.StartPosition = FormStartPosition.Manual;
                form.Bounds = screen.Bounds;
                form.ShowInTaskbar = false;
                form.BackColor = Color.Black;
                form.Text = Name;
                // KeyPreview lets the form see Escape even when a child control has focus; Escape
                // then toggles, which leaves full screen.
                form.KeyPreview = true;
                form.KeyDown += (sender, e) =>
                {
                    if (e.KeyCode == Keys.Escape)
                        ToggleFullScreen();
                };

                // Set before the panel moves, so IsFullScreenMode already reports full screen
                // during the resize that the move causes.
                fullScreenForm = form;

                if (windowedParent != null)
                    windowedParent.Controls.Remove(this);

                Dock = DockStyle.Fill;
                form.Controls.Add(this);
                form.Show();

                // The new screen size gives new element bounds, progress images and background.
                RefreshLayout();
            }

            private void ExitFullScreen()
            {
                Form form = fullScreenForm;

                // Cleared before the panel moves back, so IsFullScreenMode reports windowed during
                // the re-parenting.
                fullScreenForm = null;
                form.Controls.Remove(this);

                Dock = windowedDock;

                // Only an undocked panel needs its old bounds; a docked one is sized by its
                // parent.
                if (windowedDock == DockStyle.None)
                    Bounds = windowedBounds;

                // If the parent was disposed while full screen, the panel stays without a parent.
                if (windowedParent != null && !windowedParent.IsDisposed)
                    windowedParent.Controls.Add(this);

                // The panel is removed before the form is disposed, since disposing a form also
                // disposes the controls it still contains.
                form.Close();
                form.Dispose();

                // During Close the control is about to be disposed, so no layout is done.
                if (!isPanelClosing)
                    RefreshLayout();
            }

            private void ToggleFullScreen()
            {
                if (fullScreenForm != null)
                    ExitFullScreen();
                else
                    ShowFullScreen();
            }

            protected override void OnResize(EventArgs e)
            {
                base.OnResize(e);

                // A resize before the view is loaded, or during Close, is ignored.
                if (elements != null && !isPanelClosing)
                    RefreshLayout();
            }

            private void RefreshLayout()
            {
                // Element bounds are recomputed first, then the progress images and background are
                // rebuilt and the whole control is repainted.
                PerformElementLayout(false);
                SetProgressBarImages();
                SetBackgroundImage(false);
                Invalidate();
            }

            #endregion

            #region Player events

            /// <summary>
            /// Runs the call on the panel's thread when a notification arrives on another one.
            /// </summary>
            private bool RunOnPanelThread(MethodInvoker method)
            {
                // True means the caller must return: the call was dropped because the panel is
                // gone, or queued on the control's thread; false means the caller is already on
                // that thread and goes on. A notification from the player's thread is queued and
                // returns true; the queued call then finds InvokeRequired false and runs its body.
                if (IsDisposed || isPanelClosing)
                    return true;

                if (InvokeRequired)
                {
                    try
                    {
                        // BeginInvoke throws InvalidOperationException when the control has no
                        // window handle; the notification is then dropped.
                        BeginInvoke(method);
                    }
                    catch (InvalidOperationException)
                    {
                    }

                    return true;
                }

                return false;
            }

            /// <summary>
            /// A new track begins: any sound graph still loading for the last one is dropped,
            /// and the rotation moves to its next picture.
            /// </summary>
            public void InitiatePendingTrackDownloads()
            {
                // A worker still loading the last track's sound graph is told to stop, and the
                // graph counts as not loaded.
                isSoundGraphAborting = true;
                soundGraphLoaded = false;

                // With rotation pictures A, B and C, the remaining list is refilled with all
                // three, one is drawn at random and removed, and the next calls draw from the
                // other two, so each picture shows once per round.
                if (rotationList.Count > 0)
                {
                    if (rotationRemainingList.Count == 0)
                        rotationRemainingList.AddRange(rotationList);

                    int index = rotationRandom.Next(rotationRemainingList.Count);
                    string picture = rotationRemainingList[index];

                    rotationRemainingList.RemoveAt(index);

                    // With a picture gallery element the picture goes to the gallery; otherwise it
                    // becomes the background image.
                    if (GetElement(ElementType.PictureGallery) != null)
                    {
                        lock (galleryPictureImageLock)
                            galleryPictureCacheUrl = picture;
                    }
                    else
                        ActiveBackgroundFilename = picture;
                }
            }

            /// <summary>
            /// Reads the playing track: its tags, duration, artwork, artist picture, lyrics and
            /// sound graph, and the now-playing list around it.
            /// </summary>
            public void SetCurrentTrackInfo()
            {
                if (RunOnPanelThread(SetCurrentTrackInfo))
                    return;

                // Null when nothing is playing; then the duration is 0, tags read as empty and no
                // artwork, lyrics or sound graph load.
                lastUrl = mbApiInterface.NowPlaying_GetFileUrl();

                // The cached tags belong to the previous track, so GetTag must read them again.
                lock (trackTags)
                    trackTags.Clear();

                durationMs = (lastUrl == null ? 0 : mbApiInterface.NowPlaying_GetDuration());
                // A zero duration gives an empty text; a known one gives " / " and the formatted
                // value.
                durationText = (durationMs > 0 ? " / " + GetFormatedValue(durationMs) : "");
                progressPosition = -1000;
                progressButtonX = -1;

                // Loaded in this order, with the background rebuilt last, because the background
                // can show the album cover that LoadArtwork has just replaced.
                LoadArtwork();
                LoadArtistPicture();
                LoadLyrics();
                SetNextPlayingList();
                SetCurrentAlbumInfo();
                LoadSoundGraph();

                SetBackgroundImage(false);
                Invalidate();
            }

            public void SetPlayState()
            {
                if (RunOnPanelThread(SetPlayState))
                    return;

                // While playing the controls are left as they are; otherwise they show on
                // standalone panels only.
                if (mbApiInterface.Player_GetPlayState() != PlayState.Playing)
                    showPlayerControls = isStandAlonePanel;

                Invalidate();
            }

            public void SetNowPlayingListStopped()
            {
                // A stopped list is handled like a track change: everything about the playing
                // track is reloaded.
                SetCurrentTrackInfo();
            }

            public void SetVolumeMute()
            {
                // A volume or mute change repaints only the player controls area.
                if (!RunOnPanelThread(SetVolumeMute))
                    Invalidate(playerControlsBounds);
            }

            public void SetVolume()
            {
                if (!RunOnPanelThread(SetVolume))
                    Invalidate(playerControlsBounds);
            }

            public void SetRepeatMode()
            {
                if (!RunOnPanelThread(SetRepeatMode))
                    Invalidate();
            }

            /// <summary>
            /// The tags of a file changed (a rating, say): re-read them if it is the playing one.
            /// </summary>
            public void InvalidateTrackInfo(string url)
            {
                if (RunOnPanelThread(() => InvalidateTrackInfo(url)))
                    return;

                // A null url stands for any file; the comparison with the playing file ignores
                // case.
                if (url == null || string.Equals(url, lastUrl, StringComparison.OrdinalIgnoreCase))
                {
                    lock (trackTags)
                        trackTags.Clear();

                    Invalidate();
                }
            }

            public void InvalidateArtwork(string url)
            {
                if (RunOnPanelThread(() => InvalidateArtwork(url)))
                    return;

                // The collage covers come from the same artwork, so the album info and background
                // are reloaded with it.
                LoadArtwork();
                SetCurrentAlbumInfo();
                SetBackgroundImage(false);
                Invalidate();
            }

            public void InvalidateLyrics(string url)
            {
                if (RunOnPanelThread(() => InvalidateLyrics(url)))
                    return;

                LoadLyrics();
                Invalidate();
            }

            /// <summary>
            /// The now-playing list changed: reload the track lists (tracksChanged: the tracks
            /// themselves, otherwise only the queue).
            /// </summary>
            public void ResetNowPlayingList(bool tracksChanged)
            {
                if (RunOnPanelThread(() => ResetNowPlayingList(tracksChanged)))
                    return;

                SetNextPlayingList();

                // The album covers depend on the tracks of the list, so they are reloaded only
                // when the tracks themselves changed.
                if (tracksChanged)
                    SetCurrentAlbumInfo();

                Invalidate();
            }

            /// <summary>
            /// A player state that elements can be tied to changed: redraw the elements tied to
            /// any of the given states.
            /// </summary>
            private void InvalidateVisibleTrigger(params VisibleTriggerType[] triggers)
            {
                if (RunOnPanelThread(() => InvalidateVisibleTrigger(triggers)))
                    return;

                bool redrawBackground = false;
                bool redraw = false;

                // Redraws only when some element is tied to one of the given triggers; a
                // background element also needs the background buffer rebuilt.
                foreach (Element element in elements)
                {
                    if (Array.IndexOf(triggers, element.VisibleTrigger) >= 0)
                    {
                        redraw = true;

                        if (IsBackgroundElement(element.Id))
                            redrawBackground = true;
                    }
                }

                if (redrawBackground)
                    SetBackgroundImage(false);
                if (redraw)
                    Invalidate();
            }

            #endregion

            #region Track data

            private string GetTag(MetaDataType field)
            {
                string value;

                // The lock is released during the player call, so two callers may both read the
                // same tag; each stores the same value.
                lock (trackTags)
                {
                    if (trackTags.TryGetValue(field, out value))
                        return value;
                }

                // A missing tag is stored as an empty string, so it is not asked for again until
                // the cache is cleared.
                value = (lastUrl == null ? null : mbApiInterface.NowPlaying_GetFileTag(field)) ?? "";

                lock (trackTags)
                    trackTags[field] = value;

                return value;
            }

            /// <summary>
            /// Replaces each &lt;TagName&gt; of a text template by the playing track's tag.
            /// </summary>
            private string ResolveText(string template)
            {
                // With Artist "A" and Title "B", "<Artist> - <Title>" gives "A - B"; a name that
                // is not a tag field, such as "<xyz>", is copied as written, and a "<" with no ">"
                // after it is copied with the rest of the text.
                if (string.IsNullOrEmpty(template))
                    return "";

                System.Text.StringBuilder text = new System.Text.StringBuilder();
                int position = 0;

                while (position < template.Length)
                {
                    int open = template.IndexOf('<', position);
                    int close = (open < 0 ? -1 : template.IndexOf('>', open));
                    MetaDataType field;

                    if (open < 0 || close < 0)
                    {
                        text.Append(template.Substring(position));
                        break;
                    }

                    text.Append(template, position, open - position);

                    // Enum.TryParse ignores case here and also accepts a number, so "<3>" reads
                    // the field with that value.
                    if (Enum.TryParse(template.Substring(open + 1, close - open - 1), true, out field))
                        text.Append(GetTag(field));
                    else
                        text.Append(template, open, close - open + 1);

                    // The scan continues just past the closing bracket.
                    position = close + 1;
                }

                return text.ToString();
            }

            /// <summary>
            /// The playing track's artwork arrives base64 encoded.
            /// </summary>
            private void LoadArtwork()
            {
                Bitmap cover = null;

                try
                {
                    string data = (lastUrl == null ? null : mbApiInterface.NowPlaying_GetArtwork());

                    if (!string.IsNullOrEmpty(data))
                    {
                        // Copied into a new Bitmap so the cover no longer depends on the stream,
                        // which GDI+ needs open for as long as an image read from it is used.
                        using (MemoryStream stream = new MemoryStream(Convert.FromBase64String(data)))
                        using (Image image = Image.FromStream(stream))
                            cover = new Bitmap(image);
                    }
                }
                catch (Exception)
                {
                    // Bad or undecodable data gives no cover instead of an error.
                    cover = null;
                }

                lock (albumCoverImageLock)
                {
                    // The old cover and blurred copy are disposed only after the new one is ready,
                    // and inside the lock, so readers never see a mixed pair.
                    if (albumCover != null)
                        albumCover.Dispose();
                    if (blurredAlbumCover != null)
                        blurredAlbumCover.Dispose();

                    albumCover = cover;
                    albumCoverSize = (cover == null ? Size.Empty : cover.Size);
                    blurredAlbumCover = (cover == null ? null : CreateBlurredImage(cover));
                }
            }

            private void LoadArtistPicture()
            {
                string url = null;

                // The picture is asked for only when the view has an artist picture element.
                if (lastUrl != null && GetElement(ElementType.ArtistPicture) != null)
                {
                    try
                    {
                        url = mbApiInterface.NowPlaying_GetArtistPicture(0);
                    }
                    catch (Exception)
                    {
                    }
                }

                lock (artistPictureImageLock)
                    artistPictureCacheUrl = (!string.IsNullOrEmpty(url) && File.Exists(url) ? url : null);
            }

            private void LoadLyrics()
            {
                string lyrics = null;

                // Lyrics are read only when there is a track and a lyrics element; otherwise the
                // panel gets no text.
                if (lastUrl != null && GetElement(ElementType.Lyrics) != null)
                {
                    try
                    {
                        lyrics = mbApiInterface.NowPlaying_GetLyrics();
                    }
                    catch (Exception)
                    {
                    }
                }

                Element element = GetElement(ElementType.Lyrics);

                // Without a lyrics element a 16 pixel line height is used.
                lyricsPanel.SetText(lyrics, (element == null ? 16 : GetFontHeight(element)));

                if (element != null)
                    lyricsPanel.SetScrollbar(element);
            }

            /// <summary>
            /// Loads the sound graph of the playing track on a worker thread; it is drawn once
            /// the data is in (ExecuteLoadSoundGraph).
            /// </summary>
            private void LoadSoundGraph()
            {
                soundGraphLoaded = false;

                // Nothing loads when the graph is hidden, its bitmap not yet made by the layout,
                // nothing plays or the duration is unknown.
                if (!showSoundGraph || soundGraph == null || lastUrl == null || durationMs <= 0)
                    return;

                // One value per pixel column of the graph bitmap, at least 2.
                soundGraphData = new float[Math.Max(soundGraph.Width, 2)];
                peakSoundGraphData = new float[soundGraphData.Length];
                isSoundGraphAborting = false;

                Thread thread = new Thread(ExecuteLoadSoundGraph);

                // A background thread, so it never keeps the process alive.
                thread.IsBackground = true;
                thread.Start();
            }

            /// <summary>
            /// Reloads the now-playing list window around the playing track.
            /// </summary>
            private void SetNextPlayingList()
            {
                int current = 0;

                try
                {
                    // A failing call leaves 0, and a negative index is clamped to 0, so the list
                    // then starts at the top.
                    current = mbApiInterface.NowPlayingList_GetCurrentIndex();
                }
                catch (Exception)
                {
                }

                SetCurrentNowPlayingList((current < 0 ? 0 : current), true, false);
            }

            /// <summary>
            /// Loads up to TrackListWindow tracks of the now-playing list from startIndex into
            /// playlistTracks (url, shown text) and the track-list panel.
            /// </summary>
            private void SetCurrentNowPlayingList(int startIndex, bool scrollToCurrent, bool invalidate)
            {
                List<string[]> tracks = new List<string[]>();
                int count = 0;

                try
                {
                    // The index returned for int.MaxValue steps ahead is taken as the end of the
                    // list.
                    count = mbApiInterface.NowPlayingList_GetNextIndex(int.MaxValue);

                    // Stops at TrackListWindow rows, at the end of the list, or at the first index
                    // without a file url.
                    for (int index = startIndex; index < count && tracks.Count < TrackListWindow; index++)
                    {
                        string url = mbApiInterface.NowPlayingList_GetListFileUrl(index);

                        if (url == null)
                            break;

                        string artist = mbApiInterface.NowPlayingList_GetFileTag(index, MetaDataType.Artist);
                        string title = mbApiInterface.NowPlayingList_GetFileTag(index, MetaDataType.Title);

                        // Each row holds the file url and "Artist - Title", or the title alone
                        // when there is no artist.
                        tracks.Add(new string[] { url, (string.IsNullOrEmpty(artist) ? title : artist + " - " + title) });
                    }
                }
                catch (Exception)
                {
                }

                // The end index is exclusive: starting at 10 with 48 rows read gives an end of 58.
                playlistTracks = tracks;
                playlistTrackStartIndex = startIndex;
                playlistTrackEndIndex = startIndex + tracks.Count;

                Element element = GetTrackListElement();
                string[] lines = new string[tracks.Count];

                for (int i = 0; i < tracks.Count; i++)
                    lines[i] = tracks[i][1];

                // One line per track, with a 16 pixel line height when no track-list element is
                // active.
                tracksPanel.SetText(string.Join("\n", lines), (element == null ? 16 : GetFontHeight(element)));

                if (element != null)
                    tracksPanel.SetScrollbar(element);

                if (invalidate)
                    Invalidate();
            }

            /// <summary>
            /// The covers for the collage and album picture elements: the artwork of the next
            /// tracks of the now-playing list, one per element in order.
            /// </summary>
            private void SetCurrentAlbumInfo()
            {
                // The previous covers are disposed before the new ones load.
                foreach (AlbumCoverItem item in albumCoverList)
                {
                    if (item.Image != null)
                        item.Image.Dispose();
                }

                List<AlbumCoverItem> covers = new List<AlbumCoverItem>();
                // The first matching element gets the track after the playing one, the second the
                // one after that; with three elements, offsets 1, 2 and 3 are used.
                int offset = 1;

                foreach (Element element in activeElements)
                {
                    bool isCollage = (element.Id >= ElementType.AlbumCoverCollageMin && element.Id <= ElementType.AlbumCoverCollageMax) ||
                                     (element.Id >= ElementType.AlbumPictureMin && element.Id <= ElementType.AlbumPictureMax);

                    if (!isCollage)
                        continue;

                    Bitmap image = null;

                    try
                    {
                        // A negative index means there is no track at that offset, and the element
                        // gets no cover.
                        int index = mbApiInterface.NowPlayingList_GetNextIndex(offset++);
                        string url = (index < 0 ? null : mbApiInterface.NowPlayingList_GetListFileUrl(index));
                        string data = (url == null ? null : mbApiInterface.Library_GetArtwork(url, 0));

                        if (!string.IsNullOrEmpty(data))
                        {
                            using (MemoryStream stream = new MemoryStream(Convert.FromBase64String(data)))
                            using (Image picture = Image.FromStream(stream))
                                image = new Bitmap(picture);
                        }
                    }
                    catch (Exception)
                    {
                    }

                    // Added even without an image, so the entries stay aligned with the elements
                    // in order.
                    covers.Add(new AlbumCoverItem { ElementId = element.Id, Image = image });
                }

                lock (albumCoverImageLock)
                    albumCoverList = covers;
            }

            #endregion

            #region Elements and layout

            private static bool IsBackgroundElement(ElementType id)
            {
                // Background elements are the ids between BackgroundAlbumCover and AutoHideBlock,
                // so this test depends on the enum's order.
                return (id >= ElementType.BackgroundAlbumCover && id <= ElementType.AutoHideBlock);
            }

            private bool IsActiveElement(ElementType id)
            {
                return (GetActiveElement(id) != null);
            }

            private Element GetActiveElement(ElementType id)
            {
                // The reference is copied once so a layout swapping the array cannot change it
                // during the loop.
                Element[] active = activeElements;

                for (int i = 0; i < active.Length; i++)
                {
                    if (active[i].Id == id)
                        return active[i];
                }

                return null;
            }

            private Element GetElement(ElementType id)
            {
                // Null until a view has been loaded.
                if (elements == null)
                    return null;

                for (int i = 0; i < elements.Length; i++)
                {
                    if (elements[i].Id == id)
                        return elements[i];
                }

                return null;
            }

            private Element GetTrackListElement()
            {
                // The now-playing list is preferred; album tracks are used only when the view has
                // no such list.
                return (GetActiveElement(ElementType.NowPlayingList) ?? GetActiveElement(ElementType.AlbumTracks));
            }

            /// <summary>
            /// The view's player bar, or a plain one when the view has none.
            /// </summary>
            private Element GetPlayerBarElement()
            {
                Element element = GetActiveElement(ElementType.PlayerBar);

                if (element != null)
                    return element;

                // Built once with white and light sky blue colours and an empty size, then reused.
                if (defaultPlayerBarElement == null)
                {
                    defaultPlayerBarElement = new Element();
                    defaultPlayerBarElement.Id = ElementType.PlayerBar;
                    defaultPlayerBarElement.ForeColor = Color.White;
                    defaultPlayerBarElement.ForeColor2 = Color.LightSkyBlue;
                    defaultPlayerBarElement.Size = Size.Empty;
                }

                return defaultPlayerBarElement;
            }

            /// <summary>
            /// An element shows when its player-state trigger holds; background elements are
            /// drawn into the background buffer (forBackground), the others over it.
            /// </summary>
            private bool IsVisible(Element element, bool forBackground)
            {
                // Background elements are drawn only into the background buffer and the others
                // only over it.
                if (IsBackgroundElement(element.Id) != forBackground)
                    return false;

                // Each trigger asks the player when checked; elements without a trigger always
                // show.
                switch (element.VisibleTrigger)
                {
                    case VisibleTriggerType.ShuffleOn: return mbApiInterface.Player_GetShuffle();
                    case VisibleTriggerType.ShuffleOff: return !mbApiInterface.Player_GetShuffle();
                    case VisibleTriggerType.EqualiserOn: return mbApiInterface.Player_GetEqualiserEnabled();
                    case VisibleTriggerType.EqualiserOff: return !mbApiInterface.Player_GetEqualiserEnabled();
                    case VisibleTriggerType.ScrobbleOn: return mbApiInterface.Player_GetScrobbleEnabled();
                    case VisibleTriggerType.ScrobbleOff: return !mbApiInterface.Player_GetScrobbleEnabled();
                    case VisibleTriggerType.AutoSwitchOn: return autoSwitchActive;
                    case VisibleTriggerType.AutoSwitchOff: return !autoSwitchActive;
                    default: return true;
                }
            }

            /// <summary>
            /// Places every element against the panel's size and rebuilds the lists that the
            /// mouse and the timers use. The first layout also restores the pinned and floating
            /// auto-hide panels saved in the state file.
            /// </summary>
            private void PerformElementLayout(bool isInitialLayout)
            {
                Size size = ClientSize;

                // With no client area yet, the background buffer's size is used, or 1 by 1 before
                // it exists.
                if (size.Width <= 0 || size.Height <= 0)
                    size = (background == null ? new Size(1, 1) : background.Size);

                List<Element> active = new List<Element>();
                List<Element> autoHide = new List<Element>();
                List<BoundedClickFunction> clickFunctions = new List<BoundedClickFunction>();
                List<BoundedClickFunction> autoHideTriggers = new List<BoundedClickFunction>();

                foreach (Element element in elements)
                {
                    // Each position and size is resolved against the panel's width or height.
                    element.Location = new Point(ResolveLength(element.X, size.Width, true), ResolveLength(element.Y, size.Height, true));
                    element.Size = new Size(ResolveLength(element.Width, size.Width, false), ResolveLength(element.Height, size.Height, false));
                    element.Bounds = new Rectangle(element.Location, element.Size);

                    if (element.AutoHide.Enabled)
                    {
                        autoHide.Add(element);
                        // The close button is 12 by 12 pixels, 16 from the right edge and 4 from
                        // the top; the pin button sits 16 pixels left of it.
                        element.AutoHideCloseButtonBounds = new Rectangle(element.Bounds.Right - 16, element.Bounds.Y + 4, 12, 12);
                        element.AutoHideUserPinButtonBounds = new Rectangle(element.Bounds.Right - 32, element.Bounds.Y + 4, 12, 12);
                        element.AutoHidePinnedBoundsAdjustment = Rectangle.Empty;
                    }
                }

                if (isInitialLayout)
                {
                    autoSwitchFunctions = new List<FunctionDefinition>();

                    for (int i = 0; i < autoHide.Count; i++)
                    {
                        // Saved groups are indexes into the auto-hide elements in view order: {0,
                        // 2} pins the first and third; a group floats only when it is also pinned.
                        bool pinned = (defaultUserPinnedGroups != null && defaultUserPinnedGroups.Contains(i));

                        autoHide[i].AutoHide.Pinned = pinned;
                        autoHide[i].AutoHide.UserPinned = pinned;
                        autoHide[i].AutoHide.Active = pinned;
                        autoHide[i].AutoHide.Floating = pinned && defaultFloatingGroups != null && defaultFloatingGroups.Contains(i);
                    }
                }

                foreach (Element element in elements)
                {
                    // Closed auto-hide panels are neither drawn nor clickable until opened.
                    if (element.AutoHide.Enabled && !element.AutoHide.Active)
                        continue;

                    active.Add(element);

                    FunctionId action = element.OnClick.Action;

                    // Panel toggles go to their own list; those with an auto-switch interval are
                    // collected on the first layout only, since that list is rebuilt only then.
                    if (action == FunctionId.ToggleAutoHidePanel || action == FunctionId.ToggleFloatingPanel)
                    {
                        autoHideTriggers.Add(new BoundedClickFunction(element.Bounds, element.OnClick, element.ListIndex));

                        if (isInitialLayout && element.OnClick.AutoSwitchInterval > 0)
                            autoSwitchFunctions.Add(element.OnClick);
                    }
                    else if (action != FunctionId.None && element.Id != ElementType.Icon)
                        clickFunctions.Add(new BoundedClickFunction(element.Bounds, element.OnClick, element.ListIndex));
                }

                lock (activeElementsLock)
                {
                    // All four lists are swapped in one step, so readers under the lock never see
                    // lists from two layouts.
                    activeElements = active.ToArray();
                    autoHideElements = autoHide;
                    clickFunctionList = clickFunctions;
                    autoHideClickToOpen = autoHideTriggers;
                }

                // Bounds that the drawing and the mouse use.
                spectrumVisualiserBounds = Rectangle.Empty;
                soundGraphBounds = Rectangle.Empty;
                timeBounds = Rectangle.Empty;
                progressBarBounds = Rectangle.Empty;
                playerBarPositionBounds = Rectangle.Empty;
                playerControlsBounds = Rectangle.Empty;

                foreach (Element element in active)
                {
                    switch (element.Id)
                    {
                        case ElementType.SpectrumVisualiser:
                        {
                            spectrumVisualiserBounds = element.Bounds;
                            // One bar per 6 pixels after a 2 pixel border: a width of 302 gives 50
                            // bars, and any width up to 13 gives 1.
                            int buckets = Math.Max((element.Size.Width - 2) / 6, 1);

                            // Arrays are replaced only when the bar count changes, so peaks
                            // survive a relayout of the same size.
                            if (scaledFftData.Length != buckets)
                            {
                                scaledFftData = new double[buckets];
                                peakScaledFftData = new double[buckets];
                            }
                            break;
                        }
                        case ElementType.SoundGraph:
                            soundGraphBounds = element.Bounds;
                            // A new premultiplied bitmap is made when the element's size changes,
                            // under resourceLock, and the graph must then load again.
                            if (element.Size.Width > 0 && element.Size.Height > 0 && (soundGraph == null || soundGraph.Size != element.Size))
                            {
                                lock (resourceLock)
                                {
                                    if (soundGraph != null)
                                        soundGraph.Dispose();
                                    soundGraph = new Bitmap(element.Size.Width, element.Size.Height, PixelFormat.Format32bppPArgb);
                                }
                                soundGraphLoaded = false;
                            }
                            break;
                        case ElementType.Time:
                            timeBounds = element.Bounds;
                            break;
                        case ElementType.ProgressBar:
                            progressBarBounds = element.Bounds;
                            break;
                        case ElementType.PlayerBar:
                            // The controls area reaches 3 pixels past the element on the right and
                            // bottom.
                            playerControlsBounds = new Rectangle(element.Location.X, element.Location.Y, element.Size.Width + 3, element.Size.Height + 3);
                            if (element.Extras == ElementExtras.ProgressBar)
                            {
                                // The built-in progress bar starts 12 pixels in, 16 above the
                                // bottom, 12 high and 110 narrower than the bar (at least 10); for
                                // a bar 400 wide at x 0 it spans 12 to 302, and the position text
                                // starts at 306 and is 88 wide.
                                progressBarBounds = new Rectangle(element.Location.X + 12, element.Bounds.Bottom - 16, Math.Max(element.Size.Width - 110, 10), 12);
                                playerBarPositionBounds = new Rectangle(progressBarBounds.Right + 4, progressBarBounds.Y - 2, element.Bounds.Right - progressBarBounds.Right - 10, 16);
                            }
                            break;
                    }

                    if (element.TextMultiLinePanel != null)
                        element.TextMultiLinePanel.SetScrollbar(element);
                }

                Element lyricsElement = GetActiveElement(ElementType.Lyrics);
                Element artistInfoElement = GetActiveElement(ElementType.ArtistInfo);
                Element trackListElement = GetTrackListElement();

                // Panels whose element is not active get empty bounds and no slider.
                SetPanelBounds(lyricsPanel, lyricsElement);
                SetPanelBounds(artistInfoPanel, artistInfoElement);
                SetPanelBounds(tracksPanel, trackListElement);

                // The artist info text is resolved from its template again at every layout.
                if (artistInfoElement != null)
                    artistInfoPanel.SetText(ResolveText(artistInfoElement.Text), GetFontHeight(artistInfoElement));
            }

            private static void SetPanelBounds(ScrollablePanel panel, Element element)
            {
                if (element == null)
                {
                    panel.Bounds = Rectangle.Empty;
                    panel.SliderBounds = Rectangle.Empty;
                }
                else
                    panel.SetScrollbar(element);
            }

            /// <summary>
            /// Another auto-hide panel that is open (docked, unless floating ones count), or,
            /// unless only open ones are asked for, one that opens when there are lyrics.
            /// </summary>
            private Element GetOtherOpenedAutoHideElement(Element element, bool openOnly)
            {
                // Returns the first match; a floating panel counts only when openOnly is false and
                // it opens on lyrics.
                foreach (Element other in autoHideElements)
                {
                    if (other == element)
                        continue;

                    if (other.AutoHide.Active && !other.AutoHide.Floating)
                        return other;

                    if (!openOnly && other.AutoHide.OpenOnLyrics)
                        return other;
                }

                return null;
            }

            /// <summary>
            /// Loads what an auto-hide panel shows when it opens.
            /// </summary>
            private void LoadDependentAutoHideElements(Element element)
            {
                // Only lyrics, the artist picture and the track lists need loading when their
                // panel opens; other elements need nothing.
                switch (element.Id)
                {
                    case ElementType.Lyrics:
                        LoadLyrics();
                        break;
                    case ElementType.ArtistPicture:
                        LoadArtistPicture();
                        break;
                    case ElementType.AlbumTracks:
                    case ElementType.NowPlayingList:
                        SetNextPlayingList();
                        break;
                }
            }

            #endregion
        }
    }
}
