' A picture control that holds its image either as encoded bytes (ImageData) or as a Bitmap
' (ImageBitmap), and draws a scaled copy through an AlbumArtRenderer. Each setter first calls
' ClearImage, then stores the new source, and re-renders only once _isSuppressed is set.
' MarkSuppressed sets that flag and also renders any image assigned before it. A drop of one
' allowed image file, or of a bitmap, first raises the drop handlers, which can cancel the change.
' Handler lists live in delegate fields that are updated with compare-exchange loops. A
' double-click asks the handlers for a PictureInfo and opens a viewer with it.
Imports System.ComponentModel

''' <summary>
''' Picture box element
''' </summary>
Partial Friend NotInheritable Class ImageBox

#Region "Events"

    Public Delegate Sub ImageDoubleClickHandler(ByVal sender As Object, ByRef picture As PictureInfo, ByRef title As String)
    Public Delegate Sub ImageDropHandler(ByVal sender As Object, ByVal e As ArtworkDropEventArgs)

    ''' <summary>
    ''' Combines the handler into the list seen at the start and publishes it with CompareExchange.
    ''' If another thread changed the field in the meantime, the exchange fails, current receives
    ''' the newer list, and the loop retries from it, so no concurrent add or remove is lost.
    ''' </summary>
    Public Sub AddImageDropHandler(ByVal handler As ImageDropHandler)
        Dim current As ImageDropHandler = m_ImageDropHandlers
        Dim previous As ImageDropHandler
        Do
            previous = current
            Dim combined As ImageDropHandler = DirectCast([Delegate].Combine(previous, handler), ImageDropHandler)
            current = System.Threading.Interlocked.CompareExchange(m_ImageDropHandlers, combined, previous)
        Loop While current IsNot previous
    End Sub

    ''' <summary>
    ''' Same retry loop as AddImageDropHandler, but with Delegate.Remove; removing a handler that is
    ''' not in the list leaves the list unchanged.
    ''' </summary>
    Public Sub RemoveImageDropHandler(ByVal handler As ImageDropHandler)
        Dim current As ImageDropHandler = m_ImageDropHandlers
        Dim previous As ImageDropHandler
        Do
            previous = current
            Dim remaining As ImageDropHandler = DirectCast([Delegate].Remove(previous, handler), ImageDropHandler)
            current = System.Threading.Interlocked.CompareExchange(m_ImageDropHandlers, remaining, previous)
        Loop While current IsNot previous
    End Sub

    ''' <summary>
    ''' The add and remove methods for double-click and item-drag handlers below use the same
    ''' compare-exchange retry loop.
    ''' </summary>
    Public Sub AddImageDoubleClickHandler(ByVal handler As ImageDoubleClickHandler)
        Dim current As ImageDoubleClickHandler = m_ImageDoubleClickHandlers
        Dim previous As ImageDoubleClickHandler
        Do
            previous = current
            Dim combined As ImageDoubleClickHandler = DirectCast([Delegate].Combine(previous, handler), ImageDoubleClickHandler)
            current = System.Threading.Interlocked.CompareExchange(m_ImageDoubleClickHandlers, combined, previous)
        Loop While current IsNot previous
    End Sub

    Public Sub RemoveImageDoubleClickHandler(ByVal handler As ImageDoubleClickHandler)
        Dim current As ImageDoubleClickHandler = m_ImageDoubleClickHandlers
        Dim previous As ImageDoubleClickHandler
        Do
            previous = current
            Dim remaining As ImageDoubleClickHandler = DirectCast([Delegate].Remove(previous, handler), ImageDoubleClickHandler)
            current = System.Threading.Interlocked.CompareExchange(m_ImageDoubleClickHandlers, remaining, previous)
        Loop While current IsNot previous
    End Sub

    Public Sub AddItemDragHandler(ByVal handler As ItemDragEventHandler)
        Dim current As ItemDragEventHandler = m_ItemDragHandlers
        Dim previous As ItemDragEventHandler
        Do
            previous = current
            Dim combined As ItemDragEventHandler = DirectCast([Delegate].Combine(previous, handler), ItemDragEventHandler)
            current = System.Threading.Interlocked.CompareExchange(m_ItemDragHandlers, combined, previous)
        Loop While current IsNot previous
    End Sub

    Public Sub RemoveItemDragHandler(ByVal handler As ItemDragEventHandler)
        Dim current As ItemDragEventHandler = m_ItemDragHandlers
        Dim previous As ItemDragEventHandler
        Do
            previous = current
            Dim remaining As ItemDragEventHandler = DirectCast([Delegate].Remove(previous, handler), ItemDragEventHandler)
            current = System.Threading.Interlocked.CompareExchange(m_ItemDragHandlers, remaining, previous)
        Loop While current IsNot previous
    End Sub

#End Region

#Region "Constructor"

    ''' <summary>Constructor</summary>
    Public Sub New()
        MyBase.New()
        Me.DisplayMode = PictureBoxSizeMode.Zoom
        Me.OpenDialogOnDoubleClick = False
        ' The theme panels are captured once here; MarkSuppressed and both paint paths read their
        ' colors.
        _themeSet = BarImageRenderer.SkinColors.Current.Panels
        ' IsLocked backs HasBorder, so the control starts with a border, matching HasBorder's
        ' DefaultValue(True).
        MyBase.IsLocked = True
        Me.Padding = New Padding(0)
        Me.TabIndex = 0
        Me.TabStop = False
        MyBase.Font = Fonts.BaseFont
    End Sub

#End Region

    ''' <summary>
    ''' Sets the flag that gates every later re-render. An image or data assigned while the flag was
    ''' off is rendered here.
    ''' </summary>
    Public Overrides Sub MarkSuppressed()
        _isSuppressed = True
        Me.BackColor = _themeSet.Content.BackColor
        Me.ForeColor = _themeSet.Content.ForeColor

        If (CurrentImage IsNot Nothing OrElse ImageData.HasData()) Then RecomputeImage()
    End Sub

#Region "Properties (Public), pictureboxproperty"

    ''' <summary>
    ''' Only Normal, CenterImage and Zoom lead to any rendering in RecomputeImage; other modes leave
    ''' the renderer as it was.
    ''' </summary>
    <DefaultValue(GetType(System.Windows.Forms.PictureBoxSizeMode), "Zoom")>
    Public Property DisplayMode As PictureBoxSizeMode
        Get
            Return m_SizeMode
        End Get
        Set(ByVal value As PictureBoxSizeMode)
            m_SizeMode = value
        End Set
    End Property

    <DefaultValue(False)>
    Public Property OpenDialogOnDoubleClick As Boolean
        Get
            Return m_OpenDialogOnDoubleClick
        End Get
        Set(ByVal value As Boolean)
            m_OpenDialogOnDoubleClick = value
        End Set
    End Property

    <DefaultValue(True)>
    Public Property HasBorder As Boolean
        Get
            Return MyBase.IsLocked
        End Get
        Set(ByVal value As Boolean)
            MyBase.IsLocked = value
        End Set
    End Property

#End Region

#Region "Methods (Public)"

    ''' <summary>
    ''' Returns Nothing when only a Bitmap is held, because the snapshot is built from the encoded
    ''' bytes.
    ''' </summary>
    Public Function CreateSnapshot() As PictureInfo

        If ImageData.Data Is Nothing Then
            Return Nothing
        End If

        Dim retVal As New PictureInfo(m_PictureType, ImageData)
        retVal.Descriptor.FileName = m_FileName
        Return retVal
    End Function

#End Region

#Region "Functions (friend), pictureboxprop"

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property CurrentImage As Bitmap
        Get
            Return ImageBitmap
        End Get
        Set(ByVal value As Bitmap)
            ' ClearImage empties ImageData, so after this the Bitmap is the only source, and
            ' RecomputeImage draws from it.
            ClearImage()
            ImageBitmap = value
            If _isSuppressed Then
                RecomputeImage()
                Me.Invalidate()
            End If
        End Set
    End Property

    <Browsable(True), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Overrides Property Text As String
        Get
            Return MyBase.Text
        End Get
        Set(value As String)
            MyBase.Text = value
        End Set
    End Property

#End Region

#Region "Functions (Protected)"

    Protected Overrides Sub OnPreferredSizeChanged()
        ' Like the setters, this renders only once the flag is set; RecomputeImage does nothing
        ' while the renderer reports that it has already rendered.
        If _isSuppressed Then
            RecomputeImage()
            Me.Invalidate()
        End If
    End Sub

#End Region

#Region "Functions (Public), pictureboxfeatures"

    Public Sub Clear()
        ' Goes through the Nothing branch of SetImageSnapshot, which clears and invalidates
        ' whether or not the flag is set.
        SetImageSnapshot(Nothing)
    End Sub

    Public Sub SetImageData(ByVal newImageData As ByteBuffer)
        ' PictureInfo.AreEqual lets a re-assignment of the same bytes skip the clear and the
        ' re-render.
        If Not PictureInfo.AreEqual(newImageData, ImageData) Then
            Me.ClearImage()
            ImageData = newImageData
            If _isSuppressed Then
                Me.RecomputeImage()
                Me.Invalidate()
            End If
        End If
    End Sub

    Public Sub SetImageSnapshot(ByVal newData As PictureInfo)
        If newData Is Nothing Then
            Me.ClearImage()
            Me.Invalidate()
        Else
            ' File name and kind are replaced only when the bytes differ; a snapshot with the same
            ' bytes but another file name keeps the old name.
            If Not PictureInfo.AreEqual(newData.Data, ImageData) Then
                Me.ClearImage()
                ImageData = newData.Data
                m_PictureType = newData.Descriptor.Kind
                m_FileName = newData.Descriptor.FileName
                If _isSuppressed Then
                    Me.RecomputeImage()
                    Me.Invalidate()
                End If
            End If
        End If
    End Sub

    Public Sub SetImageSource(ByVal newData As QueryContext)
        SetImageSource(newData, FilePath2.Empty, DragDropEffects.None)
    End Sub

    ''' <summary>
    ''' Drop handlers run first and can cancel. Unlike the setters, this path renders and refreshes
    ''' whether or not _isSuppressed is set; when mdi.Query is Nothing the image is only cleared.
    ''' </summary>
    Public Sub SetImageSource(ByVal newData As QueryContext, ByVal [name] As FilePath2, ByVal effect As DragDropEffects)
        Dim mdi As New ArtworkDropEventArgs(newData, name, effect)
        OnImageDropped(mdi)
        If Not mdi.Cancel Then
            Me.ClearImage()
            If mdi.Query IsNot Nothing Then
                ImageData = mdi.Query.Source
                Me.RecomputeImage()
            End If
            Me.Refresh()
        End If
    End Sub

    Public Function GetImageData() As ByteBuffer
        ' Prefers the stored bytes; otherwise encodes the current bitmap through
        ' ImageLoader.LoadData.
        If ImageData.HasData() Then
            Return ImageData
        End If
        Return ImageLoader.LoadData(ImageBitmap)
    End Function


#End Region

#Region "Methods (Private), imageprop"

    ''' <summary>
    ''' Resets every image source, the file name, the type and the error flag. Callers assign the
    ''' new source afterwards, so this call must come first.
    ''' </summary>
    Private Sub ClearImage()
        m_ImageError = False
        m_Renderer.Clear()
        ImageData = New ByteBuffer
        m_FileName = Nothing
        m_PictureType = PictureType.Unknown
        ImageBitmap = Nothing
    End Sub

#End Region

#Region "Functions (friend), imageoperation"

    ''' <summary>
    ''' Decodes ImageData when it is present, otherwise uses the Bitmap. With no usable image it
    ''' draws an "Invalid Picture" placeholder at Dimensions. Any exception sets m_ImageError
    ''' instead of propagating.
    ''' </summary>
    Private Sub RecomputeImage()
        Try
            m_ImageError = False
            Dim image As Bitmap
            Dim imageSize As Size

            Select Case Me.DisplayMode
                Case PictureBoxSizeMode.Normal, PictureBoxSizeMode.CenterImage, PictureBoxSizeMode.Zoom

                    If Not m_Renderer.IsRendered() Then
                        m_Renderer.Clear()
                        If (ImageData.IsEmpty()) Then
                            image = ImageBitmap
                        Else
                            image = ImageLoader.ToBitmap(ImageData)
                        End If

                        If image Is Nothing Then
                            m_Renderer = New FileServices.AlbumArtRenderer(Dimensions)
                            Dim _drawing_action As FileServices.PaintCallback = Sub(_graphics As Graphics)
                                                                                    _graphics.Clear(_themeSet.Content.BackColor)
                                                                                    _themeSet.Content.DrawText(_graphics, Localiser.GetText("Main.msg.InvPicture", "Invalid Picture"), Fonts.BaseFont, New Point(5, 5), TextFlags.SingleLine)
                                                                                End Sub
                            m_Renderer.Render(_drawing_action)
                        Else

                            Try
                                Dim contentRectangle As Rectangle = Me.GetSafeContentRectangle()

                                ' For a bordered item narrower than two base units, the drawing
                                ' area shrinks by 1 pixel on each side.
                                If HasBorder AndAlso Me.ItemWidth < (DisplayScale.BaseUnit * 2) Then
                                    contentRectangle.Inflate(-1, -1)
                                End If
                                ' Scales to fit the longer side. For example, 800x600 in 200x150
                                ' is landscape, giving 200 x (600*200\800) = 200x150; 300x600 in
                                ' 200x150 gives (300*150\600) x 150 = 75x150. Square images take
                                ' the second branch, and integer division truncates.
                                If image.Width > image.Height Then
                                    imageSize = New Size(contentRectangle.Width, (image.Height * contentRectangle.Width \ image.Width))
                                Else
                                    imageSize = New Size((image.Width * contentRectangle.Height \ image.Height), contentRectangle.Height)
                                End If

                                m_Renderer = New FileServices.AlbumArtRenderer(imageSize)
                                m_Renderer.Render(FileServices.ImageCodec.FromBitmap(image), imageSize, _themeSet.Content.BackColor, Nothing, ContentAlignment.TopLeft)
                            Finally
                                ' Dispose only a bitmap decoded from the image data
                                If ImageData.HasData() Then
                                    image.Dispose()
                                End If
                            End Try
                        End If
                    End If
            End Select
        Catch
            ' A decode or render failure leaves the error flag set until the next ClearImage or
            ' RecomputeImage.
            m_ImageError = True
        End Try
    End Sub

#End Region

    Protected Sub OnImageDropped(ByVal e As ArtworkDropEventArgs)
        ' Reads the field once into a local, so a concurrent removal cannot empty it between the
        ' check and the invoke.
        Dim handler As ImageDropHandler = m_ImageDropHandlers
        If handler IsNot Nothing Then
            handler.Invoke(Me, e)
        End If
    End Sub

    Protected Overrides Sub OnMouseDoubleClick(e As MouseEventArgs)
        ' Handlers fill pictureFile and title by reference; the viewer opens only if one of them
        ' supplies a PictureInfo.
        Dim pictureFile As PictureInfo
        Dim title As String = Nothing
        If OpenDialogOnDoubleClick Then
            If (ImageData.HasData() OrElse ImageBitmap IsNot Nothing) Then
                pictureFile = Nothing

                OnImageDoubleClicked(pictureFile, title)

                If pictureFile IsNot Nothing Then
                    PictureViewerHost.ShowViewer(Me, pictureFile, title)
                End If
            End If
        End If
        MyBase.OnMouseDoubleClick(e)
    End Sub


    Protected Overrides Sub OnDragEnter(ByVal e As System.Windows.Forms.DragEventArgs)
        MyBase.OnDragEnter(e)
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim _result As String() = DirectCast(e.Data.GetData(DataFormats.FileDrop), String())
            ' Only a single file is accepted; several files, or a file type that is not allowed,
            ' show no drop effect.
            If (_result IsNot Nothing AndAlso _result.Length = 1) Then
                If TagReader.IsAllowedImageFile(New FilePath2(_result(0))) Then
                    ' KeyState bit 32 is Alt and bit 4 is Shift; either one turns an accepted file
                    ' drop into a Link, otherwise it is a Copy.
                    If ((e.KeyState And 32) = 32 OrElse (e.KeyState And 4) = 4) Then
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


    Protected Overrides Sub OnDragOver(ByVal e As System.Windows.Forms.DragEventArgs)
        MyBase.OnDragOver(e)
        ' Re-checks the modifier keys during the drag, but only for file drops that OnDragEnter
        ' already accepted.
        If (e.Effect <> DragDropEffects.None AndAlso e.Data.GetDataPresent(DataFormats.FileDrop)) Then
            If ((e.KeyState And 32) = 32 OrElse (e.KeyState And 4) = 4) Then
                e.Effect = DragDropEffects.Link
            Else
                e.Effect = DragDropEffects.Copy
            End If
        End If
    End Sub


    Protected Overrides Sub OnDragDrop(ByVal e As DragEventArgs)
        MyBase.OnDragDrop(e)
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim _result As String() = DirectCast(e.Data.GetData(DataFormats.FileDrop), String())
            ' Takes the first path, relying on OnDragEnter to accept only one-file drops; the
            ' current effect (Copy or Link) is passed to the handlers.
            Dim filename As New FilePath2(_result(0))
            SetImageSource(New QueryContext(ImageLoader.LoadData(filename)), filename, e.Effect)
        ElseIf e.Data.GetDataPresent(DataFormats.Bitmap) Then
            Dim image As Bitmap = DirectCast(e.Data.GetData(DataFormats.Bitmap), Bitmap)
            ' Handlers get an encoded copy of the bitmap, but the control then displays the
            ' dropped Bitmap itself, through CurrentImage.
            Dim _dropArgs As New ArtworkDropEventArgs(New QueryContext(ImageLoader.LoadData(image)), FilePath2.Empty, DragDropEffects.Copy)
            OnImageDropped(_dropArgs)
            If Not _dropArgs.Cancel Then
                Me.CurrentImage = image
            End If
        End If
    End Sub

#Region "Eventraisers, pictureboxproperty"

    ''' <summary>
    ''' The ByRef parameters are passed through, so values set by the handlers reach
    ''' OnMouseDoubleClick.
    ''' </summary>
    Protected Sub OnImageDoubleClicked(ByRef metaData As PictureInfo, ByRef title As String)
        Dim handler As ImageDoubleClickHandler = m_ImageDoubleClickHandlers
        If handler IsNot Nothing Then
            handler.Invoke(Me, metaData, title)
        End If
    End Sub


#End Region

#Region "Fields (Public)"

    Public Highlighted As Boolean = False
    Public DisplayArea As Rectangle
    Public BackgroundColor As Color = Color.Empty
    Public ImageAlignment As ContentAlignment = ContentAlignment.MiddleCenter
    Public PlaceholderAlignment As ContentAlignment = ContentAlignment.TopLeft

#End Region

#Region "Fields (Protected)"

    ''' <summary>Picture data</summary>
    Protected ImageBitmap As Bitmap = Nothing

    ''' <summary>The image data</summary>
    Protected ImageData As ByteBuffer

    Protected IsDirty As Boolean = False

#End Region

#Region "Fields (Private)"

    ''' <summary>
    ''' Multicast subscriber lists; they are changed only through the compare-exchange loops and
    ''' read once per raise.
    ''' </summary>
    Private m_ImageDropHandlers As ImageDropHandler
    Private m_ImageDoubleClickHandlers As ImageDoubleClickHandler
    Private m_ItemDragHandlers As ItemDragEventHandler

    ''' <summary>Image type</summary>
    Private m_PictureType As PictureType = PictureType.Unknown

    ''' <summary>A filename if any</summary>
    Private m_FileName As String = Nothing

    ''' <summary>The renderer</summary>
    Private m_Renderer As FileServices.AlbumArtRenderer

    ''' <summary>Image load error</summary>
    Private m_ImageError As Boolean = False

    Private m_SizeMode As PictureBoxSizeMode

    Private m_OpenDialogOnDoubleClick As Boolean

#End Region
End Class
