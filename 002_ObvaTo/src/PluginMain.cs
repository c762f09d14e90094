/*
 * Connects a theater-mode view to MusicBee through its plugin interface. Initialise fills the
 * shared API interface and returns the plugin description. The PluginStartup notification then
 * adds the menu entries and commands and reads the saved state file, and later player and tag
 * notifications go to activePanel while a view is shown. Menu handlers, commands and ShowView
 * build a TheatrePanel over the application window, in normal or full-screen mode. CreatePanel and
 * ClosePanel host an embedded panel, suspending and resuming whichever panel was active. All of
 * this shares one set of static fields, so the menus, notifications and hosting calls all see the
 * same activePanel and flags.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using System.IO;
using System.Threading;
using System.Runtime.InteropServices;
using System.Security;

namespace ObvaTo
{
    public partial class Plugin
    {
        /// <summary>
        /// Single description object: Initialise fills it and returns it to MusicBee, and Configure
        /// later reads its Name and Description.
        /// </summary>
        private static PluginInfo about = new PluginInfo();

        /// <summary>
        /// Reported to MusicBee as the plugin's own version in Initialise.
        /// </summary>
        private const short                             VERSION_MAJOR   = 1;
        private const short                             VERSION_MINOR   = 0;
        private const short                             REVISION        = 1;

        /// <summary>
        /// Copied into the plugin description so MusicBee can check that its interface and API
        /// revision are at least these values.
        /// </summary>
        public const short                              PluginInfoVersion   = 1;
        public const short                              MinInterfaceVersion = 40;
        public const short                              MinApiRevision      = 52;

        /// <summary>
        /// Filled by Initialise from the pointer MusicBee passes; every later MusicBee call goes
        /// through it, so nothing here may run before Initialise.
        /// </summary>
        private static Plugin.MusicBeeApiInterface      mbApiInterface;

        private static readonly Point                   nullPoint = new Point(int.MinValue, int.MinValue);
        private static System.ComponentModel.TypeConverter bitmapConverter = System.ComponentModel.TypeDescriptor.GetConverter(typeof(Bitmap));

        /// <summary>
        /// Set once InitialisePluginSettings has built the submenu, so the submenu is built only
        /// once per session.
        /// </summary>
        private static bool                             isPluginInitialised     = false;
        /// <summary>
        /// Becomes true only after PluginStartup has added the menus and loaded settings without an
        /// exception; until then DropDownOpening does nothing.
        /// </summary>
        private static bool                             isPluginLoaded          = false;
        /// <summary>
        /// Written under idleTimerLock in Close so that code holding the same lock sees a
        /// consistent value.
        /// </summary>
        private static bool                             isPluginClosing         = false;
        /// <summary>
        /// Makes LoadSettings run once, because both PluginStartup and GetViewInformation may call
        /// it and either may come first.
        /// </summary>
        private static bool                             isSettingsLoaded        = false;

        /// <summary>
        /// True while activePanel is a live panel; most notification cases forward to activePanel
        /// only when this is set.
        /// </summary>
        private static bool                             isTheatreModeActive     = false;
        private static ToolStripMenuItem                showMenuItem;
        private static ToolStripMenuItem                theatreModeMenuItem;
        /// <summary>
        /// Index 0 means the same screen as MusicBee, 1 the primary screen and 2 the secondary
        /// screen; fullScreenDock_Click and DropDownOpening both rely on this mapping.
        /// </summary>
        private static ToolStripMenuItem[]              fullScreenDockMenuItem  = new ToolStripMenuItem[3];
        private static ToolStripMenuItem                startupNormalMenuItem;
        private static ToolStripMenuItem                startupFullscreenMenuItem;

        /// <summary>
        /// Built on the first OnViewTheatreList call and then reused, so view files added
        /// afterwards do not appear in it.
        /// </summary>
        private static ContextMenuStrip                 theatreModeMenu;
        private static bool                             enableScaling           = true;

        private static bool                             isScreenSaver           = false;
        /// <summary>
        /// Read and changed under idleTimerLock, both in Close and when the screen saver is
        /// toggled.
        /// </summary>
        private static bool                             isScreenSaverActive     = false;
        private static bool                             autoActivated;
        private static TheatreWindow[]                  allScreens;

        /// <summary>
        /// The panel that notifications update; it may be a menu-opened panel or the embedded one.
        /// </summary>
        private static TheatrePanel                     activePanel;
        /// <summary>
        /// The panel MusicBee hosts through CreatePanel; it stays set while a menu-opened panel
        /// covers it in suspended state.
        /// </summary>
        private static TheatrePanel                     embededPanel;
        /// <summary>
        /// Holds the panel that CreatePanel suspended so that ClosePanel can resume it.
        /// </summary>
        private static TheatrePanel                     suspendedPanel;

        /// <summary>
        /// Zero-based after LoadSettings, which converts the one-based number kept in the state
        /// file.
        /// </summary>
        private static int                              showInScreenIndex       = 0;
        private static bool                             blackoutOtherMonitors   = false;

        private static StartupModeType                  startupMode             = StartupModeType.Normal;
        private static FullscreenDockType               fullScreenDock          = FullscreenDockType.SameAsMusicBee;

        /// <summary>
        /// Zero means no idle timer; a positive value is used by InitialiseIdleTimer as the first
        /// due time.
        /// </summary>
        private static int                              idleTimeMs              = 0;
        private static System.Threading.Timer           idleTimer;
        /// <summary>
        /// Shared by the UI thread and the thread-pool thread of the idle timer around
        /// isPluginClosing and isScreenSaverActive.
        /// </summary>
        private static object                           idleTimerLock           = new object();
        private static long                             lastMouseMoveTime       = 0;
        private static Point                            lastMousePosition;

        private static object                           resourceLock            = new object();

        /// <summary>
        /// Menu path of the Theater Mode submenu under View &gt; Layout; set in Initialise because
        /// PluginStartup needs it.
        /// </summary>
        private static string                           baseMenuPath;
        private static string                           defaultSettingsUrl;
        private static string                           defaultBackgroundUrl;
        private static string                           defaultRotationPath;
        /// <summary>
        /// Zero-based group indices read from the state file whose visibility flag was true.
        /// </summary>
        private static System.Collections.Generic.List<int> defaultUserPinnedGroups;
        /// <summary>
        /// Zero-based group indices read from the state file whose floating flag was true (file
        /// version 6 and later).
        /// </summary>
        private static System.Collections.Generic.List<int> defaultFloatingGroups;
        /// <summary>
        /// Null until GetTheatreViewFilenames first runs; after that the list is kept for the whole
        /// session.
        /// </summary>
        private static string[]                         theatreViewFileNames    = null;

        [DllImport("kernel32.dll"), SuppressUnmanagedCodeSecurity]
        private static extern void CopyMemory(ref MusicBeeApiInterface mbApiInterface, IntPtr src, int length);

        [DllImport("user32.dll")]
        private static extern bool GetLastInputInfo(ref LASTINPUTINFO plii);

        [DllImport("user32.dll", CharSet=CharSet.Auto)]
        private static extern int SendMessage(IntPtr hWnd, int msg, int wParam, int lParam);

        [DllImport("kernel32.dll",CharSet=CharSet.Auto,SetLastError=true)]
        static extern uint SetThreadExecutionState(uint esFlags);

        public Plugin()
        {
        }

        /// <summary>
        /// Called first by MusicBee. It fills mbApiInterface from the pointer, builds the submenu
        /// path and localised texts through it, and returns the shared description. The
        /// PlayerEvents and TagEvents flags are what make MusicBee send the track, player and tag
        /// notifications that ReceiveNotification handles.
        /// </summary>
        public Plugin.PluginInfo Initialise(IntPtr apiInterfacePtr)
        {
            Plugin.MusicBeeApiInterface.Initialise(ref Plugin.mbApiInterface, apiInterfacePtr);

            // Built here and not at startup, because PluginStartup uses it to create
            // theatreModeMenuItem.
            baseMenuPath = @"mnuView/submnuLayout/" + mbApiInterface.MB_GetLocalisation("TMP.msg.ThMode", "Theater Mode");

            about.PluginInfoVersion     = PluginInfoVersion;
            about.Name                  = mbApiInterface.MB_GetLocalisation("TMP.msg.ThMode", "Theater Mode");
            about.Description           = mbApiInterface.MB_GetLocalisation("TMP.msg.ThModeDes", "Display a customisable theater mode view");
            about.Author                = "Jordan Reeve";
            about.TargetApplication     = "";
            about.Type                  = PluginType.General;
            about.VersionMajor          = VERSION_MAJOR;
            about.VersionMinor          = VERSION_MINOR;
            about.Revision              = REVISION;
            about.MinInterfaceVersion   = MinInterfaceVersion;
            about.MinApiRevision        = MinApiRevision;
            about.ReceiveNotifications  = (ReceiveNotificationFlags.PlayerEvents | ReceiveNotificationFlags.TagEvents);
            about.ConfigurationPanelHeight = 0;   // height in pixels that musicbee should reserve in a panel for config settings

            return about;
        }

        public bool Configure(IntPtr panelHandle)
        {
            // Shows only the description; returning true tells MusicBee that the call was handled.
            MessageBox.Show(about.Description, about.Name);
            return true;
        }

        // called by MusicBee when the user clicks Apply or Save in the MusicBee Preferences screen.
        // its up to you to figure out whether anything has changed and needs updating
        public void SaveSettings()
        {
        }

        // MusicBee is closing the plugin (plugin is being disabled by user or MusicBee is shutting down)
        public void Close(PluginCloseReason reason)
        {
            // Closing with dispose true lets CloseTheatreMode hand control back to a suspended
            // embedded panel rather than leaving nothing active.
            if (isTheatreModeActive)
                CloseTheatreMode(true);

            // Keeps the panels pinned or floated in this session for the next start.
            SaveState();

            // With StopNoUnload the idle timer is kept; for every other reason the closing flag is
            // set under the shared lock first and the timer is then disposed and cleared.
            if (reason != PluginCloseReason.StopNoUnload)
            {
                lock(idleTimerLock)
                {
                    // Set inside the same lock that the screen-saver toggle takes, so the flag and
                    // isScreenSaverActive change together.
                    isPluginClosing = true;

                    isScreenSaverActive = false;
                }

                if (idleTimer != null)
                {
                    idleTimer.Dispose();
                    idleTimer = null;
                }
            }
        }

        // uninstall this plugin - clean up any persisted files
        public void Uninstall()
        {
        }

        // receive event notifications from MusicBee
        // you need to set about.ReceiveNotificationFlags = PlayerEvents to receive all notifications, and not just the startup event
        public void ReceiveNotification(string sourceFileUrl, NotificationType type)
        {
            // perform some action depending on the notification type
            switch (type)
            {
                // The menu items, commands and settings are set up here rather than in Initialise.
                // isPluginLoaded is set only when every step succeeds, so a failure leaves the
                // submenu unbuilt.
                case NotificationType.PluginStartup:
                {
                    try
                    {
#region MyRegion
                        // The item stored here is the one OnViewTheatreMode treats as a show/hide
                        // toggle.
                        showMenuItem = (ToolStripMenuItem)mbApiInterface.MB_AddMenuItem("mnuView/submnuLayout/" + mbApiInterface.MB_GetLocalisation("TMP.msg.ThMode", "Start Theater Mode"),
                                                                     mbApiInterface.MB_GetLocalisation("TMP.msg.VThMode", "View: Theater Mode"), OnViewTheatreMode);

                        // The submenu item with no description; its contents are built later by
                        // InitialisePluginSettings.
                        theatreModeMenuItem = (ToolStripMenuItem)mbApiInterface.MB_AddMenuItem(baseMenuPath, null, OnViewTheatreMode);

                        // Both commands reuse the menu handlers; when a command runs, the sender
                        // is not one of these menu items, so OnViewTheatreMode takes the default
                        // view path.
                        mbApiInterface.MB_RegisterCommand(mbApiInterface.MB_GetLocalisation("Sys.msg.ViShThLi", "View: Theater Mode - Show List"), OnViewTheatreList);
                        mbApiInterface.MB_RegisterCommand(mbApiInterface.MB_GetLocalisation("TMP.msg.VASS", "View: Activate Screen Saver"), OnViewWindowedScreenSavers);

                        // The first use of DropDownItems creates the submenu's drop-down. Under Mono a
                        // drop-down makes its window at once, on the creating thread, and only that
                        // thread's messages reach it: it is made on the main window's thread, not on
                        // this notification thread.
                        Control.FromHandle(mbApiInterface.MB_GetWindowHandle()).Invoke(new Action(() => theatreModeMenuItem.DropDownItems.Add(new ToolStripSeparator())));
                        // The first opening of the submenu builds its items; later openings
                        // refresh the check marks.
                        theatreModeMenuItem.DropDownOpening += theatreModeMenuItem_DropDownOpening;
#endregion

                        // Runs after the menus exist; a saved idle time also starts the idle timer
                        // from here.
                        LoadSettings();

                        // Not reached when any step above throws, which keeps DropDownOpening
                        // inactive for the session.
                        isPluginLoaded = true;
                    }
                    catch (Exception ex)
                    {
                    }

                    break;
                }

                // The one case also forwarded in screen-saver mode, so activePanel must be set
                // whenever either flag is true.
                case NotificationType.TrackChanged:
                {
                    if (isScreenSaverActive || isTheatreModeActive)
                    {
                        // Pending downloads are started before the track info is refreshed.
                        activePanel.InitiatePendingTrackDownloads();
                        activePanel.SetCurrentTrackInfo();
                    }

                    break;
                }

                case NotificationType.PlayStateChanged:
                {
                    // The remaining player cases each forward one change to the panel and do
                    // nothing when theater mode is off.
                    if (isTheatreModeActive)
                        activePanel.SetPlayState();

                    break;
                }

                case NotificationType.NowPlayingListEnded:
                {
                    if (isTheatreModeActive)
                        activePanel.SetNowPlayingListStopped();

                    break;
                }

                case NotificationType.VolumeMuteChanged:
                {
                    if (isTheatreModeActive)
                        activePanel.SetVolumeMute();

                    break;
                }

                case NotificationType.VolumeLevelChanged:
                {
                    if (isTheatreModeActive)
                        activePanel.SetVolume();

                    break;
                }

                case NotificationType.PlayerRepeatChanged:
                {
                    if (isTheatreModeActive)
                        activePanel.SetRepeatMode();

                    break;
                }

                case NotificationType.PlayerShuffleChanged:
                {
                    if (isTheatreModeActive)
                        activePanel.SetShuffleOnOff();

                    break;
                }

                case NotificationType.PlayerEqualiserOnOffChanged:
                {
                    if (isTheatreModeActive)
                        activePanel.SetEqualiserOnOff();

                    break;
                }

                case NotificationType.PlayerScrobbleChanged:
                {
                    if (isTheatreModeActive)
                        activePanel.SetScrobbleOnOff();

                    break;
                }

                // A tag or rating change marks the panel's info for that file as out of date,
                // using the URL MusicBee passes.
                case NotificationType.TagsChanged:
                case NotificationType.RatingChanged:
                {
                    if (isTheatreModeActive)
                        activePanel.InvalidateTrackInfo(sourceFileUrl);

                    break;
                }

                // Artwork and lyrics notifications pass the file URL so the panel can invalidate
                // only that track's data.
                case NotificationType.NowPlayingArtworkReady:
                {
                    if (isTheatreModeActive)
                        activePanel.InvalidateArtwork(sourceFileUrl);

                    break;
                }

                case NotificationType.NowPlayingLyricsReady:
                {
                    if (isTheatreModeActive)
                        activePanel.InvalidateLyrics(sourceFileUrl);

                    break;
                }

                // The flag passed is true when the whole playing list changed and false when only
                // the queue changed.
                case NotificationType.PlayingTracksChanged:
                case NotificationType.PlayingTracksQueueChanged:
                {
                    if (isTheatreModeActive)
                        activePanel.ResetNowPlayingList(type == NotificationType.PlayingTracksChanged);

                    break;
                }
            }
        }

        /// <summary>
        /// Reads TheaterModeState.ini line by line: version, docked flag, then settings, background
        /// and rotation paths. From version 3 on come a group count and one visibility flag per
        /// group. Version 4 adds one ignored line; version 5 adds idle milliseconds, a one-based
        /// screen number, the blackout flag and the full-screen flag. Version 6 adds one floating
        /// flag per group, and version 7 adds the dock type. Fields not present in older versions
        /// keep their defaults.
        /// </summary>
        private void LoadSettings()
        {
            if (!isSettingsLoaded)
            {
                // Set before reading so that a missing or broken file is not read again in this
                // session.
                isSettingsLoaded = true;
                // Reset here so that the values stay empty when no file exists.
                idleTimeMs = 0;

                defaultSettingsUrl      = null;
                defaultBackgroundUrl    = null;
                defaultRotationPath     = null;

                defaultUserPinnedGroups = new System.Collections.Generic.List<int>();
                defaultFloatingGroups   = new System.Collections.Generic.List<int>();

                string path = mbApiInterface.Setting_GetPersistentStoragePath() + @"\TheaterModeState.ini";

                if (File.Exists(path))
                {
                    int version = 0;

                    try
                    {
                        using (StreamReader r = new StreamReader(path))
                        {
                            // An unreadable first line leaves version 0, so the file is read as
                            // the oldest format.
                            int.TryParse(r.ReadLine(), out version);

                            bool isDocked = false;
                            
                            bool.TryParse(r.ReadLine(), out isDocked);

                            string settingsFile     = r.ReadLine();
                            string backgroundFile   = r.ReadLine();
                            string rotationFile     = r.ReadLine();

                            // The background and rotation paths are accepted only together with a
                            // settings file that still exists; otherwise all three stay null and
                            // InitialisePluginSettings picks a default view.
                            if (!string.IsNullOrEmpty(settingsFile) && File.Exists(settingsFile))
                            {
                                defaultSettingsUrl      = settingsFile;
                                defaultBackgroundUrl    = backgroundFile;
                                defaultRotationPath     = rotationFile;
                            }
                            
                            // Before version 3 there are no group lines; a true docked flag
                            // becomes group 0 pinned.
                            if (version < 3)
                            {
                                if (isDocked)
                                    defaultUserPinnedGroups.Add(0);
                            }
                            else
                            {
                                int groupCount;
                                
                                // If the count line does not parse, all later lines are ignored.
                                if (int.TryParse(r.ReadLine(), out groupCount))
                                {
                                    int lastGroupIndex = groupCount - 1;

                                    for (int groupIndex = 0; groupIndex <= lastGroupIndex; groupIndex++)
                                    {
                                        bool isVisible;
                                        
                                        // A line that does not parse still uses up its group
                                        // index, so later flags keep their positions.
                                        if (bool.TryParse(r.ReadLine(), out isVisible))
                                        {
                                            if (isVisible)
                                                defaultUserPinnedGroups.Add(groupIndex);
                                        }
                                    }

                                    if (version >= 4)
                                    {
                                        // Read and discarded only to move past the version 4 line.
                                        r.ReadLine();
                                    }

                                    if (version >= 5)
                                    {
                                        // A bad, zero or negative value disables the idle timer; a
                                        // positive value starts or resets it.
                                        if (!int.TryParse(r.ReadLine(), out idleTimeMs) || idleTimeMs <= 0)
                                            idleTimeMs = 0;
                                        else
                                            InitialiseIdleTimer();

                                        // Example with two screens: stored 2 becomes index 1,
                                        // while stored 0, 3 or text falls back to 0.
                                        if (!int.TryParse(r.ReadLine(), out showInScreenIndex) ||
                                            showInScreenIndex <= 0 || showInScreenIndex > Screen.AllScreens.Length)
                                            showInScreenIndex = 0;
                                        else
                                            showInScreenIndex--;

                                        // If parsing fails, TryParse sets the out field to false.
                                        bool.TryParse(r.ReadLine(), out blackoutOtherMonitors);

                                        bool showFullScreen;
                                        
                                        bool.TryParse(r.ReadLine(), out showFullScreen);
                                        
                                        // The saved full-screen flag decides the startup mode used
                                        // when a view is opened from the menu.
                                        startupMode = (showFullScreen ? StartupModeType.Fullscreen : StartupModeType.Normal);

                                        if (version >= 6)
                                        {
                                            int finalGroupIndex = groupCount - 1;

                                            // The second loop reads one floating flag for each of
                                            // the same groupCount groups, in the same order as the
                                            // visibility flags.
                                            for (int groupIndex = 0; groupIndex <= finalGroupIndex; groupIndex++)
                                            {
                                                bool isFloating;
                                                
                                                if (bool.TryParse(r.ReadLine(), out isFloating))
                                                {
                                                    if (isFloating)
                                                        defaultFloatingGroups.Add(groupIndex);
                                                }
                                            }

                                            int dockType;

                                            // The dock type line is read only from version 7 on;
                                            // if it does not parse, fullScreenDock keeps its
                                            // current value.
                                            if (version >= 7 && int.TryParse(r.ReadLine(), out dockType))
                                                fullScreenDock = (FullscreenDockType)dockType;
                                        }
                                   }
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                    }
                }
            }
        }

        /// <summary>
        /// With idleTimeMs at zero or below, any timer is disposed. Otherwise the first tick comes
        /// after at least 10000 ms and then every 1000 ms. For example, 5000 gives a first tick at
        /// 10000 ms and 60000 gives one at 60000 ms. An existing timer is rescheduled with Change
        /// rather than replaced.
        /// </summary>
        private static void InitialiseIdleTimer()
        {
            if (idleTimeMs <= 0)
            {
                if (idleTimer != null)
                {
                    idleTimer.Dispose();
                    idleTimer = null;
                }
            }
            else
            {
                if (idleTimer != null)
                    idleTimer.Change(((idleTimeMs < 10000) ? 10000 : idleTimeMs), 1000);
                else
                    idleTimer = new System.Threading.Timer(idleTimer_Tick, null, ((idleTimeMs < 10000) ? 10000 : idleTimeMs), 1000);
            }
        }
        
        /// <summary>
        /// Builds the submenu once, in this order: dock settings submenu, separator, one item per
        /// view file, then (only if views exist) separator, "Find More Views", separator, and last
        /// "Activate Screen Saver". DropDownOpening depends on this order to find the view items.
        /// </summary>
        private static void InitialisePluginSettings()
        {
            if (!isPluginInitialised)
            {
                isPluginInitialised = true;

                // Removes the separator that PluginStartup added only so that the submenu had a
                // drop-down.
                theatreModeMenuItem.DropDownItems.Clear();

                ToolStripMenuItem dockMenu = new ToolStripMenuItem(mbApiInterface.MB_GetLocalisation("Main.menu.TheaDock", "Theater Panel Dock"));
                // Disabled labels act as section headings within the dock submenu.
                ToolStripLabel    label    = new ToolStripLabel(mbApiInterface.MB_GetLocalisation("Main.menu.VisIniMode", "Startup Mode:"));
                {
                    label.Enabled        = false;                        

                    startupNormalMenuItem     = new ToolStripMenuItem(mbApiInterface.MB_GetLocalisation("Main.menu.VisNorMode", "Normal"),     null, new EventHandler(startupModeMenuItem_Click));
                    startupFullscreenMenuItem = new ToolStripMenuItem(mbApiInterface.MB_GetLocalisation("Vis.menu.FullScr",     "Fullscreen"), null, new EventHandler(startupModeMenuItem_Click));
                }

                ToolStripLabel normalModeLabel = new ToolStripLabel(mbApiInterface.MB_GetLocalisation("Main.menu.NormMode", "Normal Mode Settings:"));
                {
                    normalModeLabel.Enabled           = false;
                }

                ToolStripMenuItem    showInWindowMenuItem     = new ToolStripMenuItem(mbApiInterface.MB_GetLocalisation("Main.menu.VisSItFW", "Show In the MusicBee Window"));
                {
                    // Shown as indeterminate and given no click handler.
                    showInWindowMenuItem.CheckState       = CheckState.Indeterminate;
                }

                ToolStripLabel fullScreenModeLabel = new ToolStripLabel(mbApiInterface.MB_GetLocalisation("Main.menu.FullsMode", "Fullscreen Mode Settings:"));
                {
                    fullScreenModeLabel.Enabled           = false;

                    // i = 0 gives the same-screen text, and i = 1 and 2 give "Show In Screen: 1"
                    // and "Show In Screen: 2"; all three share one click handler.
                    for (int i = 0; i <= 2; i++)
                        fullScreenDockMenuItem[i] = new ToolStripMenuItem((i == 0 ?  mbApiInterface.MB_GetLocalisation("Main.menu.VisSiSSaM", "Show In same Screen as MusicBee") :
                                                                                    string.Format(mbApiInterface.MB_GetLocalisation("Main.menu.VisFMPS", "Show In Screen: {0}"), i)), null, new EventHandler(fullScreenDock_Click));
                }

                dockMenu.DropDownItems.AddRange(new ToolStripItem[] {
                    label, startupNormalMenuItem, startupFullscreenMenuItem, new ToolStripSeparator(),
                    normalModeLabel, showInWindowMenuItem, new ToolStripSeparator(),
                    fullScreenModeLabel, fullScreenDockMenuItem[0], fullScreenDockMenuItem[1], fullScreenDockMenuItem[2]});

                theatreModeMenuItem.DropDownItems.AddRange(new ToolStripItem[] { dockMenu, new ToolStripSeparator() });

                if (theatreViewFileNames == null)
                    GetTheatreViewFilenames();

                if (theatreViewFileNames.Length > 0)
                {
                    try
                    {
                        // A default is searched for only when LoadSettings did not restore a
                        // settings file.
                        bool isDefaultSet = (defaultSettingsUrl != null);

                        for (int i=0; i<=theatreViewFileNames.Length - 1; i++)
                        {
                            string theatreViewName = Path.GetFileNameWithoutExtension((theatreViewFileNames[i]));
                            {
                                // Ampersands are doubled so that the menu shows them as text
                                // instead of as access keys; OnViewTheatreMode reverses this to
                                // get the file name back.
                                theatreModeMenuItem.DropDownItems.Add(theatreViewName.Replace("&", "&&"), null, new EventHandler(OnViewTheatreMode));
                                
                                if (!isDefaultSet)
                                {
                                    // The first view becomes the fallback default; a later view
                                    // whose name matches the preferred name (ignoring case)
                                    // replaces it and stops the search. Example: with A, the
                                    // preferred view and B, A is chosen first and then replaced;
                                    // with only A and B, A stays.
                                    if (defaultSettingsUrl == null || string.Compare(theatreViewName, "Rdio Style", StringComparison.OrdinalIgnoreCase) == 0)
                                    {
                                        if (string.Compare(theatreViewName, "Rdio Style", StringComparison.OrdinalIgnoreCase) == 0)
                                            isDefaultSet = true;

                                        // All three paths share the view's base name in the same
                                        // folder, with different extensions.
                                        defaultSettingsUrl   = Application.StartupPath + @"\Plugins\TheaterMode.List\"  + theatreViewName + @".xml";
                                        defaultBackgroundUrl = Application.StartupPath + @"\Plugins\TheaterMode.List\"  + theatreViewName + @".jpg";
                                        defaultRotationPath  = Application.StartupPath + @"\Plugins\TheaterMode.List\"  + theatreViewName + @".Rotation";
                                    }
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                    }

                    // These trailing entries are added only when at least one view exists, which
                    // keeps the four-item tail that DropDownOpening subtracts.
                    theatreModeMenuItem.DropDownItems.Add(new ToolStripSeparator());

                    theatreModeMenuItem.DropDownItems.Add(new ToolStripMenuItem(mbApiInterface.MB_GetLocalisation("TMP.msg.FindMore", "Find More Views..."), null,
                                                                                                    new EventHandler(FindMoreViews)));
                    theatreModeMenuItem.DropDownItems.Add(new ToolStripSeparator());
                }

                theatreModeMenuItem.DropDownItems.Add(new ToolStripMenuItem(mbApiInterface.MB_GetLocalisation("TMP.msg.ASS", "Activate Screen Saver"), null, new EventHandler(OnViewWindowedScreenSavers)));
            }
        }

        /// <summary>
        /// A missing folder gives an empty array, so callers can use Length without a null check.
        /// </summary>
        private static void GetTheatreViewFilenames()
        {
            if (!Directory.Exists(Application.StartupPath + @"\Plugins\TheaterMode.List"))
                theatreViewFileNames = new string[0];
            else
                theatreViewFileNames = Directory.GetFiles(Application.StartupPath + @"\Plugins\TheaterMode.List", "*.xml");
        }

        /// <summary>
        /// MusicBee may call this before PluginStartup, so settings and the view list are loaded
        /// here when needed. defaultState is 1 for full-screen startup and 0 otherwise. The view
        /// name comes from the active panel's file, then from the stored default, then from the
        /// preferred name. currentState is -1 with no panel, and otherwise 1 or 0.
        /// </summary>
        public void GetViewInformation(ref string[] viewNames, ref string defaultViewName, ref int defaultState, ref int currentState)
        {
            if (!isSettingsLoaded)
                LoadSettings();
                
            if (theatreViewFileNames == null)
                GetTheatreViewFilenames();

            viewNames = new string[theatreViewFileNames.Length];

            for (int i=0; i<=theatreViewFileNames.Length-1; i++)
                viewNames[i] = Path.GetFileNameWithoutExtension((theatreViewFileNames[i]));

            defaultState = (startupMode == StartupModeType.Fullscreen ? 1 : 0);

            TheatrePanel panel = activePanel;

            defaultViewName = (panel == null || string.IsNullOrEmpty(panel.ActiveSettingsFilename) ?
                                string.IsNullOrEmpty(defaultSettingsUrl) ? "Rdio Style" : Path.GetFileNameWithoutExtension(defaultSettingsUrl) :
                                Path.GetFileNameWithoutExtension(panel.ActiveSettingsFilename));

            currentState = (panel == null ? -1 : (panel.IsFullScreenMode ? 1 : 0));
        }

        /// <summary>
        /// State -1 toggles, so it is acted on only while theater mode is active, and otherwise
        /// returns false. State 1 opens full screen and any other value opens normally. Example:
        /// ShowView(name, -1) while active calls OnViewTheatreMode with toggleShow true, which
        /// closes the view.
        /// </summary>
        public bool ShowView(string viewName, int state)
        {
            if (state != -1 || isTheatreModeActive)
            {
                OnViewTheatreMode(viewName, (state == -1), (state == 1 ? StartupModeType.Fullscreen : StartupModeType.Normal));
                
                return true;
            }

            return false;
        }

#region Theater Panel Dock Menu Item Events

        /// <summary>
        /// After the first build, each opening resets the startup mode checks, marks the dock
        /// choice and checks the active view item.
        /// </summary>
        private void theatreModeMenuItem_DropDownOpening(object sender, EventArgs e)
        {
            if (isPluginLoaded)
            {
                if (!isPluginInitialised)
                    InitialisePluginSettings();

                try
                {
                    startupNormalMenuItem.CheckState     = (startupMode == StartupModeType.Normal ? CheckState.Checked : CheckState.Unchecked);
                    startupFullscreenMenuItem.CheckState = (startupMode == StartupModeType.Fullscreen ? CheckState.Checked : CheckState.Unchecked);
                    fullScreenDockMenuItem[0].Checked    = false;
                    fullScreenDockMenuItem[1].Checked    = false;
                    fullScreenDockMenuItem[2].Checked    = false;
                    
                    switch (fullScreenDock)
                    {
                        // The dock choice is shown with the indeterminate state rather than a
                        // plain check.
                        case FullscreenDockType.PrimaryScreen: fullScreenDockMenuItem[1].CheckState = CheckState.Indeterminate; break;
                        case FullscreenDockType.SecondaryScreen: fullScreenDockMenuItem[2].CheckState = CheckState.Indeterminate; break;
                        default: fullScreenDockMenuItem[0].CheckState = CheckState.Indeterminate; break;
                    }

                    // check the menu item of the active view
                    string activeName = (activePanel == null || string.IsNullOrEmpty(activePanel.ActiveSettingsFilename) ? 
                                            string.IsNullOrEmpty(defaultSettingsUrl) ? "" : Path.GetFileNameWithoutExtension(defaultSettingsUrl) :
                                            Path.GetFileNameWithoutExtension(activePanel.ActiveSettingsFilename));

                    // Example with 3 views: Count is 9 and the view items sit at indices 2 to 4,
                    // which is Count - 5. With no views, Count is 3 and the loop does not run.
                    for (int i=2; i<= theatreModeMenuItem.DropDownItems.Count-5; i++)
                    {
                        ToolStripMenuItem item = (ToolStripMenuItem)theatreModeMenuItem.DropDownItems[i];
                        item.CheckState = string.Compare(item.Text, activeName, StringComparison.Ordinal) == 0 ? CheckState.Checked : CheckState.Unchecked;
                    }
                }
                catch (Exception ex)
                {
                }
            }
        }

        /// <summary>
        /// Any sender other than the normal item selects full screen; the choice is saved at once.
        /// </summary>
        private static void startupModeMenuItem_Click(object sender, EventArgs e)
        {
            if (sender == startupNormalMenuItem)
                startupMode = StartupModeType.Normal;
            else
                startupMode = StartupModeType.Fullscreen;

            SaveState();
        }

        /// <summary>
        /// Maps the clicked item back through the fixed index order; anything other than items 1
        /// and 2 means the same screen as MusicBee.
        /// </summary>
        private static void fullScreenDock_Click(object sender, EventArgs e)
        {
            if (sender == fullScreenDockMenuItem[1])
                fullScreenDock = FullscreenDockType.PrimaryScreen;
            else if (sender == fullScreenDockMenuItem[2])
                fullScreenDock = FullscreenDockType.SecondaryScreen;
            else
                fullScreenDock = FullscreenDockType.SameAsMusicBee;

            SaveState();
        }

#endregion

#region Theater Mode Actions

        // Show/Hide Theater Mode

        private static void OnViewTheatreList(object sender, EventArgs e)
        {
            // Shows a context menu of the view files at a fixed point (220, 10) relative to the
            // MusicBee main window.
            try
            {
                if (theatreModeMenu == null)
                {
                    theatreModeMenu = new ContextMenuStrip();

                    if (Directory.Exists(Application.StartupPath + @"\Plugins\TheaterMode.List"))
                    {
                        string[] files = Directory.GetFiles(Application.StartupPath + @"\Plugins\TheaterMode.List", "*.xml");

                        for (int i=0; i<=files.Length-1; i++)
                        {
                            // Uses the same handler as the submenu items, so the clicked text is
                            // taken as the view file name.
                            theatreModeMenu.Items.Add(Path.GetFileNameWithoutExtension(files[i]).Replace("&", "&&"), null, new EventHandler(OnViewTheatreMode));
                        }
                    }
                }

                theatreModeMenu.Show(Control.FromHandle(mbApiInterface.MB_GetWindowHandle()), new Point(220, 10));
            }
            catch (Exception ex)
            {
            }
        }
        
        // Start Screen Saver View

        private static void OnViewWindowedScreenSavers(object sender, EventArgs e)
        {
            try
            {
                // Holds the lock so that the check and the switch of screen-saver state happen as
                // one step.
                lock(idleTimerLock)
                {
                    if (isScreenSaverActive)
                        CloseWindows();
                    else
                        StartWindowedScreenSavers(false);
                }
            }
            catch (Exception ex)
            {
            }
        }

        // called when the MusicBee Theater Mode view is activated manually (menu)
        private static void OnViewTheatreMode(object sender, EventArgs e)
        {
            // showMenuItem gives a null file name and toggle mode; any other menu item gives its
            // text with doubled ampersands restored as the file name; a non-menu sender, such as a
            // command, gives a null name without toggling. The saved startup mode is passed on.
            OnViewTheatreMode((!(sender is ToolStripMenuItem) || sender == showMenuItem ? null : ((ToolStripMenuItem)sender).Text.Replace("&&", "&")),
                                    sender == showMenuItem, startupMode);
        }

        /// <summary>
        /// Closes any screen saver, suspends an embedded panel, closes or toggles off the current
        /// view, then creates a new panel over the application window. The panel uses the named
        /// view's files or the stored defaults. The first paired message is sent only in normal
        /// mode, with wParam 0 before the work; the finally block sends wParam 1 and repaints the
        /// window.
        /// </summary>
        private static void OnViewTheatreMode(string filename, bool toggleShow, StartupModeType startupMode)
        {
            IntPtr windowHandle = mbApiInterface.MB_GetWindowHandle();
            Control window      = Control.FromHandle(windowHandle);

            if (startupMode != StartupModeType.Fullscreen )
                SendMessage(windowHandle, 11, 0, 0);

            try
            {
                // Builds the submenu if the user reaches this through a command before ever
                // opening the submenu.
                if (!isPluginInitialised)
                    InitialisePluginSettings();

                if (isScreenSaverActive)
                    CloseWindows();

                // Cleared so that a later ClosePanel does not resume a panel this call is
                // replacing.
                suspendedPanel = null;
                
                // Suspending the embedded panel clears the active flag, so the next block does not
                // close it; CloseTheatreMode(true) can resume it later.
                if (embededPanel != null)
                {
                    if (!embededPanel.IsSuspended)
                    {
                        embededPanel.Suspend();
                        isTheatreModeActive = false;
                    }
                }

                // In toggle mode, a shown view is closed and nothing new opens; otherwise the old
                // view is closed without resuming the embedded panel.
                if (isTheatreModeActive)
                {
                    if (toggleShow)
                    {
                        CloseTheatreMode(true);
                        return;
                    }

                    CloseTheatreMode(false);
                }

                // The new panel covers the whole application window area that MusicBee reports.
                Rectangle bounds        = mbApiInterface.MB_GetPanelBounds(PluginPanelDock.ApplicationWindow);
                string activeSettings   = defaultSettingsUrl;
                string activeBackground = defaultBackgroundUrl;
                string rotationPath     = defaultRotationPath;

                // With a null name the defaults are used; they may still be null if no view file
                // was found.
                if (filename != null)
                {
                    string fullPath = Application.StartupPath + @"\Plugins\TheaterMode.List\" + filename;

                    activeSettings   = fullPath + ".xml";
                    activeBackground = fullPath + ".jpg";
                    rotationPath     = fullPath + ".Rotation";
                }
                
                isScreenSaver = false;

                // Same constructor as CreatePanel except for the third argument, which is false
                // here and true there.
                activePanel = new TheatrePanel(bounds, true, false, activeSettings, activeBackground, rotationPath);    

                // The panel is added to MusicBee before switching to full screen and starting, so
                // those calls act on a hosted control.
                mbApiInterface.MB_AddPanel(activePanel, PluginPanelDock.ApplicationWindow);

                if (startupMode == StartupModeType.Fullscreen)
                    activePanel.ShowFullScreen();

                activePanel.Start();

                isTheatreModeActive = true;

                // A view picked from the menu becomes the default for the next start.
                if (filename != null)
                {
                    // Reached only after the panel started; an earlier exception leaves the stored
                    // defaults unchanged.
                    defaultSettingsUrl   = activeSettings;
                    defaultBackgroundUrl = activeBackground;
                    defaultRotationPath  = rotationPath;

                    SaveState();
                }
            }
            catch(Exception ex)
            {
            }
            finally
            {
                if (startupMode != StartupModeType.Fullscreen)
                {
                    SendMessage(windowHandle, 11, 1, 0);

                    window.Invalidate(true);
                }
            }
        }

        // closes the MusicBee Theater Mode view
        private static void CloseTheatreMode(bool dispose)
        {
            // Clears MusicBee's window size before closing the panel. When dispose is true and an
            // embedded panel exists that is not the one being closed, that panel is resumed and
            // becomes active again. Otherwise activePanel is cleared and theater mode ends.
            mbApiInterface.MB_SetWindowSize(0, 0);

            isTheatreModeActive = false;

            activePanel.Close();

            if (embededPanel == null || activePanel == embededPanel || !dispose)
                activePanel = null;
            else
            {
                activePanel = embededPanel;

                embededPanel.Resume();

                isTheatreModeActive = true;
            }
        }

#endregion

#region Embedded Support Code / Design Support

        /// <summary>
        /// MusicBee hosts the returned control. Any active panel is suspended and kept in
        /// suspendedPanel. The view files come from the TheaterMode.Embeded folder, for example
        /// parameters "Foo" gives "...\TheaterMode.Embeded\Foo.xml". A null parameters value adds
        /// nothing to the path before ".xml". The new panel becomes both activePanel and
        /// embededPanel.
        /// </summary>
        public Control CreatePanel(Rectangle initialBounds, String parameters /* may be null */)
        {
            if (activePanel != null)
            {
                activePanel.Suspend();

                suspendedPanel = activePanel;
            }

            isScreenSaver = false;

            String fullPath = Application.StartupPath + @"\Plugins\TheaterMode.Embeded\" + parameters;

            activePanel = new TheatrePanel(initialBounds, true, true, fullPath + ".xml", fullPath + ".jpg", fullPath + ".Rotation");

            activePanel.Start();

            isTheatreModeActive = true;

            return embededPanel = activePanel;
        }

        /// <summary>
        /// If a menu-opened view covers the embedded panel, it is closed without resuming anything.
        /// The embedded panel is then disposed and cleared, and any panel suspended by CreatePanel
        /// is resumed as the active one.
        /// </summary>
        public void ClosePanel()
        {
            if (embededPanel != null)
            {
                if (isTheatreModeActive && activePanel != null && activePanel != embededPanel)
                    CloseTheatreMode(false);

                activePanel      = null;

                embededPanel.Dispose();
                embededPanel     = null;

                isTheatreModeActive = false;
            }

            if (suspendedPanel != null)
            {
                activePanel = suspendedPanel;

                activePanel.Resume();

                isTheatreModeActive = true;
            }
        }

#endregion
    }
}
