/*
 * Paints the theatre panel and reacts to mouse movement over it. OnPaint copies the prepared
 * background buffer under backgroundImageLock, then walks a snapshot of activeElements and sends
 * each one by its Id to helpers that draw text, scrolling panels, the rating, the progress bar and
 * the auto-hide buttons. Each element is drawn inside its own try, so a failing element is skipped
 * and the rest still draw. Fonts, font heights and the star and ring bitmaps are cached by key, so
 * repeated paints reuse them. OnMouseMove updates hover highlights, scrollbar drags and progress
 * drags, and repaints only the bounds that changed; the player menu and the seek and volume
 * helpers pass their results to the host player API.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Windows.Forms;

namespace ObvaTo
{
    public partial class Plugin
    {
        internal sealed partial class TheatrePanel : Control
        {
            #region Painting

            /// <summary>
            /// Draws the background buffer (background picture, artwork, pictures, blocks), then
            /// the elements that change while a track plays.
            /// </summary>
            protected override void OnPaint(PaintEventArgs e)
            {
                Graphics g = e.Graphics;

                // The buffer is read under backgroundImageLock, so any other holder of that lock
                // cannot swap the image in the middle of the copy. With no buffer, the panel is
                // cleared to BackColor so the previous frame does not show through.
                lock (backgroundImageLock)
                {
                    if (background != null && background.Image != null)
                        g.DrawImageUnscaled(background.Image, 0, 0);
                    else
                        g.Clear(BackColor);
                }

                // The field is read once, so the loop walks a single array even if activeElements
                // is reassigned during the paint. The mouse position is taken once, in client
                // coordinates, for every hover check below.
                Element[] active = activeElements;
                Point mousePosition = PointToClient(Control.MousePosition);

                foreach (Element element in active)
                {
                    try
                    {
                        // Blocks and lines tied to a MouseOverOwner are filled only while the
                        // mouse is inside their owner's bounds, and nothing is drawn when the
                        // owner is not active. The continue also skips the type switch and the
                        // auto-hide buttons for these elements.
                        if (element.MouseOverOwner != ElementType.None && (element.Id == ElementType.Block || element.Id == ElementType.Line))
                        {
                            Element owner = GetActiveElement(element.MouseOverOwner);

                            if (owner != null && owner.Bounds.Contains(mousePosition))
                            {
                                using (SolidBrush brush = new SolidBrush(element.BackColor))
                                    g.FillRectangle(brush, element.Bounds);
                            }

                            continue;
                        }

                        if (!IsVisible(element, false))
                            continue;

                        switch (element.Id)
                        {
                            case ElementType.Text:
                                // The current text and line height are handed to the panel before
                                // it is drawn, so its segments and scrollbar match this frame's
                                // content. The -1 means no line is highlighted.
                                if (element.TextMultiLinePanel != null)
                                {
                                    element.TextMultiLinePanel.SetText(ResolveText(element.Text), GetFontHeight(element));
                                    element.TextMultiLinePanel.SetScrollbar(element);
                                    DrawTextPanel(g, element, element.TextMultiLinePanel, -1);
                                }
                                else
                                    DrawText(g, element, ResolveText(element.Text));
                                break;

                            case ElementType.Time:
                                // The time is shown once there is either a duration or a position,
                                // and a negative position is clamped to zero. For example, a
                                // position of 65000 ms gives "1:05" followed by durationText.
                                if (durationMs > 0 || progressPosition > 0)
                                    DrawText(g, element, GetFormatedValue(Math.Max(progressPosition, 0)) + durationText);
                                break;

                            case ElementType.Rating:
                                // The star size is the element height, but at least 8 pixels. The
                                // hit bounds are at least five stars plus 2 pixels wide, so a
                                // height of 20 gives a width of at least 102 even if the drawn
                                // rating is narrower.
                                trackRatingStarSize = Math.Max(element.Size.Height, 8);
                                int ratingWidth = DrawStarRating(g, element.Location, element.Size.Width, GetTag(MetaDataType.Rating), trackRatingStarSize, element.ForeColor, element.ForeColor2);
                                trackRatingBounds = new Rectangle(element.Location, new Size(Math.Max(ratingWidth, 5 * trackRatingStarSize + 2), trackRatingStarSize));
                                // A flagged rating adds a heart in a square of star size, 4 pixels
                                // right of the stars. It is drawn solid when the RatingLove tag
                                // starts with "L" and at alpha 80 otherwise, in a font 0.6 of the
                                // star size (20 gives 12 pixels).
                                if (element.Flagged)
                                {
                                    loveRatingBounds = new Rectangle(trackRatingBounds.Right + 4, element.Location.Y, trackRatingStarSize, trackRatingStarSize);
                                    bool loved = GetTag(MetaDataType.RatingLove).StartsWith("L");
                                    using (Font font = new Font("Arial", trackRatingStarSize * 0.6f, FontStyle.Bold, GraphicsUnit.Pixel))
                                        TextRenderer.DrawText(g, "\u2665", font, loveRatingBounds, loved ? element.ForeColor : Color.FromArgb(80, element.ForeColor), TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter | TextFormatFlags.NoPadding);
                                }
                                break;

                            case ElementType.PlayerBar:
                                if (showPlayerControls)
                                    DrawPlayerBar(g, element);
                                break;

                            case ElementType.ProgressBar:
                                DrawProgressBar(g, element);
                                break;

                            case ElementType.SpectrumVisualiser:
                                // The spectrum is drawn only when there is scaled FFT data to
                                // show.
                                if (scaledFftData.Length > 0)
                                    DrawSpectrumVisualiser(g, element);
                                break;

                            case ElementType.SoundGraph:
                                if (soundGraphLoaded && soundGraph != null)
                                {
                                    // The sound graph image is drawn under resourceLock, the same
                                    // lock any other user of that bitmap takes.
                                    lock (resourceLock)
                                        g.DrawImageUnscaled(soundGraph, soundGraphBounds.Location);
                                }
                                break;

                            case ElementType.Lyrics:
                                // The lyrics highlight their current segment only when they are
                                // synchronised; otherwise no line is highlighted.
                                DrawTextPanel(g, element, lyricsPanel, lyricsPanel.Synchronised ? lyricsPanel.CurrentSegment : -1);
                                break;

                            case ElementType.ArtistInfo:
                                DrawTextPanel(g, element, artistInfoPanel, -1);
                                break;

                            case ElementType.AlbumTracks:
                            case ElementType.NowPlayingList:
                                // Both track list types share tracksPanel, and the highlighted row
                                // comes from the element's HighlightIndex, which OnMouseMove keeps
                                // up to date.
                                DrawTextPanel(g, element, tracksPanel, element.TrackList.HighlightIndex);
                                break;
                        }

                        // The auto-hide buttons are drawn after the content, so they sit on top of
                        // it.
                        if (element.AutoHide.Enabled && element.AutoHide.Active)
                            DrawAutoHideButtons(g, element);
                    }
                    catch (Exception)
                    {
                        // a broken element must not stop the others from drawing
                    }
                }
            }

            private void DrawText(Graphics g, Element element, string text)
            {
                // NoPrefix shows '&' literally, EndEllipsis trims overflow with an ellipsis, and
                // NoPadding keeps the text flush with the bounds. TopLeft and any alignment not
                // listed add no flag, so the text stays at the top left.
                TextFormatFlags flags = TextFormatFlags.NoPrefix | TextFormatFlags.EndEllipsis | TextFormatFlags.NoPadding;

                switch (element.TextAlign)
                {
                    case ContentAlignment.TopCenter: flags |= TextFormatFlags.HorizontalCenter; break;
                    case ContentAlignment.TopRight: flags |= TextFormatFlags.Right; break;
                    case ContentAlignment.MiddleLeft: flags |= TextFormatFlags.VerticalCenter; break;
                    case ContentAlignment.MiddleCenter: flags |= TextFormatFlags.VerticalCenter | TextFormatFlags.HorizontalCenter; break;
                    case ContentAlignment.MiddleRight: flags |= TextFormatFlags.VerticalCenter | TextFormatFlags.Right; break;
                    case ContentAlignment.BottomLeft: flags |= TextFormatFlags.Bottom; break;
                    case ContentAlignment.BottomCenter: flags |= TextFormatFlags.Bottom | TextFormatFlags.HorizontalCenter; break;
                    case ContentAlignment.BottomRight: flags |= TextFormatFlags.Bottom | TextFormatFlags.Right; break;
                }

                // The background is filled only when its colour is not fully transparent.
                if (element.BackColor.A > 0)
                {
                    using (SolidBrush brush = new SolidBrush(element.BackColor))
                        g.FillRectangle(brush, element.Bounds);
                }

                TextRenderer.DrawText(g, text, GetFont(element), element.Bounds, element.ForeColor, flags);
            }

            /// <summary>
            /// Draws the visible lines of a scrollable panel, the highlighted line in ForeColor2,
            /// and its scrollbar.
            /// </summary>
            private void DrawTextPanel(Graphics g, Element element, ScrollablePanel panel, int highlightIndex)
            {
                // The background is filled before the empty check, so an empty panel still shows
                // its colour.
                if (element.BackColor.A > 0)
                {
                    using (SolidBrush brush = new SolidBrush(element.BackColor))
                        g.FillRectangle(brush, element.Bounds);
                }

                if (!panel.HasText)
                    return;

                Font font = GetFont(element);
                int lineHeight = GetFontHeight(element);
                // The caller's clip is saved and drawing is limited to the element, so lines that
                // are partly out of view are cut at its edges. The finally block restores the clip
                // even if drawing throws.
                Region clip = g.Clip;

                g.SetClip(element.Bounds);

                try
                {
                    for (int i = 0; i < panel.Segments.Length; i++)
                    {
                        // A segment's screen y is the element top plus the segment's offset minus
                        // the scroll offset. For example, 100 + 60 - 40 gives 120. Lines lying
                        // wholly above the element, or starting below its bottom, are skipped.
                        int y = element.Location.Y + panel.Segments[i].Y - panel.SliderOffset;

                        if (y + lineHeight < element.Location.Y || y > element.Bounds.Bottom)
                            continue;

                        // The highlight colour is used only when ForeColor2 is set; otherwise the
                        // highlighted line keeps ForeColor.
                        Color color = (i == highlightIndex && !element.ForeColor2.IsEmpty ? element.ForeColor2 : element.ForeColor);
                        // When a slider is shown, 10 pixels on the right are kept free for it.
                        Rectangle line = new Rectangle(element.Location.X, y, element.Size.Width - (panel.SliderBounds.IsEmpty ? 0 : 10), lineHeight);

                        TextRenderer.DrawText(g, panel.Segments[i].Text, font, line, color, TextFormatFlags.NoPrefix | TextFormatFlags.EndEllipsis | TextFormatFlags.NoPadding);
                    }

                    // The thumb is a 4-pixel bar, 2 pixels in from the slider's left edge, placed
                    // SliderY down and drawn in ForeColor at alpha 120.
                    if (!panel.SliderBounds.IsEmpty)
                    {
                        using (SolidBrush brush = new SolidBrush(Color.FromArgb(120, element.ForeColor)))
                            g.FillRectangle(brush, new Rectangle(panel.SliderBounds.X + 2, panel.SliderBounds.Y + panel.SliderY, 4, panel.SliderHeight));
                    }
                }
                finally
                {
                    g.Clip = clip;
                }
            }

            private void DrawProgressBar(Graphics g, Element element)
            {
                // Nothing is drawn until the progress bar has bounds.
                if (progressBarBounds.IsEmpty)
                    return;

                // The 3-pixel track runs through the bar's vertical middle. It uses BackColor when
                // that colour has any alpha, and a faint ForeColor otherwise.
                int y = progressBarBounds.Y + progressBarBounds.Height / 2;

                using (Pen pen = new Pen(element.BackColor.A > 0 ? element.BackColor : Color.FromArgb(80, element.ForeColor), 3))
                    g.DrawLine(pen, progressBarBounds.X, y, progressBarBounds.Right, y);

                // The played part runs from the bar's left edge to the knob's centre, that is
                // progressButtonX plus half the knob width.
                if (durationMs > 0 && progressButtonX > 0)
                {
                    using (Pen pen = new Pen(element.ForeColor, 3))
                        g.DrawLine(pen, progressBarBounds.X, y, progressBarBounds.X + progressButtonX + progressButtonBounds.Width / 2, y);
                }

                // The knob sits one pixel left of its offset and is centred vertically; a negative
                // offset is clamped to zero.
                if (progressButtonImage != null && durationMs > 0)
                    g.DrawImageUnscaled(progressButtonImage, new Point(progressBarBounds.X - 1 + Math.Max(progressButtonX, 0), progressBarBounds.Y + ((progressBarBounds.Height - progressButtonImage.Height) / 2)));
            }

            private void DrawAutoHideButtons(Graphics g, Element element)
            {
                using (Pen pen = new Pen(element.ForeColor, 2))
                {
                    // The close button is an X whose strokes are inset 2 pixels from each corner
                    // of its bounds.
                    Rectangle close = element.AutoHideCloseButtonBounds;

                    g.DrawLine(pen, close.Left + 2, close.Top + 2, close.Right - 2, close.Bottom - 2);
                    g.DrawLine(pen, close.Right - 2, close.Top + 2, close.Left + 2, close.Bottom - 2);

                    // The pin is drawn only while the element is not pinned by the user: a 6-pixel
                    // ring with a stem from its centre down to the bottom of the bounds.
                    if (!element.AutoHide.UserPinned)
                    {
                        Rectangle pin = element.AutoHideUserPinButtonBounds;

                        g.DrawEllipse(pen, pin.X + 3, pin.Y + 1, 6, 6);
                        g.DrawLine(pen, pin.X + 6, pin.Y + 7, pin.X + 6, pin.Bottom);
                    }
                }
            }

            private Font GetFont(Element element)
            {
                // The key joins the font name, the style name and the size with one decimal in the
                // invariant culture, so the decimal separator never depends on the user's locale.
                // For example, Arial, Bold and 10.5 give "ArialBold10.5". Sizes that agree to one
                // decimal share a key, and the first font created for it is reused.
                string key = element.FontName + element.FontStyle + element.FontSize.ToString("0.0", System.Globalization.CultureInfo.InvariantCulture);
                Font font;

                if (!cachedFonts.TryGetValue(key, out font))
                {
                    font = new Font(element.FontName, element.FontSize, element.FontStyle, GraphicsUnit.Point);
                    cachedFonts.Add(key, font);
                }

                return font;
            }

            private int GetFontHeight(Element element)
            {
                Font font = GetFont(element);
                string key = element.FontName + element.FontStyle + element.FontSize.ToString("0.0", System.Globalization.CultureInfo.InvariantCulture);
                int height;

                if (!cachedFontHeights.TryGetValue(key, out height))
                {
                    // The line height is measured from a single space and cached under the same
                    // key as the font. Panels use it for line spacing and OnMouseMove uses it to
                    // find the row under the mouse.
                    height = TextRenderer.MeasureText(" ", font).Height;
                    cachedFontHeights.Add(key, height);
                }

                return height;
            }

            /// <summary>
            /// Milliseconds as m:ss, or h:mm:ss from an hour on.
            /// </summary>
            internal static string GetFormatedValue(int milliseconds)
            {
                // Negative input is clamped to zero. For example, 125000 ms gives "2:05" and
                // 3725000 ms gives "1:02:05"; below an hour, TotalMinutes stays under 60.
                TimeSpan time = TimeSpan.FromMilliseconds(Math.Max(milliseconds, 0));

                if (time.TotalHours >= 1)
                    return string.Format("{0}:{1:00}:{2:00}", (int)time.TotalHours, time.Minutes, time.Seconds);

                return string.Format("{0}:{1:00}", (int)time.TotalMinutes, time.Seconds);
            }

            /// <summary>
            /// A five-pointed star of the given size and colour (cached).
            /// </summary>
            private Bitmap GetStar(int size, Color color)
            {
                // The key holds both the size and the ARGB value, so every size and colour pair
                // gets its own bitmap. The returned bitmap is the cached instance.
                string key = "star" + size + "_" + color.ToArgb();
                Bitmap star;

                if (bitmapCache.TryGetValue(key, out star))
                    return star;

                star = new Bitmap(size, size, PixelFormat.Format32bppPArgb);

                using (Graphics g = Graphics.FromImage(star))
                using (SolidBrush brush = new SolidBrush(color))
                {
                    g.SmoothingMode = SmoothingMode.AntiAlias;

                    // The ten points alternate between the outer and inner radius, starting at the
                    // top and stepping 36 degrees. The outer radius is half the size minus 0.5, so
                    // the antialiased edge stays inside the bitmap. For size 20: the centre is 10,
                    // the outer radius 9.5, the inner radius 4.275, and the first point is (10,
                    // 0.5).
                    PointF[] points = new PointF[10];
                    float centre = size / 2f;
                    float outer = size / 2f - 0.5f;
                    float inner = outer * 0.45f;

                    for (int i = 0; i < 10; i++)
                    {
                        double angle = Math.PI / 5 * i - Math.PI / 2;
                        float radius = (i % 2 == 0 ? outer : inner);

                        points[i] = new PointF(centre + (float)(Math.Cos(angle) * radius), centre + (float)(Math.Sin(angle) * radius));
                    }

                    g.FillPolygon(brush, points);
                }

                bitmapCache[key] = star;

                return star;
            }

            /// <summary>
            /// The mark for a rating of zero: a small ring.
            /// </summary>
            private Bitmap GetZeroRating(int size, Color color)
            {
                string key = "zero" + size + "_" + color.ToArgb();
                Bitmap mark;

                if (bitmapCache.TryGetValue(key, out mark))
                    return mark;

                mark = new Bitmap(size, size, PixelFormat.Format32bppPArgb);

                using (Graphics g = Graphics.FromImage(mark))
                using (Pen pen = new Pen(color, 1.5f))
                {
                    g.SmoothingMode = SmoothingMode.AntiAlias;
                    // The ring is half the bitmap wide and centred; a size of 16 gives an 8-pixel
                    // circle at (4, 4).
                    g.DrawEllipse(pen, size / 4f, size / 4f, size / 2f, size / 2f);
                }

                bitmapCache[key] = mark;

                return mark;
            }

            /// <summary>
            /// Draws an image into an element (or the given size): stretched, zoomed to fill
            /// (cropped), or zoomed to fit on the element's fill colour.
            /// </summary>
            private void DrawScaledImage(Graphics g, Bitmap bitmap, Point location, Element element, Size size = default(Size))
            {
                // A default size is empty, so the element's own size is used.
                if (size.IsEmpty)
                    size = element.Size;

                Rectangle target = new Rectangle(location, size);

                // Stretch draws straight into the target. A bitmap with a zero side takes the same
                // path, so the ratios below never divide by zero.
                if (element.AspectRatio == AspectStyle.Stretch || bitmap.Width == 0 || bitmap.Height == 0)
                {
                    g.DrawImage(bitmap, target);
                    return;
                }

                double ratioX = (double)size.Width / bitmap.Width;
                double ratioY = (double)size.Height / bitmap.Height;
                // ZoomFill takes the larger ratio, so the picture covers the target and the clip
                // crops the overflow; every other style takes the smaller ratio, so the whole
                // picture fits, centred. For a 400x400 bitmap in a 200x100 target, the ratios are
                // 0.5 and 0.25: fill gives 200x200 at y - 50, while fit gives 100x100 at x + 50.
                double ratio = (element.AspectRatio == AspectStyle.ZoomFill ? Math.Max(ratioX, ratioY) : Math.Min(ratioX, ratioY));
                Size scaled = new Size((int)Math.Round(bitmap.Width * ratio), (int)Math.Round(bitmap.Height * ratio));
                Rectangle picture = new Rectangle(location.X + (size.Width - scaled.Width) / 2, location.Y + (size.Height - scaled.Height) / 2, scaled.Width, scaled.Height);

                // The fill colour goes behind the picture only for ZoomKeep with a FillColor set,
                // covering the bands the picture leaves empty.
                if (element.AspectRatio == AspectStyle.ZoomKeep && !element.FillColor.IsEmpty)
                {
                    using (SolidBrush brush = new SolidBrush(element.FillColor))
                        g.FillRectangle(brush, target);
                }

                // The clip is intersected with the target for the draw and then restored to the
                // caller's clip.
                Region clip = g.Clip;

                g.SetClip(target, CombineMode.Intersect);
                g.DrawImage(bitmap, picture);
                g.Clip = clip;
            }

            /// <summary>
            /// Fills the panel with the blurred cover, zoomed to fill.
            /// </summary>
            private void DrawBlurredImage(Graphics g, Bitmap bitmap)
            {
                if (bitmap == null)
                    return;

                // A fresh element only carries the ZoomFill style here; the panel's own size is
                // the target, at the origin.
                Element fill = new Element();

                fill.AspectRatio = AspectStyle.ZoomFill;
                DrawScaledImage(g, bitmap, Point.Empty, fill, Size);
            }

            /// <summary>
            /// A soft copy of a cover for the background: shrunk to a few pixels and smoothed
            /// back up.
            /// </summary>
            private static Bitmap CreateBlurredImage(Bitmap source)
            {
                // The cover is shrunk to 1/24 of its size, but at least 4x4 pixels, then enlarged
                // 16 times with bicubic smoothing. For example, 600x600 gives 25x25 and then
                // 400x400. Half pixel offset lines up pixel centres while scaling up.
                int width = Math.Max(source.Width / 24, 4);
                int height = Math.Max(source.Height / 24, 4);

                using (Bitmap small = new Bitmap(width, height, PixelFormat.Format32bppPArgb))
                {
                    using (Graphics g = Graphics.FromImage(small))
                    {
                        g.InterpolationMode = InterpolationMode.HighQualityBilinear;
                        g.DrawImage(source, new Rectangle(0, 0, width, height));
                    }

                    Bitmap blurred = new Bitmap(width * 16, height * 16, PixelFormat.Format32bppPArgb);

                    using (Graphics g = Graphics.FromImage(blurred))
                    {
                        g.InterpolationMode = InterpolationMode.HighQualityBicubic;
                        g.PixelOffsetMode = PixelOffsetMode.Half;
                        g.DrawImage(small, new Rectangle(0, 0, blurred.Width, blurred.Height));
                    }

                    // The small bitmap is disposed by its using block; the blurred bitmap is
                    // returned, and the caller owns it.
                    return blurred;
                }
            }

            /// <summary>
            /// Turns a picture grey in place.
            /// </summary>
            private static void GreyOutImage(Bitmap bitmap)
            {
                // The picture is drawn from a copy, because it cannot be read and written in the
                // same draw. The matrix gives each of red, green and blue the same weighted sum of
                // the three, which makes the result grey while alpha is kept.
                using (Bitmap copy = new Bitmap(bitmap))
                using (Graphics g = Graphics.FromImage(bitmap))
                using (ImageAttributes attributes = new ImageAttributes())
                {
                    attributes.SetColorMatrix(new ColorMatrix(new float[][]
                    {
                        new float[] { 0.3f, 0.3f, 0.3f, 0, 0 },
                        new float[] { 0.59f, 0.59f, 0.59f, 0, 0 },
                        new float[] { 0.11f, 0.11f, 0.11f, 0, 0 },
                        new float[] { 0, 0, 0, 1, 0 },
                        new float[] { 0, 0, 0, 0, 1 }
                    }));

                    g.DrawImage(copy, new Rectangle(0, 0, bitmap.Width, bitmap.Height), 0, 0, copy.Width, copy.Height, GraphicsUnit.Pixel, attributes);
                }
            }

            /// <summary>
            /// The player menu button's gear, white on transparent (SetPlayerPanelElements
            /// recolours it).
            /// </summary>
            private static Bitmap CreateSettingsImage()
            {
                // Eight 3.2-pixel teeth sit 5.2 pixels from the centre (7, 7) at every 45 degrees,
                // and a 9-pixel disc forms the body. SourceCopy makes the transparent brush
                // replace the pixels of the 4-pixel hole; a normal blend of a transparent colour
                // would leave them unchanged.
                Bitmap image = new Bitmap(14, 14, PixelFormat.Format32bppArgb);

                using (Graphics g = Graphics.FromImage(image))
                using (SolidBrush brush = new SolidBrush(Color.White))
                {
                    g.SmoothingMode = SmoothingMode.AntiAlias;

                    for (int i = 0; i < 8; i++)
                    {
                        double angle = Math.PI / 4 * i;
                        float x = 7 + (float)(Math.Cos(angle) * 5.2);
                        float y = 7 + (float)(Math.Sin(angle) * 5.2);

                        g.FillEllipse(brush, x - 1.6f, y - 1.6f, 3.2f, 3.2f);
                    }

                    g.FillEllipse(brush, 2.5f, 2.5f, 9, 9);
                    g.CompositingMode = CompositingMode.SourceCopy;

                    using (SolidBrush hole = new SolidBrush(Color.Transparent))
                        g.FillEllipse(hole, 5, 5, 4, 4);
                }

                return image;
            }

            #endregion

            #region Mouse

            protected override void OnMouseMove(MouseEventArgs e)
            {
                // The base call comes first, so MouseMove handlers still run while the plugin or
                // panel is closing, even though this method stops there.
                base.OnMouseMove(e);

                if (isPluginClosing || isPanelClosing)
                    return;

                // Only a real change of position counts, as move events can repeat at the same
                // point. The time is stored in UTC ticks, and a stand-alone panel shows its player
                // controls again on movement.
                if (e.Location != lastMousePosition)
                {
                    lastMousePosition = e.Location;
                    lastMouseMoveTime = DateTime.UtcNow.Ticks;

                    if (!showPlayerControls && isStandAlonePanel)
                    {
                        showPlayerControls = true;
                        Invalidate(playerControlsBounds);
                    }
                }

                // While the progress bar is being dragged, only the play position follows the
                // mouse; hover and scroll handling are skipped.
                if (progressBarJump)
                {
                    SetPlayerProgressFromPoint(e.Location);
                    return;
                }

                foreach (Element element in activeElements)
                {
                    // Each element scrolls its own multi-line panel, except lyrics, artist info
                    // and the track lists, which use their shared panels.
                    ScrollablePanel panel = element.TextMultiLinePanel;

                    if (element.Id == ElementType.Lyrics)
                        panel = lyricsPanel;
                    else if (element.Id == ElementType.ArtistInfo)
                        panel = artistInfoPanel;
                    else if (element.Id == ElementType.AlbumTracks || element.Id == ElementType.NowPlayingList)
                        panel = tracksPanel;

                    // A scrollbar drag maps mouse pixels onto text pixels. With a TextHeight of
                    // 1000 and a panel height of 200, moving 10 pixels scrolls by 50. The height
                    // check guards the division, and storing ScrollMousePos makes the next delta
                    // relative to this move.
                    if (panel != null && panel.ScrollbarJump && panel.Bounds.Height > 0)
                    {
                        int delta = e.Y - panel.ScrollMousePos.Y;

                        panel.ScrollMousePos = e.Location;
                        SetTextPanelOffset(element, panel, delta * Math.Max(panel.TextHeight, 1) / panel.Bounds.Height);
                    }

                    if (element.Id == ElementType.Icon)
                    {
                        bool highlighted = element.Bounds.Contains(e.Location);

                        // Icons are repainted only when their highlight flips.
                        if (highlighted != element.IsHighlighted)
                        {
                            element.IsHighlighted = highlighted;
                            Invalidate(element.Bounds);
                        }
                    }
                    else if (element.Id == ElementType.AlbumTracks || element.Id == ElementType.NowPlayingList)
                    {
                        // The row is the mouse's distance from the element top plus the scroll
                        // offset, divided by the line height. For example, (130 - 50 + 20) / 16
                        // gives row 6. Outside the element or on the slider the row is -1, as is
                        // any row past the end of playlistTracks.
                        int row = (element.Bounds.Contains(e.Location) && !tracksPanel.SliderBounds.Contains(e.Location) ?
                                    (e.Y - element.Location.Y + tracksPanel.SliderOffset) / Math.Max(GetFontHeight(element), 1) : -1);

                        if (row >= playlistTracks.Count)
                            row = -1;

                        if (row != element.TrackList.HighlightIndex)
                        {
                            element.TrackList.HighlightIndex = row;
                            Invalidate(element.Bounds);
                        }
                    }
                    else if (element.MouseOverOwner != ElementType.None)
                        Invalidate(element.Bounds);
                }
            }

            private bool IsButtonEnabled(FunctionId action)
            {
                // Previous and next depend on the now-playing list. The album commands need a host
                // version newer than 3.0, and every other action is enabled.
                switch (action)
                {
                    case FunctionId.PlayPreviousTrack:
                        return mbApiInterface.NowPlayingList_IsAnyPriorTracks();
                    case FunctionId.PlayNextTrack:
                        return mbApiInterface.NowPlayingList_IsAnyFollowingTracks();
                    case FunctionId.PlayPreviousAlbum:
                    case FunctionId.PlayNextAlbum:
                        return mbApiInterface.MusicBeeVersion > MusicBeeVersion.v3_0;
                    default:
                        return true;
                }
            }

            /// <summary>
            /// This overload acts only when the element has its own multi-line panel.
            /// </summary>
            private void SetTextPanelOffset(Element element, int delta)
            {
                if (element.TextMultiLinePanel != null)
                    SetTextPanelOffset(element, element.TextMultiLinePanel, delta);
            }

            private void SetTextPanelOffset(Element element, ScrollablePanel panel, int delta)
            {
                // The delta is added to the offset, then SetScrollbar recomputes the scrollbar for
                // the element before the element is repainted.
                panel.SliderOffset = panel.SliderOffset + delta;
                panel.SetScrollbar(element);
                Invalidate(element.Bounds);
            }

            private void SetLyricsOffset(int delta)
            {
                // The lyrics, artist info and track list helpers do nothing when no element of
                // that kind is active.
                Element element = GetActiveElement(ElementType.Lyrics);

                if (element != null)
                    SetTextPanelOffset(element, lyricsPanel, delta);
            }

            private void SetArtistInfoOffset(int delta)
            {
                Element element = GetActiveElement(ElementType.ArtistInfo);

                if (element != null)
                    SetTextPanelOffset(element, artistInfoPanel, delta);
            }

            private void SetTracksListOffset(int delta)
            {
                Element element = GetTrackListElement();

                if (element != null)
                    SetTextPanelOffset(element, tracksPanel, delta);
            }

            /// <summary>
            /// The progress bar with a few pixels above and below, so it is easy to hit; empty
            /// while the player bar that holds it is hidden.
            /// </summary>
            private Rectangle GetProgressBarClickBounds()
            {
                // Empty when there is no bar or no duration, and when the player bar has position
                // bounds but the controls are hidden.
                if (progressBarBounds.IsEmpty || durationMs <= 0)
                    return Rectangle.Empty;

                if (!playerBarPositionBounds.IsEmpty && !showPlayerControls)
                    return Rectangle.Empty;

                // Inflating by 4 pixels widens the hit area vertically only; a 10-pixel bar
                // becomes 18 pixels high.
                return Rectangle.Inflate(progressBarBounds, 0, 4);
            }

            private void SetPlayerProgressFromPoint(Point location)
            {
                // The knob's left edge travels the bar width minus the knob width, and
                // mouseDownOffset is where the knob was grabbed. For example, bar X 100, width 300
                // and knob 20 give a range of 280; mouse 240 with offset 10 gives 130 / 280, about
                // 0.464, which is 92857 ms of a 200000 ms track.
                int range = progressBarBounds.Width - progressButtonBounds.Width;

                if (range <= 0 || durationMs <= 0)
                    return;

                double played = (double)(location.X - progressBarBounds.X - mouseDownOffset) / range;

                if (played < 0)
                    played = 0;
                else if (played > 1)
                    played = 1;

                int position = (int)Math.Round(played * durationMs);

                // The position is sent to the host first, and then the local progress state is
                // updated to match.
                mbApiInterface.Player_SetPosition(position);
                SetProgressPosition(position, played);
            }

            /// <summary>
            /// The knob's left edge at the point, over the slider's 43 pixels, gives 0 to 1.
            /// </summary>
            private void SetVolumeFromPoint(Point location)
            {
                // For example, a slider at X 500, offset 3 and mouse 524 gives 22 / 43, about
                // 0.51. The result is clamped to 0 to 1 before it is sent.
                float volume = (location.X - volumeSliderBounds.X - mouseDownOffset + 1) / 43f;

                if (volume < 0)
                    volume = 0;
                else if (volume > 1)
                    volume = 1;

                mbApiInterface.Player_SetVolume(volume);
                Invalidate(playerControlsBounds);
            }

            /// <summary>
            /// The player's menu at the mouse: play/pause, stop, previous, next, shuffle, repeat,
            /// and leaving theatre mode.
            /// </summary>
            private void ShowPlayerMenu(Point location)
            {
                // Each item builds a one-action function and runs it through ExecuteClickFunction,
                // the same path as a click.
                ContextMenuStrip menu = new ContextMenuStrip();

                menu.Items.Add(mbApiInterface.MB_GetLocalisation("Main.menu.PlayPause", "Play/Pause"), null, (sender, e) => ExecuteClickFunction(NewFunction(FunctionId.PlayPause), 0));
                menu.Items.Add(mbApiInterface.MB_GetLocalisation("Main.menu.Stop", "Stop"), null, (sender, e) => ExecuteClickFunction(NewFunction(FunctionId.PlayStop), 0));
                menu.Items.Add(mbApiInterface.MB_GetLocalisation("Main.menu.Previous", "Previous"), null, (sender, e) => ExecuteClickFunction(NewFunction(FunctionId.PlayPreviousTrack), 0));
                menu.Items.Add(mbApiInterface.MB_GetLocalisation("Main.menu.Next", "Next"), null, (sender, e) => ExecuteClickFunction(NewFunction(FunctionId.PlayNextTrack), 0));
                menu.Items.Add(new ToolStripSeparator());

                ToolStripMenuItem shuffle = new ToolStripMenuItem(mbApiInterface.MB_GetLocalisation("Main.menu.Shuffle", "Shuffle"), null, (sender, e) => ExecuteClickFunction(NewFunction(FunctionId.ShuffleToggle), 0));
                ToolStripMenuItem repeat = new ToolStripMenuItem(mbApiInterface.MB_GetLocalisation("Main.menu.Repeat", "Repeat"), null, (sender, e) => ExecuteClickFunction(NewFunction(FunctionId.RepeatToggle), 0));

                // Shuffle is checked from the host's state, and repeat is checked only for
                // RepeatMode.All.
                shuffle.Checked = mbApiInterface.Player_GetShuffle();
                repeat.Checked = (mbApiInterface.Player_GetRepeat() == RepeatMode.All);
                menu.Items.Add(shuffle);
                menu.Items.Add(repeat);

                // The exit item appears only in theatre mode when the panel is not embedded.
                if (isTheatreModeActive && !isEmbeded)
                {
                    menu.Items.Add(new ToolStripSeparator());
                    menu.Items.Add(mbApiInterface.MB_GetLocalisation("TMP.msg.Exit", "Exit Theater Mode"), null, (sender, e) => ExecuteClickFunction(NewFunction(FunctionId.CloseWindow), 0));
                }

                // playerMenuOpen is set before the menu shows and cleared when it closes. Dispose
                // is deferred with BeginInvoke, so the menu is not disposed inside its own Closed
                // event.
                playerMenuOpen = true;
                menu.Closed += (sender, e) =>
                {
                    playerMenuOpen = false;
                    BeginInvoke((MethodInvoker)menu.Dispose);
                };
                menu.Show(this, location);
            }

            /// <summary>
            /// Wraps a single action id in a function definition, so menu items can reuse the
            /// click-function path.
            /// </summary>
            private static FunctionDefinition NewFunction(FunctionId id)
            {
                FunctionDefinition function = new FunctionDefinition();

                function.Actions = new FunctionAction[] { new FunctionAction { Id = id } };

                return function;
            }

            #endregion
        }
    }
}
