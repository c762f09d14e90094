/*
 * Builds and caches the bitmaps that a theatre-style display control paints from.
 * LoadDefaultSettings reads a layout, copies its visualiser and sound-graph settings into default
 * fields, gathers .jpg files for rotation, and clones the default elements into the working array
 * before running layout. SetBackgroundImage redraws one control-sized GDI buffer. It layers a
 * background picture or fill colour, then the active elements in list order: album covers, artist
 * and gallery pictures, icons and blocks. SetProgressBarImages and SetPlayerPanelElements
 * pre-render the progress, transport and volume graphics in the player bar element's colours,
 * using RemapColors to recolour a shared settings icon in place. The buffer is redrawn under
 * backgroundImageLock, with activeElementsLock and the per-picture locks taken inside it, so code
 * that touches those images must use the same locks.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Text;
using System.Windows.Forms;
using System.IO;
using System.IO.Compression;

namespace ObvaTo
{
    public partial class Plugin
    {
	#region Private Classes

        internal sealed partial class TheatrePanel : Control
        {
            /// <summary>
            /// Makes settingsFilename, backgroundFilename and rotationFolder the active ones and
            /// rebuilds the working state from them. GetElements runs first, and the default*
            /// fields are copied afterwards, so they hold whatever values the visualiser and
            /// sound-graph fields have once that call returns. Moving those copies above the
            /// GetElements call would snapshot the previous layout's settings instead. The method
            /// finishes by laying out fresh clones of the defaults.
            /// </summary>
            private void LoadDefaultSettings(Rectangle bounds, String settingsFilename,
                String backgroundFilename, string rotationFolder)
            {
                // Load settings
                ActiveSettingsFilename = settingsFilename;
                ActiveBackgroundFilename = backgroundFilename;
                ActiveRotationFolder = rotationFolder;
                // The returned array is kept as the defaults; the working elements array is never
                // this array, only clones of its entries made further down.
                defaultElements = GetElements(settingsFilename, true);
                defaultBackgroundImageFilename = ActiveBackgroundFilename;
                // These snapshots are plain field copies taken at this point, so later changes to
                // showSpectrumVisualiser or the sound-graph colours leave the defaults as they are
                // here.
                defaultShowSpectrumVisualiser = showSpectrumVisualiser;
                defaultShowSoundGraph = showSoundGraph;
                defaultSoundGraphFg = soundGraphFg;
                defaultSoundGraphFg2 = soundGraphFg2;
                defaultSoundGraphBg = soundGraphBg;
                defaultSoundGraphBg2 = soundGraphBg2;
                defaultSoundGraphBdr = soundGraphBdr;
                // Any exception while checking or listing the rotation folder is caught and
                // ignored. The lists may then be empty or hold only the names read before the
                // failure, and the rest of the method still runs.
                try
                {
                    // Both lists are recreated on every call, so anything left in
                    // rotationRemainingList from an earlier folder is dropped. Only rotationList
                    // is filled here; rotationRemainingList starts empty.
                    rotationRemainingList = new List<string>();
                    rotationList = new List<string>();
                    // A missing or nonexistent folder leaves rotationList empty rather than
                    // raising an error.
                    if (Directory.Exists(ActiveRotationFolder))
                    {
                        foreach (String fileName in Directory.GetFiles(ActiveRotationFolder, "*.jpg"))
                        {
                            rotationList.Add(fileName);
                        }
                    }
                }
                catch
                {
                }

                // Each working element is a Clone of its default rather than the same reference.
                // Layout and later edits therefore work on the working copies and leave the
                // objects in defaultElements as they are. The loop runs backwards, but each slot
                // is filled independently, so the order has no effect.
                elements = new Element[defaultElements.Length];
                for (int elementCtr = elements.Length - 1; elementCtr >= 0; elementCtr--)
                {
                    elements[elementCtr] = defaultElements[elementCtr].Clone();
                }
                // Layout runs on the fresh clones before defaultFftBucketCount is read, so that
                // value reflects scaledFftData as it stands after layout.
                PerformElementLayout(true);
                // The count is zero whenever the spectrum visualiser is off; otherwise it is the
                // current length of scaledFftData.
                defaultFftBucketCount = showSpectrumVisualiser ? scaledFftData.Length : 0;
            }

            /// <summary>
            /// Repaints the whole background buffer. The buffer holds a base layer, which is a fill
            /// colour or the scaled background file, and then every visible active element that is
            /// not drawn as an overlay. greyBackgroundPicture is passed down only to the artist and
            /// gallery pictures, which are greyed before drawing.
            /// </summary>
            private void SetBackgroundImage(bool greyBackgroundPicture = false)
            {
                // The entire redraw, including replacing the buffer, happens under
                // backgroundImageLock. Code that takes the same lock never sees a disposed or
                // half-drawn buffer.
                lock (backgroundImageLock)
                {
                    // Check for screen resolution change
                    if (Size != background.Size)
                    {
                        // When the control's size no longer matches the buffer, the old GdiBuffer
                        // is disposed and a new one is made for the control, so everything below
                        // draws at the current size.
                        background.Dispose();
                        background = new GdiBuffer(this);
                    }

                    // Draw background image
                    try
                    {
                        using (var graphics = background.CreateGraphics())
                        {
                            // Either picture element may be absent, in which case
                            // GetActiveElement's null result makes its half of the test below
                            // false.
                            Element artistPictureElement = GetActiveElement(ElementType.ArtistPicture);
                            Element galleryPictureElement = GetActiveElement(ElementType.PictureGallery);
                            // A cached artist or gallery picture whose element is at least Height
                            // - 2 pixels tall is treated as covering the screen. In that case the
                            // background file is not loaded; only the colour fill is drawn.
                            // Example: with Height 1080, an element 1078 tall takes this branch
                            // and one 1077 tall does not.
                            if ((artistPictureCacheUrl != null && artistPictureElement != null && artistPictureElement.Size.Height >= Height - 2) ||
                                (galleryPictureCacheUrl != null && galleryPictureElement != null && galleryPictureElement.Size.Height >= Height - 2))
                            {
                                // Block out covered areas temporarily will speed up processing and prevent flickering
                                graphics.Clear(backgroundColor.IsEmpty ? BackColor : backgroundColor);
                            }
                            else if (String.IsNullOrEmpty(ActiveBackgroundFilename) || !File.Exists(ActiveBackgroundFilename))
                            {
                                // An empty name or a file that no longer exists is reset to null,
                                // and the buffer gets the plain colour. An empty backgroundColor
                                // falls back to the control's BackColor.
                                ActiveBackgroundFilename = null;
                                graphics.Clear(backgroundColor.IsEmpty ? BackColor : backgroundColor);
                            }
                            else
                            {
                                using (var bitmap = new Bitmap(ActiveBackgroundFilename))
                                {
                                    // A temporary Element carries the fill colour, aspect style
                                    // and full control size. This lets DrawScaledImage fit the
                                    // background file to the whole control with the same rules it
                                    // applies to ordinary elements.
                                    Element backgroundElement = new Element();
                                    backgroundElement.FillColor = backgroundFillColor;
                                    backgroundElement.AspectRatio = backgroundAspectRatio;
                                    backgroundElement.Size = Size;
                                    // The buffer is cleared with backgroundFillColor, not
                                    // backgroundColor, before scaling. Any area the scaled image
                                    // does not reach shows the fill colour.
                                    graphics.Clear(backgroundFillColor.IsEmpty ? BackColor : backgroundFillColor);
                                    DrawScaledImage(graphics, bitmap, new Point(0, 0), backgroundElement, Size);
                                }
                            }
                            // Elements are painted in list order, so later entries in
                            // activeElements draw over earlier ones.
                            lock (activeElementsLock)
                            {
                                foreach (Element element in activeElements)
                                {
                                    // Each element has its own try block, so an exception while
                                    // drawing one element skips only that element and the loop
                                    // moves on.
                                    try
                                    {
                                        // IsVisible(element, true) decides which elements are
                                        // drawn at all.
                                        if (!IsVisible(element, true))
                                        {
                                            continue;
                                        }

                                        // These quality settings are reset for every element
                                        // because several branches below change
                                        // CompositingQuality, PixelOffsetMode or SmoothingMode.
                                        // Without the reset, one element's settings would carry
                                        // over to the next.
                                        graphics.CompositingQuality = CompositingQuality.AssumeLinear;
                                        graphics.InterpolationMode = InterpolationMode.HighQualityBicubic;
                                        graphics.PixelOffsetMode = PixelOffsetMode.None;
                                        graphics.SmoothingMode = SmoothingMode.AntiAlias;

                                        // Point is a struct, so elementLocation is a copy; the
                                        // offsets added below never move element.Location itself.
                                        Point elementLocation = element.Location;

                                        // The background album cover draws the pre-blurred image,
                                        // not the element's own bounds, and only while albumCover
                                        // is set. It then optionally darkens the whole buffer.
                                        if (element.Id == ElementType.BackgroundAlbumCover)
                                        {
                                            lock (albumCoverImageLock)
                                            {
                                                if (albumCover != null)
                                                {
                                                    DrawBlurredImage(graphics, blurredAlbumCover);

                                                    // A Gamma strictly between 0 and 1 lays black over
                                                    // the area at alpha round((1 - Gamma) * 255).
                                                    // Example: Gamma 0.6 gives alpha round(102.0) = 102,
                                                    // and Gamma 0.2 gives 204. A Gamma of 0, or of 1 and
                                                    // above, draws no overlay.
                                                    if (element.Gamma > 0 && element.Gamma < 1)
                                                    {
                                                        graphics.CompositingQuality = CompositingQuality.GammaCorrected;
                                                        using (SolidBrush darkeningBrush = new SolidBrush(Color.FromArgb((int)Math.Round((1 - element.Gamma) * 0xff), System.Drawing.Color.Black)))
                                                        {
                                                            // The rectangle starts at -1,-1 and is two pixels
                                                            // wider and taller than the control. The overlay
                                                            // therefore overshoots every edge, and anti-aliasing
                                                            // leaves no edge pixel only partly darkened.
                                                            graphics.FillRectangle(darkeningBrush, new Rectangle(-1, -1, Width + 2, Height + 2));
                                                        }
                                                    }
                                                }
                                            }
                                            continue;
                                        }
                                        else if ((element.Id == ElementType.AlbumCover) ||
                                            (element.Id >= ElementType.AlbumCoverCollageMin && element.Id <= ElementType.AlbumCoverCollageMax) ||
                                            (element.Id >= ElementType.AlbumPictureMin && element.Id <= ElementType.AlbumPictureMax))
                                        {
                                            // coverBounds is the element size less one pixel each
                                            // way. The drawing below is shifted by +2, and the
                                            // border lines sit on those shifted edges.
                                            graphics.PixelOffsetMode = PixelOffsetMode.Half;
                                            Size coverBounds = new Size(element.Size.Width - 1, element.Size.Height - 1);
                                            Size albumCoverSize;
                                            Bitmap albumCoverImage;
                                            Size coverSize;

                                            // The main cover uses the albumCoverSize field and
                                            // albumCover. Collage and album-picture elements take
                                            // their image and size from albumCoverList instead.
                                            if (element.Id == ElementType.AlbumCover)
                                            {
                                                albumCoverSize = this.albumCoverSize;
                                                albumCoverImage = albumCover;
                                            }
                                            else
                                            {
                                                albumCoverSize = Size.Empty;
                                                albumCoverImage = null;
                                                // The list is searched from the end and stops at the
                                                // first match, so if several entries share an
                                                // ElementId the last one wins. A matching entry with
                                                // a null Image leaves albumCoverSize as Size.Empty
                                                // and albumCoverImage null.
                                                for (int ctr = albumCoverList.Count - 1; ctr >= 0; ctr--)
                                                {
                                                    if (albumCoverList[ctr].ElementId == element.Id)
                                                    {
                                                        albumCoverImage = albumCoverList[ctr].Image;
                                                        if (albumCoverImage == null)
                                                        {
                                                            break;
                                                        }
                                                        albumCoverSize = albumCoverImage.Size;
                                                        break;
                                                    }
                                                }
                                            }

                                            // In embedded mode a cover with no known size is
                                            // treated as a square of the shorter side of
                                            // coverBounds. Example: coverBounds 199x149 gives an
                                            // assumed cover of 149x149.
                                            if (isEmbeded)
                                            {
                                                if (albumCoverSize == Size.Empty)
                                                {
                                                    if (coverBounds.Width <= coverBounds.Height)
                                                    {
                                                        albumCoverSize = new Size(coverBounds.Width, coverBounds.Width);
                                                    }
                                                    else
                                                    {
                                                        albumCoverSize = new Size(coverBounds.Height, coverBounds.Height);
                                                    }
                                                }

                                                // The bounds are clamped to MinSize and, only when
                                                // MaxSize is positive, to MaxSize. Width and height
                                                // are clamped separately. Example: width 300 with
                                                // MaxSize 250 becomes 250, while MaxSize 0 leaves it
                                                // at 300.
                                                Size bounds = coverBounds;
                                                if (coverBounds.Width < element.MinSize)
                                                {
                                                    bounds.Width = element.MinSize;
                                                }
                                                else if (coverBounds.Width > element.MaxSize && element.MaxSize > 0)
                                                {
                                                    bounds.Width = element.MaxSize;
                                                }
                                                if (coverBounds.Height < element.MinSize)
                                                {
                                                    bounds.Height = element.MinSize;
                                                }
                                                else if (coverBounds.Height > element.MaxSize && element.MaxSize > 0)
                                                {
                                                    bounds.Height = element.MaxSize;
                                                }

                                                // The zoom styles scale the cover by the shorter
                                                // side of the clamped bounds and centre the result
                                                // within the unclamped coverBounds. The other styles
                                                // stretch the cover to the clamped bounds with no
                                                // centring.
                                                switch (element.AspectRatio)
                                                {
                                                    case AspectStyle.ZoomFill:
                                                    case AspectStyle.ZoomKeep:
                                                        {
                                                            double ratio;
                                                            // The ratio comes from width when the bounds are
                                                            // narrower than tall, and from height otherwise.
                                                            // Example: bounds 300x200 with a 600x600 cover uses
                                                            // height, so ratio 200/600 gives a 200x200 cover. It
                                                            // is centred with X += (300 - 200) / 2 = 50 and Y +=
                                                            // 0.
                                                            if (bounds.Width < bounds.Height)
                                                            {
                                                                ratio = (double)bounds.Width / albumCoverSize.Width;
                                                            }
                                                            else
                                                            {
                                                                ratio = (double)bounds.Height / albumCoverSize.Height;
                                                            }
                                                            // If albumCoverSize were zero in the chosen
                                                            // dimension the ratio would be infinite or NaN.
                                                            // Embedded mode only replaces Size.Empty, so a cover
                                                            // with one zero side reaches this line unchanged.
                                                            coverSize = new Size((int)Math.Round(albumCoverSize.Width * ratio), (int)Math.Round(albumCoverSize.Height * ratio));
                                                            elementLocation.X += (coverBounds.Width - coverSize.Width) / 2;
                                                            elementLocation.Y += (coverBounds.Height - coverSize.Height) / 2;
                                                        }
                                                        break;

                                                    default:
                                                        coverSize = new Size(bounds.Width, bounds.Height);
                                                        break;
                                                }
                                            }
                                            else if (albumCoverSize == Size.Empty)
                                            {
                                                // Outside embedded mode, a cover of unknown size
                                                // simply fills coverBounds.
                                                coverSize = coverBounds;
                                            }
                                            else if (albumCoverSize.Width > albumCoverSize.Height)
                                            {
                                                // A landscape cover keeps the full width, and its
                                                // height is scaled by integer division, then pushed
                                                // to the bottom of the element. Example: coverBounds
                                                // 300x300 with a 640x480 cover gives height
                                                // 300*480/640 = 225 and a Y shift of 75.
                                                coverSize = new Size(coverBounds.Width, coverBounds.Height * albumCoverSize.Height / albumCoverSize.Width);
                                                elementLocation.Y += coverBounds.Height - coverSize.Height; // align to bottom
                                            }
                                            else
                                            {
                                                // A portrait or square cover fills coverBounds
                                                // exactly in a stand-alone panel. Otherwise it keeps
                                                // the full height and its width is scaled, with no
                                                // horizontal shift. Example: coverBounds 300x300
                                                // with a 480x640 cover gives width 225.
                                                if (isStandAlonePanel)
                                                {
                                                    coverSize = new Size(coverBounds.Width, coverBounds.Height);
                                                }
                                                else
                                                {
                                                    coverSize = new Size(coverBounds.Width * albumCoverSize.Width / albumCoverSize.Height, coverBounds.Height);
                                                }
                                            }

                                            try
                                            {
                                                // The image is drawn while holding
                                                // albumCoverImageLock, the same lock the
                                                // background-cover branch holds when reading
                                                // albumCover. Any failure in DrawImage is caught
                                                // here, so the darkening and border below still run.
                                                lock (albumCoverImageLock)
                                                {
                                                    if (albumCoverImage != null)
                                                    {
                                                        // The +2 offset on both axes places the picture
                                                        // inside the 3-pixel border lines drawn at the same
                                                        // offsets below.
                                                        graphics.DrawImage(albumCoverImage, new Rectangle(elementLocation.X + 2, elementLocation.Y + 2, coverSize.Width, coverSize.Height));
                                                    }
                                                }
                                            }
                                            catch (Exception ex)
                                            {
                                                // silently fail
                                            }

                                            // Gamma correction is switched on for the darkening
                                            // and the border on this cover; the next element
                                            // resets it.
                                            graphics.CompositingQuality = CompositingQuality.GammaCorrected;
                                            if (element.Gamma > 0 && element.Gamma < 1)
                                            {
                                                // This uses the same alpha rule as the background
                                                // cover, but the darkening is limited to the drawn
                                                // cover rectangle rather than the whole buffer.
                                                using (SolidBrush darkeningBrush = new SolidBrush(Color.FromArgb((int)Math.Round((1 - element.Gamma) * 0xff), System.Drawing.Color.Black)))
                                                {
                                                    graphics.FillRectangle(darkeningBrush, new Rectangle(elementLocation.X + 2, elementLocation.Y + 2, coverSize.Width, coverSize.Height));
                                                }
                                            }

                                            // This is a Color equality test, so only the named
                                            // Transparent value skips the border. An unnamed
                                            // colour with zero alpha still draws, invisibly.
                                            if (element.BorderColor != Color.Transparent)
                                            {
                                                // Four separate 3-pixel lines are drawn, one per
                                                // side of the shifted cover rectangle, each starting
                                                // or ending a pixel short of the corner point. The
                                                // round caps extend past each end and so round off
                                                // the corners where the sides meet.
                                                using (Pen borderPen = new Pen(element.BorderColor, 3))
                                                {
                                                    borderPen.EndCap = System.Drawing.Drawing2D.LineCap.Round;
                                                    borderPen.StartCap = System.Drawing.Drawing2D.LineCap.Round;
                                                    graphics.DrawLine(borderPen, elementLocation.X + 3, elementLocation.Y + 2, elementLocation.X + coverSize.Width, elementLocation.Y + 2);
                                                    graphics.DrawLine(borderPen, elementLocation.X + 2, elementLocation.Y + 3, elementLocation.X + 2, elementLocation.Y + coverSize.Height + 1);
                                                    graphics.DrawLine(borderPen, elementLocation.X + coverSize.Width + 1, elementLocation.Y + 3, elementLocation.X + coverSize.Width + 1, elementLocation.Y + coverSize.Height + 1);
                                                    graphics.DrawLine(borderPen, elementLocation.X + 3, elementLocation.Y + coverSize.Height + 2, elementLocation.X + coverSize.Width, elementLocation.Y + coverSize.Height + 2);
                                                }
                                            }
                                        }
                                        else if (element.Id == ElementType.ArtistPicture)
                                        {
                                            // The artist picture is reloaded from its cache file
                                            // on every redraw, under artistPictureImageLock, and
                                            // the Bitmap is disposed straight after drawing. Only
                                            // the horizontal part of autoHidePictureAdjustment is
                                            // applied.
                                            lock (artistPictureImageLock)
                                            {
                                                if (!String.IsNullOrEmpty(artistPictureCacheUrl))
                                                {
                                                    elementLocation.X += autoHidePictureAdjustment.X;
                                                    using (var bitmap = new Bitmap(artistPictureCacheUrl))
                                                    {
                                                        if (greyBackgroundPicture)
                                                        {
                                                            // The greying works on the freshly loaded copy, so
                                                            // the cache file itself is not altered.
                                                            GreyOutImage(bitmap);
                                                        }
                                                        DrawScaledImage(graphics, bitmap, elementLocation, element);
                                                    }
                                                }
                                            }
                                        }
                                        else if (element.Id == ElementType.PictureGallery)
                                        {
                                            // The gallery picture follows the same steps as the
                                            // artist picture, under its own
                                            // galleryPictureImageLock and with its own cache path.
                                            lock (galleryPictureImageLock)
                                            {
                                                if (!String.IsNullOrEmpty(galleryPictureCacheUrl))
                                                {
                                                    elementLocation.X += autoHidePictureAdjustment.X;
                                                    using (var bitmap = new Bitmap(galleryPictureCacheUrl))
                                                    {
                                                        if (greyBackgroundPicture)
                                                        {
                                                            GreyOutImage(bitmap);
                                                        }
                                                        DrawScaledImage(graphics, bitmap, elementLocation, element);
                                                    }
                                                }
                                            }
                                        }
                                        else if (element.Id == ElementType.Icon)
                                        {
                                            // Icons get the same horizontal auto-hide shift as the
                                            // pictures. Their compositing follows the element's
                                            // GammaCorrected flag rather than the AssumeLinear
                                            // default set above.
                                            elementLocation.X += autoHidePictureAdjustment.X;
                                            Rectangle bounds = element.Bounds;
                                            bounds.X += autoHidePictureAdjustment.X;
                                            graphics.CompositingQuality = element.GammaCorrected ? CompositingQuality.GammaCorrected : CompositingQuality.HighSpeed;
                                            if (element.IconDefault != null)
                                            {
                                                // A prepared IconDefault is drawn at the location
                                                // without a target rectangle. Otherwise the unscaled
                                                // icon is copied to a new Bitmap and stretched to
                                                // element.Size.
                                                graphics.DrawImage(element.IconDefault, elementLocation);
                                            }
                                            else if (element.IconDefaultUnscaled != null)
                                            {
                                                // can't use DrawImageUnscale here because the location may be negative
                                                using (Bitmap bitmap = new Bitmap(element.IconDefaultUnscaled))
                                                {
                                                    graphics.InterpolationMode = InterpolationMode.HighQualityBicubic;
                                                    graphics.DrawImage(
                                                        bitmap,
                                                        new Rectangle(elementLocation, element.Size));
                                                }
                                            }
                                        }
                                        else if (element.Id == ElementType.Block || element.Id == ElementType.Line)
                                        {
                                            if (element.MouseOverOwner != ElementType.None)
                                            {
                                                continue;   // drawn separately as overlay
                                            }
                                            // Anti-aliasing and the pixel offset are turned off so
                                            // the fill lands exactly on element.Bounds with hard
                                            // edges. These bounds are not shifted by
                                            // autoHidePictureAdjustment, unlike icons and
                                            // pictures.
                                            graphics.CompositingQuality = element.GammaCorrected ? CompositingQuality.GammaCorrected : CompositingQuality.HighSpeed;
                                            graphics.SmoothingMode = SmoothingMode.None;
                                            graphics.PixelOffsetMode = PixelOffsetMode.None;
                                            using (SolidBrush blockBrush = new SolidBrush(element.BackColor))
                                            {
                                                graphics.FillRectangle(blockBrush, element.Bounds);
                                            }
                                        }
                                        else if (element.Id == ElementType.AutoHideBlock)
                                        {
                                            // Auto-hide blocks are filled the same way as plain
                                            // blocks, but they are drawn even when MouseOverOwner
                                            // is set.
                                            graphics.CompositingQuality = element.GammaCorrected ? CompositingQuality.GammaCorrected : CompositingQuality.HighSpeed;
                                            graphics.SmoothingMode = SmoothingMode.None;
                                            graphics.PixelOffsetMode = PixelOffsetMode.None;
                                            using (SolidBrush blockBrush = new SolidBrush(element.BackColor))
                                            {
                                                graphics.FillRectangle(blockBrush, element.Bounds);
                                            }
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        // silently fail
                                    }
                                }
                            }

                            // stand alone panel border
                            if (isStandAlonePanel && !borderColor.IsEmpty && !IsFullScreenMode)
                            {
                                // The frame is drawn only for a stand-alone panel that has a
                                // borderColor and is not in full-screen mode. DrawRectangle covers
                                // one pixel past its width and height, so Width - 1 and Height - 1
                                // put the frame on the outermost pixel ring of the buffer.
                                using (Pen pen = new Pen(borderColor))
                                {
                                    graphics.DrawRectangle(pen, 0, 0, Width - 1, Height - 1);
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // silently fail
                    }
                }
            }

            /// <summary>
            /// Builds the progress-bar graphics in one of two ways. The player bar element's
            /// ProgressBar extra, or the lack of a ProgressBarButton element, selects the built-in
            /// thin slider and 12x12 round knob; with neither, the knob size is emptied. Otherwise
            /// the knob takes its size, shape and colour from the ProgressBarButton element.
            /// </summary>
            private void SetProgressBarImages()
            {
                Element progressButtonElement = GetActiveElement(ElementType.ProgressBarButton);
                Element playerBarElement = GetPlayerBarElement();
                if (progressButtonElement == null || playerBarElement.Extras == ElementExtras.ProgressBar)
                {
                    if (playerBarElement.Extras == ElementExtras.ProgressBar)
                    {
                        // The slider bitmap is rebuilt only when none exists or progressBarBounds
                        // has changed size; otherwise the cached one is kept.
                        if (progressSlider == null || progressSlider.Size != progressBarBounds.Size)
                        {
                            if (progressSlider == null)
                            {
                                // On first creation the regular 9-point Arial font is fetched
                                // from, or added to, cachedFonts under the key "ArialRegular9.0".
                                // Its line height is measured once into cachedFontHeights under
                                // the same key, and the cached instance is reused after that.
                                if (!cachedFonts.TryGetValue("ArialRegular9.0", out progressSliderFont))
                                {
                                    progressSliderFont = new Font("Arial", 9, FontStyle.Regular, GraphicsUnit.Point);
                                    cachedFonts.Add("ArialRegular9.0", progressSliderFont);
                                }
                                if (!cachedFontHeights.ContainsKey("ArialRegular9.0"))
                                {
                                    cachedFontHeights.Add("ArialRegular9.0", TextRenderer.MeasureText(" ", progressSliderFont).Height);
                                }
                            }
                            else
                            {
                                // The previous slider is disposed before its replacement is
                                // assigned.
                                progressSlider.Dispose();
                            }
                            // The bitmap is as tall as progressBarBounds, but only rows 0 to 2 are
                            // painted. They form a solid centre line in ForeColor, with alpha 120
                            // above it and alpha 20 below it; the remaining rows stay transparent.
                            progressSlider = new Bitmap(progressBarBounds.Width, progressBarBounds.Height,
                                System.Drawing.Imaging.PixelFormat.Format32bppPArgb);
                            using (var graphics = Graphics.FromImage(progressSlider))
                            {
                                graphics.PixelOffsetMode = PixelOffsetMode.None;
                                using (Pen pen = new Pen(Color.FromArgb(120, playerBarElement.ForeColor)))
                                {
                                    graphics.DrawLine(pen, 0, 0, progressBarBounds.Width, 0);
                                }
                                using (Pen pen = new Pen(playerBarElement.ForeColor))
                                {
                                    graphics.DrawLine(pen, 0, 1, progressBarBounds.Width, 1);
                                }
                                using (Pen pen = new Pen(Color.FromArgb(20, playerBarElement.ForeColor)))
                                {
                                    graphics.DrawLine(pen, 0, 2, progressBarBounds.Width, 2);
                                }
                            }
                        }

                        // In the built-in mode the knob is always 12x12 and is redrawn on every
                        // call as an anti-aliased circle in the player bar's ForeColor.
                        progressButtonBounds.Size = new Size(12, 12);
                        progressButtonImage = new Bitmap(12, 12, System.Drawing.Imaging.PixelFormat.Format32bppPArgb);
                        using (var graphics = Graphics.FromImage(progressButtonImage))
                        {
                            using (var brush = new SolidBrush(playerBarElement.ForeColor))
                            {
                                graphics.SmoothingMode = SmoothingMode.AntiAlias;
                                graphics.PixelOffsetMode = PixelOffsetMode.HighQuality;
                                graphics.FillEllipse(brush, new Rectangle(0, 0, 12, 12));
                            }
                        }
                    }
                    else
                    {
                        // With neither a button element nor the built-in progress bar, an empty
                        // knob size means no knob area.
                        progressButtonBounds.Size = Size.Empty;
                    }
                }
                else
                {
                    // The knob's size comes from its element. When it is shorter than the progress
                    // bar, the knob's bounds are stretched to the bar's height and moved to the
                    // bar's Y, and offset centres the drawn shape within them. Example: a bar 20
                    // high and a knob 12 high give offset 4 and bounds 20 high.
                    Size buttonSize = progressButtonElement.Size;
                    progressButtonBounds.Size = buttonSize;
                    Element progressBarElement = GetActiveElement(ElementType.ProgressBar);
                    int offset = 0;
                    if ((progressButtonBounds.Height < progressBarElement.Size.Height))
                    {
                        offset = (progressBarElement.Size.Height - progressButtonBounds.Height) / 2;
                        progressButtonBounds.Y = progressBarElement.Location.Y;
                        progressButtonBounds.Height = progressBarElement.Size.Height;
                    }
                    // The image is rebuilt only when none exists or its size differs from the
                    // button element's size. The old bitmap is disposed first.
                    if (progressButtonImage == null || progressButtonElement.Size != progressButtonImage.Size)
                    {
                        if (progressButtonImage != null)
                        {
                            progressButtonImage.Dispose();
                        }

                        // The bitmap takes the possibly stretched progressButtonBounds size, so it
                        // can be taller than the shape drawn into it.
                        progressButtonImage = new Bitmap(progressButtonBounds.Width, progressButtonBounds.Height,
                            System.Drawing.Imaging.PixelFormat.Format32bppPArgb);
                        using (var graphics = Graphics.FromImage(progressButtonImage))
                        {
                            using (var brush = new SolidBrush(progressButtonElement.ForeColor))
                            {
                                switch (progressButtonElement.Style)
                                {
                                    case ElementStyle.Diamond:
                                    {
                                        // The diamond is a square with sides two thirds of the
                                        // button width, rotated 45 degrees. Its diagonal is
                                        // therefore about 0.94 of the width: a 12-wide button
                                        // gives an 8-pixel square with an 11.3-pixel diagonal.
                                        float width = (float)buttonSize.Width * 2 / 3;   // keep 3:4 ratio
                                        // draw the diamond larger to smooth out the border then resize down
                                        using (var bmp = new Bitmap(buttonSize.Width, buttonSize.Width, graphics))
                                        {
                                            using (var innerGraphics = Graphics.FromImage(bmp))
                                            {
                                                innerGraphics.SmoothingMode = SmoothingMode.AntiAlias;
                                                innerGraphics.PixelOffsetMode = PixelOffsetMode.HighQuality;
                                                // The origin moves to (w/2, 0.5 - w/4) before the
                                                // 45-degree rotation, which centres the rotated
                                                // square in a w-by-w bitmap. Example: with w = 12
                                                // the square at (2,2) of side 8 ends up with corners
                                                // near (6,0.3), (11.7,6), (6,11.6) and (0.3,6).
                                                innerGraphics.TranslateTransform((float)buttonSize.Width / 2, 0.5f - (float)buttonSize.Width / 4);   // this rotates around the top middle
                                                innerGraphics.RotateTransform(45);
                                                innerGraphics.FillRectangle(brush, new RectangleF((buttonSize.Width - width) / 2, (buttonSize.Width - width) / 2, width, width));
                                            }
                                            // The square temporary bitmap is copied at (0,
                                            // offset), so the diamond is centred vertically when
                                            // the bounds were stretched to the bar height.
                                            graphics.DrawImageUnscaled(bmp, new Point(0, offset));
                                        }
                                        break;
                                    }
                                    default:
                                        graphics.SmoothingMode = SmoothingMode.AntiAlias;
                                        graphics.PixelOffsetMode = PixelOffsetMode.HighQuality;
                                        // Any style other than Diamond fills an ellipse of the
                                        // button's own size, moved down by the same centring
                                        // offset.
                                        graphics.FillEllipse(brush, new Rectangle(0, offset, buttonSize.Width, buttonSize.Height));
                                        break;
                                }
                            }
                        }
                    }
                }
            }

            /// <summary>
            /// Renders each transport button in three states, all from the player bar element's
            /// colours. Index 0 uses ForeColor, index 1 uses ForeColor2 and index 2 uses a dimmed
            /// ForeColor. It also renders the speaker, mute, volume knob and volume bar images. The
            /// four image arrays are replaced on every call.
            /// </summary>
            private void SetPlayerPanelElements()
            {
                Element playerBarElement = GetPlayerBarElement();
                prevTrackImage = new Bitmap[3];
                playImage = new Bitmap[3];
                pauseImage = new Bitmap[3];
                nextTrackImage = new Bitmap[3];
                playerMenuButtonImage = new Bitmap[3];

                // The muted colour halves each RGB channel by integer division and is fully
                // opaque. Example: ForeColor (200,150,101) gives (100,75,50).
                Color mutedColor = Color.FromArgb(playerBarElement.ForeColor.R / 2,
                    playerBarElement.ForeColor.G / 2, playerBarElement.ForeColor.B / 2);
                using (var brush = new SolidBrush(playerBarElement.ForeColor))
                using (var pen = new Pen(brush))
                using (var brush2 = new SolidBrush(playerBarElement.ForeColor2))
                using (var mutedBrush = new SolidBrush(mutedColor))
                {
                    for (int ctr = 0; ctr <= 2; ctr++)
                    {
                        SolidBrush stateBrush;
                        // The loop index picks the state brush: 0 is normal, 1 is ForeColor2 and 2
                        // is muted.
                        switch (ctr)
                        {
                            case 1:
                                stateBrush = brush2;
                                break;
                            case 2:
                                stateBrush = mutedBrush;
                                break;
                            default:
                                stateBrush = brush;
                                break;
                        };

                        // prev track
                        prevTrackImage[ctr] = new Bitmap(20, 22, System.Drawing.Imaging.PixelFormat.Format32bppPArgb);
                        using (var graphics = Graphics.FromImage(prevTrackImage[ctr]))
                        {
                            // Two DrawArrow calls and a 2x10 bar at x=4 form the previous-track
                            // glyph. The arrows' bounds start at x=-3, which shifts them left
                            // within the 20x22 bitmap.
                            Rectangle bounds = new Rectangle(-3, 0, 20, 22);
                            DrawArrow(graphics, bounds, 5, 0, false, stateBrush);
                            DrawArrow(graphics, bounds, 5, 5, false, stateBrush);
                            graphics.FillRectangle(stateBrush, new Rectangle(4, 6, 2, 10));
                        }

                        // play/pause
                        if (ctr == 2)
                        {
                            // The muted state has no separate play or pause image. Slot 2 holds
                            // the same Bitmap objects as slot 0, so disposing one slot disposes
                            // the other.
                            playImage[2] = playImage[0];
                            pauseImage[2] = pauseImage[0];
                        }
                        else
                        {
                            playImage[ctr] = new Bitmap(20, 22, System.Drawing.Imaging.PixelFormat.Format32bppPArgb);
                            using (var graphics = Graphics.FromImage(playImage[ctr]))
                            {
                                DrawArrow(graphics, new Rectangle(-2, 0, 20, 22), 8, 0, true, stateBrush);
                            }

                            pauseImage[ctr] = new Bitmap(20, 22, System.Drawing.Imaging.PixelFormat.Format32bppPArgb);
                            using (var graphics = Graphics.FromImage(pauseImage[ctr]))
                            {
                                graphics.PixelOffsetMode = PixelOffsetMode.None;
                                graphics.SmoothingMode = SmoothingMode.None;
                                // Pause is two 4x10 bars at x=6 and x=11, which leaves a one-pixel
                                // gap. Smoothing is off so the bar edges stay sharp.
                                var bounds = new Rectangle(6, 6, 4, 10);
                                graphics.FillRectangle(stateBrush, bounds);
                                bounds.X += 5;
                                graphics.FillRectangle(stateBrush, bounds);
                            }
                        }

                        // next track
                        nextTrackImage[ctr] = new Bitmap(20, 22, System.Drawing.Imaging.PixelFormat.Format32bppPArgb);
                        using (var graphics = Graphics.FromImage(nextTrackImage[ctr]))
                        {
                            // This mirrors the previous-track glyph with the opposite DrawArrow
                            // flag. The bounds start at x=-4 and the bar sits at x=15.
                            Rectangle bounds = new Rectangle(-4, 0, 20, 22);
                            DrawArrow(graphics, bounds, 5, 0, true, stateBrush);
                            DrawArrow(graphics, bounds, 5, 5, true, stateBrush);
                            graphics.FillRectangle(stateBrush, new Rectangle(15, 6, 2, 10));
                        }

                        // settings button
                        if (ctr == 2)
                        {
                            playerMenuButtonImage[2] = playerMenuButtonImage[0];
                        }
                        else
                        {
                            // RemapColors rewrites playerSettingsImage itself on each pass before
                            // it is copied at (2,4) into an 18x22 bitmap. After the loop the
                            // shared image is left in ForeColor2, the last colour applied; slot 2
                            // reuses slot 0.
                            RemapColors(playerSettingsImage, stateBrush.Color);
                            playerMenuButtonImage[ctr] = new Bitmap(18, 22, System.Drawing.Imaging.PixelFormat.Format32bppPArgb);
                            using (var graphics = Graphics.FromImage(playerMenuButtonImage[ctr]))
                            {
                                graphics.DrawImageUnscaled(playerSettingsImage, new Point(2, 4));
                            }
                        }
                    }
                    
                    // volume slider elements
                    volumeSpeakerImage = new Bitmap(20, 22, System.Drawing.Imaging.PixelFormat.Format32bppPArgb);
                    using (var graphics = Graphics.FromImage(volumeSpeakerImage))
                    {
                        // Both speaker images use the normal ForeColor brush and pen and differ
                        // only in DrawSpeaker's flag.
                        DrawSpeaker(graphics, new Rectangle(3, 3, 17, 16), true, brush, pen);
                    }
                    volumeSpeakerMuteImage = new Bitmap(20, 22, System.Drawing.Imaging.PixelFormat.Format32bppPArgb);
                    using (var graphics = Graphics.FromImage(volumeSpeakerMuteImage))
                    {
                        DrawSpeaker(graphics, new Rectangle(3, 3, 17, 16), false, brush, pen);
                    }
                    // The volume knob is an 8x13 bitmap with a 6x11 filled rectangle inset one
                    // pixel on every side.
                    volumeButtonImage = new Bitmap(8, 13,
                        System.Drawing.Imaging.PixelFormat.Format32bppPArgb);
                    using (var graphics = Graphics.FromImage(volumeButtonImage))
                    {
                        graphics.SmoothingMode = SmoothingMode.AntiAlias;
                        graphics.PixelOffsetMode = PixelOffsetMode.None;
                        graphics.FillRectangle(brush, new Rectangle(1, 1, 6, 11));
                    }
                }

                // volume bar
                volumeSliderImage = new Bitmap(50, 3, System.Drawing.Imaging.PixelFormat.Format32bppPArgb);
                // The 50x3 volume bar uses the same three-row pattern as the progress slider:
                // alpha 120 on top, solid in the middle, alpha 20 at the bottom. Each line is on
                // its own row, so drawing order does not matter.
                using (var graphics = Graphics.FromImage(volumeSliderImage))
                {
                    graphics.PixelOffsetMode = PixelOffsetMode.None;
                    graphics.SmoothingMode = SmoothingMode.AntiAlias;
                    using (Pen pen = new Pen(playerBarElement.ForeColor))
                    {
                        graphics.DrawLine(pen, 0, 1, 49, 1);
                    }
                    using (Pen pen = new Pen(Color.FromArgb(120, playerBarElement.ForeColor)))
                    {
                        graphics.DrawLine(pen, 0, 0, 49, 0);
                    }
                    using (Pen pen = new Pen(Color.FromArgb(20, playerBarElement.ForeColor)))
                    {
                        graphics.DrawLine(pen, 0, 2, 49, 2);
                    }
                }
            }

            /// <summary>
            /// Recolours a bitmap in place. Every pixel except exact transparent white (ARGB
            /// 0x00FFFFFF) takes the RGB of colour, and its alpha becomes its old alpha scaled by
            /// colour's alpha. A fully transparent colour clears the whole image instead.
            /// </summary>
            private static void RemapColors(Bitmap image, Color colour)
            {
                Size imageSize = image.Size;
                // Shifting the signed ARGB int right by 24 keeps the sign, so alphas of 128 and
                // above come out negative; adding 0x100 restores the range 0 to 255. Example:
                // alpha 0xFF gives -1, then 255.
                int alpha = colour.ToArgb() >> 24;
                if (alpha == 0)
                {
                    using (var gfx = Graphics.FromImage(image))
                    {
                        gfx.Clear(Color.Transparent);
                    }
                    return;
                }
                else if (alpha < 0)
                {
                    alpha += 0x100;
                }
                int pixelAlpha;
                for (int x = imageSize.Width - 1; x >= 0; x--)
                {
                    for (int y = imageSize.Height - 1; y >= 0; y--)
                    {
                        Color pixel = image.GetPixel(x, y);
                        // Only pixels that are exactly transparent white are skipped. Other fully
                        // transparent pixels are rewritten, but they keep alpha 0.
                        if (pixel.ToArgb() != 0x00FFFFFF)
                        {
                            pixelAlpha = pixel.ToArgb() >> 24;
                            if (pixelAlpha < 0)
                            {
                                pixelAlpha += 0x100;
                            }
                            // The new alpha is round(pixelAlpha * alpha / 255). Example: a pixel
                            // alpha of 128 with a colour alpha of 255 stays 128, and with a colour
                            // alpha of 128 it becomes round(64.25) = 64.
                            image.SetPixel(x, y, Color.FromArgb((int)Math.Round((double)pixelAlpha * alpha / 0xff), colour));
                        }
                    }
                }
            }
        }
	#endregion
    }
}
