' A picture control that holds one image, either as encoded bytes (pictureData) or as a Bitmap
' (pictureImage), and paints it pre-scaled to fit the control. The Load overloads and the Image
' setter call ClearPicture before storing the new source, so only one source is held at a time.
' Once the control is initialised, they build cachedImage, a GDI copy sized for the current layout
' that OnPaint renders; a layout size change rebuilds it. Drops and the artwork-based Load raise
' PictureChanging first, so handlers can cancel or swap the artwork. A double-click raises
' OriginalPictureRequested to get a full-size picture for the viewer, and any decode or draw
' failure sets imageIsCorrupt, which makes painting show "Invalid Picture" text instead.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports Win32 = MusicBee.Win32

Namespace Controls
    Friend Class PictureBox
        Inherits Win32Control

        ''' <summary>
        ''' Raised before artwork from a drop or from the artwork Load overloads is applied; the
        ''' loader reads e.Cancel and e.SourceArtwork afterwards, so a handler can veto the change
        ''' or substitute other artwork.
        ''' </summary>
        Public Event PictureChanging(sender As Object, e As PictureChangingEventArgs)
        ''' <summary>
        ''' The ByRef arguments let a handler hand back the picture and window title; if the picture
        ''' is left Nothing, the double-click shows nothing.
        ''' </summary>
        Public Event OriginalPictureRequested(sender As Object, ByRef picture As MusicBee.Media.Picture, ByRef title As String)
        Public AutoHighlight As Boolean = False
        Public PictureBorderPen As Pen = Nothing
        ''' <summary>
        ''' Set during paint in Zoom mode and when the unknown album image is drawn; with a border
        ''' pen its width and height end up one pixel smaller than the cached image.
        ''' </summary>
        Public PaintedPictureBounds As Rectangle
        ''' <summary>
        ''' Zero means no limit; otherwise the fitted size is capped at the source size times this
        ''' factor, so small images are not blown up past it.
        ''' </summary>
        Public MaxScaling As Double = 0
        ''' <summary>
        ''' Color.Empty turns the mask off; any other colour is filled over the painted picture in
        ''' Zoom mode, so a translucent colour tints it.
        ''' </summary>
        Public DisplayMask As Color = Color.Empty
        ''' <summary>
        ''' Only MiddleCenter is told apart; every other value paints the picture horizontally
        ''' centred at the top edge.
        ''' </summary>
        Public PictureAlign As ContentAlignment = ContentAlignment.MiddleCenter
        ''' <summary>
        ''' Aligns the placeholder Text that is painted when no picture is loaded.
        ''' </summary>
        Public TextAlign As ContentAlignment = ContentAlignment.TopLeft
        Protected pictureImage As System.Drawing.Bitmap = Nothing
        Protected pictureData As BufferedData
        ''' <summary>
        ''' Category and comments are only filled by Load(Media.Picture) and are used to rebuild the
        ''' Picture property.
        ''' </summary>
        Private pictureCategory As MusicBee.Media.PictureCategory = Media.PictureCategory.Unknown
        Private pictureComments As String = Nothing
        ''' <summary>
        ''' Pre-scaled copy of the current picture, disposed by ClearPicture, OnLayoutSizeChanged
        ''' and Dispose and rebuilt by InitialiseCachedPicture.
        ''' </summary>
        Private cachedImage As Win32.GdiBitmap
        ''' <summary>
        ''' Set when decoding or drawing throws; cleared by ClearPicture and at the start of each
        ''' cache rebuild.
        ''' </summary>
        Private imageIsCorrupt As Boolean = False
        ''' <summary>
        ''' Only derived types can set this; when no picture is loaded it paints generic
        ''' unknown-album art in place of Text.
        ''' </summary>
        Protected showUnknownAlbumImage As Boolean = False

        Public Event ItemDrag As ItemDragEventHandler

        Public Sub New()
            MyBase.Colors = Settings.CurrentTheme.Colors.Controls.InputControl
            MyBase.ShowBorders = True
            MyBase.Padding = New Padding(0)
            MyBase.TabIndex = 0
            MyBase.TabStop = False
            MyBase.Font = Fonts.Default
        End Sub

        Protected NotOverridable Overrides Sub Dispose(disposing As Boolean)
            If disposing Then cachedImage.Dispose()
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' The flag is set before the cache is built so later loads build and repaint immediately;
        ''' a picture stored before this point is only built here.
        ''' </summary>
        Public Overrides Sub Initialise()
            isInitialised = True
            Me.BackColor = Colors.Default.BackColor
            Me.ForeColor = Colors.Default.ForeColor
            If Me.Image IsNot Nothing OrElse pictureData.HasValue Then
                InitialiseCachedPicture()
            End If
        End Sub

        ''' <summary>
        ''' Scales location and size for the display first, so a first-time Initialise builds the
        ''' cache at the scaled size.
        ''' </summary>
        Public Overrides Sub ScaleToFont()
            Bounds = New Rectangle(Display.GetFontScaledLocation(Location), Display.GetDpiScaledSize(Size))
            If Not isInitialised Then Initialise()
        End Sub

        <DefaultValue(GetType(PictureBoxSizeMode), "Zoom")>
        Public Property SizeMode As PictureBoxSizeMode = PictureBoxSizeMode.Zoom

        <DefaultValue(False)>
        Public Property AllowShowFullPicture As Boolean = False

        <DefaultValue(True)>
        Public Overloads Property ShowBorders As Boolean
            Get
                Return MyBase.ShowBorders
            End Get
            Set(value As Boolean)
                MyBase.ShowBorders = value
            End Set
        End Property

        ''' <summary>
        ''' Inside this class TabStop and TabIndex read as fixed values; the constructor sets the
        ''' base properties to the same values.
        ''' </summary>
        Private ReadOnly Property TabStop As Boolean
            Get
                Return False
            End Get
        End Property

        Private ReadOnly Property TabIndex As Integer
            Get
                Return 0
            End Get
        End Property

        <System.ComponentModel.Browsable(False)>
        Public ReadOnly Property Picture As Media.Picture
            Get
                ' A picture set through Image has no stored bytes, so this returns Nothing even
                ' though something is shown; each call builds a new Picture instance.
                If pictureData.Value Is Nothing Then Return Nothing
                Dim result As New Media.Picture(pictureCategory, pictureData)
                result.Properties.Comments = pictureComments
                Return result
            End Get
        End Property

        <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
        Public Property Image As Bitmap
            Get
                Return pictureImage
            End Get
            Set(value As Bitmap)
                ' Clearing first drops any byte-based picture together with its category and
                ' comments.
                ClearPicture()
                pictureImage = value
                If isInitialised Then
                    InitialiseCachedPicture()
                    Me.Invalidate()
                End If
            End Set
        End Property

        <System.ComponentModel.Browsable(True), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)>
        Public NotOverridable Overrides Property Text As String
            Get
                Return MyBase.Text
            End Get
            Set(value As String)
                ' Text only appears when no picture is loaded and the unknown album image is off.
                MyBase.Text = value
                Me.Invalidate()
            End Set
        End Property

        Protected Overrides Sub OnLayoutSizeChanged()
            If isInitialised Then
                ' InitialiseCachedPicture only builds when cachedImage.IsNothing, so the old cache
                ' is disposed first; before initialisation the size change is only picked up later
                ' by Initialise.
                cachedImage.Dispose()
                InitialiseCachedPicture()
                Me.Invalidate()
            End If
        End Sub

        Public Sub Clear()
            ' Goes through the Nothing branch of Load(Media.Picture), which clears and invalidates
            ' without the equality check.
            Load(CType(Nothing, Media.Picture))
        End Sub

        ''' <summary>
        ''' Resets every piece of picture state but does not repaint; each caller invalidates or
        ''' refreshes afterwards.
        ''' </summary>
        Private Sub ClearPicture()
            imageIsCorrupt = False
            cachedImage.Dispose()
            pictureData = Nothing
            pictureComments = Nothing
            pictureCategory = Media.PictureCategory.Unknown
            pictureImage = Nothing
        End Sub

        Public Sub Load(imageData As BufferedData)
            ' Returns early when the data matches the loaded data, so reloading the same artwork
            ' skips the cache rebuild and repaint; a new load resets category to Unknown and
            ' comments to Nothing.
            If Media.Picture.Equals(imageData, pictureData) Then Return
            ClearPicture()
            pictureData = imageData
            If isInitialised Then
                InitialiseCachedPicture()
                Me.Invalidate()
            End If
        End Sub

        ''' <summary>
        ''' Nothing clears the control; otherwise the data, category and comments are all taken from
        ''' the picture, unless its data matches what is already loaded.
        ''' </summary>
        Public Sub Load(picture As Media.Picture)
            If picture Is Nothing Then
                ClearPicture()
                Invalidate()
                Return
            End If
            If Media.Picture.Equals(picture.Data, pictureData) Then Return
            ClearPicture()
            pictureData = picture.Data
            pictureCategory = picture.Properties.Category
            pictureComments = picture.Properties.Comments
            If isInitialised Then
                InitialiseCachedPicture()
                Me.Invalidate()
            End If
        End Sub

        Public Sub Load(sourceArtwork As Media.ArtworkInformation, triggerPictureChange As Boolean)
            ' True routes through the event path with no Url and no drag effect; False applies the
            ' artwork directly, building the cache even before initialisation, and Refresh paints
            ' at once.
            If triggerPictureChange Then
                Load(sourceArtwork, Url.Empty, DragDropEffects.None)
            Else
                ClearPicture()
                If sourceArtwork IsNot Nothing Then
                    pictureData = sourceArtwork.ImageData
                    InitialiseCachedPicture()
                End If
                Refresh()
            End If
        End Sub

        ''' <summary>
        ''' If the handler cancels, nothing changes; if it leaves SourceArtwork as Nothing, the
        ''' picture is cleared. Only the image bytes are taken from the artwork.
        ''' </summary>
        Public Sub Load(sourceArtwork As Media.ArtworkInformation, url As Url, action As DragDropEffects)
            Dim e As New PictureChangingEventArgs(sourceArtwork, url, action)
            OnPictureChanging(e)
            If e.Cancel Then Return
            ClearPicture()
            If e.SourceArtwork IsNot Nothing Then
                pictureData = e.SourceArtwork.ImageData
                InitialiseCachedPicture()
            End If
            Refresh()
        End Sub

        ''' <summary>
        ''' Returns the stored bytes when present; otherwise encodes the current Bitmap through
        ''' ImagingHelper.
        ''' </summary>
        Public Function GetImageData() As BufferedData
            If pictureData.HasValue Then
                Return pictureData
            Else
                Return ImagingHelper.GetData(pictureImage)
            End If
        End Function


        ''' <summary>
        ''' Only Normal, CenterImage and Zoom use the cache; StretchImage and AutoSize draw
        ''' pictureImage directly in OnPaint. Any exception here marks the picture corrupt.
        ''' </summary>
        Private Sub InitialiseCachedPicture()
            Try
                imageIsCorrupt = False
                Select Case SizeMode
                    Case PictureBoxSizeMode.Normal, PictureBoxSizeMode.CenterImage, PictureBoxSizeMode.Zoom
                        If cachedImage.IsNothing Then

                            cachedImage.Dispose()

                            ' Bytes are decoded into a new bitmap that the Finally block disposes;
                            ' a bitmap set through Image is used as is and left undisposed,
                            ' because the control did not create it.
                            Dim sourceBitmap = If(pictureData.IsNothing, pictureImage, ImagingHelper.GetBitmap(pictureData))
                            ' When no bitmap results, the cache becomes a control-sized panel
                            ' carrying the "Invalid Picture" message, and imageIsCorrupt stays
                            ' False.
                            If sourceBitmap Is Nothing Then
                                cachedImage = New Win32.GdiBitmap(Size)
                                cachedImage.SetImage(Sub(g)
                                                         g.Clear(Colors.Default.BackColor)
                                                         Colors.Default.DrawText(g, Localisation.GetTranslation("Main.msg.InvPicture", "Invalid Picture"), Fonts.Default, New Point(5, 5), TextPaddingStyle.Standard)
                                                     End Sub)
                            Else
                                Try
                                    Dim displayBounds = ClientRectangle
                                    ' On small bordered controls (narrower than twice the icon
                                    ' size) the area shrinks by one pixel on each side, keeping
                                    ' the picture inside the border.
                                    If ShowBorders AndAlso Width < Display.IconSize * 2 Then displayBounds.Inflate(-1, -1)

                                    Dim scaledSize As Size
                                    ' Fits the longer side and scales the other with integer
                                    ' division: 400x200 into 100x100 gives 100 x (200*100\400) =
                                    ' 100x50, and 200x400 gives 50x100; square sources take the
                                    ' height branch.
                                    If sourceBitmap.Width > sourceBitmap.Height Then
                                        scaledSize = New Size(displayBounds.Width, sourceBitmap.Height * displayBounds.Width \ sourceBitmap.Width)
                                    Else
                                        scaledSize = New Size(sourceBitmap.Width * displayBounds.Height \ sourceBitmap.Height, displayBounds.Height)
                                    End If
                                    If MaxScaling <> 0 Then
                                        ' Example: a 100x80 source fitted to a 300x300 area gives
                                        ' 300x240; with MaxScaling 1.5 it is capped to 150x120.
                                        If scaledSize.Width > sourceBitmap.Width * MaxScaling OrElse scaledSize.Height > sourceBitmap.Height * MaxScaling Then
                                            scaledSize = New Size(CInt(sourceBitmap.Width * MaxScaling), CInt(sourceBitmap.Height * MaxScaling))
                                        End If
                                    End If
                                    If PictureBorderPen IsNot Nothing Then
                                        ' Leaves room for the border drawn around the picture in
                                        ' OnPaint: a pen 2 wide removes 4 pixels from each
                                        ' dimension.
                                        scaledSize.Width -= CInt(PictureBorderPen.Width * 2)
                                        scaledSize.Height -= CInt(PictureBorderPen.Width * 2)
                                    End If
                                    cachedImage = New Win32.GdiBitmap(scaledSize)
                                    cachedImage.SetImage(Win32.SynchronisedBitmap.CreateFromImage(sourceBitmap), scaledSize, Colors.Default.BackColor, Nothing, ContentAlignment.TopLeft)
                                Finally
                                    If pictureData.HasValue Then sourceBitmap.Dispose()
                                End Try
                            End If
                        End If
                End Select

            Catch
                ' can happen when image types are used that aren't supported by Bitmap()
                imageIsCorrupt = True
            End Try
        End Sub

        Protected Overridable Sub OnPictureChanging(e As PictureChangingEventArgs)
            RaiseEvent PictureChanging(Me, e)
        End Sub

        ''' <summary>
        ''' Order matters: background first (skipped when transparent), then picture or placeholder,
        ''' then the control border on top, then base painting.
        ''' </summary>
        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            If Colors.Default.BackColor <> Color.Transparent Then
                e.Graphics.Clear(Colors.Default.BackColor)
            End If

            If Not imageIsCorrupt Then
                If pictureImage Is Nothing AndAlso pictureData.Value Is Nothing Then
                    If showUnknownAlbumImage Then
                        Try
                            ImageGenerator.DrawUnknownAlbumImage(e.Graphics, New Rectangle(0, 0, Width, Height), False, 0, False)
                        Catch
                        End Try
                        PaintedPictureBounds = New Rectangle(0, 0, Width, Height)
                    ElseIf MyBase.Text.Length > 0 Then
                        ' The larger bottom padding keeps placeholder text clear of the lower part
                        ' of the control.
                        Dim rect = GetDisplayRectangle(New Padding(5, 5, 5, 25))
                        TextRendering.DrawText(e.Graphics, MyBase.Text, Font, Colors.Default(0.4), Colors.Default.BackColor, rect, TextAlign, TextPaddingStyle.Standard, TextTrimStyle.WordBreak)
                    End If
                Else
                    Try
                        Select Case SizeMode
                            Case PictureBoxSizeMode.Normal, PictureBoxSizeMode.CenterImage
                                If cachedImage.IsNothing Then
                                    InitialiseCachedPicture()
                                End If
                                If Not imageIsCorrupt Then
                                    Dim imageBounds = ClientRectangle
                                    If ShowBorders AndAlso Width < Display.IconSize * 2 Then imageBounds.Inflate(-1, -1)
                                    ' Centring here follows the base SizingMode rather than
                                    ' SizeMode; the 2 allows for border pixels. Width 100 with a
                                    ' 60-pixel cache moves X by 19.
                                    If SizingMode = PanelSizingMode.CenterControl Then
                                        imageBounds.X += (Width - 2 - cachedImage.Width) \ 2
                                        imageBounds.Y += (Height - 2 - cachedImage.Height) \ 2
                                    End If
                                    cachedImage.Render(e.Graphics, imageBounds.Location)
                                End If

                            Case PictureBoxSizeMode.Zoom
                                If cachedImage.IsNothing Then
                                    InitialiseCachedPicture()
                                End If
                                If Not imageIsCorrupt Then
                                    If PictureAlign = ContentAlignment.MiddleCenter Then
                                        ' Example: a 200x150 control with a 100x50 cache paints at
                                        ' (50,50) when centred, or at (50,0) for any other
                                        ' alignment.
                                        PaintedPictureBounds = New Rectangle((Width - cachedImage.Width) \ 2, (Height - cachedImage.Height) \ 2, cachedImage.Width, cachedImage.Height)
                                    Else
                                        PaintedPictureBounds = New Rectangle((Width - cachedImage.Width) \ 2, 0, cachedImage.Width, cachedImage.Height)
                                    End If
                                    cachedImage.Render(e.Graphics, PaintedPictureBounds.Location)
                                    If Not DisplayMask.IsEmpty Then
                                        Using b As New SolidBrush(DisplayMask)
                                            e.Graphics.FillRectangle(b, New Rectangle(PaintedPictureBounds.Location, cachedImage.Size))
                                        End Using
                                    End If
                                    If PictureBorderPen IsNot Nothing Then
                                        ' With no half-pixel offset, a one-pixel pen lands on
                                        ' whole pixels; the size shrinks by one because
                                        ' DrawRectangle covers width plus one pixels.
                                        e.Graphics.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.None
                                        PaintedPictureBounds.Width -= 1
                                        PaintedPictureBounds.Height -= 1
                                        e.Graphics.DrawRectangle(PictureBorderPen, PaintedPictureBounds)
                                    End If
                                End If

                            ' Draws pictureImage stretched over the whole control without the
                            ' cache, using bicubic interpolation and a half-pixel offset.
                            Case PictureBoxSizeMode.StretchImage
                                If Not imageIsCorrupt Then
                                    e.Graphics.InterpolationMode = InterpolationMode.HighQualityBicubic
                                    e.Graphics.PixelOffsetMode = PixelOffsetMode.Half
                                    e.Graphics.DrawImage(pictureImage, New Rectangle(0, 0, Width, Height))
                                End If

                            Case PictureBoxSizeMode.AutoSize
                                If Not imageIsCorrupt Then
                                    Try
                                        e.Graphics.InterpolationMode = InterpolationMode.HighQualityBicubic
                                        e.Graphics.PixelOffsetMode = PixelOffsetMode.Half
                                        e.Graphics.DrawImage(pictureImage, New Rectangle(0, 0, Width, Height))
                                    Catch ex As Exception
                                        imageIsCorrupt = True
                                    End Try
                                End If
                        End Select

                    Catch
                        ' can happen when image types are used that aren't supported by Bitmap()
                        imageIsCorrupt = True
                    End Try

                    ' Checked after the Catch so a failure in any mode above shows the message
                    ' instead of a blank area.
                    If imageIsCorrupt Then
                        Colors.Default.DrawText(e.Graphics, Localisation.GetTranslation("Main.msg.InvPicture", "Invalid Picture"), Font, GetDisplayRectangle(New Padding(5)), ContentAlignment.TopLeft, TextPaddingStyle.Standard, TextTrimStyle.WordBreak, 1)
                    End If
                End If
            End If

            If ShowBorders Then Colors.Default.DrawBorder(e.Graphics, New Rectangle(0, 0, Width, Height))
            MyBase.OnPaint(e)
        End Sub

        Protected NotOverridable Overrides Sub OnMouseEnter(e As EventArgs)
            MyBase.OnMouseEnter(e)
        End Sub

        Protected NotOverridable Overrides Sub OnMouseLeave(e As EventArgs)
            MyBase.OnMouseLeave(e)
        End Sub

        ''' <summary>
        ''' Takes focus on click even though TabStop is off.
        ''' </summary>
        Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
            MyBase.OnMouseClick(e)
            Me.Focus()
        End Sub

        Protected Overrides Sub OnMouseDoubleClick(e As MouseEventArgs)
            ' Only acts when allowed and a picture is loaded; the viewer shows the picture the
            ' event handler supplies, not the displayed copy.
            If AllowShowFullPicture AndAlso (pictureData.HasValue OrElse pictureImage IsNot Nothing) Then
                Dim originalPicture As Media.Picture = Nothing, title As String = Nothing
                OnOriginalPictureRequested(originalPicture, title)
                If originalPicture IsNot Nothing Then
                    MusicBee.Controls.PictureViewer.ShowPicture(Me, originalPicture, title)
                End If
            End If
            MyBase.OnMouseDoubleClick(e)
        End Sub

        Protected Overrides Sub OnDragEnter(e As DragEventArgs)
            MyBase.OnDragEnter(e)
            ' Accepts exactly one dropped file that ImagingHelper treats as a picture, or raw
            ' bitmap data; anything else is refused.
            If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                Dim files = DirectCast(e.Data.GetData(DataFormats.FileDrop), String())
                If files IsNot Nothing AndAlso files.Length = 1 Then
                    If ImagingHelper.IsPictureUrl(New Url(files(0))) Then
                        ' KeyState bit 4 is Shift and 32 is Alt; holding either asks for a link to
                        ' the file instead of a copy.
                        If (e.KeyState And 32) = 32 OrElse (e.KeyState And 4) = 4 Then
                            e.Effect = DragDropEffects.Link
                        Else
                            e.Effect = DragDropEffects.Copy
                        End If
                    Else
                        e.Effect = DragDropEffects.None
                    End If
                Else
                    e.Effect = DragDropEffects.None
                End If
            ElseIf e.Data.GetDataPresent(DataFormats.Bitmap) Then
                e.Effect = DragDropEffects.Copy
            Else
                e.Effect = DragDropEffects.None
            End If
        End Sub

        Protected Overrides Sub OnDragOver(e As DragEventArgs)
            MyBase.OnDragOver(e)
            ' Re-reads the modifier keys while dragging, so switching between link and copy
            ' follows the keys; refused drags stay refused.
            If e.Effect <> DragDropEffects.None AndAlso e.Data.GetDataPresent(DataFormats.FileDrop) Then
                If (e.KeyState And 32) = 32 OrElse (e.KeyState And 4) = 4 Then
                    e.Effect = DragDropEffects.Link
                Else
                    e.Effect = DragDropEffects.Copy
                End If
            End If
        End Sub

        Protected Overrides Sub OnDragDrop(e As DragEventArgs)
            MyBase.OnDragDrop(e)
            If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                Dim files = DirectCast(e.Data.GetData(DataFormats.FileDrop), String())
                ' The image bytes are read from the file and loaded with the Url and chosen
                ' effect, so PictureChanging handlers can tell a link from a copy.
                Dim droppedUrl As New Url(files(0))
                Load(New Media.ArtworkInformation(ImagingHelper.GetData(droppedUrl)), droppedUrl, e.Effect)

            ElseIf e.Data.GetDataPresent(DataFormats.Bitmap) Then
                Dim droppedBitmap = DirectCast(e.Data.GetData(DataFormats.Bitmap), Bitmap)
                ' Bitmap drops raise the event themselves with the bitmap's encoded bytes; if not
                ' cancelled, the dropped bitmap itself is shown, not any artwork a handler
                ' substituted.
                Dim ea As New PictureChangingEventArgs(New Media.ArtworkInformation(ImagingHelper.GetData(droppedBitmap)), Url.Empty, DragDropEffects.Copy)
                OnPictureChanging(ea)
                If Not ea.Cancel Then Me.Image = droppedBitmap

            End If
        End Sub

        ''' <summary>
        ''' Overridable so derived controls can supply or adjust the original picture before or
        ''' instead of raising the event.
        ''' </summary>
        Protected Overridable Sub OnOriginalPictureRequested(ByRef picture As Media.Picture, ByRef title As String)
            RaiseEvent OriginalPictureRequested(Me, picture, title)
        End Sub
    End Class
End Namespace
