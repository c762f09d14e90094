' Runs a find bar inside a host Win32Control. The bar has a lazily created TextBox for the search
' text, plus a Find/Next button and a clear icon that are painted and hit-tested rather than being
' child controls. The host must pass in Bounds and forward OnMouseDown, OnPaint and ProcessCmdKey.
' The first assignment of Bounds with a positive width creates the text box, so before that
' Visible only records state. Each edit switches the caption and raises FindText. Enter, Escape,
' Tab and clicks on the icon area raise Closing for the host to handle.
Imports System.ComponentModel
Imports System.Windows.Forms

Friend Class TextFinderPanel
    Private Shared ReadOnly findLocalisation As String = Localisation.GetTranslation("Main.menu.Find", "Find")
    Private Shared ReadOnly nextLocalisation As String = Localisation.GetTranslation("Main.menu.Next", "Next")
    Private Shared ReadOnly buttonWidth As Integer
    Private Shared ReadOnly searchResetIcon As Bitmap

    ''' <summary>
    ''' The button is sized to the wider of the two captions plus 12 scaled pixels, so switching
    ''' between Find and Next never resizes the layout. For example, captions 30 and 34 pixels wide
    ''' at 96 dpi give a button width of 46.
    ''' </summary>
    Shared Sub New()
        buttonWidth = TextRenderer.MeasureText(findLocalisation, Fonts.Default).Width
        Dim w As Integer = TextRenderer.MeasureText(nextLocalisation, Fonts.Default).Width
        If w > buttonWidth Then buttonWidth = w
        buttonWidth += Display.DpiScaledPx(12)

        ' The icon is built once, when the type loads, from the theme colours current at that
        ' moment.
        searchResetIcon = ImageGenerator.GetCloseButton(Settings.CurrentTheme.Colors.Controls.InputControl.Default, False)
    End Sub

    Private ReadOnly parent As Win32Control

#Region " Initialisation "
    Private isInitialised As Boolean = False
#End Region

#Region " Variables "
    Private visibleValue As Boolean = True
#End Region

#Region " Constructor "
    Public Sub New(parent As Win32Control)
        Me.parent = parent
        Me.buttonText = findLocalisation
    End Sub
#End Region

#Region " Public Properties "
    Public Property Visible As Boolean
        Get
            Return Me.visibleValue
        End Get
        Set(value As Boolean)
            If value = Me.visibleValue Then Return
            Me.visibleValue = value
            Me.SetVisible(Me.visibleValue)
        End Set
    End Property
    ''' <summary>
    ''' Hiding removes the text box from the host. Showing does nothing until Bounds has created the
    ''' box. Once it exists, it is re-added and brought to the front so the host's own painting does
    ''' not cover it.
    ''' </summary>
    Public Sub SetVisible(value As Boolean)
        If value = False Then
            Me.parent.Controls.Remove(Me.textInputControl)
            Return
        End If
        If Me.textInputControl Is Nothing Then Return
        Me.parent.Controls.Add(Me.textInputControl)
        Me.textInputControl.Visible = True
        Me.textInputControl.BringToFront()
    End Sub

    Private boundsValue As Rectangle
    Public Property Bounds As Rectangle
        Get
            Return Me.boundsValue
        End Get
        Set(value As Rectangle)
            ' Repeated and non-positive widths are ignored, so a collapsed layout never creates
            ' the text box or lays it out with a negative width.
            If value = Me.boundsValue OrElse value.Width <= 0 Then Return
            Me.boundsValue = value
            ' On first sizing, the handlers are attached before Initialise runs. The box joins the
            ' host only if the bar is currently meant to be visible.
            If Me.isInitialised = False Then
                Me.isInitialised = True
                Me.textInputControl = New Controls.TextBox()
                Me.textInputControl.Padding = New Padding(2, 1, 2, 1)
                Me.textInputControl.ShowBorders = False
                Me.SetFindButtonBounds()
                AddHandler Me.textInputControl.KeyDown, AddressOf Me.textInputControl_KeyDown
                AddHandler Me.textInputControl.TextChanged, AddressOf Me.textInputControl_TextChanged
                Me.textInputControl.Initialise()
                If Me.visibleValue Then Me.parent.Controls.Add(Me.textInputControl)
            Else
                Me.SetFindButtonBounds()
            End If
        End Set
    End Property
    Public ReadOnly Property Height As Integer
        Get
            Return Me.boundsValue.Height
        End Get
    End Property
#End Region
    Public Event FindText(sender As Object, e As FindTextEventArgs)
    Public Event Closing As EventHandler

#Region " Private Properties "
    ''' <summary>
    ''' The button starts after a 20-pixel strip to the right of the text box, which OnPaint fills
    ''' with the input colour. This property reads textInputControl, so it must not be used before
    ''' Bounds has created it.
    ''' </summary>
    Private ReadOnly Property SearchButtonBounds As Rectangle
        Get
            Return New Rectangle(textInputControl.Right + Display.DpiScaledPx(20), Me.Bounds.Y + Display.DpiScaledPx(3), buttonWidth, Display.DefaultFontHeight + Display.DpiScaledPx(3))
        End Get
    End Property
    Private ReadOnly Property CloseButtonBounds As Rectangle
        Get
            ' The icon sits just inside that strip, vertically centred with integer division. For
            ' example, a box 21 pixels high with a 16-pixel icon places it 2 pixels below the box
            ' top.
            Return New Rectangle(Me.textInputControl.Right + Display.DpiScaledPx(1), Me.textInputControl.Top + ((Me.textInputControl.Height - Display.IconSize) \ 2), Display.IconSize, Display.IconSize)
        End Get
    End Property
#End Region

#Region " Public Methods "
    ''' <summary>
    ''' Clicking the button searches immediately and returns focus to the text box. The icon area
    ''' raises Closing even when the icon is not drawn because the text is empty.
    ''' </summary>
    Public Sub OnMouseDown(e As MouseEventArgs)
        If Me.Visible = False Then Return
        If Me.SearchButtonBounds.Contains(e.Location) Then
            Me.ExecuteFindText()
            Me.textInputControl.Focus()
        ElseIf Me.CloseButtonBounds.Contains(e.Location) Then
            RaiseEvent Closing(Me, EventArgs.Empty)
        End If
    End Sub
    ''' <summary>
    ''' Tab closes the bar and passes a KeyEventArgs so the handler can tell it apart from a click.
    ''' Returning True consumes the key.
    ''' </summary>
    Public Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        If Me.Visible AndAlso keyData = Keys.Tab Then
            RaiseEvent Closing(Me, New KeyEventArgs(Keys.Tab))
            Return True
        End If
        Return False
    End Function
    Public Sub OnPaint(e As PaintEventArgs)
        If Me.Visible = False Then Return
        ' Everything is drawn into an off-screen bitmap, then rendered within the panel bounds and
        ' clipped to the invalidated area.
        Dim paintImage As New Win32.BitmapGraphicHandler(Sub(g)
                                                       Settings.CurrentTheme.Colors.Panel.BarHeader.Default.FillRectangle(g, Me.Bounds)
                                                       Settings.CurrentTheme.Colors.Controls.InputControl.Default.FillRectangle(g, New Rectangle(textInputControl.Right, textInputControl.Top, Display.DpiScaledPx(20), textInputControl.Height))
                                                       If textInputControl.Text.Length > 0 Then
                                                           g.DrawImage(searchResetIcon, CloseButtonBounds.Location)
                                                       End If

                                                       Dim bColor, fColor As Color
                                                       ' A theme-defined find-button colour takes priority.
                                                       ' Otherwise the back colour is blended from the
                                                       ' standard button colour and the host background
                                                       ' with factor 0.2. The text colour is blended
                                                       ' against that back colour with factor 0.35 when its
                                                       ' brightness is below 0.3, and 0.6 otherwise.
                                                       If Settings.CurrentTheme.Colors.Controls.FindButton.BackColor.IsEmpty = False Then
                                                           bColor = Settings.CurrentTheme.Colors.Controls.FindButton.BackColor
                                                           fColor = Settings.CurrentTheme.Colors.Controls.FindButton.ForeColor
                                                       Else
                                                           bColor = ColorElement.GetMidColor(Settings.CurrentTheme.Colors.Controls.Button.Default.BackColor, Me.parent.BackColor, 0.2)
                                                           fColor = ColorElement.GetMidColor(Settings.CurrentTheme.Colors.Controls.Button.Default.ForeColor, bColor, If(bColor.GetBrightness() < 0.3, 0.35, 0.6))
                                                       End If

                                                       Using myBackBrush As New SolidBrush(bColor)
                                                           g.FillRectangle(myBackBrush, Me.SearchButtonBounds)
                                                       End Using
                                                       TextRendering.DrawText(g, Me.buttonText, Fonts.Default, fColor, Me.SearchButtonBounds, ContentAlignment.MiddleCenter, TextPaddingStyle.Standard, TextTrimStyle.Clip)
                                                   End Sub)
        Win32.drawingBuffer.Render(e.Graphics, paintImage, Me.Bounds, e.ClipRectangle)
    End Sub
    Public Sub Focus()
        If Me.textInputControl Is Nothing Then Return
        ' Clearing runs with TextChanged detached, so it raises no FindText; the caption is reset
        ' to Find here.
        RemoveHandler Me.textInputControl.TextChanged, AddressOf Me.textInputControl_TextChanged
        Me.textInputControl.Text = ""
        AddHandler Me.textInputControl.TextChanged, AddressOf Me.textInputControl_TextChanged
        ' Both regions are invalidated because the caption and the icon's visibility both depend
        ' on whether there is text.
        If Me.buttonText <> findLocalisation Then
            Me.buttonText = findLocalisation
            Me.parent.Invalidate(Me.SearchButtonBounds)
            Me.parent.Invalidate(Me.CloseButtonBounds)
        End If
        Me.textInputControl.Focus()
    End Sub
#End Region

#Region " Positioning "
    Private Sub SetFindButtonBounds()
        If Me.textInputControl Is Nothing Then Return
        ' The input width is the panel width minus the button width, the 20-pixel strip and 4
        ' pixels of margin. At 96 dpi a 300-pixel panel with a 46-pixel button gives 300 - 46 - 20
        ' - 4 = 230.
        Dim inputBounds As Rectangle = New Rectangle(Me.Bounds.X + Display.DpiScaledPx(2), Me.Bounds.Y + Display.DpiScaledPx(3), Me.Bounds.Width - buttonWidth - Display.DpiScaledPx(20) - Display.DpiScaledPx(4), Display.DefaultFontHeight + Display.DpiScaledPx(3))
        If Me.Bounds.Height < Display.DefaultFontHeight + Display.DpiScaledPx(9) Then inputBounds.Height -= 1 'make further adjustments to look better if the bounds are smaller
        ' Assigning only on change avoids relayout of the text box on every bounds update.
        If inputBounds <> Me.textInputControl.Bounds Then Me.textInputControl.Bounds = inputBounds
    End Sub
#End Region

#Region " Search Input Control "
    Private Sub textInputControl_KeyDown(sender As Object, e As KeyEventArgs)
        Select Case e.KeyCode
            ' Suppressing the key stops the text box acting on it. Both keys close the bar, and
            ' the handler can read e.KeyCode to tell Enter from Escape.
            Case Keys.Enter, Keys.Escape
                e.Handled = True
                e.SuppressKeyPress = True
                RaiseEvent Closing(Me, e)
        End Select
    End Sub
    Private Sub textInputControl_TextChanged(sender As Object, e As Controls.TextChangedEventArgs)
        ' Empty text shows Find and any text shows Next, matching the repeated searches that
        ' follow each edit.
        Dim newText As String = If(Me.textInputControl.Text.Length = 0, findLocalisation, nextLocalisation)
        If newText <> Me.buttonText Then
            Me.buttonText = newText
            Me.parent.Invalidate(Me.SearchButtonBounds)
            Me.parent.Invalidate(Me.CloseButtonBounds)
        End If
        ' A search runs on every edit, but ExecuteFindText skips empty text, so deleting the last
        ' character raises no FindText.
        Me.ExecuteFindText()
    End Sub
    Private Sub ExecuteFindText()
        If Me.textInputControl.Text.Length > 0 Then RaiseEvent FindText(Me, New FindTextEventArgs(Me.textInputControl.Text))
    End Sub
    Private Sub closeMenuItem_Click(sender As Object, e As EventArgs)
        RaiseEvent Closing(Me, EventArgs.Empty)
    End Sub
#End Region

#Region "Private variables"
    Private textInputControl As Controls.TextBox
    Private buttonText As String
#End Region

End Class

''' <summary>
''' Carries the search text. Because it derives from CancelEventArgs, handlers can set Cancel,
''' although the panel never reads it after raising the event.
''' </summary>
Friend NotInheritable Class FindTextEventArgs
    Inherits CancelEventArgs

    Public Text As String

    Public Sub New(text As String)
        Me.Text = text
    End Sub
End Class
