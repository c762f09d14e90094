/*
 * Works out the folder the panel reads its files from, which depends on whether the plugin is
 * embedded, and reports which content panels are showing by asking IsActiveElement about element
 * types.
 */
using System.Collections.Generic;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

namespace ObvaTo
{
    public partial class Plugin
    {
        internal sealed partial class TheatrePanel : Control
        {
            private string RootFolder
            {
                get
                {
                    // The path ends in a backslash, so a file name can be appended directly.
                    return Application.StartupPath + (isEmbeded ? "\\Plugins\\TheaterMode.Embeded\\" : "\\Plugins\\TheaterMode.List\\");
                }
            }

            private bool IsLyricsPanelVisible
            {
                get
                {
                    return IsActiveElement(ElementType.Lyrics);
                }
            }

            private bool IsArtistInfoPanelVisible
            {
                get
                {
                    return IsActiveElement(ElementType.ArtistInfo);
                }
            }

            private bool IsTracksListPanelVisible
            {
                get
                {
                    // Either of the two track-list element types counts as the tracks panel being
                    // visible.
                    return IsActiveElement(ElementType.AlbumTracks) || IsActiveElement(ElementType.NowPlayingList);
                }
            }
        }
    }
}
