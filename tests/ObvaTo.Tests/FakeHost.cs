/*
 * Stands in for the player around a real Plugin: the constructor clears the plug-in's static
 * state, makes a temporary storage folder and a window with a live handle, and fills Api with
 * delegates that answer from fixed track data and record menus, commands, panels and tag reads in
 * public fields. Tests adjust Api, may write a state file, then call Initialise. The static
 * helpers reach private members by reflection, and Dispose removes the window and folder.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using ObvaTo;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace ObvaTo.Tests
{
    /// <summary>
    /// A player for the tests: a window and the API structure filled with calls that record
    /// what the plug-in asks, handed to Initialise through a pointer as the player does.
    /// </summary>
    internal sealed class FakeHost : IDisposable
    {
        public readonly Form Window = new Form { Size = new Size(1100, 700) };
        /// <summary>
        /// A fresh GUID-named folder per host, so a state file written by one test is never read by
        /// another.
        /// </summary>
        public readonly string StoragePath = Path.Combine(Path.GetTempPath(), "obvato-" + Guid.NewGuid().ToString("N"));
        public readonly List<string> MenuPaths = new List<string>();
        /// <summary>
        /// Keyed by command name; registering the same name again replaces the earlier handler.
        /// </summary>
        public readonly Dictionary<string, EventHandler> Commands = new Dictionary<string, EventHandler>();
        /// <summary>
        /// Keyed by full menu path, so a test can find an item and PerformClick it to run the
        /// plug-in's handler.
        /// </summary>
        public readonly Dictionary<string, ToolStripMenuItem> MenuItems = new Dictionary<string, ToolStripMenuItem>();
        public readonly List<Plugin.MetaDataType> TagsRead = new List<Plugin.MetaDataType>();
        public Control AddedPanel;
        public int PlayPauseCalls;
        public int ScrobbleReads;
        public Plugin.MusicBeeApiInterface Api;
        public readonly Plugin Plugin = new Plugin();

        public FakeHost()
        {
            // Runs first, so static state left by an earlier test in this process cannot leak in.
            ResetPlugin();
            Directory.CreateDirectory(StoragePath);
            // Creating the control and reading Handle makes the native window on the test thread,
            // which then owns it; the handle is kept in a local so MB_GetWindowHandle returns it
            // without touching the form from the calling thread.
            Window.CreateControl();
            IntPtr handle = Window.Handle;

            Api.InterfaceVersion = 40;
            Api.ApiRevision = 53;
            // Returns the default text unchanged, so menu paths and command names stay the strings
            // the tests compare against.
            Api.MB_GetLocalisation = (id, text) => text;
            Api.Setting_GetPersistentStoragePath = () => StoragePath;
            Api.MB_AddMenuItem = (path, command, handler) =>
            {
                MenuPaths.Add(path);
                // The text is the last path segment: mnuView/submnuLayout/Theater Mode gives
                // Theater Mode; a path with no slash gives LastIndexOf -1 and keeps the whole
                // path.
                ToolStripMenuItem item = new ToolStripMenuItem(path.Substring(path.LastIndexOf('/') + 1));
                // Wiring the plug-in's handler to Click is what lets PerformClick in the tests
                // reach it.
                if (handler != null)
                    item.Click += handler;
                MenuItems[path] = item;
                return item;
            };
            Api.MB_RegisterCommand = (command, handler) => Commands[command] = handler;
            Api.MB_GetWindowHandle = () => handle;
            Api.MB_GetPanelBounds = dock => Window.ClientRectangle;
            Api.MB_AddPanel = (panel, dock) => { Window.Controls.Add(panel); AddedPanel = panel; return panel; };
            Api.MB_RemovePanel = panel => Window.Controls.Remove(panel);
            Api.MB_SetWindowSize = (width, height) => true;
            Api.MB_RefreshPanels = () => { };
            // The player is fixed as playing, 60000 ms into a 240000 ms track, a quarter of the
            // way through.
            Api.Player_GetPlayState = () => Plugin.PlayState.Playing;
            Api.Player_PlayPause = () => { PlayPauseCalls++; return true; };
            Api.Player_GetPosition = () => 60000;
            Api.Player_SetPosition = position => true;
            Api.Player_GetVolume = () => 0.5f;
            Api.Player_GetMute = () => false;
            Api.Player_GetShuffle = () => false;
            Api.Player_GetRepeat = () => Plugin.RepeatMode.None;
            Api.Player_GetEqualiserEnabled = () => false;
            // Counted so a test can tell whether a notification made the plug-in look at the
            // scrobble state again.
            Api.Player_GetScrobbleEnabled = () => { ScrobbleReads++; return true; };
            Api.NowPlaying_GetFileUrl = () => "/music/song.mp3";
            Api.NowPlaying_GetDuration = () => 240000;
            // Records each request before answering from a small fixed tag set; any other field is
            // an empty string.
            Api.NowPlaying_GetFileTag = field =>
            {
                TagsRead.Add(field);
                switch (field)
                {
                    case Plugin.MetaDataType.Title: return "Blue Song";
                    case Plugin.MetaDataType.Artist: return "The Band";
                    case Plugin.MetaDataType.Album: return "First Album";
                    case Plugin.MetaDataType.Rating: return "4";
                    default: return "";
                }
            };
            Api.NowPlaying_GetArtwork = () => null;
            Api.NowPlaying_GetLyrics = () => "[00:01.00]first line\n[00:30.00]second line";
            Api.NowPlaying_GetSpectrumData = data => data.Length;
            Api.NowPlaying_GetSoundGraphEx = (graph, peak) => true;
            Api.NowPlayingList_GetCurrentIndex = () => 0;
            Api.NowPlayingList_GetNextIndex = offset => (offset == int.MaxValue ? 1 : offset);
            // Only index 0 has a file, the playing track; every other index gives null.
            Api.NowPlayingList_GetListFileUrl = index => (index == 0 ? "/music/song.mp3" : null);
            Api.NowPlayingList_GetFileTag = (index, field) => (field == Plugin.MetaDataType.Title ? "Blue Song" : "The Band");
            Api.NowPlayingList_IsAnyPriorTracks = () => false;
            Api.NowPlayingList_IsAnyFollowingTracks = () => true;
            Api.Library_GetArtwork = (url, index) => null;
        }

        /// <summary>
        /// Hands the API to the plug-in the way the player does: a block copied from the
        /// structure, freed as soon as Initialise returns.
        /// </summary>
        public Plugin.PluginInfo Initialise()
        {
            IntPtr block = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(Plugin.MusicBeeApiInterface)));

            try
            {
                // false because the block is fresh and holds nothing to release; delegate fields
                // become native function pointers, which stay valid because Api keeps the
                // delegates referenced.
                Marshal.StructureToPtr(Api, block, false);
                return Plugin.Initialise(block);
            }
            finally
            {
                // Freed in finally even if Initialise throws, so the plug-in has to copy the
                // structure during the call; the first test checks that copy.
                Marshal.FreeHGlobal(block);
            }
        }

        public static string ViewFile(string name)
        {
            return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TheaterMode.List", name);
        }

        /// <summary>
        /// A state file (version 7) whose default view is the shipped "Rdio Style".
        /// </summary>
        public void WriteStateFile(bool fullScreen, int dockType)
        {
            string view = ViewFile("Rdio Style");

            // Sixteen lines in the order the plug-in reads them; fullScreen goes on the thirteenth
            // and dockType on the last, and the state-file test expects dockType 2 back as
            // SecondaryScreen.
            File.WriteAllLines(Path.Combine(StoragePath, "TheaterModeState.ini"), new string[]
            {
                "7", "False", view + ".xml", view + ".jpg", view + ".Rotation", "2", "False", "True", "", "0", "1", "False",
                fullScreen.ToString(), "True", "False", dockType.ToString()
            });
        }

        public static object GetStatic(string name)
        {
            // GetField returns null for an unknown name, so a misspelt field fails here with
            // NullReferenceException.
            return typeof(Plugin).GetField(name, BindingFlags.NonPublic | BindingFlags.Static).GetValue(null);
        }

        public static void SetStatic(string name, object value)
        {
            typeof(Plugin).GetField(name, BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, value);
        }

        public static object Call(object target, string name, params object[] arguments)
        {
            Type type = (target as Type) ?? target.GetType();
            // A Type target means a static method; otherwise the runtime type is searched. The
            // overload is picked from the arguments' runtime types, so no argument may be null, as
            // GetType would throw.
            MethodInfo method = type.GetMethod(name, BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Static | BindingFlags.Instance, null,
                                               Array.ConvertAll(arguments, a => a.GetType()), null);

            return method.Invoke(target is Type ? null : target, arguments);
        }

        public static object Field(object target, string name)
        {
            // Only fields declared on the runtime type itself are found; a private field of a base
            // class is not.
            return target.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(target);
        }

        /// <summary>
        /// The plug-in keeps its state in static fields: each test starts from a plug-in that
        /// was never loaded.
        /// </summary>
        private static void ResetPlugin()
        {
            // Every non-public static field is reset except constants and readonly fields, which
            // cannot be set this way, and fields typed object and the two named ones, which keep
            // their values.
            foreach (FieldInfo field in typeof(Plugin).GetFields(BindingFlags.NonPublic | BindingFlags.Static))
            {
                if (field.IsLiteral || field.IsInitOnly || field.FieldType == typeof(object) || field.Name == "about" || field.Name == "bitmapConverter")
                    continue;

                // Menu-item arrays get three empty slots rather than null; value types get their
                // default, such as 0, false or an enum's zero value, and other references become
                // null.
                if (field.FieldType == typeof(ToolStripMenuItem[]))
                    field.SetValue(null, new ToolStripMenuItem[3]);
                else
                    field.SetValue(null, field.FieldType.IsValueType ? Activator.CreateInstance(field.FieldType) : null);
            }
        }

        public void Dispose()
        {
            Window.Dispose();

            try
            {
                // Recursive, since the plug-in may have written files there; an IOException, such
                // as a file still open, leaves the folder behind instead of failing the test.
                Directory.Delete(StoragePath, true);
            }
            catch (IOException)
            {
            }
        }
    }
}
