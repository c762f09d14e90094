using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace ObvaTo
{
    public partial class Plugin
    {
        internal sealed partial class TheatrePanel : Control
        {
            /// <summary>
            /// The kinds of element a view description can place. The collage and album picture
            /// kinds are contiguous ranges (drawn alike); AlbumTracks and NowPlayingList are the
            /// two track lists (TrackList and TrackList + 1).
            /// </summary>
            internal enum ElementType
            {
                None = 0,
                BackgroundAlbumCover,
                AlbumCover,
                AlbumCoverCollage1,
                AlbumCoverCollage2,
                AlbumCoverCollage3,
                AlbumCoverCollage4,
                AlbumPicture1,
                AlbumPicture2,
                ArtistPicture,
                PictureGallery,
                Icon,
                Block,
                Line,
                AutoHideBlock,
                PlayerBar,
                ProgressBar,
                ProgressBarButton,
                Text,
                Time,
                Rating,
                SpectrumVisualiser,
                SoundGraph,
                Lyrics,
                ArtistInfo,
                AlbumTracks,
                NowPlayingList,

                AlbumCoverCollageMin = AlbumCoverCollage1,
                AlbumCoverCollageMax = AlbumCoverCollage4,
                AlbumPictureMin = AlbumPicture1,
                AlbumPictureMax = AlbumPicture2,
                TrackList = AlbumTracks
            }

            /// <summary>
            /// A player state an element can be tied to: the element shows only while the state
            /// holds.
            /// </summary>
            internal enum VisibleTriggerType
            {
                None = 0,
                ShuffleOn,
                ShuffleOff,
                EqualiserOn,
                EqualiserOff,
                ScrobbleOn,
                ScrobbleOff,
                AutoSwitchOn,
                AutoSwitchOff
            }

            internal enum ElementExtras
            {
                None = 0,
                ProgressBar
            }

            internal enum ElementStyle
            {
                Round = 0,
                Diamond
            }

            internal enum AspectStyle
            {
                Stretch = 0,
                ZoomFill,
                ZoomKeep
            }

            /// <summary>
            /// What a click runs. 0 is "no function".
            /// </summary>
            internal enum FunctionId
            {
                None = 0,
                OpenNowPlayingAssistant,
                PlayNow,
                PlayPause,
                PlayPreviousTrack,
                PlayPreviousAlbum,
                PlayNextTrack,
                PlayNextAlbum,
                PlayStop,
                VolumeToggleMute,
                VolumeUp,
                VolumeDown,
                ShuffleToggle,
                RepeatToggle,
                StopAutoSwitch,
                CloseWindow,
                ToggleAutoHidePanel,
                ToggleFloatingPanel
            }

            /// <summary>
            /// One step of a click function: the function and the auto-hide panel it targets
            /// (0 = every panel, else the case-insensitive hash of the panel's name).
            /// </summary>
            internal struct FunctionAction
            {
                public FunctionId Id;
                public int TargetId;
            }

            /// <summary>
            /// A click function. It may hold several steps; each click (or auto-switch tick)
            /// moves ActionIndex on, and Action and TargetId are those of the current step.
            /// </summary>
            internal sealed class FunctionDefinition
            {
                public FunctionAction[] Actions = new FunctionAction[0];
                public int ActionIndex;
                public int AutoSwitchInterval;
                public bool AutoSwitchActive;
                public long AutoSwitchLastTicks;

                public FunctionId Action
                {
                    get { return (Actions.Length == 0 ? FunctionId.None : Actions[ActionIndex].Id); }
                }

                public int TargetId
                {
                    get { return (Actions.Length == 0 ? 0 : Actions[ActionIndex].TargetId); }
                }
            }

            internal struct BoundedClickFunction
            {
                public Rectangle Bounds;
                public FunctionDefinition OnClick;
                public int Index;

                public BoundedClickFunction(Rectangle bounds, FunctionDefinition onClick, int index)
                {
                    Bounds = bounds;
                    OnClick = onClick;
                    Index = index;
                }
            }

            internal sealed class AutoHideState
            {
                public bool Enabled;
                public bool Active;
                public bool Floating;
                public bool Pinned;
                public bool UserPinned;
                public bool OpenOnLyrics;

                public AutoHideState Clone()
                {
                    return (AutoHideState)MemberwiseClone();
                }
            }

            internal sealed class TrackListState
            {
                public int HighlightIndex = -1;
                public int RowMargin = 1;
            }

            /// <summary>
            /// One element of a view, as the view description places it. X, Y, Width and Height
            /// keep the description's values ("12", "-40" from the far edge, "25%" of the
            /// panel); PerformElementLayout turns them into Location, Size and Bounds.
            /// </summary>
            internal sealed class Element
            {
                public ElementType Id;
                public string Name = "";
                public string X = "0";
                public string Y = "0";
                public string Width = "100%";
                public string Height = "100%";
                public Point Location;
                public Size Size;
                public Rectangle Bounds;
                public Color ForeColor = Color.White;
                public Color ForeColor2 = Color.Empty;
                public Color BackColor = Color.Transparent;
                public Color BorderColor = Color.Transparent;
                public Color FillColor = Color.Empty;
                public double Gamma;
                public bool GammaCorrected;
                public int MinSize;
                public int MaxSize;
                public AspectStyle AspectRatio;
                public ElementExtras Extras;
                public ElementStyle Style;
                public string Text = "";
                public string FontName = "Arial";
                public float FontSize = 12;
                public FontStyle FontStyle = FontStyle.Regular;
                public ContentAlignment TextAlign = ContentAlignment.TopLeft;
                public VisibleTriggerType VisibleTrigger;
                public string IconFile;
                public bool Flagged;
                public Bitmap IconDefault;
                public Bitmap IconDefaultUnscaled;
                public bool IsHighlighted;
                public int ListIndex;
                public ElementType MouseOverOwner;
                public FunctionDefinition OnClick = new FunctionDefinition();
                public FunctionDefinition OnDoubleClick = new FunctionDefinition();
                public ScrollablePanel TextMultiLinePanel;
                public TrackListState TrackList = new TrackListState();
                public AutoHideState AutoHide = new AutoHideState();
                public Rectangle AutoHideCloseButtonBounds;
                public Rectangle AutoHideUserPinButtonBounds;
                public Rectangle AutoHidePinnedBoundsAdjustment;

                /// <summary>
                /// A copy whose run-time state (auto-hide flags, panels, highlight) can change
                /// without touching the view's defaults.
                /// </summary>
                public Element Clone()
                {
                    Element clone = (Element)MemberwiseClone();
                    clone.AutoHide = AutoHide.Clone();
                    clone.TrackList = new TrackListState { HighlightIndex = TrackList.HighlightIndex, RowMargin = TrackList.RowMargin };
                    clone.TextMultiLinePanel = (TextMultiLinePanel == null ? null : new ScrollablePanel());
                    return clone;
                }
            }

            /// <summary>
            /// One line (or lyrics line) of a scrollable text panel: its start time for
            /// synchronised lyrics, and its Y in the panel's text.
            /// </summary>
            internal struct TextSegment
            {
                public int StartTime;
                public int Y;
                public string Text;
            }

            /// <summary>
            /// A text area with its own scrollbar (lyrics, artist info, track lists and
            /// multi-line text elements).
            /// </summary>
            internal sealed class ScrollablePanel
            {
                public Rectangle Bounds;
                public Rectangle SliderBounds;
                public int SliderY;
                public int SliderHeight;
                public int SliderIncrement = 16;
                public int AutoScrollHeight;
                public Point ScrollMousePos;
                public bool Synchronised;
                public TextSegment[] Segments;
                public int TextHeight;
                private int sliderOffset;

                public int SliderOffset
                {
                    get { return sliderOffset; }
                    set { sliderOffset = value; }
                }

                public bool ScrollbarJump { get; set; }

                public int CurrentSegment { get; set; } = -1;

                public bool HasText
                {
                    get { return (Segments != null && Segments.Length > 0); }
                }

                /// <summary>
                /// Sets the text as lines of lineHeight pixels. Lines starting "[mm:ss.xx]" make
                /// the panel synchronised, each line then carrying its start time.
                /// </summary>
                public void SetText(string text, int lineHeight)
                {
                    List<TextSegment> segments = new List<TextSegment>();
                    bool synchronised = false;

                    if (!string.IsNullOrEmpty(text))
                    {
                        int y = 0;

                        foreach (string rawLine in text.Replace("\r\n", "\n").Split('\n'))
                        {
                            string line = rawLine;
                            int startTime = 0;
                            int minutes, close = line.IndexOf(']');
                            double seconds;

                            if (line.StartsWith("[") && close > 3 && line.IndexOf(':') > 0 && line.IndexOf(':') < close &&
                                int.TryParse(line.Substring(1, line.IndexOf(':') - 1), out minutes) &&
                                double.TryParse(line.Substring(line.IndexOf(':') + 1, close - line.IndexOf(':') - 1), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out seconds))
                            {
                                synchronised = true;
                                startTime = (int)Math.Round((minutes * 60 + seconds) * 1000);
                                line = line.Substring(close + 1);
                            }

                            segments.Add(new TextSegment { StartTime = startTime, Y = y, Text = line });
                            y += lineHeight;
                        }

                        TextHeight = y;
                    }
                    else
                        TextHeight = 0;

                    Segments = segments.ToArray();
                    Synchronised = synchronised;
                    SliderIncrement = lineHeight;
                    sliderOffset = 0;
                    CurrentSegment = -1;
                }

                /// <summary>
                /// Places the scrollbar at the element's right edge and sizes its thumb from the
                /// visible share of the text; keeps the offset within the text.
                /// </summary>
                public void SetScrollbar(Element element)
                {
                    Bounds = element.Bounds;
                    AutoScrollHeight = Math.Max(Bounds.Height - SliderIncrement, SliderIncrement);

                    int maxOffset = Math.Max(TextHeight - Bounds.Height, 0);

                    if (sliderOffset > maxOffset)
                        sliderOffset = maxOffset;
                    if (sliderOffset < 0)
                        sliderOffset = 0;

                    if (maxOffset == 0 || Bounds.Height <= 0)
                    {
                        SliderBounds = Rectangle.Empty;
                        SliderY = 0;
                        SliderHeight = 0;
                        return;
                    }

                    SliderBounds = new Rectangle(Bounds.Right - 8, Bounds.Y, 8, Bounds.Height);
                    SliderHeight = Math.Max(Bounds.Height * Bounds.Height / TextHeight, 12);
                    SliderY = (int)Math.Round((double)sliderOffset / maxOffset * (Bounds.Height - SliderHeight));
                }
            }

            /// <summary>
            /// An off-screen drawing buffer the size of a control.
            /// </summary>
            internal sealed class GdiBuffer : IDisposable
            {
                private Bitmap bitmap;

                public GdiBuffer(Control control)
                {
                    bitmap = new Bitmap(Math.Max(control.Width, 1), Math.Max(control.Height, 1), System.Drawing.Imaging.PixelFormat.Format32bppPArgb);
                    Size = control.Size;
                }

                public Size Size { get; private set; }

                public Bitmap Image
                {
                    get { return bitmap; }
                }

                public Graphics CreateGraphics()
                {
                    return Graphics.FromImage(bitmap);
                }

                public void Dispose()
                {
                    if (bitmap != null)
                    {
                        bitmap.Dispose();
                        bitmap = null;
                    }
                }
            }

            /// <summary>
            /// The fade shown while a panel opens. Active while a fade runs; the progress timer
            /// then moves only the progress bar.
            /// </summary>
            internal static class FadeInPanel
            {
                public static bool Active;
            }

            /// <summary>
            /// A cover shown by a collage or album picture element.
            /// </summary>
            internal sealed class AlbumCoverItem
            {
                public ElementType ElementId;
                public Bitmap Image;
            }
        }
    }
}
