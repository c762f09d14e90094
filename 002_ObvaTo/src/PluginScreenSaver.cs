using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace ObvaTo
{
    public partial class Plugin
    {
        /// <summary>
        /// A borderless window over one monitor for the screen saver: it shows a theatre panel,
        /// or stays black to blank the other monitors. A key press closes the screen saver.
        /// </summary>
        private sealed class TheatreWindow : Form
        {
            public TheatreWindow(Screen screen, TheatrePanel panel)
            {
                FormBorderStyle = FormBorderStyle.None;
                StartPosition = FormStartPosition.Manual;
                Bounds = screen.Bounds;
                BackColor = Color.Black;
                ShowInTaskbar = false;
                TopMost = true;
                KeyPreview = true;

                Panel = panel;

                if (panel != null)
                {
                    panel.Dock = DockStyle.Fill;
                    Controls.Add(panel);
                }
            }

            public TheatrePanel Panel { get; private set; }

            protected override void OnKeyDown(KeyEventArgs e)
            {
                base.OnKeyDown(e);

                CloseWindows();
            }

            protected override void OnMouseClick(MouseEventArgs e)
            {
                base.OnMouseClick(e);

                CloseWindows();
            }
        }

        private static TheatrePanel screenSaverPanel;
        private static TheatrePanel screenSaverPreviousPanel;

        /// <summary>
        /// Opens the screen saver: the default view on the chosen monitor (the first one when
        /// the index is past the last), and black windows on the others when blacking them
        /// out. While it runs, the notifications go to its panel.
        /// </summary>
        private static void StartWindowedScreenSavers(bool autoActivated)
        {
            lock (idleTimerLock)
            {
                if (isScreenSaverActive || isPluginClosing)
                    return;

                if (!isPluginInitialised && theatreModeMenuItem != null)
                    InitialisePluginSettings();

                Screen[] screens = Screen.AllScreens;
                int showIndex = (showInScreenIndex < screens.Length ? showInScreenIndex : 0);
                List<TheatreWindow> windows = new List<TheatreWindow>();

                Plugin.autoActivated = autoActivated;
                isScreenSaver = true;

                for (int i = 0; i < screens.Length; i++)
                {
                    TheatreWindow window;

                    if (i == showIndex)
                    {
                        screenSaverPanel = new TheatrePanel(Rectangle.Empty, false, false, defaultSettingsUrl, defaultBackgroundUrl, defaultRotationPath);
                        window = new TheatreWindow(screens[i], screenSaverPanel);
                    }
                    else if (blackoutOtherMonitors)
                        window = new TheatreWindow(screens[i], null);
                    else
                        continue;

                    windows.Add(window);
                    window.Show();
                }

                allScreens = windows.ToArray();

                screenSaverPreviousPanel = activePanel;
                activePanel = screenSaverPanel;
                isScreenSaverActive = true;

                if (screenSaverPanel != null)
                    screenSaverPanel.Start();

                lastMouseMoveTime = DateTime.UtcNow.Ticks;
            }
        }

        /// <summary>
        /// Closes the screen saver windows and hands the notifications back to the panel that
        /// had them.
        /// </summary>
        private static void CloseWindows()
        {
            lock (idleTimerLock)
            {
                TheatreWindow[] windows = allScreens;

                allScreens = null;

                if (screenSaverPanel != null)
                {
                    if (activePanel == screenSaverPanel)
                        activePanel = screenSaverPreviousPanel;

                    screenSaverPanel = null;
                }

                screenSaverPreviousPanel = null;
                isScreenSaverActive = false;
                isScreenSaver = false;
                autoActivated = false;

                if (windows != null)
                {
                    foreach (TheatreWindow window in windows)
                        window.Close();
                }

                if (activePanel != null && isTheatreModeActive)
                    activePanel.SetCurrentTrackInfo();
            }
        }

        /// <summary>
        /// Every second once the idle time has passed: starts the screen saver when there has
        /// been no input for the idle time, and closes one it started itself on new input.
        /// </summary>
        private static void idleTimer_Tick(object state)
        {
            lock (idleTimerLock)
            {
                if (isPluginClosing || idleTimeMs <= 0)
                    return;

                long idleMs = GetIdleMilliseconds();
                Control window = Control.FromHandle(mbApiInterface.MB_GetWindowHandle());

                if (window == null || window.IsDisposed)
                    return;

                try
                {
                    if (!isScreenSaverActive && idleMs >= idleTimeMs)
                        window.BeginInvoke((MethodInvoker)(() => StartWindowedScreenSavers(true)));
                    else if (isScreenSaverActive && autoActivated && idleMs < 1000)
                        window.BeginInvoke((MethodInvoker)CloseWindows);
                }
                catch (InvalidOperationException)
                {
                }
            }
        }

        /// <summary>
        /// Time since the last input, from the system; where the system call is not to be
        /// had, since the last mouse activity over the plug-in's panels.
        /// </summary>
        private static long GetIdleMilliseconds()
        {
            try
            {
                LASTINPUTINFO info = new LASTINPUTINFO();

                info.cbSize = (uint)System.Runtime.InteropServices.Marshal.SizeOf(info);

                if (GetLastInputInfo(ref info))
                    return unchecked((uint)Environment.TickCount - info.dwTime);
            }
            catch (DllNotFoundException)
            {
            }
            catch (EntryPointNotFoundException)
            {
            }

            return (DateTime.UtcNow.Ticks - lastMouseMoveTime) / TimeSpan.TicksPerMillisecond;
        }

        /// <summary>
        /// "Find More Views...": opens the folder the views are read from, so views can be
        /// added to it.
        /// </summary>
        private static void FindMoreViews(object sender, EventArgs e)
        {
            try
            {
                string folder = Path.Combine(Path.Combine(Application.StartupPath, "Plugins"), "TheaterMode.List");

                Process.Start(new ProcessStartInfo(Directory.Exists(folder) ? folder : Path.GetDirectoryName(folder)) { UseShellExecute = true });
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Writes TheaterModeState.ini in the layout LoadSettings reads (version 7): version;
        /// docked; view, background and rotation paths; group count and each group's pinned
        /// flag; a spare line; idle time; screen (one-based); blackout; full screen; each
        /// group's floating flag; full-screen dock.
        /// </summary>
        internal static void SaveState()
        {
            // Until the file has been read, writing would replace it with the bare defaults.
            if (!isSettingsLoaded)
                return;

            try
            {
                string path = mbApiInterface.Setting_GetPersistentStoragePath() + @"\TheaterModeState.ini";
                List<int> pinned = defaultUserPinnedGroups ?? new List<int>();
                List<int> floating = defaultFloatingGroups ?? new List<int>();
                int groupCount = 0;

                foreach (int group in pinned)
                    groupCount = Math.Max(groupCount, group + 1);
                foreach (int group in floating)
                    groupCount = Math.Max(groupCount, group + 1);

                using (StreamWriter w = new StreamWriter(path, false))
                {
                    w.WriteLine(7);
                    w.WriteLine(pinned.Contains(0));
                    w.WriteLine(defaultSettingsUrl ?? "");
                    w.WriteLine(defaultBackgroundUrl ?? "");
                    w.WriteLine(defaultRotationPath ?? "");
                    w.WriteLine(groupCount);

                    for (int group = 0; group < groupCount; group++)
                        w.WriteLine(pinned.Contains(group));

                    w.WriteLine();
                    w.WriteLine(idleTimeMs);
                    w.WriteLine(showInScreenIndex + 1);
                    w.WriteLine(blackoutOtherMonitors);
                    w.WriteLine(startupMode == StartupModeType.Fullscreen);

                    for (int group = 0; group < groupCount; group++)
                        w.WriteLine(floating.Contains(group));

                    w.WriteLine((int)fullScreenDock);
                }
            }
            catch (Exception)
            {
            }
        }
    }
}
