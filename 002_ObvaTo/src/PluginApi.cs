/*
 * Binds the plug-in to the host player: a structure of delegate fields that Initialise copies from
 * a pointer the host passes, one delegate type per slot, the PluginInfo record the plug-in fills
 * for the host, and the enums whose numbers travel across those calls. At start-up the host passes
 * a pointer, Initialise marshals it into a managed copy, and from then on the plug-in calls into
 * the host only through that copy's fields. The only shared state is that copy, which the caller
 * of Initialise holds. MusicBeeVersion reads it and tells an older host from a newer one by
 * whether two late slots are filled. Every field position and enum number here is matched against
 * the host, so reordering, inserting or renumbering anything still compiles but silently changes
 * what a slot or a value means.
 */
using System;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;

namespace ObvaTo
{
    // The plug-in's own copy of the player's API: the structure of delegates that the host fills
    // and hands to Initialise through a pointer, the information the plug-in returns, and the
    // enums that cross the calls. The layout must match the host's ManagedApiInterface slot for
    // slot: two shorts, then the delegates in the order of the host's slots.
    public partial class Plugin
    {
        /// <summary>
        /// Sequential layout makes the field order the memory order. Removing, inserting or
        /// swapping one field shifts every later slot by one pointer, and the plug-in then calls a
        /// different host function than the name says. New slots therefore go only after the last
        /// one.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct MusicBeeApiInterface
        {
            /// <summary>
            /// Copies the structure out of the host's block during the call, because the host
            /// frees the block when Initialise returns. The marshaller turns each function
            /// pointer back into a delegate, on .NET and on Mono alike (the kernel32 CopyMemory
            /// of the Windows build does not exist there).
            /// </summary>
            public static void Initialise(ref MusicBeeApiInterface mbApiInterface, IntPtr apiInterfacePtr)
            {
                // The ref parameter overwrites the caller's whole structure with a fresh copy, so
                // any delegate the caller held from an earlier call is replaced. PtrToStructure
                // returns a boxed object, and the cast unboxes it into the value type.
                mbApiInterface = (MusicBeeApiInterface)Marshal.PtrToStructure(apiInterfacePtr, typeof(MusicBeeApiInterface));
            }

            /// <summary>
            /// The two shorts take 4 bytes together. With default packing the first delegate, which
            /// is marshalled as a function pointer, starts at the next pointer-aligned offset: 4 in
            /// a 32-bit process, 8 in a 64-bit one, where 4 bytes of padding follow ApiRevision.
            /// </summary>
            public short InterfaceVersion;
            public short ApiRevision;
            /// <summary>
            /// The parameter is a raw IntPtr rather than a string, so the marshaller passes the
            /// address through untouched.
            /// </summary>
            public MB_ReleaseStringDelegate MB_ReleaseString;
            public MB_TraceDelegate MB_Trace;
            public Setting_GetPersistentStoragePathDelegate Setting_GetPersistentStoragePath;
            public Setting_GetSkinDelegate Setting_GetSkin;
            public Setting_GetSkinElementColorDelegate Setting_GetSkinElementColor;
            public Setting_IsWindowBordersSkinnedDelegate Setting_IsWindowBordersSkinned;
            /// <summary>
            /// Takes the file property id as a plain int, while the next slot takes a MetaDataType
            /// tag id. These are two separate numberings and must not be swapped.
            /// </summary>
            public Library_GetFilePropertyDelegate Library_GetFileProperty;
            public Library_GetFileTagDelegate Library_GetFileTag;
            public Library_SetFileTagDelegate Library_SetFileTag;
            public Library_CommitTagsToFileDelegate Library_CommitTagsToFile;
            public Library_GetLyricsDelegate Library_GetLyrics;
            public Library_GetArtworkDelegate Library_GetArtwork;
            /// <summary>
            /// QueryFiles returns only success, and the parameterless QueryGetNextFile slot after
            /// it hands back results one at a time. The same two-step shape recurs below for the
            /// now-playing list and for playlists.
            /// </summary>
            public Library_QueryFilesDelegate Library_QueryFiles;
            public Library_QueryGetNextFileDelegate Library_QueryGetNextFile;
            public Player_GetPositionDelegate Player_GetPosition;
            public Player_SetPositionDelegate Player_SetPosition;
            public Player_GetPlayStateDelegate Player_GetPlayState;
            public Player_PlayPauseDelegate Player_PlayPause;
            public Player_StopDelegate Player_Stop;
            public Player_StopAfterCurrentDelegate Player_StopAfterCurrent;
            public Player_PlayPreviousTrackDelegate Player_PlayPreviousTrack;
            public Player_PlayNextTrackDelegate Player_PlayNextTrack;
            public Player_StartAutoDjDelegate Player_StartAutoDj;
            public Player_EndAutoDjDelegate Player_EndAutoDj;
            public Player_GetVolumeDelegate Player_GetVolume;
            public Player_SetVolumeDelegate Player_SetVolume;
            public Player_GetMuteDelegate Player_GetMute;
            public Player_SetMuteDelegate Player_SetMute;
            public Player_GetShuffleDelegate Player_GetShuffle;
            public Player_SetShuffleDelegate Player_SetShuffle;
            public Player_GetRepeatDelegate Player_GetRepeat;
            public Player_SetRepeatDelegate Player_SetRepeat;
            public Player_GetEqualiserEnabledDelegate Player_GetEqualiserEnabled;
            public Player_SetEqualiserEnabledDelegate Player_SetEqualiserEnabled;
            public Player_GetDspEnabledDelegate Player_GetDspEnabled;
            public Player_SetDspEnabledDelegate Player_SetDspEnabled;
            public Player_GetScrobbleEnabledDelegate Player_GetScrobbleEnabled;
            public Player_SetScrobbleEnabledDelegate Player_SetScrobbleEnabled;
            public NowPlaying_GetFileUrlDelegate NowPlaying_GetFileUrl;
            public NowPlaying_GetDurationDelegate NowPlaying_GetDuration;
            public NowPlaying_GetFilePropertyDelegate NowPlaying_GetFileProperty;
            public NowPlaying_GetFileTagDelegate NowPlaying_GetFileTag;
            public NowPlaying_GetLyricsDelegate NowPlaying_GetLyrics;
            public NowPlaying_GetArtworkDelegate NowPlaying_GetArtwork;
            public NowPlayingList_ClearDelegate NowPlayingList_Clear;
            public NowPlayingList_QueryFilesDelegate NowPlayingList_QueryFiles;
            public NowPlayingList_QueryGetNextFileDelegate NowPlayingList_QueryGetNextFile;
            public NowPlayingList_PlayNowDelegate NowPlayingList_PlayNow;
            public NowPlayingList_QueueNextDelegate NowPlayingList_QueueNext;
            public NowPlayingList_QueueLastDelegate NowPlayingList_QueueLast;
            public NowPlayingList_PlayLibraryShuffledDelegate NowPlayingList_PlayLibraryShuffled;
            public Playlist_QueryPlaylistsDelegate Playlist_QueryPlaylists;
            public Playlist_QueryGetNextPlaylistDelegate Playlist_QueryGetNextPlaylist;
            public Playlist_GetTypeDelegate Playlist_GetType;
            public Playlist_QueryFilesDelegate Playlist_QueryFiles;
            public Playlist_QueryGetNextFileDelegate Playlist_QueryGetNextFile;
            public MB_GetWindowHandleDelegate MB_GetWindowHandle;
            public MB_RefreshPanelsDelegate MB_RefreshPanels;
            public MB_SendNotificationDelegate MB_SendNotification;
            public MB_AddMenuItemDelegate MB_AddMenuItem;
            public Setting_GetFieldNameDelegate Setting_GetFieldName;
            public Library_QueryGetAllFilesDelegate Library_QueryGetAllFiles;
            public NowPlayingList_QueryGetAllFilesDelegate NowPlayingList_QueryGetAllFiles;
            public Playlist_QueryGetAllFilesDelegate Playlist_QueryGetAllFiles;
            public MB_CreateBackgroundTaskDelegate MB_CreateBackgroundTask;
            public MB_SetBackgroundTaskMessageDelegate MB_SetBackgroundTaskMessage;
            public MB_RegisterCommandDelegate MB_RegisterCommand;
            public Setting_GetDefaultFontDelegate Setting_GetDefaultFont;
            public Player_GetShowTimeRemainingDelegate Player_GetShowTimeRemaining;
            public NowPlayingList_GetCurrentIndexDelegate NowPlayingList_GetCurrentIndex;
            /// <summary>
            /// The field name does not match its delegate type's name. Marshalling depends only on
            /// the slot's position and delegate type, so the field name can differ freely.
            /// </summary>
            public NowPlayingList_GetFileUrlDelegate NowPlayingList_GetListFileUrl;
            public NowPlayingList_GetFilePropertyDelegate NowPlayingList_GetFileProperty;
            public NowPlayingList_GetFileTagDelegate NowPlayingList_GetFileTag;
            public NowPlaying_GetSpectrumDataDelegate NowPlaying_GetSpectrumData;
            public NowPlaying_GetSoundGraphDelegate NowPlaying_GetSoundGraph;
            public MB_GetPanelBoundsDelegate MB_GetPanelBounds;
            public MB_AddPanelDelegate MB_AddPanel;
            public MB_RemovePanelDelegate MB_RemovePanel;
            public MB_GetLocalisationDelegate MB_GetLocalisation;
            public NowPlayingList_IsAnyPriorTracksDelegate NowPlayingList_IsAnyPriorTracks;
            public NowPlayingList_IsAnyFollowingTracksDelegate NowPlayingList_IsAnyFollowingTracks;
            public Player_ShowEqualiserDelegate Player_ShowEqualiser;
            public Player_GetAutoDjEnabledDelegate Player_GetAutoDjEnabled;
            public Player_GetStopAfterCurrentEnabledDelegate Player_GetStopAfterCurrentEnabled;
            public Player_GetCrossfadeDelegate Player_GetCrossfade;
            public Player_SetCrossfadeDelegate Player_SetCrossfade;
            public Player_GetReplayGainModeDelegate Player_GetReplayGainMode;
            public Player_SetReplayGainModeDelegate Player_SetReplayGainMode;
            public Player_QueueRandomTracksDelegate Player_QueueRandomTracks;
            public Setting_GetDataTypeDelegate Setting_GetDataType;
            public NowPlayingList_GetNextIndexDelegate NowPlayingList_GetNextIndex;
            public NowPlaying_GetArtistPictureDelegate NowPlaying_GetArtistPicture;
            public NowPlaying_GetDownloadedArtworkDelegate NowPlaying_GetDownloadedArtwork;
            public MB_ShowNowPlayingAssistantDelegate MB_ShowNowPlayingAssistant;
            public NowPlaying_GetDownloadedLyricsDelegate NowPlaying_GetDownloadedLyrics;
            public Player_GetShowRatingTrackDelegate Player_GetShowRatingTrack;
            public Player_GetShowRatingLoveDelegate Player_GetShowRatingLove;
            /// <summary>
            /// Takes a ParameterizedThreadStart plus a parameter object, where the slot at
            /// MB_CreateBackgroundTask takes a plain ThreadStart. The owner Form is passed
            /// alongside in both.
            /// </summary>
            public MB_CreateParameterisedBackgroundTaskDelegate MB_CreateParameterisedBackgroundTask;
            public Setting_GetLastFmUserIdDelegate Setting_GetLastFmUserId;
            public Playlist_GetNameDelegate Playlist_GetName;
            public Playlist_CreatePlaylistDelegate Playlist_CreatePlaylist;
            public Playlist_SetFilesDelegate Playlist_SetFiles;
            public Library_QuerySimilarArtistsDelegate Library_QuerySimilarArtists;
            public Library_QueryLookupTableDelegate Library_QueryLookupTable;
            public Library_QueryGetLookupTableValueDelegate Library_QueryGetLookupTableValue;
            public NowPlayingList_QueueFilesNextDelegate NowPlayingList_QueueFilesNext;
            public NowPlayingList_QueueFilesLastDelegate NowPlayingList_QueueFilesLast;
            public Setting_GetWebProxyDelegate Setting_GetWebProxy;
            public NowPlayingList_RemoveAtDelegate NowPlayingList_RemoveAt;
            public Playlist_RemoveAtDelegate Playlist_RemoveAt;
            public MB_SetPanelScrollableAreaDelegate MB_SetPanelScrollableArea;
            public MB_InvokeCommandDelegate MB_InvokeCommand;
            public MB_OpenFilterInTabDelegate MB_OpenFilterInTab;
            public MB_SetWindowSizeDelegate MB_SetWindowSize;
            public Library_GetArtistPictureDelegate Library_GetArtistPicture;
            public Pending_GetFileUrlDelegate Pending_GetFileUrl;
            public Pending_GetFilePropertyDelegate Pending_GetFileProperty;
            public Pending_GetFileTagDelegate Pending_GetFileTag;
            public Player_GetButtonEnabledDelegate Player_GetButtonEnabled;
            public NowPlayingList_MoveFilesDelegate NowPlayingList_MoveFiles;
            public Library_GetArtworkUrlDelegate Library_GetArtworkUrl;
            public Library_GetArtistPictureThumbDelegate Library_GetArtistPictureThumb;
            public NowPlaying_GetArtworkUrlDelegate NowPlaying_GetArtworkUrl;
            public NowPlaying_GetDownloadedArtworkUrlDelegate NowPlaying_GetDownloadedArtworkUrl;
            public NowPlaying_GetArtistPictureThumbDelegate NowPlaying_GetArtistPictureThumb;
            public Playlist_IsInListDelegate Playlist_IsInList;
            public Library_GetArtistPictureUrlsDelegate Library_GetArtistPictureUrls;
            public NowPlaying_GetArtistPictureUrlsDelegate NowPlaying_GetArtistPictureUrls;
            public Playlist_AddFilesDelegate Playlist_AddFiles;
            public Sync_FileStartDelegate Sync_FileStart;
            public Sync_FileEndDelegate Sync_FileEnd;
            /// <summary>
            /// The Ex query slots return their results through a ref array in a single call,
            /// instead of the query-then-next-file pair used by Library_QueryFiles.
            /// </summary>
            public Library_QueryFilesExDelegate Library_QueryFilesEx;
            public NowPlayingList_QueryFilesExDelegate NowPlayingList_QueryFilesEx;
            public Playlist_QueryFilesExDelegate Playlist_QueryFilesEx;
            public Playlist_MoveFilesDelegate Playlist_MoveFiles;
            public Playlist_PlayNowDelegate Playlist_PlayNow;
            public NowPlaying_IsSoundtrackDelegate NowPlaying_IsSoundtrack;
            public NowPlaying_GetSoundtrackPictureUrlsDelegate NowPlaying_GetSoundtrackPictureUrls;
            public Library_GetDevicePersistentIdDelegate Library_GetDevicePersistentId;
            public Library_SetDevicePersistentIdDelegate Library_SetDevicePersistentId;
            public Library_FindDevicePersistentIdDelegate Library_FindDevicePersistentId;
            public Setting_GetValueDelegate Setting_GetValue;
            public Library_AddFileToLibraryDelegate Library_AddFileToLibrary;
            public Playlist_DeletePlaylistDelegate Playlist_DeletePlaylist;
            public Library_GetSyncDeltaDelegate Library_GetSyncDelta;
            public Library_GetFileTagsDelegate Library_GetFileTags;
            public NowPlaying_GetFileTagsDelegate NowPlaying_GetFileTags;
            public NowPlayingList_GetFileTagsDelegate NowPlayingList_GetFileTags;
            public MB_AddTreeNodeDelegate MB_AddTreeNode;
            public MB_DownloadFileDelegate MB_DownloadFile;
            public Setting_GetFileConvertCommandLineDelegate Setting_GetFileConvertCommandLine;
            public Player_OpenStreamHandleDelegate Player_OpenStreamHandle;
            public Player_UpdatePlayStatisticsDelegate Player_UpdatePlayStatistics;
            public Library_GetArtworkExDelegate Library_GetArtworkEx;
            public Library_SetArtworkExDelegate Library_SetArtworkEx;
            public MB_GetVisualiserInformationDelegate MB_GetVisualiserInformation;
            public MB_ShowVisualiserDelegate MB_ShowVisualiser;
            public MB_GetPluginViewInformationDelegate MB_GetPluginViewInformation;
            public MB_ShowPluginViewDelegate MB_ShowPluginView;
            public Player_GetOutputDevicesDelegate Player_GetOutputDevices;
            public Player_SetOutputDeviceDelegate Player_SetOutputDevice;
            public MB_UninstallPluginDelegate MB_UninstallPlugin;
            /// <summary>
            /// This slot and the next are the two that the MusicBeeVersion property tests for null.
            /// They stay null when the host's block does not fill them.
            /// </summary>
            public Player_PlayPreviousAlbumDelegate Player_PlayPreviousAlbum;
            public Player_PlayNextAlbumDelegate Player_PlayNextAlbum;
            public Podcasts_QuerySubscriptionsDelegate Podcasts_QuerySubscriptions;
            public Podcasts_GetSubscriptionDelegate Podcasts_GetSubscription;
            public Podcasts_GetSubscriptionArtworkDelegate Podcasts_GetSubscriptionArtwork;
            public Podcasts_GetSubscriptionEpisodesDelegate Podcasts_GetSubscriptionEpisodes;
            public Podcasts_GetSubscriptionEpisodeDelegate Podcasts_GetSubscriptionEpisode;
            /// <summary>
            /// The last slots of the host's block. Any slot the host adds later has to be declared
            /// after these to keep every earlier offset.
            /// </summary>
            public NowPlaying_GetSoundGraphExDelegate NowPlaying_GetSoundGraphEx;
            public Sync_FileDeleteStartDelegate Sync_FileDeleteStart;
            public Sync_FileDeleteEndDelegate Sync_FileDeleteEnd;

            /// <summary>
            /// The plug-in's own value, not part of the host's block (so it adds nothing to the
            /// layout): a host that fills the album-skip slots is later than v3_0.
            /// </summary>
            public MusicBeeVersion MusicBeeVersion
            {
                get
                {
                    // Both slots must be non-null to report v3_1. If the host fills
                    // Player_PlayPreviousAlbum but leaves Player_PlayNextAlbum null, the result is
                    // v3_0. Before Initialise has run, both fields hold null in a default
                    // structure, so the property also reads v3_0.
                    return (Player_PlayPreviousAlbum != null && Player_PlayNextAlbum != null ? MusicBeeVersion.v3_1 : MusicBeeVersion.v3_0);
                }
            }
        }

        /// <summary>
        /// Each delegate type fixes the signature the marshaller assumes when it turns a host
        /// function pointer into a delegate. No signature check happens at copy time, so a
        /// parameter or return type that differs from the host's shows up only when that slot is
        /// called. None of these types carry an UnmanagedFunctionPointer attribute, so they use the
        /// marshaller's default calling convention.
        /// </summary>
        public delegate void MB_ReleaseStringDelegate(IntPtr p1);
        public delegate void MB_TraceDelegate(string p1);
        public delegate string Setting_GetPersistentStoragePathDelegate();
        public delegate string Setting_GetSkinDelegate();
        /// <summary>
        /// Takes and returns plain ints, so the meaning of each argument and of the returned colour
        /// value is set by the host.
        /// </summary>
        public delegate int Setting_GetSkinElementColorDelegate(int element, int state, int component);
        public delegate bool Setting_IsWindowBordersSkinnedDelegate();
        public delegate string Library_GetFilePropertyDelegate(string fileUrl, int field);
        public delegate string Library_GetFileTagDelegate(string fileUrl, MetaDataType field);
        public delegate bool Library_SetFileTagDelegate(string url, MetaDataType field, string value);
        public delegate bool Library_CommitTagsToFileDelegate(string url);
        public delegate string Library_GetLyricsDelegate(string url, int type);
        public delegate string Library_GetArtworkDelegate(string url, int index);
        public delegate bool Library_QueryFilesDelegate(string query);
        public delegate string Library_QueryGetNextFileDelegate();
        public delegate int Player_GetPositionDelegate();
        public delegate bool Player_SetPositionDelegate(int position);
        /// <summary>
        /// Returns the PlayState enum directly, so the host's numbers must equal the enum values
        /// below.
        /// </summary>
        public delegate PlayState Player_GetPlayStateDelegate();
        public delegate bool Player_PlayPauseDelegate();
        public delegate bool Player_StopDelegate();
        public delegate bool Player_StopAfterCurrentDelegate();
        public delegate bool Player_PlayPreviousTrackDelegate();
        public delegate bool Player_PlayNextTrackDelegate();
        public delegate bool Player_StartAutoDjDelegate();
        public delegate bool Player_EndAutoDjDelegate();
        public delegate float Player_GetVolumeDelegate();
        /// <summary>
        /// Volume crosses as a float, not an int.
        /// </summary>
        public delegate bool Player_SetVolumeDelegate(float volume);
        public delegate bool Player_GetMuteDelegate();
        public delegate bool Player_SetMuteDelegate(bool mute);
        public delegate bool Player_GetShuffleDelegate();
        public delegate bool Player_SetShuffleDelegate(bool shuffle);
        public delegate RepeatMode Player_GetRepeatDelegate();
        /// <summary>
        /// RepeatMode is passed as its underlying int; the host must read 0, 1 and 2 exactly as the
        /// enum below numbers them.
        /// </summary>
        public delegate bool Player_SetRepeatDelegate(RepeatMode mode);
        public delegate bool Player_GetEqualiserEnabledDelegate();
        public delegate bool Player_SetEqualiserEnabledDelegate(bool enable);
        public delegate bool Player_GetDspEnabledDelegate();
        public delegate bool Player_SetDspEnabledDelegate(bool enable);
        public delegate bool Player_GetScrobbleEnabledDelegate();
        public delegate bool Player_SetScrobbleEnabledDelegate(bool enabled);
        public delegate string NowPlaying_GetFileUrlDelegate();
        public delegate int NowPlaying_GetDurationDelegate();
        public delegate string NowPlaying_GetFilePropertyDelegate(int field);
        public delegate string NowPlaying_GetFileTagDelegate(MetaDataType field);
        public delegate string NowPlaying_GetLyricsDelegate();
        public delegate string NowPlaying_GetArtworkDelegate();
        public delegate bool NowPlayingList_ClearDelegate();
        public delegate bool NowPlayingList_QueryFilesDelegate(string query);
        public delegate string NowPlayingList_QueryGetNextFileDelegate();
        public delegate bool NowPlayingList_PlayNowDelegate(string fileUrl);
        public delegate bool NowPlayingList_QueueNextDelegate(string fileUrl);
        public delegate bool NowPlayingList_QueueLastDelegate(string fileUrl);
        public delegate bool NowPlayingList_PlayLibraryShuffledDelegate();
        public delegate bool Playlist_QueryPlaylistsDelegate();
        public delegate string Playlist_QueryGetNextPlaylistDelegate();
        public delegate int Playlist_GetTypeDelegate(string playlistUrl);
        public delegate bool Playlist_QueryFilesDelegate(string playlistUrl);
        public delegate string Playlist_QueryGetNextFileDelegate();
        /// <summary>
        /// Returns a raw window handle as IntPtr, not a managed Form.
        /// </summary>
        public delegate IntPtr MB_GetWindowHandleDelegate();
        public delegate void MB_RefreshPanelsDelegate();
        public delegate void MB_SendNotificationDelegate(int notification);
        /// <summary>
        /// Returns the host's ToolStripItem for the new entry. The handler is a managed
        /// EventHandler, which the host invokes when the item is used.
        /// </summary>
        public delegate ToolStripItem MB_AddMenuItemDelegate(string menuPath, string command, EventHandler handler);
        public delegate string Setting_GetFieldNameDelegate(int type);
        public delegate string Library_QueryGetAllFilesDelegate();
        public delegate string NowPlayingList_QueryGetAllFilesDelegate();
        public delegate string Playlist_QueryGetAllFilesDelegate();
        /// <summary>
        /// The callback has no return value, so any result a task produces has to be passed back by
        /// the callback itself.
        /// </summary>
        public delegate void MB_CreateBackgroundTaskDelegate(ThreadStart taskCallback, Form owner);
        public delegate void MB_SetBackgroundTaskMessageDelegate(string message);
        public delegate void MB_RegisterCommandDelegate(string command, EventHandler handler);
        public delegate Font Setting_GetDefaultFontDelegate();
        public delegate bool Player_GetShowTimeRemainingDelegate();
        public delegate int NowPlayingList_GetCurrentIndexDelegate();
        public delegate string NowPlayingList_GetFileUrlDelegate(int index);
        public delegate string NowPlayingList_GetFilePropertyDelegate(int index, int field);
        public delegate string NowPlayingList_GetFileTagDelegate(int index, MetaDataType field);
        /// <summary>
        /// The caller allocates fftData and the host fills it. The int return is the host's own
        /// value and is not an element count set by this code.
        /// </summary>
        public delegate int NowPlaying_GetSpectrumDataDelegate(float[] fftData);
        public delegate bool NowPlaying_GetSoundGraphDelegate(float[] graph);
        /// <summary>
        /// Both panel slots take the PluginPanelDock values declared below, so those numbers must
        /// match the host's.
        /// </summary>
        public delegate Rectangle MB_GetPanelBoundsDelegate(PluginPanelDock dock);
        /// <summary>
        /// Returns a Control, which may be a different object from the pluginPanel passed in.
        /// </summary>
        public delegate Control MB_AddPanelDelegate(Control pluginPanel, PluginPanelDock dock);
        public delegate void MB_RemovePanelDelegate(Control pluginPanel);
        public delegate string MB_GetLocalisationDelegate(string textId, string defaultText);
        public delegate bool NowPlayingList_IsAnyPriorTracksDelegate();
        public delegate bool NowPlayingList_IsAnyFollowingTracksDelegate();
        public delegate bool Player_ShowEqualiserDelegate();
        public delegate bool Player_GetAutoDjEnabledDelegate();
        public delegate bool Player_GetStopAfterCurrentEnabledDelegate();
        public delegate bool Player_GetCrossfadeDelegate();
        public delegate bool Player_SetCrossfadeDelegate(bool crossfade);
        public delegate int Player_GetReplayGainModeDelegate();
        public delegate bool Player_SetReplayGainModeDelegate(int mode);
        /// <summary>
        /// Takes the number of tracks to queue and returns an int from the host.
        /// </summary>
        public delegate int Player_QueueRandomTracksDelegate(int count);
        public delegate int Setting_GetDataTypeDelegate(MetaDataType field);
        public delegate int NowPlayingList_GetNextIndexDelegate(int offset);
        public delegate string NowPlaying_GetArtistPictureDelegate(int fadingPercent);
        public delegate string NowPlaying_GetDownloadedArtworkDelegate();
        public delegate bool MB_ShowNowPlayingAssistantDelegate();
        public delegate string NowPlaying_GetDownloadedLyricsDelegate();
        public delegate bool Player_GetShowRatingTrackDelegate();
        public delegate bool Player_GetShowRatingLoveDelegate();
        public delegate void MB_CreateParameterisedBackgroundTaskDelegate(ParameterizedThreadStart taskCallback, object parameters, Form owner);
        public delegate string Setting_GetLastFmUserIdDelegate();
        public delegate string Playlist_GetNameDelegate(string playlistUrl);
        public delegate string Playlist_CreatePlaylistDelegate(string folderName, string playlistName, string[] filenames);
        public delegate bool Playlist_SetFilesDelegate(string playlistUrl, string[] filenames);
        /// <summary>
        /// The similarity threshold crosses as a double.
        /// </summary>
        public delegate string Library_QuerySimilarArtistsDelegate(string artistName, double minimumArtistSimilarityRating);
        /// <summary>
        /// Builds a lookup table that the next slot reads one key at a time. The results are not
        /// returned from this call.
        /// </summary>
        public delegate bool Library_QueryLookupTableDelegate(string keyTags, string valueTags, string query);
        public delegate string Library_QueryGetLookupTableValueDelegate(string key);
        public delegate bool NowPlayingList_QueueFilesNextDelegate(string[] urls);
        public delegate bool NowPlayingList_QueueFilesLastDelegate(string[] urls);
        public delegate string Setting_GetWebProxyDelegate();
        public delegate bool NowPlayingList_RemoveAtDelegate(int index);
        public delegate bool Playlist_RemoveAtDelegate(string playlistUrl, int index);
        public delegate bool MB_SetPanelScrollableAreaDelegate(Control pluginPanel, Size scrollArea, bool alwaysShowScrollBar);
        /// <summary>
        /// Command and parameter are untyped; what parameter must hold depends on the command
        /// number.
        /// </summary>
        public delegate bool MB_InvokeCommandDelegate(int command, object parameter);
        public delegate bool MB_OpenFilterInTabDelegate(int field1, int comparison1, string value1, int field2, int comparison2, string value2);
        public delegate bool MB_SetWindowSizeDelegate(int width, int height);
        public delegate string Library_GetArtistPictureDelegate(string artistName, int fadingPercent, int fadingColor);
        public delegate string Pending_GetFileUrlDelegate();
        public delegate string Pending_GetFilePropertyDelegate(int field);
        public delegate string Pending_GetFileTagDelegate(MetaDataType field);
        public delegate bool Player_GetButtonEnabledDelegate(int button);
        /// <summary>
        /// Takes an array of source indices and one destination index. The Playlist_MoveFiles slot
        /// has the same shape, with a playlist URL in front.
        /// </summary>
        public delegate bool NowPlayingList_MoveFilesDelegate(int[] fromIndices, int toIndex);
        public delegate string Library_GetArtworkUrlDelegate(string url, int index);
        public delegate string Library_GetArtistPictureThumbDelegate(string artistName);
        public delegate string NowPlaying_GetArtworkUrlDelegate();
        public delegate string NowPlaying_GetDownloadedArtworkUrlDelegate();
        public delegate string NowPlaying_GetArtistPictureThumbDelegate();
        public delegate bool Playlist_IsInListDelegate(string playlistUrl, string fileUrl);
        /// <summary>
        /// Every ref array parameter in these delegates is an output. The host replaces the
        /// caller's array reference, so the caller reads the variable only after a true return and
        /// need not pre-size it.
        /// </summary>
        public delegate bool Library_GetArtistPictureUrlsDelegate(string artistName, bool localOnly, ref string[] pictureUrls);
        public delegate bool NowPlaying_GetArtistPictureUrlsDelegate(bool localOnly, ref string[] urls);
        public delegate bool Playlist_AddFilesDelegate(string playlistUrl, string[] filenames);
        public delegate string Sync_FileStartDelegate(string filename);
        public delegate void Sync_FileEndDelegate(string filename, bool success, string errorMessage);
        public delegate bool Library_QueryFilesExDelegate(string query, ref string[] files);
        public delegate bool NowPlayingList_QueryFilesExDelegate(string query, ref string[] files);
        public delegate bool Playlist_QueryFilesExDelegate(string playlistUrl, ref string[] files);
        public delegate bool Playlist_MoveFilesDelegate(string playlistUrl, int[] fromIndices, int toIndex);
        public delegate bool Playlist_PlayNowDelegate(string playlistUrl);
        public delegate bool NowPlaying_IsSoundtrackDelegate();
        public delegate bool NowPlaying_GetSoundtrackPictureUrlsDelegate(bool localOnly, ref string[] urls);
        public delegate string Library_GetDevicePersistentIdDelegate(string url, int idType);
        public delegate bool Library_SetDevicePersistentIdDelegate(string url, int idType, string idValue);
        /// <summary>
        /// Lookups are by array: ids go in, and the matching values come back through the ref
        /// array.
        /// </summary>
        public delegate bool Library_FindDevicePersistentIdDelegate(int idType, string[] ids, ref string[] values);
        /// <summary>
        /// The value comes back boxed as object, and its actual type depends on settingId.
        /// </summary>
        public delegate bool Setting_GetValueDelegate(int settingId, ref object value);
        public delegate string Library_AddFileToLibraryDelegate(string url, int category);
        public delegate bool Playlist_DeletePlaylistDelegate(string playlistUrl);
        /// <summary>
        /// One call returns three separate ref arrays: added, updated and deleted files since
        /// updatedSince. The caller passes its cached list in so the host can compute the
        /// difference.
        /// </summary>
        public delegate bool Library_GetSyncDeltaDelegate(string[] cachedFiles, DateTime updatedSince, int categories, ref string[] addedFiles, ref string[] updatedFiles, ref string[] deletedFiles);
        public delegate bool Library_GetFileTagsDelegate(string fileUrl, int[] fields, ref string[] results);
        public delegate bool NowPlaying_GetFileTagsDelegate(int[] fields, ref string[] results);
        public delegate bool NowPlayingList_GetFileTagsDelegate(int index, int[] fields, ref string[] results);
        public delegate bool MB_AddTreeNodeDelegate(string treePath, string nodeName, Bitmap icon, EventHandler openHandler, EventHandler closeHandler);
        /// <summary>
        /// cancelDownload is an ordinary input flag on the same slot, not a separate cancel call.
        /// </summary>
        public delegate bool MB_DownloadFileDelegate(string fileUrl, int target, string targetFolder, bool cancelDownload);
        public delegate string Setting_GetFileConvertCommandLineDelegate(int codec, int encodeQuality);
        public delegate int Player_OpenStreamHandleDelegate(string fileUrl, bool useMusicBeeSettings, bool enableDsp, int gainType);
        public delegate bool Player_UpdatePlayStatisticsDelegate(string fileUrl, int updateType, bool disableScrobble);
        /// <summary>
        /// pictureLocations is a single ref byte, not an array. imageData is filled only as far as
        /// retrievePictureData asks for it.
        /// </summary>
        public delegate bool Library_GetArtworkExDelegate(string url, int index, bool retrievePictureData, ref byte pictureLocations, ref string pictureUrl, ref byte[] imageData);
        public delegate bool Library_SetArtworkExDelegate(string url, int index, byte[] imageData);
        /// <summary>
        /// Every result comes back by ref: the list of names, the default name, and two int states.
        /// </summary>
        public delegate bool MB_GetVisualiserInformationDelegate(ref string[] visualiserNames, ref string defaultVisualiserName, ref int defaultState, ref int currentState);
        public delegate bool MB_ShowVisualiserDelegate(string visualiserName, int state);
        public delegate bool MB_GetPluginViewInformationDelegate(string pluginFileName, ref string[] viewNames, ref string defaultViewName, ref int defaultState, ref int currentState);
        public delegate bool MB_ShowPluginViewDelegate(string pluginFileName, string viewName, int state);
        public delegate bool Player_GetOutputDevicesDelegate(ref string[] deviceNames, ref string activeDeviceName);
        public delegate bool Player_SetOutputDeviceDelegate(string deviceName);
        public delegate bool MB_UninstallPluginDelegate(string pluginFileName, string password);
        public delegate bool Player_PlayPreviousAlbumDelegate();
        public delegate bool Player_PlayNextAlbumDelegate();
        public delegate bool Podcasts_QuerySubscriptionsDelegate(string query, ref string[] ids);
        public delegate bool Podcasts_GetSubscriptionDelegate(string id, ref string[] subscriptionData);
        public delegate bool Podcasts_GetSubscriptionArtworkDelegate(string id, int index, ref byte[] imageData);
        public delegate bool Podcasts_GetSubscriptionEpisodesDelegate(string id, ref string[] urls);
        public delegate bool Podcasts_GetSubscriptionEpisodeDelegate(string id, int index, ref string[] episodeData);
        /// <summary>
        /// The caller allocates both arrays; the host fills graph and peak.
        /// </summary>
        public delegate bool NowPlaying_GetSoundGraphExDelegate(float[] graph, float[] peak);
        public delegate string Sync_FileDeleteStartDelegate(string filename);
        public delegate void Sync_FileDeleteEndDelegate(string filename, bool success, string errorMessage);

        /// <summary>
        /// A class, not a struct, so it is handed to the host by reference. Sequential layout still
        /// fixes the field order the host reads, so the same rule applies as for the API structure:
        /// append fields, never insert or reorder them.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public class PluginInfo
        {
            /// <summary>
            /// Leads the record and plays the same role as InterfaceVersion at the head of the API
            /// structure.
            /// </summary>
            public short PluginInfoVersion;
            /// <summary>
            /// An enum field, so it is laid out as its underlying int.
            /// </summary>
            public PluginType Type;
            /// <summary>
            /// The four strings are marshalled as string references, so only their order matters to
            /// the layout, not their lengths.
            /// </summary>
            public string Name;
            public string Description;
            public string Author;
            public string TargetApplication;
            /// <summary>
            /// Three shorts give the plug-in's own version.
            /// </summary>
            public short VersionMajor;
            public short VersionMinor;
            public short Revision;
            /// <summary>
            /// These two shorts share their names with InterfaceVersion and ApiRevision at the head
            /// of the API structure.
            /// </summary>
            public short MinInterfaceVersion;
            public short MinApiRevision;
            /// <summary>
            /// A bit set built from the flags enum below. Leaving it at StartupOnly requests no
            /// event group.
            /// </summary>
            public ReceiveNotificationFlags ReceiveNotifications;
            /// <summary>
            /// Plain int height for the configuration panel.
            /// </summary>
            public int ConfigurationPanelHeight;
        }

        /// <summary>
        /// Derived on the plug-in side by the MusicBeeVersion property and never received from the
        /// host. Because v3_0 is 0, a default value reads as v3_0.
        /// </summary>
        public enum MusicBeeVersion
        {
            v3_0 = 0,
            v3_1 = 1
        }

        /// <summary>
        /// The number assigned to PluginInfo.Type. The host reads the int value, so each existing
        /// number must stay as it is.
        /// </summary>
        public enum PluginType
        {
            Unknown = 0,
            General = 1,
            LyricsRetrieval = 2,
            ArtworkRetrieval = 3,
            PanelView = 4,
            DataStream = 5,
            InstantMessenger = 6,
            Storage = 7,
            VideoPlayer = 8,
            DSP = 9,
            TagRetrieval = 10,
            TagOrArtworkRetrieval = 11,
            Upnp = 12,
            WebBrowser = 13
        }

        /// <summary>
        /// Each named value except StartupOnly is a separate bit and can be combined. For example,
        /// PlayerEvents | TagEvents gives 0x05. StartupOnly is 0, so HasFlag(StartupOnly) is true
        /// for every value and cannot test for it.
        /// </summary>
        [Flags]
        public enum ReceiveNotificationFlags
        {
            StartupOnly = 0x0,
            PlayerEvents = 0x1,
            DataStreamEvents = 0x2,
            TagEvents = 0x04,
            /// <summary>
            /// The highest bit defined here is 0x08. A new group would take 0x10.
            /// </summary>
            DownloadEvents = 0x08
        }

        /// <summary>
        /// The notification numbers the host passes to ReceiveNotification: the same numbers as
        /// the host's PluginNotifyType (only PluginStartup = 0 is fixed by the host's code; the
        /// rest are agreed with it).
        /// </summary>
        public enum NotificationType
        {
            /// <summary>
            /// Numbered from 0 without gaps up to TrackChanging at 32. The host sends the int, and
            /// the switch in the receiving code matches it against these values.
            /// </summary>
            PluginStartup = 0,
            TrackChanged = 1,
            PlayStateChanged = 2,
            AutoDjStarted = 3,
            AutoDjStopped = 4,
            VolumeMuteChanged = 5,
            VolumeLevelChanged = 6,
            NowPlayingListChanged = 7,
            NowPlayingArtworkReady = 8,
            NowPlayingLyricsReady = 9,
            TagsChanging = 10,
            TagsChanged = 11,
            RatingChanging = 12,
            RatingChanged = 13,
            ShutdownStarted = 14,
            PlayerRepeatChanged = 15,
            PlayerShuffleChanged = 16,
            PlayerEqualiserOnOffChanged = 17,
            PlayerScrobbleChanged = 18,
            ReplayGainChanged = 19,
            FileDeleting = 20,
            FileDeleted = 21,
            ApplicationWindowChanged = 22,
            StopAfterCurrentChanged = 23,
            /// <summary>
            /// The member names are matched only by number, so they can be read as they stand.
            /// </summary>
            FiledAddedToLibrary = 24,
            FileAddedToInbox = 25,
            SyncCompleted = 26,
            DownloadCompleted = 27,
            MusicBeeStarted = 28,
            PlayingTracksChanged = 29,
            PlayingTracksQueueChanged = 30,
            NowPlayingListEnded = 31,
            /// <summary>
            /// The highest number here. A notification number above it casts to this enum without
            /// error but matches no named member.
            /// </summary>
            TrackChanging = 32
        }

        /// <summary>
        /// Starts at 1, so default(PluginCloseReason), which is 0, matches no named member.
        /// </summary>
        public enum PluginCloseReason
        {
            MusicBeeClosing = 1,
            UserDisabled = 2,
            StopNoUnload = 3,
            Uninstall = 4
        }

        /// <summary>
        /// Values run from 0 to 5 and are passed as ints to MB_GetPanelBounds and MB_AddPanel.
        /// </summary>
        public enum PluginPanelDock
        {
            ApplicationWindow = 0,
            NowPlaying = 1,
            Services = 2,
            TextBox = 3,
            ComboBox = 4,
            MainPanel = 5
        }

        /// <summary>
        /// The numbers have gaps (0, 3, 6, 7, 8), so they must not be iterated or compared by
        /// order. Only equality with a named value is meaningful.
        /// </summary>
        public enum PlayState
        {
            Undefined = 0,
            Playing = 3,
            Paused = 6,
            Stopped = 7,
            StoppedTrackFollowing = 8
        }

        /// <summary>
        /// Crosses through Player_GetRepeat and Player_SetRepeat as its int value.
        /// </summary>
        public enum RepeatMode
        {
            None = 0,
            All = 1,
            One = 2
        }

        /// <summary>
        /// Tag ids as the host numbers them (its TagCode).
        /// </summary>
        public enum MetaDataType
        {
            /// <summary>
            /// Only six of the host's tag ids are named here. Because the enum is an int
            /// underneath, any other tag id the host uses can still be passed by casting its number
            /// to MetaDataType.
            /// </summary>
            Album = 30,
            AlbumArtist = 31,
            Artist = 32,
            Title = 65,
            /// <summary>
            /// Rating and RatingLove are adjacent ids, 75 and 76.
            /// </summary>
            Rating = 75,
            RatingLove = 76
        }

        /// <summary>
        /// The default value 0 is Normal.
        /// </summary>
        public enum StartupModeType
        {
            Normal = 0,
            Fullscreen = 1
        }

        /// <summary>
        /// The default value 0 is SameAsMusicBee.
        /// </summary>
        public enum FullscreenDockType
        {
            SameAsMusicBee = 0,
            PrimaryScreen = 1,
            SecondaryScreen = 2
        }

        /// <summary>
        /// Laid out like the Win32 LASTINPUTINFO structure: two 32-bit unsigned fields, 8 bytes in
        /// all. In the Win32 API, cbSize must hold that size before the structure is passed to a
        /// call.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        private struct LASTINPUTINFO
        {
            public uint cbSize;
            /// <summary>
            /// A tick count in milliseconds, held as a uint, so it wraps to 0 after about 49.7
            /// days.
            /// </summary>
            public uint dwTime;
        }
    }
}
