''' <summary>
''' Paints menus and tool strips from the colours in BarImageRenderer.Shell.PenPalette. When
''' BarImageRenderer.ThemeOptions.xws is set, most hooks fall back to the professional base
''' rendering, and ThemeColorTable takes UseSystemColors from the same flag. With it clear,
''' backgrounds, borders, check marks, text and arrows are drawn or coloured from palette entries,
''' while the top menu strip is mostly left to the base class. The nested table feeds the base class
''' the palette colours it still draws with, and the shared _tintedImages cache keeps each check
''' image from being tinted more than once.
''' </summary>
Friend NotInheritable Class ThemedToolStripRenderer
    Inherits ToolStripProfessionalRenderer

    ''' <summary>
    ''' Shared by every renderer instance: maps each check bitmap to itself and serves as a set of
    ''' bitmaps already passed to ImageLoader.ezz, so none is passed twice; the same bitmap object
    ''' is drawn afterwards.
    ''' </summary>
    Private Shared ReadOnly _tintedImages As New Dictionary(Of Bitmap, Bitmap)()

    Public Sub New()
        ' The base renderer reads its gradient, border and separator colours from this table.
        MyBase.New(New ThemeColorTable())
    End Sub

    Protected Overrides Sub OnRenderToolStripBackground(ByVal e As ToolStripRenderEventArgs)
        ' The base draws when xws is set or for the top menu strip; drop-down menus are cleared to
        ' xzt and other strips to their own BackColor, so no gradient is drawn.
        If BarImageRenderer.ThemeOptions.xws OrElse TypeOf e.ToolStrip Is ToolStripHost.TopMenuStrip Then
            MyBase.OnRenderToolStripBackground(e)
        Else
            If TypeOf e.ToolStrip Is ToolStripDropDownMenu Then
                e.Graphics.Clear(BarImageRenderer.Shell.PenPalette.xzt)
            Else
                e.Graphics.Clear(e.ToolStrip.BackColor)
            End If
        End If
    End Sub

    Protected Overrides Sub OnRenderItemCheck(ByVal e As ToolStripItemImageRenderEventArgs)
        ' Base check drawing is kept only when both xzy.gyp and yae.gyp are empty. Otherwise the
        ' box grows one pixel left, top and right with the bottom unchanged: ImageRectangle (4, 2,
        ' 16, 16) becomes (3, 1, 18, 17).
        If BarImageRenderer.Shell.PenPalette.xzy.gyp.IsEmpty AndAlso BarImageRenderer.Shell.PenPalette.yae.gyp.IsEmpty Then
            MyBase.OnRenderItemCheck(e)
        Else
            Dim checkedBackgroundRect As New Rectangle(e.ImageRectangle.X - 1, e.ImageRectangle.Y - 1, e.ImageRectangle.Width + 2, e.ImageRectangle.Height + 1)
            ' At large display scale in a PlacedContextMenu the box loses a pixel on each side, so
            ' width 18 becomes 16.
            If DisplayScale.IsLargeScale() AndAlso TypeOf e.ToolStrip Is PlacedContextMenu Then
                checkedBackgroundRect.Inflate(-1, 0)
            End If
            ' An empty xzy.gyp here means yae.gyp is set, and fixed greys are used; otherwise a
            ' selected item takes the xzz pair and an unselected one the xzy pair, gyq for fill
            ' and gyp for border.
            Dim backColor = If(BarImageRenderer.Shell.PenPalette.xzy.gyp.IsEmpty, Color.FromArgb(200, 200, 200), If(e.Item.Selected, BarImageRenderer.Shell.PenPalette.xzz.gyq, BarImageRenderer.Shell.PenPalette.xzy.gyq))
            Using backgroundBrush As New SolidBrush(backColor)
                e.Graphics.FillRectangle(backgroundBrush, checkedBackgroundRect)
            End Using
            Dim borderColor = If(BarImageRenderer.Shell.PenPalette.xzy.gyp.IsEmpty, Color.FromArgb(70, 70, 70), If(e.Item.Selected, BarImageRenderer.Shell.PenPalette.xzz.gyp, BarImageRenderer.Shell.PenPalette.xzy.gyp))
            Using borderPen As New Pen(borderColor)
                e.Graphics.DrawRectangle(borderPen, checkedBackgroundRect)
            End Using
            ' Tinting needs a colour in xzy.gyt and a Bitmap image; anything else is drawn
            ' untinted.
            If Not BarImageRenderer.Shell.PenPalette.xzy.gyt.IsEmpty AndAlso TypeOf e.Image Is Bitmap Then
                Dim checkImage As Bitmap = CType(e.Image, Bitmap)
                If Not _tintedImages.ContainsKey(checkImage) Then
                    ImageLoader.ezz(checkImage, BarImageRenderer.Shell.PenPalette.xzy.gyt)
                    _tintedImages.Add(checkImage, checkImage)
                End If
                e.Graphics.DrawImage(checkImage, e.ImageRectangle.Location)
            Else
                e.Graphics.DrawImage(e.Image, e.ImageRectangle.Location)
            End If
        End If
    End Sub

    Protected Overrides Sub OnRenderToolStripBorder(ByVal e As ToolStripRenderEventArgs)
        If BarImageRenderer.ThemeOptions.xws OrElse TypeOf e.ToolStrip Is ToolStripHost.TopMenuStrip Then
            MyBase.OnRenderToolStripBorder(e)
        Else
            ' An empty ConnectedArea means a free-standing strip, outlined one pixel inside its
            ' bounds. For a drop-down joined to its owner, the top edge starts at
            ' ConnectedArea.Right to leave the joint open: width 100 and ConnectedArea.Right 40
            ' give a top line from x 40 to 99.
            If e.ConnectedArea.IsEmpty Then
                Using borderPen As New Pen(BarImageRenderer.Shell.PenPalette.xzr)
                    e.Graphics.DrawRectangle(borderPen, New Rectangle(0, 0, e.AffectedBounds.Width - 1, e.AffectedBounds.Height - 1))
                End Using
            Else
                Using borderPen As New Pen(BarImageRenderer.Shell.PenPalette.xzr)
                    e.Graphics.DrawLine(borderPen, 0, 0, 0, e.AffectedBounds.Height - 1)
                    e.Graphics.DrawLine(borderPen, e.ConnectedArea.Right, 0, e.AffectedBounds.Width - 1, 0)
                    e.Graphics.DrawLine(borderPen, e.AffectedBounds.Width - 1, 0, e.AffectedBounds.Width - 1, e.AffectedBounds.Height - 1)
                    e.Graphics.DrawLine(borderPen, 0, e.AffectedBounds.Height - 1, e.AffectedBounds.Width - 1, e.AffectedBounds.Height - 1)
                End Using
            End If
        End If
    End Sub

    Protected Overrides Sub OnRenderMenuItemBackground(ByVal e As ToolStripItemRenderEventArgs)
        ' ArtworkMenuItem backgrounds aren't painted here; those items draw themselves through
        ' adrt in OnRenderItemText.
        If Not (TypeOf e.Item Is ArtworkMenuItem) Then
            MyBase.OnRenderMenuItemBackground(e)
        End If
    End Sub

    Protected Overrides Sub OnRenderItemText(ByVal e As ToolStripItemTextRenderEventArgs)
        ' Text colour is chosen only when xws is clear; with it set, TextColor keeps the value it
        ' arrived with.
        If Not BarImageRenderer.ThemeOptions.xws Then
            If TypeOf e.ToolStrip Is ToolStripHost.TopMenuStrip Then
                ' On the top menu strip pressed takes xzq ahead of selected's xzo; an empty
                ' palette colour leaves the incoming colour.
                If e.Item.Pressed AndAlso Not BarImageRenderer.Shell.PenPalette.xzq.IsEmpty Then
                    e.TextColor = BarImageRenderer.Shell.PenPalette.xzq
                ElseIf e.Item.Selected AndAlso Not BarImageRenderer.Shell.PenPalette.xzo.IsEmpty Then
                    e.TextColor = BarImageRenderer.Shell.PenPalette.xzo
                End If
            ElseIf TypeOf e.Item Is ToolStripButton OrElse TypeOf e.Item Is ToolStripSplitButton Then
                ' For buttons a set xss.yah on a ThemedToolStrip wins, then an empty yad means yab
                ' for every state.
                If TypeOf e.ToolStrip Is ThemedToolStrip AndAlso Not BarImageRenderer.Shell.xss.yah.IsEmpty Then
                    e.TextColor = BarImageRenderer.Shell.xss.yah
                ElseIf BarImageRenderer.Shell.PenPalette.yad.IsEmpty Then
                    e.TextColor = BarImageRenderer.Shell.PenPalette.yab
                ElseIf e.Item.Selected OrElse TypeOf e.Item Is ToolStripSplitButton AndAlso CType(e.Item, ToolStripSplitButton).Pressed Then
                    e.TextColor = BarImageRenderer.Shell.PenPalette.yae.gyt
                Else
                    e.TextColor = BarImageRenderer.Shell.PenPalette.yad
                End If
            ElseIf TypeOf e.ToolStrip Is ThemedToolStrip AndAlso Not BarImageRenderer.Shell.xss.yah.IsEmpty Then
                e.TextColor = BarImageRenderer.Shell.xss.yah
            Else
                ' Remaining items: enabled and selected use xzv if set, other enabled ones yab,
                ' disabled ones yac.
                If e.Item.Enabled Then
                    e.TextColor = If(e.Item.Selected AndAlso Not BarImageRenderer.Shell.PenPalette.xzv.IsEmpty, BarImageRenderer.Shell.PenPalette.xzv, BarImageRenderer.Shell.PenPalette.yab)
                Else
                    e.TextColor = BarImageRenderer.Shell.PenPalette.yac
                End If
            End If
        End If
        ' Artwork items return here, so they get neither the text drawing nor the selection
        ' outline below.
        Dim artworkItem = TryCast(e.Item, ArtworkMenuItem)
        If artworkItem IsNot Nothing Then
            'ArtworkMenuItem items do their own rendering
            artworkItem.adrt.Invoke(e)
            Return
        End If
        Dim topStrip = TryCast(e.ToolStrip, ToolStripHost.TopMenuStrip)
        ' A top strip held open with KeepOpen gets black GDI+ text, vertically centred with the
        ' mnemonic underline shown, ignoring the colour chosen above.
        If topStrip IsNot Nothing AndAlso topStrip.KeepOpen Then
            Using sf As New StringFormat()
                sf.HotkeyPrefix = Drawing.Text.HotkeyPrefix.Show
                sf.LineAlignment = StringAlignment.Center
                e.Graphics.DrawString(e.Text, e.TextFont, Brushes.Black, e.TextRectangle, sf)
            End Using
        ElseIf BarImageRenderer.ThemeOptions.xws Then
            MyBase.OnRenderItemText(e)
        Else
            ' Otherwise TextRenderer draws with the chosen colour and the item's own format flags.
            TextRenderer.DrawText(e.Graphics, e.Text, e.TextFont, e.TextRectangle, e.TextColor, e.TextFormat)
        End If
        If Not BarImageRenderer.ThemeOptions.xws Then
            ' Selected menu items, not on the top strip and not buttons, get an xzw outline inset
            ' two pixels each side: a 120 by 22 item gets the rectangle (2, 0, 116, 21).
            If e.Item.Selected AndAlso Not BarImageRenderer.Shell.PenPalette.xzw.IsEmpty Then
                If Not (TypeOf e.ToolStrip Is ToolStripHost.TopMenuStrip) AndAlso Not (TypeOf e.Item Is ToolStripButton) AndAlso Not (TypeOf e.Item Is ToolStripSplitButton) Then
                    Using pen = New Pen(BarImageRenderer.Shell.PenPalette.xzw)
                        e.Graphics.DrawRectangle(pen, New Rectangle(2, 0, e.Item.Width - 4, e.Item.Height - 1))
                    End Using
                End If
            End If
        End If
    End Sub

    Protected Overrides Sub OnRenderArrow(ByVal e As ToolStripArrowRenderEventArgs)
        ' Arrow colours follow the text rules: a pressed split button matches its yae.gyt text,
        ' others use xzv when selected and set, else yab, and disabled ones yac; the base draws
        ' the arrow in every case.
        If Not BarImageRenderer.ThemeOptions.xws Then
            If e.Item.Enabled Then
                Dim splitButton = TryCast(e.Item, ToolStripSplitButton)
                If splitButton IsNot Nothing AndAlso splitButton.Pressed Then
                    e.ArrowColor = BarImageRenderer.Shell.PenPalette.yae.gyt
                Else
                    e.ArrowColor = If(e.Item.Selected AndAlso Not BarImageRenderer.Shell.PenPalette.xzv.IsEmpty, BarImageRenderer.Shell.PenPalette.xzv, BarImageRenderer.Shell.PenPalette.yab)
                End If
            Else
                e.ArrowColor = BarImageRenderer.Shell.PenPalette.yac
            End If
        End If
        MyBase.OnRenderArrow(e)
    End Sub

    ''' <summary>
    ''' Each getter reads the palette on every access, so palette changes show on the next paint;
    ''' UseSystemColors is fixed from xws when the table is built.
    ''' </summary>
    Private NotInheritable Class ThemeColorTable
        Inherits ProfessionalColorTable

        Public Sub New()
            UseSystemColors = BarImageRenderer.ThemeOptions.xws
        End Sub

        Public Overrides ReadOnly Property MenuItemBorder() As Color
            Get
                Return BarImageRenderer.Shell.PenPalette.xzm
            End Get
        End Property

        ''' <summary>
        ''' Begin and end share xzn, so the selected highlight is flat rather than a gradient.
        ''' </summary>
        Public Overrides ReadOnly Property MenuItemSelectedGradientBegin() As Color
            Get
                Return BarImageRenderer.Shell.PenPalette.xzn
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemSelectedGradientEnd() As Color
            Get
                Return BarImageRenderer.Shell.PenPalette.xzn
            End Get
        End Property

        ''' <summary>
        ''' All three pressed stops share xzp for a flat fill.
        ''' </summary>
        Public Overrides ReadOnly Property MenuItemPressedGradientBegin() As Color
            Get
                Return BarImageRenderer.Shell.PenPalette.xzp
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemPressedGradientMiddle() As Color
            Get
                Return BarImageRenderer.Shell.PenPalette.xzp
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemPressedGradientEnd() As Color
            Get
                Return BarImageRenderer.Shell.PenPalette.xzp
            End Get
        End Property

        Public Overrides ReadOnly Property MenuBorder() As Color
            Get
                Return BarImageRenderer.Shell.PenPalette.xzr
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemSelected() As Color
            Get
                Return BarImageRenderer.Shell.PenPalette.xzu
            End Get
        End Property

        ''' <summary>
        ''' The image margin is a flat xzx band.
        ''' </summary>
        Public Overrides ReadOnly Property ImageMarginGradientBegin() As Color
            Get
                Return BarImageRenderer.Shell.PenPalette.xzx
            End Get
        End Property

        Public Overrides ReadOnly Property ImageMarginGradientMiddle() As Color
            Get
                Return BarImageRenderer.Shell.PenPalette.xzx
            End Get
        End Property

        Public Overrides ReadOnly Property ImageMarginGradientEnd() As Color
            Get
                Return BarImageRenderer.Shell.PenPalette.xzx
            End Get
        End Property

        ''' <summary>
        ''' Pressed checks reuse the selected colour xzz.gyq; only unselected checks use xzy.gyq.
        ''' </summary>
        Public Overrides ReadOnly Property CheckBackground() As Color
            Get
                Return BarImageRenderer.Shell.PenPalette.xzy.gyq
            End Get
        End Property

        Public Overrides ReadOnly Property CheckSelectedBackground() As Color
            Get
                Return BarImageRenderer.Shell.PenPalette.xzz.gyq
            End Get
        End Property

        Public Overrides ReadOnly Property CheckPressedBackground() As Color
            Get
                Return BarImageRenderer.Shell.PenPalette.xzz.gyq
            End Get
        End Property

        ''' <summary>
        ''' Dark and light are both yaa, so separators draw in one colour.
        ''' </summary>
        Public Overrides ReadOnly Property SeparatorDark() As Color
            Get
                Return BarImageRenderer.Shell.PenPalette.yaa
            End Get
        End Property

        Public Overrides ReadOnly Property SeparatorLight() As Color
            Get
                Return BarImageRenderer.Shell.PenPalette.yaa
            End Get
        End Property

        ''' <summary>
        ''' Selected and pressed buttons share the yae colours and look the same, gyp for borders
        ''' and gyq for fills.
        ''' </summary>
        Public Overrides ReadOnly Property ButtonSelectedBorder() As Color
            Get
                Return BarImageRenderer.Shell.PenPalette.yae.gyp
            End Get
        End Property

        Public Overrides ReadOnly Property ButtonSelectedGradientBegin() As Color
            Get
                Return BarImageRenderer.Shell.PenPalette.yae.gyq
            End Get
        End Property

        Public Overrides ReadOnly Property ButtonSelectedGradientMiddle() As Color
            Get
                Return BarImageRenderer.Shell.PenPalette.yae.gyq
            End Get
        End Property

        Public Overrides ReadOnly Property ButtonSelectedGradientEnd() As Color
            Get
                Return BarImageRenderer.Shell.PenPalette.yae.gyq
            End Get
        End Property

        Public Overrides ReadOnly Property ButtonPressedBorder() As Color
            Get
                Return BarImageRenderer.Shell.PenPalette.yae.gyp
            End Get
        End Property

        Public Overrides ReadOnly Property ButtonPressedGradientBegin() As Color
            Get
                Return BarImageRenderer.Shell.PenPalette.yae.gyq
            End Get
        End Property

        Public Overrides ReadOnly Property ButtonPressedGradientMiddle() As Color
            Get
                Return BarImageRenderer.Shell.PenPalette.yae.gyq
            End Get
        End Property

        Public Overrides ReadOnly Property ButtonPressedGradientEnd() As Color
            Get
                Return BarImageRenderer.Shell.PenPalette.yae.gyq
            End Get
        End Property
    End Class

End Class
