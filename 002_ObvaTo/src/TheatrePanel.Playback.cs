/*
 * Paints the panel's playback widgets and keeps them in step with the player while a track runs.
 * The spectrum bars, the player bar (transport buttons, volume and progress), star ratings, arrows
 * and a speaker icon are drawn straight onto the paint Graphics. The sound graph is cached in a
 * bitmap: ExecuteLoadSoundGraph fills the sample arrays and renders them all once, then hands off
 * to the UI thread, which sets soundGraphLoaded. progressTimer_Tick then polls the player
 * position, repaints only the newly played slice of that bitmap, refreshes the time and
 * progress-button regions, feeds ProcessFftData, hides idle player controls and scrolls
 * synchronised lyrics. Fields such as progressButtonX, soundGraphPlayerX and soundGraphPlayerIndex
 * hold the last drawn state, so each tick compares against them and invalidates only what moved.
 */
using System;
using System.Linq;
using System.Reflection;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using Microsoft.VisualBasic.CompilerServices;

namespace ObvaTo
{
    public partial class Plugin
    {
        internal sealed partial class TheatrePanel : Control
        {
            /// <summary>
            /// Draws one 5 px wide bar per scaledFftData entry, stepping 6 px so bars have a 1 px
            /// gap. Each bar is a stack of 1 px gradient lines on every second row above a 1 px
            /// baseline, with an optional peak marker. Example: height 50 and a scaled value of 40
            /// give a 20 px bar whose rows are drawn at bottom-2, bottom-4 and so on up to the top.
            /// </summary>
            private void DrawSpectrumVisualiser(Graphics g, Element element)
            {
                Point location;
                Pen pen;
                LinearGradientBrush brush;
                SolidBrush gradientBrush;
                int x;
                int height;
                int value;
                int lastValue;
                Rectangle bounds;
                SolidBrush peakBrush;
                int peakValue;
                bool playing;
                bool pausedSilence;
                int lastIndex;
                int i;
                location = spectrumVisualiserBounds.Location;
                g.SmoothingMode = SmoothingMode.None;
                // The border-coloured line under the whole visualiser is drawn once before any
                // bars.
                using (pen = new Pen(element.BorderColor))
                    g.DrawLine(pen, location.X, location.Y + element.Size.Height, location.X + element.Size.Width - 2, location.Y + element.Size.Height);
                x = location.X + 2;
                height = element.Size.Height;
                brush = null;
                gradientBrush = new SolidBrush(element.BorderColor);
                peakBrush = new SolidBrush(element.BorderColor);
                try
                {
                    // Paused counts as playing here, so peak markers stay visible while paused
                    // unless the spectrum has decayed to near silence.
                    playing = mbApiInterface.Player_GetPlayState() == PlayState.Playing || mbApiInterface.Player_GetPlayState() == PlayState.Paused;
                    pausedSilence = false;
                    // When paused, ProcessFftData scales the data down each tick; once every value
                    // is at or below 3.5, pausedSilence hides the peak markers that would
                    // otherwise hang over flat bars.
                    if (mbApiInterface.Player_GetPlayState() == PlayState.Paused)
                    {
                        pausedSilence = true;
                        lastIndex = scaledFftData.Length - 1;
                        for (i = 0; i <= lastIndex; i++)
                        {
                            if (scaledFftData[i] > 3.5d)
                            {
                                pausedSilence = false;
                                break;
                            }
                        }
                    }
                    // int.MinValue guarantees the first non-empty bar creates a gradient brush.
                    lastValue = int.MinValue;
                    lastIndex = scaledFftData.Length - 1;
                    for (i = 0; i <= lastIndex; i++)
                    {
                        // Scaled values are percentages of the element height, e.g. 40 of height
                        // 50 gives 20 px.
                        value = (int)Math.Round((scaledFftData[i] / 100d) * height);
                        bounds = new Rectangle(x, location.Y + height - value, 5, value);
                        // The 1 px baseline is drawn for every bar, including zero-height ones, so
                        // silent bands still show a floor.
                        g.FillRectangle(gradientBrush, new Rectangle(x, bounds.Bottom, 5, 1));
                        if (bounds.Height > 0)
                        {
                            // Bars of equal height reuse the gradient brush; a new brush is built
                            // only when the height changes, and the old one is disposed first.
                            if (value != lastValue)
                            {
                                lastValue = value;
                                if (brush != null)
                                    brush.Dispose();
                                brush = new LinearGradientBrush(bounds, element.ForeColor, element.BorderColor, LinearGradientMode.Vertical);
                            }
                            value = bounds.Bottom - 2;
                            while (value >= bounds.Top)
                            {
                                g.FillRectangle(brush, new Rectangle(bounds.X, value, bounds.Width, 1));
                                value = value - 2;
                            }

                            if (playing && !pausedSilence)
                            {
                                // The shift pair clears the lowest bit, so the peak height is
                                // rounded down to an even number and lines up with the 2 px stripe
                                // grid; e.g. 23 becomes 22.
                                peakValue = (int)Math.Round((peakScaledFftData[i] / 100d) * height) >> 1 << 1;
                                // Peaks of 2 px or less are not drawn, and peaks taller than the
                                // element are clamped to its height.
                                if (peakValue > 2)
                                {
                                    if (peakValue > height)
                                        peakValue = height;
                                    g.FillRectangle(peakBrush, new Rectangle(x, bounds.Bottom - peakValue, 5, 1));
                                }
                            }
                        }
                        x = x + 6;
                    }
                }
                finally
                {
                    // The gradient brush may still be null if every bar had zero height, hence the
                    // check.
                    if (brush != null)
                        brush.Dispose();
                    peakBrush.Dispose();
                    gradientBrush.Dispose();
                }
            }

            /// <summary>
            /// Paints the player bar background and its controls, and stores the bounds of each
            /// button, the volume knob and the progress button in fields each time it paints.
            /// Horizontal spacing grows with the element width by scale = width / 294, e.g. width
            /// 588 gives scale 2. The previous, play/pause and next buttons run left to right; the
            /// menu, speaker and volume group is placed from the right edge.
            /// </summary>
            private void DrawPlayerBar(Graphics g, Element element)
            {
                Point mousePosition;
                Size size;
                double scale;
                Rectangle location;

                mousePosition = PointToClient(Control.MousePosition);
                g.CompositingQuality = CompositingQuality.AssumeLinear;
                g.SmoothingMode = SmoothingMode.None;
                using (var brush = new SolidBrush(element.BackColor))
                {
                    // When the back and border colours match, the whole area is filled with no
                    // border; otherwise the fill is inset 3 px and a 2 px border is drawn around
                    // it.
                    if (element.BackColor == element.BorderColor)
                        g.FillRectangle(brush, new Rectangle(element.Location.X + 1, element.Location.Y + 1, element.Size.Width + 1, element.Size.Height + 1));
                    else
                    {
                        g.FillRectangle(brush, new Rectangle(element.Location.X + 3, element.Location.Y + 3, element.Size.Width - 3, element.Size.Height - 3));
                        using (var pen = new Pen(element.BorderColor, 2))
                            g.DrawRectangle(pen, new Rectangle(element.Location.X + 2, element.Location.Y + 2, element.Size.Width - 1, element.Size.Height - 1));
                    }
                }
                g.CompositingQuality = CompositingQuality.HighQuality;
                size = element.Size;
                // With a progress bar, the bottom 20 px are reserved for it, so the buttons are
                // centred vertically in the remaining height only.
                if (element.Extras == ElementExtras.ProgressBar)
                    size.Height = size.Height - 20;

                scale = size.Width / 294d;
                location = new Rectangle(element.Location.X + (int)Math.Round(16 * scale) - 10, element.Location.Y + ((size.Height - 28) / 2) + 2, 28, 28);

                prevTrackBounds = new Rectangle(location.X + 7, location.Y + ((location.Height - 22) / 2), 20, 22);
                // Image index 1 is the hover state and 0 the normal state; index 2 is used when
                // there is no prior track, giving a third look with no hover.
                g.DrawImageUnscaled(prevTrackImage[mbApiInterface.NowPlayingList_IsAnyPriorTracks() ? (prevTrackBounds.Contains(mousePosition) ? 1 : 0) : 2], prevTrackBounds);
                location.X = location.X + 13 + (int)Math.Round(19 * scale);

                playPauseBounds = new Rectangle(location.X + 6, location.Y + ((location.Height - 22) / 2), 20, 22);
                // Only the Playing state shows the pause image; paused and stopped both show play.
                if (mbApiInterface.Player_GetPlayState() == PlayState.Playing)
                    g.DrawImageUnscaled(pauseImage[playPauseBounds.Contains(mousePosition) ? 1 : 0], playPauseBounds);
                else
                    g.DrawImageUnscaled(playImage[playPauseBounds.Contains(mousePosition) ? 1 : 0], playPauseBounds);
                location.X = location.X + 12 + (int)Math.Round(17 * scale);

                nextTrackBounds = new Rectangle(location.X + 8, location.Y + ((location.Height - 22) / 2), 20, 22);
                g.DrawImageUnscaled(nextTrackImage[mbApiInterface.NowPlayingList_IsAnyFollowingTracks() ? (nextTrackBounds.Contains(mousePosition) ? 1 : 0) : 2], nextTrackBounds);
                // Resets X from the right edge of the element rather than continuing from the next
                // button, so the right-hand group stays anchored to that edge.
                location.X = element.Location.X + size.Width - 77 - (int)Math.Round(38 * scale);

                playerMenuButtonBounds = new Rectangle(location.X - 5, location.Y + ((location.Height - 22) / 2), 18, 22);
                g.DrawImageUnscaled(playerMenuButtonImage[playerMenuButtonBounds.Contains(mousePosition) ? 1 : 0], playerMenuButtonBounds);
                location.X = location.X + 9 + (int)Math.Round(26 * scale);

                volumeSpeakerBounds = new Rectangle(location.X - 3, location.Y + ((location.Height - 22) / 2), 16, 22);
                if (!mbApiInterface.Player_GetMute())
                    g.DrawImageUnscaled(volumeSpeakerImage, volumeSpeakerBounds);
                else
                    g.DrawImageUnscaled(volumeSpeakerMuteImage, volumeSpeakerBounds);
                location.X = location.X + 18;

                volumeSliderBounds = new Rectangle(location.X, location.Y + (location.Height / 2) - 7, 50, 13);
                g.DrawImageUnscaled(volumeSliderImage, new Point(volumeSliderBounds.X, volumeSliderBounds.Y + 6));
                // The knob travels 43 px across the 50 px slider; e.g. a volume of 0.5 gives
                // Math.Round(21.5) = 22, minus 1, so the knob sits 21 px in.
                volumeButtonBounds = new Rectangle(new Point(volumeSliderBounds.X + (int)Math.Round(mbApiInterface.Player_GetVolume() * 43) - 1, volumeSliderBounds.Y), new Size(8, 13));
                g.DrawImageUnscaled(volumeButtonImage, volumeButtonBounds);

                if (element.Extras == ElementExtras.ProgressBar)
                {
                    g.DrawImageUnscaled(progressSlider, progressBarBounds);
                    // The progress button keeps its previous size and uses progressButtonX, the
                    // offset last computed by SetProgressBarPosition, so painting and the timer
                    // agree on where it is.
                    progressButtonBounds = new Rectangle(progressBarBounds.X - 1 + progressButtonX, progressBarBounds.Y + ((progressBarBounds.Height - progressButtonBounds.Height - 1) / 2), progressButtonBounds.Width, progressButtonBounds.Height);
                    g.DrawImageUnscaled(progressButtonImage, progressButtonBounds);
                    if (durationMs > 0)
                    {
                        // From one hour of duration upward only the position is drawn; shorter
                        // tracks append durationText after it. Flagged elements use the second
                        // fore colour.
                        TextRenderer.DrawText(g, GetFormatedValue(progressPosition) + (durationMs >= 3600000 ? "" : durationText), progressSliderFont, playerBarPositionBounds, element.Flagged ? element.ForeColor2 : element.ForeColor, TextFormatFlags.NoPrefix | TextFormatFlags.Right | TextFormatFlags.NoPadding);
                    }
                }
            }

            /// <summary>
            /// Draws a rating as stars and returns the width used, including a 5 px margin, or 0 if
            /// nothing was drawn. An empty foreColor2 draws only filled stars; a set foreColor2
            /// also draws the unfilled stars up to five. Values above 5 are read as a 0 to 100
            /// scale, so 80 becomes 4.
            /// </summary>
            private int DrawStarRating(Graphics g, Point location, int widthLimit, string value, int size, Color foreColor, Color foreColor2)
            {
                int drawnWidth;
                double rating;
                int newWidth;
                int i;
                Point fillEndLocation;
                int emptyStar;

                // Unparsable or negative text becomes -0.05. That is not above 0, so nothing is
                // drawn unless foreColor2 asks for empty stars, and it is not exactly 0, so the
                // zero-rating image is skipped too.
                if (!double.TryParse(value, out rating) || rating < 0)
                    rating = -0.05;

                if (rating > 0 | foreColor2 != Color.Empty)
                {
                    if (rating > 5)
                        rating = rating / 20;

                    // A positive widthLimit rejects ratings that would not fit. Example: 3.5 stars
                    // at size 12 round away from zero to 4, so 2 + 48 = 50 px must fit; with empty
                    // stars all five count, giving 62.
                    if ((widthLimit > 0))
                    {
                        if (foreColor2 == Color.Empty)
                        {
                            if (2 + Math.Round(rating, 0, MidpointRounding.AwayFromZero) * size > widthLimit)
                            {
                                drawnWidth = 0;
                                return drawnWidth;
                            }
                        }
                        else if (2 + (5 * size) > widthLimit)
                        {
                            drawnWidth = 0;
                            return drawnWidth;
                        }
                    }

                    location.X = location.X + 2;
                    // Only an exact 0 reaches this branch and gets the dedicated zero image,
                    // reported as size + 5 px wide.
                    if (rating == 0)
                    {
                        g.DrawImageUnscaled(GetZeroRating(size, foreColor), location);
                        drawnWidth = size + 5;
                    }
                    else
                    {
                        int fillStars;
                        newWidth = 0;

                        // Whole stars come from truncation, so 3.5 and 3.2 both give 3 filled
                        // stars.
                        fillStars = (int)Math.Round(Math.Truncate(rating));
                        for (i = fillStars; i >= 1; i--)
                        {
                            g.DrawImageUnscaled(GetStar(size, foreColor), location);
                            newWidth += size;
                            location.X = location.X + size;
                        }

                        if (foreColor2 != Color.Empty)
                        {
                            // Empty stars fill the slots after the filled ones, then the position
                            // is moved back so a half star overlays the first empty slot.
                            fillEndLocation = location;
                            for (emptyStar = fillStars + 1; emptyStar <= 5; emptyStar++)
                            {
                                g.DrawImageUnscaled(GetStar(size, foreColor2), location);
                                newWidth += size;
                                location.X = location.X + size;
                            }

                            location = fillEndLocation;
                        }

                        // Any fraction adds a half star clipped to (size + 1) / 2 px. Example: 3.5
                        // at size 12 gives 36 + 6 + 5 = 47 px, or 76 px with empty stars.
                        if (rating > fillStars)
                        {
                            g.DrawImageUnscaledAndClipped(GetStar(size, foreColor), new Rectangle(location, new Size((size + 1) / 2, size)));
                            newWidth += ((size + 1) / 2);
                        }

                        drawnWidth = 5 + newWidth;
                    }
                }
                else
                    drawnWidth = 0;
                return drawnWidth;
            }

            /// <summary>
            /// Fetches the sound graph samples and renders the full bitmap under resourceLock, then
            /// posts completion onto the thread that owns the host window. The Invoke call waits
            /// there until ExecuteLoadSoundGraphCompleted returns. Nothing happens for tracks of
            /// unknown or zero duration, and any exception is dropped without marking the graph
            /// loaded.
            /// </summary>
            private void ExecuteLoadSoundGraph()
            {
                try
                {
                    if (durationMs > 0)
                    {
                        mbApiInterface.NowPlaying_GetSoundGraphEx(soundGraphData, peakSoundGraphData);
                        lock (resourceLock)
                            DrawInitialSoundGraph(soundGraph);
                        Control.FromHandle(mbApiInterface.MB_GetWindowHandle()).Invoke((MethodInvoker)ExecuteLoadSoundGraphCompleted);
                    }
                }
                catch (Exception ex)
                {
                }
            }

            /// <summary>
            /// Clears the cached bitmap and renders every sample, splitting played from unplayed at
            /// the current position. It also seeds soundGraphPlayerIndex and soundGraphPlayerX,
            /// which progressTimer_Tick advances from. Example: 30000 of 120000 ms, a 400 px bitmap
            /// and 1000 samples give played 0.25, X 100 and index round(249.75) = 250.
            /// </summary>
            private void DrawInitialSoundGraph(Bitmap soundGraph)
            {
                double played;
                int soundGraphX;

                if (soundGraph != null)
                {
                    using (Graphics g = Graphics.FromImage(soundGraph))
                    {
                        g.PixelOffsetMode = PixelOffsetMode.None;
                        g.SmoothingMode = SmoothingMode.None;
                        g.Clear(Color.Transparent);

                        played = mbApiInterface.Player_GetPosition() / (double)durationMs;
                        if (played > 1)
                            played = 1;
                        // When stopped, X is -1, so no column counts as played and every column
                        // uses the unplayed pens.
                        soundGraphX = mbApiInterface.Player_GetPlayState() == PlayState.Stopped ? -1 : (int)Math.Round(played * soundGraph.Width);
                        soundGraphPlayerIndex = (int)Math.Round((played * (soundGraphData.Length - 1)));
                        soundGraphPlayerX = soundGraphX;
                        DrawSoundGraph(g, soundGraph.Size, soundGraphX, 0, soundGraphData.Length - 1);
                    }
                }
            }

            /// <summary>
            /// Renders samples startIndex to endIndex into the bitmap. Sample i maps to column
            /// round(i / (n - 1) * (width - 1)), and each drawn sample fills the columns from the
            /// previous sample's column to its own with a centred vertical line. Samples that land
            /// on an already drawn column are skipped, unless they are the first of the range.
            /// Columns at or left of soundGraphX use the played pens.
            /// </summary>
            private void DrawSoundGraph(Graphics g, Size soundGraphSize, int soundGraphX, int startIndex, int endIndex)
            {
                int lastEndPos;
                int endPos;
                float height;
                float barHeight;
                int sampleIndex;
                int column;

                try
                {
                    g.PixelOffsetMode = PixelOffsetMode.None;
                    g.SmoothingMode = SmoothingMode.AntiAlias;
                    // For partial redraws, the starting column and height are recomputed from the
                    // sample just before the range. This lets the shared boundary column be judged
                    // against the bar already drawn there.
                    lastEndPos = startIndex == 0 ? 0 : (int)Math.Round(((double)(startIndex - 1) / (soundGraphData.Length - 1)) * (soundGraphSize.Width - 1));
                    float lastHeight;
                    lastHeight = startIndex == 0 ? 0 : soundGraphData[startIndex - 1] * soundGraphSize.Height;

                    // Empty secondary colours fall back to the primary ones, and the fields keep
                    // that value for later calls.
                    if (soundGraphBg2.IsEmpty)
                        soundGraphBg2 = soundGraphBg;
                    if (soundGraphFg2.IsEmpty)
                        soundGraphFg2 = soundGraphFg;
                    using (var penSoundGraphInsideBg = new Pen(soundGraphFg))
                    using (var penSoundGraphInsideFg = new Pen(soundGraphFg2))
                    using (var penSoundGraphOutsideBg = new Pen(soundGraphBg))
                    using (var penSoundGraphOutsideFg = new Pen(soundGraphBg2))
                    using (var penDefaultSoundGraphOutsideBdr = new Pen(defaultSoundGraphBdr))
                    {
                        for (sampleIndex = startIndex; sampleIndex <= endIndex; sampleIndex++)
                        {
                            endPos = (int)Math.Round((sampleIndex / (double)(soundGraphData.Length - 1)) * (soundGraphSize.Width - 1), MidpointRounding.AwayFromZero);
                            if (endPos > lastEndPos || sampleIndex == startIndex)
                            {
                                float percent = soundGraphData[sampleIndex];
                                float peakPercent = peakSoundGraphData[sampleIndex];

                                height = soundGraphSize.Height * (1 - percent) / 2;
                                barHeight = percent * soundGraphSize.Height;
                                // A zero sample still gets a 0.1 height, so it issues a line and
                                // the greater-than test against lastHeight has a positive value to
                                // compare.
                                if (barHeight == 0)
                                    barHeight = 0.1F;
                                for (column = lastEndPos; column <= endPos; column++)
                                {
                                    {
                                        // The boundary column shared with the previous sample is
                                        // redrawn only if the new bar is taller, so a taller
                                        // earlier bar there is not cut down. Every further column
                                        // is always redrawn.
                                        if (barHeight > lastHeight || column > lastEndPos)
                                        {
                                            {
                                                // SourceCopy makes the transparent line erase the
                                                // column's old pixels. Under SourceOver a
                                                // transparent pen would leave them, and incremental
                                                // redraws would pile over the previous colours.
                                                g.CompositingMode = CompositingMode.SourceCopy;
                                                using (var pen = new Pen(Color.Transparent))
                                                    g.DrawLine(pen, column, 0, column, soundGraphSize.Height);
                                                g.CompositingMode = CompositingMode.SourceOver;
                                            }
                                            {
                                                Pen pen = (column <= soundGraphX) ? penSoundGraphInsideBg : penSoundGraphOutsideBg;
                                                g.DrawLine(pen, column, height, column, height + barHeight);
                                            }
                                        }
                                    }
                                }

                                // The inner bar shrinks the sample relative to its peak twice by
                                // squaring, capped at 1. Example: sample 0.5 with peak 0.8 gives
                                // 0.3125 and then about 0.122 of the height.
                                if (peakPercent > 0)
                                {
                                    percent = percent * percent / peakPercent;
                                    percent = percent * percent / peakPercent;
                                    if (percent > 1)
                                        percent = 1;
                                    height = soundGraphSize.Height * (1 - percent) / 2;
                                    barHeight = percent * soundGraphSize.Height;
                                    for (column = lastEndPos; column <= endPos; column++)
                                    {
                                        {
                                            Pen pen = (column <= soundGraphX) ? penSoundGraphInsideFg : penSoundGraphOutsideFg;
                                            g.DrawLine(pen, column, height, column, height + barHeight);
                                        }
                                    }

                                    lastHeight = barHeight;
                                }
                            }
                            lastEndPos = endPos;
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Errors while drawing are recorded in and then cleared from the Visual Basic
                    // runtime's error state, so a failed draw leaves the bitmap partly drawn and
                    // returns normally.
                    ProjectData.SetProjectError(ex);
                    ProjectData.ClearProjectError();
                }
            }

            private void ExecuteLoadSoundGraphCompleted()
            {
                DrawSoundGraph();
            }

            /// <summary>
            /// Runs on the UI thread after loading. If isSoundGraphAborting is set, the graph stays
            /// unloaded and is not repainted. Otherwise soundGraphLoaded enables the incremental
            /// updates in progressTimer_Tick, and the cached bitmap is shown.
            /// </summary>
            private void DrawSoundGraph()
            {
                if (isSoundGraphAborting)
                    return;

                soundGraphLoaded = true;
                Invalidate(soundGraphBounds);
            }

            /// <summary>
            /// Fills a triangle centred in bounds inside a box 1.5 strides wide and 2 strides tall.
            /// Example: a 20x20 bounds with stride 6 gives a 9x12 box starting 8 px plus
            /// leftAdjustment from the left and 4 px down. With rightToLeft true the apex is at the
            /// right middle; otherwise it is at the left middle.
            /// </summary>
            private void DrawArrow(Graphics g, Rectangle bounds, int arrowStride, int leftAdjustment, bool rightToLeft, SolidBrush controlBrush)
            {
                Rectangle location;

                g.CompositingQuality = CompositingQuality.HighQuality;
                g.InterpolationMode = InterpolationMode.HighQualityBicubic;
                g.PixelOffsetMode = PixelOffsetMode.HighQuality;
                g.SmoothingMode = SmoothingMode.AntiAlias;

                location = new Rectangle(bounds.Left + leftAdjustment + (bounds.Width - arrowStride) / 2 + 1, bounds.Top + (bounds.Height - (arrowStride * 2)) / 2, (arrowStride * 3) / 2, arrowStride * 2);

                if (rightToLeft)
                    g.FillPolygon(controlBrush, new PointF[] { location.Location, new PointF(location.Left, location.Bottom), new PointF(location.Right, location.Top + ((location.Bottom - location.Top) / 2)) });
                else
                    g.FillPolygon(controlBrush, new PointF[] { new PointF(location.Left, location.Top + ((location.Bottom - location.Top) / 2)), new PointF(location.Right, location.Top), new PointF(location.Right, location.Bottom) });
            }

            /// <summary>
            /// Draws a 14 px tall speaker centred vertically in bounds, as a 3x6 box followed by
            /// four lines growing from 8 to 14 px to form the cone. When showSound is set, two
            /// right-facing half arcs are added.
            /// </summary>
            private void DrawSpeaker(Graphics g, Rectangle bounds, bool showSound, Brush controlBrush, Pen controlPen)
            {
                g.PixelOffsetMode = PixelOffsetMode.None;
                g.SmoothingMode = SmoothingMode.None;

                bounds.Y = bounds.Y + (bounds.Height - 14) / 2;
                g.FillRectangle(controlBrush, new Rectangle(bounds.X, bounds.Y + 4, 3, 6));
                g.DrawLine(controlPen, bounds.X + 3, bounds.Y + 3, bounds.X + 3, bounds.Y + 10);
                g.DrawLine(controlPen, bounds.X + 4, bounds.Y + 2, bounds.X + 4, bounds.Y + 11);
                g.DrawLine(controlPen, bounds.X + 5, bounds.Y + 1, bounds.X + 5, bounds.Y + 12);
                g.DrawLine(controlPen, bounds.X + 6, bounds.Y + 0, bounds.X + 6, bounds.Y + 13);

                if (showSound)
                {
                    // Smoothing is switched on only for the arcs, so the box and cone stay
                    // pixel-aligned.
                    g.PixelOffsetMode = PixelOffsetMode.HighQuality;
                    g.SmoothingMode = SmoothingMode.HighQuality;
                    g.DrawArc(controlPen, new RectangleF(bounds.X + 7, bounds.Y + 4, 3, 5), 270, 180);
                    g.DrawArc(controlPen, new RectangleF(bounds.X + 7, bounds.Y + 3, 5, 7), 270, 180);
                }
            }

            /// <summary>
            /// Cycles each active auto-switch function to its next action once its interval, in
            /// milliseconds, has passed since its last switch. An interval of 5000 ms equals
            /// 50,000,000 ticks.
            /// </summary>
            private void autoSwitchTimer_Tick(object sender, EventArgs e)
            {
                if (autoSwitchTimer != null)
                {
                    try
                    {
                        for (int i = autoSwitchFunctions.Count - 1; i >= 0; i--)
                        {
                            FunctionDefinition function = autoSwitchFunctions[i];

                            if (function.AutoSwitchActive)
                            {
                                if (DateTime.UtcNow.Ticks >= function.AutoSwitchLastTicks + (function.AutoSwitchInterval * 10000L))
                                {
                                    // Wraps from the last action back to the first.
                                    if (function.ActionIndex == function.Actions.Length - 1)
                                        function.ActionIndex = 0;
                                    else
                                        function.ActionIndex++;
                                    ToggleAutoHidePanel(function);
                                    Cursor = Cursors.Default;
                                    // The time is stamped after the toggle, so the next interval
                                    // counts from when this switch finished.
                                    function.AutoSwitchLastTicks = DateTime.UtcNow.Ticks;
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        ProjectData.SetProjectError(ex);
                        ProjectData.ClearProjectError();
                    }
                }
            }

            /// <summary>
            /// The main playback poll. It reads the position once and uses it for the time text,
            /// progress button, spectrum, incremental sound graph, idle hiding of player controls
            /// and lyric scrolling. While FadeInPanel is active, only the progress button is moved.
            /// Errors are recorded and cleared like the sound graph's, so a failing tick simply
            /// ends early.
            /// </summary>
            private void progressTimer_Tick(object sender, EventArgs e)
            {
                int soundGraphX;
                int position;
                double played;
                Element lyricsElement;
                TextSegment[] segments;
                int i;
                int top;
                int offset;
                Point mousePosition;

                if (progressTimer != null || progressBarJump)
                {
                    try
                    {
                        position = mbApiInterface.Player_GetPosition();
                        // Positions past the duration are capped at 1 so the graph and bar never
                        // extend beyond their ends.
                        played = position / (double)durationMs;
                        if (played > 1)
                            played = 1;

                        if (Plugin.TheatrePanel.FadeInPanel.Active)
                            SetProgressBarPosition(position, played);
                        else
                        {
                            SetProgressPosition(position, played);

                            if (showSpectrumVisualiser)
                            {
                                ProcessFftData();
                                Invalidate(spectrumVisualiserBounds);
                            }

                            if (soundGraphLoaded)
                            {
                                soundGraphX = (int)Math.Round(played * soundGraph.Width);
                                // Only forward movement is painted here. Samples from the one
                                // after the last drawn index to the current one are redrawn, and a
                                // moment of no change or a backward jump leaves the bitmap
                                // untouched.
                                if (soundGraphX > soundGraphPlayerX)
                                {
                                    int soundGraphIndex;
                                    Rectangle soundGraphBounds;

                                    soundGraphIndex = (int)Math.Round(played * (soundGraphData.Length - 1));
                                    using (Graphics g = Graphics.FromImage(soundGraph))
                                        DrawSoundGraph(g, soundGraph.Size, soundGraphX, soundGraphPlayerIndex + 1, soundGraphIndex);
                                    // The invalidated strip starts 1 px left of the old X and is 2
                                    // px wider than the gap. Example: old X 100 and new X 103 give
                                    // a strip from 99 to 104, covering the antialiased edges of
                                    // the redrawn columns.
                                    soundGraphBounds = new Rectangle(this.soundGraphBounds.X + soundGraphPlayerX - 1, this.soundGraphBounds.Y, soundGraphX - soundGraphPlayerX + 2, this.soundGraphBounds.Height);
                                    soundGraphPlayerX = soundGraphX;
                                    soundGraphPlayerIndex = soundGraphIndex;
                                    Invalidate(soundGraphBounds);
                                }
                            }

                            // Ticks divided by 10000 are milliseconds, so this runs once the mouse
                            // has been still for over a second. Resetting the stamp makes the next
                            // check happen a second later instead of every tick.
                            if ((DateTime.UtcNow.Ticks - Plugin.lastMouseMoveTime) / 10000 > 1000)
                            {
                                mousePosition = PointToClient(Control.MousePosition);
                                // Controls are hidden only while playing, with the pointer outside
                                // them and the player menu closed.
                                if (showPlayerControls && (mbApiInterface.Player_GetPlayState() == PlayState.Playing) && !playerControlsBounds.Contains(mousePosition) && !playerMenuOpen)
                                {
                                    showPlayerControls = false;
                                    Invalidate(playerControlsBounds);
                                }

                                Plugin.lastMousePosition = Plugin.nullPoint;
                                Plugin.lastMouseMoveTime = DateTime.UtcNow.Ticks;
                            }

                            if (lyricsPanel.Synchronised)
                            {
                                lyricsElement = GetActiveElement(ElementType.Lyrics);
                                segments = lyricsPanel.Segments;
                                if (lyricsElement != null && segments != null)
                                {
                                    for (i = 0; i <= segments.Length - 1; i++)
                                    {
                                        // Finds the first segment starting after the position and
                                        // steps back one to the segment in progress. Example:
                                        // starts 0, 5000 and 9000 with position 6000 select
                                        // segment 1. Position 10000 reaches the last segment and
                                        // keeps it, and a position before the first start keeps
                                        // segment 0.
                                        if (segments[i].StartTime > position || i == segments.Length - 1)
                                        {
                                            if (i > 0 && segments[i].StartTime > position)
                                                i = i - 1;
                                            if (i != lyricsPanel.CurrentSegment)
                                            {
                                                lyricsPanel.CurrentSegment = i;
                                                // When the current segment's top lies below half the
                                                // element height, the slider offset grows by the
                                                // excess. Example: height 300, Y 400 and offset 100
                                                // give top 300, so the offset becomes 250 and the
                                                // line sits at mid-height.
                                                top = segments[i].Y - lyricsPanel.SliderOffset;
                                                if (top > lyricsElement.Size.Height / 2)
                                                {
                                                    offset = top - (lyricsElement.Size.Height / 2);
                                                    lyricsPanel.SliderOffset = lyricsPanel.SliderOffset + offset;
                                                    lyricsPanel.SetScrollbar(lyricsElement);
                                                }
                                                Invalidate(lyricsPanel.Bounds);
                                            }
                                            // The loop variable may have been stepped back above,
                                            // so the loop must end here or it would revisit
                                            // segments.
                                            break;
                                        }
                                    }
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        ProjectData.SetProjectError(ex);
                        ProjectData.ClearProjectError();
                    }
                }
            }

            /// <summary>
            /// Text showing the position is invalidated only when the whole second changes; 4999
            /// and 5001 ms give 4 and 5 and repaint, while 5001 and 5999 do not. The progress
            /// button is updated on every call.
            /// </summary>
            private void SetProgressPosition(int positionMs, double playedPercent)
            {
                if ((positionMs / 1000) != (progressPosition / 1000))
                {
                    progressPosition = positionMs;

                    if (!timeBounds.IsEmpty)
                        Invalidate(timeBounds);
                    if (!progressPositionAndDurationBounds.IsEmpty)
                        Invalidate(progressPositionAndDurationBounds);
                    if (!progressPositionBounds.IsEmpty)
                        Invalidate(progressPositionBounds);
                    // Player-bar time text is refreshed only while the player controls are shown.
                    if (showPlayerControls && !playerBarPositionBounds.IsEmpty)
                        Invalidate(playerBarPositionBounds);
                }

                SetProgressBarPosition(positionMs, playedPercent);
            }

            /// <summary>
            /// Moves the progress button to playedPercent of the bar's free travel, invalidating
            /// only the pixels that changed and saving the result in progressButtonBounds and
            /// progressButtonX. Example: a 200 px bar with a 10 px button at 0.5 gives x = 95. An
            /// unknown or zero duration keeps the button at 0.
            /// </summary>
            private void SetProgressBarPosition(int positionMs, double playedPercent)
            {
                int x;
                Rectangle newProgressButtonBounds;

                if (playedPercent > 1)
                    playedPercent = 1;

                x = durationMs <= 0 ? 0 : (int)Math.Round(playedPercent * (progressBarBounds.Width - progressButtonBounds.Width));

                // Nothing is invalidated while the button stays on the same pixel, which keeps
                // per-tick repaint cost low.
                if (x != progressButtonX)
                {
                    Rectangle oldRect;
                    Rectangle newRect;

                    newProgressButtonBounds = new Rectangle(progressBarBounds.X - 1 + x, progressBarBounds.Y + ((progressBarBounds.Height - progressButtonBounds.Height - 1) / 2), progressButtonBounds.Width, progressButtonBounds.Height);

                    //invalidate when progress button or at least single of its adjacent pixel is moved from one pixel to another pixel
                    Element element = GetElement(ElementType.ProgressBar);
                    if (element == null)
                    {
                        // Without a progress bar element, the whole bar plus a 1 px margin is
                        // repainted only when the new button no longer overlaps the old one.
                        if ((newProgressButtonBounds.Right < progressButtonBounds.X) || (newProgressButtonBounds.X >= progressButtonBounds.Right))
                            Invalidate(new Rectangle(progressBarBounds.X - 1, progressBarBounds.Y - 1, progressBarBounds.Width + 2, progressBarBounds.Height + 2));
                    }
                    else
                    {
                        // The filled part of the bar runs from its left edge to the button centre.
                        // Both the old and new extents are computed, and the larger is invalidated
                        // so that both growth and shrinkage are repainted. The 1 px margin is
                        // added only when the button is taller than the bar plus 2 px and the
                        // border is not fully transparent.
                        if ((progressButtonBounds.Height <= (progressBarBounds.Height + 2)) || (element.BorderColor.A == 0))
                        {
                            oldRect = new Rectangle(progressBarBounds.X, progressBarBounds.Y, progressButtonX + (progressButtonImage == null ? 0 : progressButtonImage.Width / 2), progressBarBounds.Height);
                            newRect = new Rectangle(progressBarBounds.X, progressBarBounds.Y, x + (progressButtonImage == null ? 0 : progressButtonImage.Width / 2), progressBarBounds.Height);
                        }
                        else
                        {
                            oldRect = new Rectangle(progressBarBounds.X - 1, progressBarBounds.Y - 1, progressButtonX + 1 + (progressButtonImage == null ? 0 : progressButtonImage.Width / 2), progressBarBounds.Height + 2);
                            newRect = new Rectangle(progressBarBounds.X - 1, progressBarBounds.Y - 1, x + 1 + (progressButtonImage == null ? 0 : progressButtonImage.Width / 2), progressBarBounds.Height + 2);
                        }

                        Invalidate(newRect.Right < oldRect.Right ? oldRect : newRect);
                    }

                    // The old and new button rectangles are both invalidated, 1 px wider, so the
                    // old image is erased and the new one drawn.
                    if (progressButtonBounds.Height > 0)
                        Invalidate(new Rectangle(progressButtonBounds.X, progressButtonBounds.Y, progressButtonBounds.Width + 1, progressButtonBounds.Height));
                    progressButtonBounds = newProgressButtonBounds;
                    progressButtonX = x;

                    if (progressButtonBounds.Height > 0)
                        Invalidate(new Rectangle(progressButtonBounds.X, progressButtonBounds.Y, progressButtonBounds.Width + 1, progressButtonBounds.Height));
                }
            }

            /// <summary>
            /// Turns the raw spectrum into one smoothed value per visualiser bar and updates the
            /// peak markers. While paused the raw data decays by 0.6 each tick, so bars fall
            /// instead of freezing, and any other state zeroes it. Each bar takes the loudest
            /// sample of its share of the middle band, averaged with the previous bar's value.
            /// </summary>
            private void ProcessFftData()
            {
                int i;
                int fftDataLength;
                int start;
                int range;
                int index;
                double fftInc;
                int count;
                double sampleValue;
                double total;
                double lastTotal;
                int lastIndex;
                int fftIndex;

                if (mbApiInterface.Player_GetPlayState() == PlayState.Playing)
                    mbApiInterface.NowPlaying_GetSpectrumData(fftData);
                else if (mbApiInterface.Player_GetPlayState() == PlayState.Paused)
                {
                    for (i = fftData.Length - 1; i >= 0; i--)
                        fftData[i] = fftData[i] * 0.6f;
                }
                else
                    Array.Clear(fftData, 0, fftData.Length);

                fftDataLength = scaledFftData.Length;
                index = 0;
                count = 0;
                lastTotal = 0;
                total = 0;
                //Skip the beginning and end of the spectrum data by dividing it by 7 then selecting the middle count.
                start = fftData.Length / 7;
                range = fftData.Length - (start * 2);
                // Example: 1024 raw values skip 146 at each end, leaving 732. For 60 bars that is
                // 12.2 samples per bar, and the count test closes a bar after 13 samples.
                fftInc = range / (double)fftDataLength;
                lastIndex = range - 1;
                for (fftIndex = 0; fftIndex <= lastIndex; fftIndex++)
                {
                    //Multiply by 4.5 to get easily recognizable values, after taking the square root to balance between very low and very high values
                    sampleValue = Math.Sqrt(fftData[start + fftIndex]) * 4.5 * 100;
                    //total will store highest fftData value of each scaledFftData packet
                    if (sampleValue > total)
                    {
                        total = sampleValue;
                        if (total > 99.99)
                            total = 99.99;
                    }

                    count++;

                    //if we've reached the right number of samples then it's time to move on to the next packet
                    if (count >= fftInc)
                    {
                        //average the values between this and the last
                        total = (total + lastTotal) / 2;
                        if (peakScaledFftData != null)
                        {
                            // The peak is compared with the bar's previous value before it is
                            // overwritten. A rising bar puts the peak on the new value; a falling
                            // bar puts it 20% above the old value.
                            if (total >= scaledFftData[index])
                                peakScaledFftData[index] = total;
                            else
                                peakScaledFftData[index] = scaledFftData[index] * 1.2d;
                        }
                        lastTotal = total;

                        scaledFftData[index] = total;

                        fftDataLength = fftDataLength - 1;
                        //Divide the remaining fftData count by the remaining scaledFftData count
                        if (fftDataLength == 0)
                            fftInc = 1;
                        else
                            fftInc = (range - fftIndex) / (double)fftDataLength;

                        //Increment and check if we've reached the end of our scaledFftData packet array and break if so
                        index = index + 1;
                        if (index >= scaledFftData.Length)
                            break;

                        count = 0;
                        total = 0;
                    }
                }
                // If the samples ran out before every bar was filled, only the next bar is set, to
                // 66% of the one before, along with its peak; any bars after it keep their earlier
                // values.
                if (index < scaledFftData.Length)
                {
                    scaledFftData[index] = scaledFftData[index - 1] * 0.66d;
                    if (peakScaledFftData != null)
                        peakScaledFftData[index] = peakScaledFftData[index - 1] * 0.66d;
                }
            }
        }
    }
}
