/*
 * Drives the plug-in end to end through FakeHost, one test at a time because its state is static.
 * Each test builds a host, which clears that state, may write a state file, calls Initialise and
 * sends PluginStartup, then clicks menu items, runs registered commands or calls protected
 * handlers by reflection, and checks what the host recorded or the plug-in's private fields. The
 * last group calls the view-description parsers directly with no host.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Xunit;
using Panel = ObvaTo.Plugin.TheatrePanel;

namespace ObvaTo.Tests
{
    public class PluginTests
    {
        /// <summary>
        /// The menu path the plug-in registers for showing and hiding the theatre view; tests click
        /// it through FakeHost.MenuItems.
        /// </summary>
        private const string StartItem = "mnuView/submnuLayout/Start Theater Mode";

        [Fact]
        public void Initialise_CopiesTheApiDuringTheCallAndDescribesThePlugin()
        {
            using (FakeHost host = new FakeHost())
            {
                Plugin.PluginInfo info = host.Initialise();

                Assert.Equal("Theater Mode", info.Name);
                Assert.Equal(Plugin.PluginType.General, info.Type);
                Assert.Equal(52, info.MinApiRevision);
                Assert.Equal(Plugin.ReceiveNotificationFlags.PlayerEvents | Plugin.ReceiveNotificationFlags.TagEvents, info.ReceiveNotifications);

                // the block is freed: the copy still reaches the player
                Plugin.MusicBeeApiInterface api = (Plugin.MusicBeeApiInterface)FakeHost.GetStatic("mbApiInterface");
                Assert.Equal(53, api.ApiRevision);
                Assert.Equal(host.StoragePath, api.Setting_GetPersistentStoragePath());
                Assert.Equal(Plugin.MusicBeeVersion.v3_0, api.MusicBeeVersion);
            }
        }

        [Fact]
        public void Startup_RegistersTheMenuItemsAndCommands()
        {
            using (FakeHost host = new FakeHost())
            {
                host.Initialise();
                host.Plugin.ReceiveNotification(null, Plugin.NotificationType.PluginStartup);

                // Assert.Equal compares the sequence, so the start item must be added before the
                // submenu.
                Assert.Equal(new[] { StartItem, "mnuView/submnuLayout/Theater Mode" }, host.MenuPaths);
                Assert.Contains("View: Theater Mode - Show List", host.Commands.Keys);
                Assert.Contains("View: Activate Screen Saver", host.Commands.Keys);
            }
        }

        [Fact]
        public void Startup_OnTheNotificationThread_MakesTheViewsSubmenuOnTheWindowsThread()
        {
            using (FakeHost host = new FakeHost())
            {
                host.Initialise();
                // Startup is sent from a second thread while this thread owns the window.
                System.Threading.Thread notificationThread = new System.Threading.Thread(() => host.Plugin.ReceiveNotification(null, Plugin.NotificationType.PluginStartup));
                notificationThread.Start();
                // The window's thread runs what the plug-in hands it while the notification waits.
                while (notificationThread.IsAlive)
                    Application.DoEvents();

                // InvokeRequired false means the dropdown is not tied to the notification thread.
                Assert.False(host.MenuItems["mnuView/submnuLayout/Theater Mode"].DropDown.InvokeRequired);
            }
        }

        [Fact]
        public void StartTheaterMode_ShowsTheDefaultViewDrawingThePlayingTrack_AndTogglesOff()
        {
            using (FakeHost host = new FakeHost())
            {
                // fullScreen false and dock 0 with the shipped default view, so the click adds the
                // view to the host window.
                host.WriteStateFile(false, 0);
                host.Initialise();
                host.Plugin.ReceiveNotification(null, Plugin.NotificationType.PluginStartup);

                host.MenuItems[StartItem].PerformClick();

                Control panel = host.AddedPanel;
                Assert.NotNull(panel);
                Assert.Contains(panel, host.Window.Controls.Cast<Control>());
                // The panel shows the default view the state file names.
                Assert.Equal("Rdio Style.xml", Path.GetFileName(((Panel)panel).ActiveSettingsFilename));

                // Drawing to a bitmap runs the paint code now, so the tag reads checked below come
                // from painting the track.
                using (Bitmap bitmap = new Bitmap(panel.Width, panel.Height))
                    panel.DrawToBitmap(bitmap, new Rectangle(Point.Empty, panel.Size));

                Assert.Contains(Plugin.MetaDataType.Title, host.TagsRead);
                Assert.Contains(Plugin.MetaDataType.Artist, host.TagsRead);

                // A second click on the same item closes the view.
                host.MenuItems[StartItem].PerformClick();

                Assert.DoesNotContain(panel, host.Window.Controls.Cast<Control>());
            }
        }

        [Fact]
        public void ClickOnThePlayButton_PausesThePlayer()
        {
            using (FakeHost host = new FakeHost())
            {
                host.WriteStateFile(false, 0);
                host.Initialise();
                host.Plugin.ReceiveNotification(null, Plugin.NotificationType.PluginStartup);
                host.MenuItems[StartItem].PerformClick();

                Control panel = host.AddedPanel;
                // Painting lays out the controls; playPauseBounds is expected to be set only after
                // it.
                using (Bitmap bitmap = new Bitmap(panel.Width, panel.Height))
                    panel.DrawToBitmap(bitmap, new Rectangle(Point.Empty, panel.Size));

                Rectangle playPause = (Rectangle)FakeHost.Field(panel, "playPauseBounds");
                Assert.False(playPause.IsEmpty);

                // Centre of the button: bounds at X 10 with width 40 give X 30.
                Point centre = new Point(playPause.X + playPause.Width / 2, playPause.Y + playPause.Height / 2);
                // OnMouseClick is protected, so it is reached through FakeHost.Call; exactly one
                // PlayPause call must follow.
                FakeHost.Call(panel, "OnMouseClick", new MouseEventArgs(MouseButtons.Left, 1, centre.X, centre.Y, 0));

                Assert.Equal(1, host.PlayPauseCalls);
            }
        }

        [Fact]
        public void ClickOnTheRating_SetsItAndShowsTheNewRating()
        {
            using (FakeHost host = new FakeHost())
            {
                // The rating lives in this local: the setter writes it and the tag getter returns
                // it, so a set is seen by the next read.
                string rating = "";
                host.Api.NowPlaying_GetFileTag = field => (field == Plugin.MetaDataType.Rating ? rating : "");
                host.Api.Library_SetFileTag = (url, field, value) => { rating = value; return true; };
                host.Api.Library_CommitTagsToFile = url => true;
                host.WriteStateFile(false, 0);
                host.Initialise();
                host.Plugin.ReceiveNotification(null, Plugin.NotificationType.PluginStartup);
                host.MenuItems[StartItem].PerformClick();

                Control panel = host.AddedPanel;
                using (Bitmap bitmap = new Bitmap(panel.Width, panel.Height))
                    panel.DrawToBitmap(bitmap, new Rectangle(Point.Empty, panel.Size));
                Rectangle stars = (Rectangle)FakeHost.Field(panel, "trackRatingBounds");
                // A press 45 pixels into the stars area is expected to set 2.5, read back through
                // the panel's own GetTag.
                FakeHost.Call(panel, "OnMouseDown", new MouseEventArgs(MouseButtons.Left, 1, stars.X + 45, stars.Y + 5, 0));

                Assert.Equal("2.5", FakeHost.Call(panel, "GetTag", Plugin.MetaDataType.Rating));
            }
        }

        [Fact]
        public void ClickOnTheLoveHeart_LovesThePlayingTrack()
        {
            using (FakeHost host = new FakeHost())
            {
                List<string> loves = new List<string>();
                string love = "";
                // Only RatingLove answers, starting empty, so the track begins unloved.
                host.Api.NowPlaying_GetFileTag = field => (field == Plugin.MetaDataType.RatingLove ? love : "");
                // Each set is recorded as url, field and value, to check exactly one write is
                // made.
                host.Api.Library_SetFileTag = (url, field, value) => { loves.Add(url + " " + field + " " + value); return true; };
                host.Api.Library_CommitTagsToFile = url => true;
                host.WriteStateFile(false, 0);
                host.Initialise();
                host.Plugin.ReceiveNotification(null, Plugin.NotificationType.PluginStartup);
                host.MenuItems[StartItem].PerformClick();

                Control panel = host.AddedPanel;
                using (Bitmap bitmap = new Bitmap(panel.Width, panel.Height))
                    panel.DrawToBitmap(bitmap, new Rectangle(Point.Empty, panel.Size));
                Rectangle heart = (Rectangle)FakeHost.Field(panel, "loveRatingBounds");
                FakeHost.Call(panel, "OnMouseDown", new MouseEventArgs(MouseButtons.Left, 1, heart.X + heart.Width / 2, heart.Y + heart.Height / 2, 0));

                // The field prints as its enum name; the value is compared exactly as the plug-in
                // writes it.
                Assert.Equal(new[] { "/music/song.mp3 RatingLove Llfm" }, loves);

                // the player loves it and tells of the changed tags: the heart is drawn anew
                love = "L";
                // TagsChanged carries the playing track's file URL.
                host.Plugin.ReceiveNotification("/music/song.mp3", Plugin.NotificationType.TagsChanged);
                Assert.Equal("L", FakeHost.Call(panel, "GetTag", Plugin.MetaDataType.RatingLove));
            }
        }

        [Fact]
        public void ScrobbleNotification_RedrawsTheElementsTiedToScrobbling()
        {
            using (FakeHost host = new FakeHost())
            {
                // A one-element view whose only block is shown by the ScrobbleOn trigger, so its
                // visibility depends on the scrobble state.
                string view = Path.Combine(host.StoragePath, "Scrobble.xml");
                File.WriteAllText(view, "<TheaterView><Element type=\"Block\" x=\"0\" y=\"0\" width=\"20\" height=\"20\" backColor=\"#FF0000\" visibleTrigger=\"ScrobbleOn\" /></TheaterView>");
                // A five-line state file starting with 2 whose third line names this view.
                File.WriteAllLines(Path.Combine(host.StoragePath, "TheaterModeState.ini"), new[] { "2", "False", view, "", "" });
                host.Initialise();
                host.Plugin.ReceiveNotification(null, Plugin.NotificationType.PluginStartup);
                host.MenuItems[StartItem].PerformClick();

                // Reads so far come from opening the view; more after the notification show the
                // trigger was checked again.
                int reads = host.ScrobbleReads;
                host.Plugin.ReceiveNotification(null, Plugin.NotificationType.PlayerScrobbleChanged);

                Assert.True(host.ScrobbleReads > reads);
            }
        }

        [Fact]
        public void ScreenSaverCommand_OpensAndClosesTheWindows()
        {
            using (FakeHost host = new FakeHost())
            {
                host.Initialise();
                host.Plugin.ReceiveNotification(null, Plugin.NotificationType.PluginStartup);
                EventHandler toggle = host.Commands["View: Activate Screen Saver"];

                toggle(null, EventArgs.Empty);
                // Taken before the second toggle so the same forms can be checked after closing.
                Form[] windows = ((Array)FakeHost.GetStatic("allScreens")).Cast<Form>().ToArray();

                Assert.True((bool)FakeHost.GetStatic("isScreenSaverActive"));
                Assert.True(windows.Length >= 1 && windows.All(w => w.Visible));

                toggle(null, EventArgs.Empty);

                Assert.False((bool)FakeHost.GetStatic("isScreenSaverActive"));
                // Closing may dispose or just hide each window; either counts.
                Assert.True(windows.All(w => w.IsDisposed || !w.Visible));
            }
        }

        [Fact]
        public void IdleTimeOver_TheIdleTimerStartsTheScreenSaver()
        {
            using (FakeHost host = new FakeHost())
            {
                host.Initialise();
                host.Plugin.ReceiveNotification(null, Plugin.NotificationType.PluginStartup);
                // An idle limit of 1 ms, so any idle time is over it.
                FakeHost.SetStatic("idleTimeMs", 1);

                // Invoked by name rather than through FakeHost.Call, whose overload lookup calls
                // GetType on each argument and so cannot take the null sender.
                typeof(Plugin).GetMethod("idleTimer_Tick", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static).Invoke(null, new object[] { null });
                // it opens the windows on the main window's thread
                Application.DoEvents();

                Assert.True((bool)FakeHost.GetStatic("isScreenSaverActive"));
                // autoActivated tells the timer's start apart from the command's.
                Assert.True((bool)FakeHost.GetStatic("autoActivated"));

                // Closes the screen-saver windows before the host is disposed.
                FakeHost.Call(typeof(Plugin), "CloseWindows");
            }
        }

        [Fact]
        public void EmbeddedPanel_IsCreatedForTheLayout_AndClosed()
        {
            using (FakeHost host = new FakeHost())
            {
                host.Initialise();
                host.Plugin.ReceiveNotification(null, Plugin.NotificationType.PluginStartup);

                // The rectangle gives the size and the string names the layout to load.
                Control panel = host.Plugin.CreatePanel(new Rectangle(0, 0, 300, 200), "Rdio Style");

                Assert.Equal(new Size(300, 200), panel.Size);
                // The embedded copy of the view comes from TheaterMode.Embeded, not the list
                // folder the full view uses.
                Assert.EndsWith("TheaterMode.Embeded" + Path.DirectorySeparatorChar + "Rdio Style.xml", ((Panel)panel).ActiveSettingsFilename);
                Assert.True((bool)FakeHost.GetStatic("isTheatreModeActive"));

                host.Plugin.ClosePanel();

                Assert.True(panel.IsDisposed);
                Assert.False((bool)FakeHost.GetStatic("isTheatreModeActive"));
            }
        }

        [Fact]
        public void EmbeddedPanel_ClosedUnderAnOpenTheatreView_ClosesTheView()
        {
            using (FakeHost host = new FakeHost())
            {
                host.WriteStateFile(false, 0);
                host.Initialise();
                host.Plugin.ReceiveNotification(null, Plugin.NotificationType.PluginStartup);
                // Embedded panel first, then the full theatre view on top of it.
                host.Plugin.CreatePanel(new Rectangle(0, 0, 300, 200), "Rdio Style");
                host.MenuItems[StartItem].PerformClick();
                Control view = host.AddedPanel;

                // Closing the embedded panel must take the full view with it and clear the active
                // flag.
                host.Plugin.ClosePanel();

                Assert.DoesNotContain(view, host.Window.Controls.Cast<Control>());
                Assert.False((bool)FakeHost.GetStatic("isTheatreModeActive"));
            }
        }

        [Fact]
        public void StateFile_IsReadBack_AndWrittenInTheSameLayout()
        {
            using (FakeHost host = new FakeHost())
            {
                // fullScreen true and dock 2, read back below as SecondaryScreen.
                host.WriteStateFile(true, 2);
                host.Initialise();

                // Pass 0 reads the file WriteStateFile made and pass 1 the one SaveState wrote, so
                // equal results show the plug-in writes the layout it reads.
                for (int pass = 0; pass < 2; pass++)
                {
                    string[] names = null;
                    string defaultName = null;
                    // Seeds differ from the expected results, so each must be set by the call:
                    // defaultState goes from -1 to 1 and currentState from 0 to -1.
                    int defaultState = -1, currentState = 0;

                    host.Plugin.GetViewInformation(ref names, ref defaultName, ref defaultState, ref currentState);

                    Assert.Equal("Rdio Style", defaultName);
                    Assert.Equal(1, defaultState);
                    Assert.Equal(-1, currentState);
                    Assert.Equal(Plugin.FullscreenDockType.SecondaryScreen, (Plugin.FullscreenDockType)FakeHost.GetStatic("fullScreenDock"));
                    Assert.Equal(new List<int> { 1 }, FakeHost.GetStatic("defaultUserPinnedGroups"));
                    Assert.Equal(new List<int> { 0 }, FakeHost.GetStatic("defaultFloatingGroups"));

                    // write what was read, then read it again from scratch
                    Plugin.SaveState();
                    // Clearing isSettingsLoaded makes the next GetViewInformation read the file
                    // again, and the next two fields get other values so a pass that skipped the
                    // file would fail.
                    FakeHost.SetStatic("isSettingsLoaded", false);
                    FakeHost.SetStatic("fullScreenDock", Plugin.FullscreenDockType.SameAsMusicBee);
                    FakeHost.SetStatic("startupMode", Plugin.StartupModeType.Normal);
                }
            }
        }

        [Fact]
        public void ViewDescription_ReadsTheShippedDefaultView()
        {
            Panel.ViewDescription view = Panel.ReadViewDescription(FakeHost.ViewFile("Rdio Style.xml"));

            // Compared as ARGB values, since Color equality also compares names and a parsed
            // colour may differ there from one built with FromArgb.
            Assert.Equal(Color.FromArgb(0x16, 0x16, 0x16).ToArgb(), view.BackgroundColor.ToArgb());

            Panel.Element title = view.Elements.First(e => e.Id == Panel.ElementType.Text);
            // The <Title> placeholder is kept as written, not replaced by a tag at parse time.
            Assert.Equal("<Title>", title.Text);
            Assert.Equal(FontStyle.Bold, title.FontStyle);

            Panel.Element playerBar = view.Elements.Single(e => e.Id == Panel.ElementType.PlayerBar);
            Assert.Equal(Panel.ElementExtras.ProgressBar, playerBar.Extras);
            // Y stays text; it is the same -110 that ResolveLength turns into 590 for a 700-pixel
            // height.
            Assert.Equal("-110", playerBar.Y);
            // Alpha C0 out of FF, so the bar is partly transparent.
            Assert.Equal(0xC0, playerBar.BackColor.A);

            Panel.Element cover = view.Elements.Single(e => e.Id == Panel.ElementType.AlbumCover);
            Assert.Equal(Panel.FunctionId.OpenNowPlayingAssistant, cover.OnDoubleClick.Action);
            // The cover has a double-click action but no single-click one.
            Assert.Equal(Panel.FunctionId.None, cover.OnClick.Action);
        }

        [Fact]
        public void ViewDescription_MissingFileGivesAnEmptyView()
        {
            // A missing file gives a view with no elements rather than an exception.
            Assert.Empty(Panel.ReadViewDescription(FakeHost.ViewFile("No Such View.xml")).Elements);
        }

        [Fact]
        public void ViewDescription_LengthsArePixelsFarEdgeOrShares()
        {
            // A plain number is pixels.
            Assert.Equal(40, Panel.ResolveLength("40", 1000, true));
            // With the flag true a negative value counts back from the far edge: 700 - 110 = 590.
            Assert.Equal(590, Panel.ResolveLength("-110", 700, true));
            // A percentage is a share of the length: 55% of 1000 is 550.
            Assert.Equal(550, Panel.ResolveLength("55%", 1000, false));
            // With the flag false a negative value is kept as it is.
            Assert.Equal(-10, Panel.ResolveLength("-10", 100, false));
        }

        [Fact]
        public void ViewDescription_ClickFunctionStepsThroughItsTargets()
        {
            // Actions are split on |, a target follows a colon, and 5000 is the switch interval
            // passed in.
            Panel.FunctionDefinition function = Panel.ParseFunction("ToggleAutoHidePanel:Lyrics|NoSuchFunction|ToggleFloatingPanel:Info", 5000);

            // NoSuchFunction is dropped, leaving two actions.
            Assert.Equal(2, function.Actions.Length);
            Assert.Equal(5000, function.AutoSwitchInterval);
            Assert.Equal(Panel.FunctionId.ToggleAutoHidePanel, function.Action);
            // TargetId holds a case-insensitive hash of the target name, so LYRICS matches Lyrics.
            Assert.Equal(StringComparer.OrdinalIgnoreCase.GetHashCode("LYRICS"), function.TargetId);

            // Setting ActionIndex moves Action and TargetId to the second entry.
            function.ActionIndex = 1;

            Assert.Equal(Panel.FunctionId.ToggleFloatingPanel, function.Action);
            Assert.Equal(StringComparer.OrdinalIgnoreCase.GetHashCode("info"), function.TargetId);
            // A FunctionDefinition with no actions reports None.
            Assert.Equal(Panel.FunctionId.None, new Panel.FunctionDefinition().Action);
        }
    }
}
