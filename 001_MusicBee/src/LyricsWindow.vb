' Hosts the lyrics panel in a resizable window with a footer strip holding Save Lyrics and Cancel
' Edit buttons, a timestamp hint, and minus/plus font buttons. The constructor restores the saved
' bounds, builds the footer and wires the events. RefitControls recomputes the panel and footer
' layout whenever the client area changes. The panel's BeforeEdit and AfterEdit events show and
' hide the edit buttons and hint, and every move or resize writes the window bounds back under
' "Lyr.Bounds".
Imports MusicBee.Controls

Partial Friend NotInheritable Class LyricsWindow
  Inherits Form

#Region "Fields"
  Private ReadOnly mouseHandler As New MouseMessageFilter(Me)
  ''' <summary>
  ''' Hint painted in the footer while editing, built once in the constructor from the current key
  ''' binding.
  ''' </summary>
  Private timestampMessage As String
  ''' <summary>
  ''' Set by BeforeEdit and cleared by AfterEdit; OnPaint draws timestampMessage only while it is
  ''' True.
  ''' </summary>
  Private timestampMessageVisible As Boolean = False
#End Region

#Region "Initialisation"
  Public Sub New()
    MyBase.New(True)

    ' With nothing playing the title is the plain "Lyrics"; otherwise it names the current file's
    ' artist and title.
    Dim mf As Media.MediaFile = Media.Player.CurrentMedia
    If mf Is Nothing Then
      Me.Text = Localisation.GetTranslation("Lyr.msg.Lyrics", "Lyrics")
    Else
      Me.Text = String.Format(Localisation.GetTranslation("Lyr.msg.Lyfo0", "Lyrics for {0}"), mf(Media.TagCode.ArtistAndTitle))
    End If
    Me.MinimizeBox = True
    Me.MaximizeBox = False

    Dim bounds As Rectangle = Settings.DialogStateSettings.GetValue(Of Rectangle)("Lyr.Bounds")

    ' An empty rectangle means no bounds were saved, so the client area is sized to a 318x379
    ' scaled panel plus the footer strip, and the default window location is used.
    If bounds.IsEmpty Then
      lyricsPanel.Size = Display.GetDpiScaledSize(New Size(318, 379))
      lyricsPanel.Location = Me.SetClientSize(New Size(lyricsPanel.Width, lyricsPanel.Height + Display.DpiScaledPx(3) + Display.DefaultFontHeight))
      bounds.Location = MusicBeeApplication.DefaultWindowLocation
    Else
      ' Only the saved size is applied here; the saved location is applied by SetBoundedLocation
      ' below.
      Me.Size = bounds.Size
      lyricsPanel.Location = Me.ClientRectangle.Location
    End If

    saveLyrics.Text = Localisation.GetTranslation("Lyr.btn.SaLy", "Save Lyrics")
    saveLyrics.Font = Fonts.Small
    saveLyrics.DisableNativeButton = True
    saveLyrics.Visible = False
    cancelEdit.Text = Localisation.GetTranslation("Lyr.btn.CaEd", "Cancel Edit")
    cancelEdit.Font = Fonts.Small
    cancelEdit.DisableNativeButton = True
    cancelEdit.Visible = False

    plusFont.DisableNativeButton = True

    minusFont.DisableNativeButton = True

    Me.Controls.AddRange(New Control() {lyricsPanel, saveLyrics, cancelEdit, minusFont, plusFont})

    saveLyrics.Initialise()
    cancelEdit.Initialise()
    plusFont.Initialise()
    minusFont.Initialise()

    Form.SetBoundedLocation(Me, bounds.Location, True)
    Me.RefitControls()

    lyricsPanel.UpdateConfiguration(False)

    ' Keys compares to Nothing as Keys.None, so the hint names the bound key if there is one and
    ' otherwise falls back to the translated Ctrl-T text.
    Dim editKey As Keys = KeyboardHandler.GetKey(ApplicationCommand.EditTimestamp)
    If editKey <> Nothing Then
      timestampMessage = "press " & KeyCommandPair.KeyLabel(editKey) & " to add a timestamp"
    Else
      timestampMessage = Localisation.GetTranslation("Lyr.msg.pCtaat", "press Ctrl-T to add a timestamp")
    End If

    AddHandler saveLyrics.Click, AddressOf saveLyrics_Click
    AddHandler cancelEdit.Click, AddressOf cancelEdit_Click
    AddHandler minusFont.Paint, AddressOf minusFont_Paint
    AddHandler minusFont.Click, AddressOf minusFont_Click
    AddHandler plusFont.Paint, AddressOf plusFont_Paint
    AddHandler plusFont.Click, AddressOf plusFont_Click
    AddHandler lyricsPanel.BeforeEdit, AddressOf lyricsPanel_BeforeEdit
    AddHandler lyricsPanel.AfterEdit, AddressOf lyricsPanel_AfterEdit
    AddHandler Media.PlayManager.PlayStarted, AddressOf PlayManager_PlayStarted
  End Sub
#End Region

#Region "Methods"
  Public Sub SetLyricsEnlargedFont(ByVal enlarge As Boolean)
    Me.lyricsPanel.SetEnlargedFont(enlarge)
  End Sub

  ''' <summary>
  ''' A minimised window is skipped so its position is not stored and later restored.
  ''' </summary>
  Protected Overrides Sub OnLocationChanged(ByVal e As EventArgs)
    If Me.WindowState <> FormWindowState.Minimized Then
      Settings.DialogStateSettings.SetValue("Lyr.Bounds", Me.Bounds)
    End If
  End Sub

  ''' <summary>
  ''' The constructor calls RefitControls itself, so this only relayouts and saves bounds once the
  ''' handle exists.
  ''' </summary>
  Protected Overrides Sub OnLayoutSizeChanged(ByVal invalidatedHorizontalArea As Rectangle, ByVal invalidatedVerticalArea As Rectangle)
    If Me.IsHandleCreated Then
      Me.RefitControls()
      Settings.DialogStateSettings.SetValue("Lyr.Bounds", Me.Bounds)
    End If
  End Sub
#End Region

#Region "Private methods"
  ''' <summary>
  ''' The footer strip is 3 scaled px plus the default font height tall and sits at the bottom of
  ''' the client area; the lyrics panel fills everything above it.
  ''' </summary>
  Private Sub RefitControls()
    Dim bounds As Rectangle = Me.ClientRectangle
    bounds.Height -= Display.DpiScaledPx(3) + Display.DefaultFontHeight
    lyricsPanel.Bounds = bounds

    bounds.Y = bounds.Bottom
    Dim buttonBounds As Rectangle
    buttonBounds.Width = Display.DpiScaledPx(60)
    ' buttonBounds starts as all zeros, so Save Lyrics sits at the left client edge. Cancel Edit
    ' follows 1 px to its right.
    buttonBounds.X += Me.ClientRectangle.Left
    buttonBounds.Y = bounds.Y
    buttonBounds.Height = Display.DpiScaledPx(3) + Display.DefaultFontHeight
    saveLyrics.Bounds = buttonBounds
    buttonBounds.X = buttonBounds.Right + Display.DpiScaledPx(1)
    cancelEdit.Bounds = buttonBounds

    ' Example with client width 400 and unscaled pixels: plus sits at X 382 (400 - 18), minus at
    ' 363 (382 - 19), leaving a 1 px gap between the 18 px buttons.
    buttonBounds.Width = Display.DpiScaledPx(18)
    buttonBounds.X = Me.ClientRectangle.Right - buttonBounds.Width
    ' Both font buttons depend only on the client right edge and footer position, so minus is
    ' moved only when plus moves.
    If plusFont.Bounds <> buttonBounds Then
      plusFont.Bounds = buttonBounds
      buttonBounds.X -= Display.DpiScaledPx(19)
      minusFont.Bounds = buttonBounds
    End If
  End Sub

  Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
    MyBase.OnPaint(e)

    Dim r As Rectangle = Me.ClientRectangle
    ' Fills the footer from the panel's bottom to the client bottom, behind the buttons and hint.
    Settings.CurrentTheme.Colors.InputPanel.Default.FillRectangle(e.Graphics, New Rectangle(r.X, lyricsPanel.Bottom, r.Width, r.Height - (lyricsPanel.Bottom - r.Top)))

    If Me.timestampMessageVisible Then
      ' The hint starts 8 scaled px right of Cancel Edit, so its position follows that button's
      ' layout.
      Settings.CurrentTheme.Colors.Controls.MessageHighlight.DrawText(e.Graphics, Me.timestampMessage, Fonts.Small, New Point(cancelEdit.Right + Display.DpiScaledPx(8), lyricsPanel.Bottom + Display.DpiScaledPx(3)), TextPaddingStyle.Standard)
    End If
  End Sub
#End Region

#Region "UI Events"
  Private Sub saveLyrics_Click(ByVal sender As Object, ByVal e As EventArgs)
    Me.lyricsPanel.Save()
  End Sub

  Private Sub cancelEdit_Click(ByVal sender As Object, ByVal e As EventArgs)
    Me.lyricsPanel.CancelEdit()
  End Sub

  ''' <summary>
  ''' Draws a minus glyph as one horizontal line at y 10 from x 5 to 12.
  ''' </summary>
  Private Sub minusFont_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
    Using p As New Pen(Settings.CurrentTheme.Colors.Controls.Button.Default.ForeColor)
      e.Graphics.DrawLine(p, Display.DpiScaledPx(5), Display.DpiScaledPx(10), Display.DpiScaledPx(12), Display.DpiScaledPx(10))
    End Using
  End Sub

  ''' <summary>
  ''' Minus and plus switch between two fixed sizes, normal and enlarged, rather than stepping.
  ''' </summary>
  Private Sub minusFont_Click(ByVal sender As Object, ByVal e As EventArgs)
    lyricsPanel.SetEnlargedFont(False)
  End Sub

  Private Sub plusFont_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
    Using p As New Pen(Settings.CurrentTheme.Colors.Controls.Button.Default.ForeColor)
      ' A horizontal line at y 10 crossed by a vertical line at x 9, both spanning about 8 px,
      ' forms the plus glyph.
      e.Graphics.DrawLine(p, Display.DpiScaledPx(5), Display.DpiScaledPx(10), Display.DpiScaledPx(13), Display.DpiScaledPx(10))
      e.Graphics.DrawLine(p, Display.DpiScaledPx(9), Display.DpiScaledPx(7), Display.DpiScaledPx(9), Display.DpiScaledPx(13))
    End Using
  End Sub

  Private Sub plusFont_Click(ByVal sender As Object, ByVal e As EventArgs)
    lyricsPanel.SetEnlargedFont(True)
  End Sub

  ''' <summary>
  ''' Invalidate is needed because the hint is painted by the form, not by a control that redraws
  ''' itself.
  ''' </summary>
  Private Sub lyricsPanel_BeforeEdit(ByVal sender As Object, ByVal e As EventArgs)
    saveLyrics.Visible = True
    cancelEdit.Visible = True
    timestampMessageVisible = True
    Me.Invalidate()
  End Sub

  ''' <summary>
  ''' Reverses BeforeEdit: hides both edit buttons and repaints without the hint.
  ''' </summary>
  Private Sub lyricsPanel_AfterEdit(ByVal sender As Object, ByVal e As EventArgs)
    saveLyrics.Visible = False
    cancelEdit.Visible = False
    timestampMessageVisible = False
    Me.Invalidate()
  End Sub

  ''' <summary>
  ''' Keeps the title in step with playback by naming each newly started file.
  ''' </summary>
  Private Sub PlayManager_PlayStarted(ByVal file As Media.MediaFile)
    MyBase.Text = String.Format(Localisation.GetTranslation("Lyr.msg.Lyfo0", "Lyrics for {0}"), file(Media.TagCode.ArtistAndTitle))
  End Sub
#End Region
End Class
