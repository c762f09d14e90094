' A text box whose selector button opens a floating template editor for naming templates. A shared
' static constructor sorts the display fields into groups once. Each opening builds a new dialog
' from the text box's flags, default value and example file, and only one dialog is kept open at a
' time. The dialog inserts field tags or function snippets at the caret and validates the
' template. It can show a preview grid of formatted results, and writes the text back to the
' owning text box on save. An application-wide message filter lets the header drag the dialog,
' closes it on Escape, and forwards wheel scrolling to the field list.
Imports MusicBee.Media

Namespace Controls
Class TemplateBuilderTextBox : Inherits TextBox

#Region "Components\Menus"

  Private NotInheritable Class TemplateBuilderDialog : Inherits PopupContainer : Implements IMessageFilter

#Region "Static"

    ''' <summary>
    ''' The single open editor. Edit disposes any earlier one before replacing it, and Dispose sets
    ''' this back to Nothing.
    ''' </summary>
    Shared dialog As TemplateBuilderDialog
    ''' <summary>
    ''' Snippets listed in function mode. Their order must match the numbered cases in
    ''' fieldsControl_FieldAdded, which insert the snippet with the same position.
    ''' </summary>
    Shared ReadOnly allFunctions As New List(Of String) (New String () {
    "$Contains(field,search)","$Date(field,format)","$First(field)","$Group(field,2)",
    "$If(field1=field2,text,text)","$IsMatch(field,regex)","$IsNull(field,text,field)","$Left(field,1)","$Lower(field)",
    "$Pad(field,2)","$RemoveSortWords(field)","$Replace(field,search,text)","$RxReplace(field,regex,text)",
    "$Right(field,1)","$RomanNumerals(field)","$RSplit(field,search,index)","$RxSplit(field,regex,index)",
    "$Split(field,search,index)","$Sort(field)","$Trim(field)","$Upper(field)"})

    ''' <summary>
    ''' Display fields sorted once into groups. The groups a given dialog offers depend on its
    ''' NamingTemplateFlags. commonFields are always listed first.
    ''' </summary>
    Shared ReadOnly commonFields As New List(Of Field)
    Shared ReadOnly virtualFields As New List(Of Field)
    Shared ReadOnly filenameFields As New List(Of Field)
    Shared ReadOnly standardFields As New List(Of Field)
    Shared ReadOnly filenamingFields As New List(Of Field)

    Shared ReadOnly closeImage As Bitmap
    Shared ReadOnly closeImageHighlighted As Bitmap
    Shared ReadOnly previewText As String

    Shared Sub New()
      previewText = Localisation.GetTranslation("Main.btn.Preview", "Preview")

      'process fields
      Dim displayFields As List(Of Field) = Fields.GetValues(FieldOperations.Display, True)
      ' Each field lands in one group path. Artwork is dropped. The common fields go only to
      ' commonFields. Virtual tags go only to virtualFields. File name and extension go only to
      ' filenameFields, because Continue For skips standardFields. Every other field reaches
      ' standardFields, and the inner Select only decides whether it also joins filenamingFields.
      For i As Integer = 0 To displayFields.Count - 1
        Select Case displayFields(i).Code
          Case TagCode.Artwork : Continue For
          Case TagCode.Album, TagCode.AlbumArtist, TagCode.Artist, TagCode.Composer, TagCode.DiscAndTrackNo, TagCode.Genre, TagCode.Title,
               TagCode.TrackNo, TagCode.Year
            commonFields.Add(displayFields(i))
          Case Else
            If File.Tagging.VirtualTags.GetTagIndex(displayFields(i).Code) <> -1 Then
              virtualFields.Add(displayFields(i))
            Else
              Select Case displayFields(i).Code
                Case TagCode.FileName, TagCode.FileExtension : filenameFields.Add(displayFields(i)) : Continue For
                Case TagCode.FileUrl, TagCode.FileDateModified, TagCode.FileLastPlayed, TagCode.FilePlayCount, TagCode.FileSkipCount, TagCode.Highlight
                  'do not show on common menu
                Case TagCode.Playlists, TagCode.Comment, TagCode.Lyrics : 'do not show on fieldsmenu
                Case TagCode.FilePath, TagCode.FolderNamesReversed, TagCode.FolderName, TagCode.FolderNamesRelative, TagCode.AlbumArtistOrArtist, TagCode.AlbumArtFolderPath 'do not show on fieldsmenu
                Case Else : filenamingFields.Add(displayFields(i))
              End Select
              standardFields.Add(displayFields(i))
            End If
        End Select
      Next
      ' EndOfField is appended after the loop, so it appears only in the standard group.
      standardFields.Add(Fields.GetValue(TagCode.EndOfField))

      'close buttons
      Dim cbColors As New ColorElement With
      {
         .BorderColor = Settings.CurrentTheme.Colors.Panel.Header.Default.Item(0.5),
        .BackColor = Settings.CurrentTheme.Colors.Panel.Header.Default.BackColor,
        .ForeColor = Settings.CurrentTheme.Colors.Panel.Header.Default.Item(0.8)
      }
      ' Both close images share the border and glyph colours. The highlighted one differs only by
      ' a darker header background.
      closeImage = ImageGenerator.GetCloseButton(cbColors, False)
      cbColors.BackColor = Settings.CurrentTheme.Colors.Panel.Header.Default.Item(0.15)
      closeImageHighlighted = ImageGenerator.GetCloseButton(cbColors, True)
    End Sub

    ''' <summary>
    ''' Focuses the owner box and discards any open editor first. It then opens the new one 200
    ''' pixels to the left of the box and one text row below its top, in screen coordinates.
    ''' </summary>
    Public Shared Sub Edit(ByVal owner As System.Windows.Forms.Form, ByVal textField As TextBox, ByVal includeTags As NamingTemplateFlags, Optional ByVal defaultValue As String = Nothing,
                           Optional exampleFile As MediaFile = Nothing)
      textField.Focus()
      If dialog IsNot Nothing Then dialog.Dispose()
      dialog = New TemplateBuilderDialog(textField.PointToScreen(New Point(-200, Display.DefaultFontHeight + Display.DpiScaledPx(5))),
                                         textField, includeTags, defaultValue, exampleFile)
      dialog.Show(owner)
    End Sub

#End Region

#Region "Fields\Properties"

    ''' <summary>
    ''' The dialog's own multi-line editor. Its newlines are always stripped before validating,
    ''' previewing or saving.
    ''' </summary>
    Private ReadOnly textBoxControl As New TextBox
    Private ReadOnly selectorControl As New ComboBox
    Private ReadOnly fieldsControl As FieldSelector.FieldListBox
    Private ReadOnly saveButton As New Button
    Private ReadOnly validateButton As New Button
    Private ReadOnly errorMessage As New Label
    Private previewGrid As VirtualListView
    Private previewBounds As Rectangle
    Private resultsColumn As ListView.ColumnHeader
    Private prompt As Label
    Private ReadOnly textField As TextBox
    Private ReadOnly sampleFile As MediaFile
    Private ReadOnly allFieldCodes As List(Of TagCode)
    Private closeHighlighted As Boolean = False
    ''' <summary>
    ''' Set by the first text edit. Once true, losing activation no longer closes the dialog.
    ''' </summary>
    Private isDirty As Boolean = False
    Private lastMousePos As Point
    Private previewDisplayed As Boolean = False
    ''' <summary>
    ''' Loaded once per dialog from the current tab. The grid's row count is fixed when it first
    ''' loads.
    ''' </summary>
    Private previewFiles As MediaFile() = Nothing
    Private previewTemplate As NamingConvention
    ''' <summary>
    ''' Column fields of the preview grid, after the result column. preview_GetSubItemText reads
    ''' them with an offset of one.
    ''' </summary>
    Private ReadOnly previewFields As New List(Of TagCode)

#End Region

    Private Sub New(ByVal location As Point, ByVal textField As TextBox, ByVal includeTags As NamingTemplateFlags, ByVal defaultValue As String,
                    ByVal exampleFile As MediaFile)
      MyBase.New(True)
      Me.textField = textField
      Me.sampleFile = exampleFile
      Me.SuspendLayout()
      Me.FormBorderStyle = FormBorderStyle.None
      Me.ShowInTaskbar = False
      Me.StartPosition = FormStartPosition.Manual
      Me.TabStop = False
      Me.BackColor = Settings.CurrentTheme.Colors.InputPanel.Default.BackColor

      'size
      Dim dialogSize As New Size(Display.GetFontScaledWidth(700), Display.DpiScaledPx(8) + TextBox.DefaultHeight + 9 * (Display.DefaultFontHeight + Display.DpiScaledPx(5)))
      Dim dialogTextBoxHeight As Integer = dialogSize.Height - (Display.DpiScaledPx(2) + TextBox.DefaultHeight + Display.DpiScaledPx(3) + 1)

      Me.Size = dialogSize
      Form.SetBoundedLocation(Me, location, True)

      'textbox control
      textBoxControl.ShowBorders = False
      textBoxControl.Bounds = New Rectangle(2, 2 + TextBox.DefaultHeight + 2, Display.GetFontScaledWidth(520) - 2, dialogTextBoxHeight - Button.DefaultHeight)
      textBoxControl.MultiLine = True
      textBoxControl.Font = Fonts.Default
      ' The owner's text wins. The default value is used only when the owner box is empty.
      textBoxControl.Text = If(textField.Text.Length = 0, defaultValue, textField.Text)
      textBoxControl.AutoHideScrollBars = True
      textBoxControl.Initialise()
      If textField.Text.Length = 0 AndAlso Not String.IsNullOrEmpty(defaultValue) Then textBoxControl.Select() Else textBoxControl.Select(textBoxControl.Text.Length, 0)

      'selector control
      selectorControl.ShowHighlightColor = False
      selectorControl.ShowBorders = False
      selectorControl.Padding = New Padding(8, 4, 4, 4)
      selectorControl.Bounds = New Rectangle(textBoxControl.Right + 1, 2, dialogSize.Width - (textBoxControl.Right + 1 + 1), TextBox.DefaultHeight)
      selectorControl.DropDownStyle = ComboBoxStyle.DropDownList
      ' Function Selector is offered only when the FilenameTag or VirtualTags flag is set. Index 0
      ' is always Field Selector.
      selectorControl.AddItems(If((includeTags And NamingTemplateFlags.FilenameTag) = 0 AndAlso (includeTags And NamingTemplateFlags.VirtualTags) = 0, { _
                                 Localisation.GetTranslation("TB.menu.FieSel", "Field Selector")}, { _
                                 Localisation.GetTranslation("TB.menu.FieSel", "Field Selector"), Localisation.GetTranslation("TB.menu.FunSel", "Function Selector")}))
      selectorControl.SelectedIndex = 0
      selectorControl.TabStop = False
      selectorControl.Initialise()

      'fields control
      fieldsControl = New FieldSelector.FieldListBox("AllItems", True, False, Display.IconSize)
      fieldsControl.ScrollBars = ScrollBars.Vertical
      fieldsControl.Bounds = New Rectangle(selectorControl.Left, textBoxControl.Top, selectorControl.Width - 1, dialogTextBoxHeight)
      fieldsControl.TabStop = False
      fieldsControl.Initialise()

      'fields
      Dim fieldList As New List(Of Field)
      ' StandardTags takes precedence. FileNamingTags is used only when StandardTags is absent.
      If (includeTags And NamingTemplateFlags.StandardTags) <> 0 Then fieldList.AddRange(standardFields) Else _
      If (includeTags And NamingTemplateFlags.FileNamingTags) <> 0 Then fieldList.AddRange(filenamingFields)
      If (includeTags And NamingTemplateFlags.VirtualTags) <> 0 Then fieldList.AddRange(virtualFields)
      If (includeTags And NamingTemplateFlags.FilenameTag) <> 0 Then fieldList.AddRange(filenameFields)
      ' Only the flag-selected fields are sorted. The common fields are added before them
      ' unsorted, so they stay at the top of the list.
      fieldList.Sort(New FieldComparer(True))
      allFieldCodes = New List(Of TagCode)
      For i As Integer = 0 To commonFields.Count - 1
        allFieldCodes.Add(commonFields(i).Code)
      Next
      For i As Integer = 0 To fieldList.Count - 1
        allFieldCodes.Add(fieldList(i).Code)
      Next
      fieldsControl.AssignFields(allFieldCodes, 0)

      'prompt
      If String.IsNullOrEmpty(textField.Text) AndAlso String.IsNullOrEmpty(defaultValue) Then
        prompt = New Label
        prompt.Colors = Settings.CurrentTheme.Colors.Controls.InputControl
        prompt.Colors.Default.ForeColor = Settings.CurrentTheme.Colors.Controls.InputControl.Default.Item(0.4)
        prompt.Font = Fonts.Italic
        prompt.Text = Localisation.GetTranslation("TB.msg.EntForm", "Enter the template fields")
        prompt.Location = New Point(Display.DpiScaledPx(8), textBoxControl.Top)
        prompt.Initialise()
        Me.Controls.Add(prompt)
      End If

      Dim buttonWidth As Integer = Display.GetFontScaledWidth(70)

      'save button
      saveButton.Bounds = New Rectangle(textBoxControl.Right - buttonWidth, textBoxControl.Bottom + 1, buttonWidth, Button.DefaultHeight)
      saveButton.Text = Localisation.SaveValue
      saveButton.DisableNativeButton = True

      'validate button
      validateButton.Bounds = New Rectangle(saveButton.Left - 1 - buttonWidth, textBoxControl.Bottom + 1, buttonWidth, Button.DefaultHeight)
      validateButton.Text = previewText
      validateButton.DisableNativeButton = True

      'error label
      errorMessage.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
      errorMessage.TextTrimStyle = TextTrimStyle.EndEllipsis
      errorMessage.AutoSize = False
      errorMessage.Bounds = New Rectangle(Display.DpiScaledPx(5), validateButton.Top + Display.DpiScaledPx(4), validateButton.Left - Display.DpiScaledPx(20), Display.DefaultFontHeight)
      errorMessage.Initialise()

      ' The preview area starts just below the dialog's current bottom edge and is tall enough for
      ' a header and five rows.
      previewBounds = New Rectangle(1, Me.Height - 1, Me.Width - 2, Display.DefaultFontHeight + Display.DpiScaledPx(11) + (Display.DefaultFontHeight + Display.DpiScaledPx(4)) * 5)

      'init
      Me.Controls.AddRange(New Control() {textBoxControl, selectorControl, fieldsControl, validateButton, saveButton, errorMessage})
      saveButton.Initialise()
      validateButton.Initialise()
      ' If the preview would later run past the working area, the dialog is moved up now, so that
      ' showing the preview does not push it off screen.
      If Me.Bottom + previewBounds.Height > Screen.GetWorkingArea(Me).Bottom Then Me.Top = Screen.GetWorkingArea(Me).Bottom - previewBounds.Height - Me.Height
      Me.ResumeLayout()

      ' Handlers are attached only after the initial text is set. This way, loading the text
      ' neither marks the dialog dirty nor removes the prompt.
      ActiveControl = textBoxControl

      'events
      AddHandler textBoxControl.TextChanged, AddressOf textBoxControl_TextChanged
      AddHandler fieldsControl.FieldAdded, AddressOf fieldsControl_FieldAdded
      AddHandler selectorControl.SelectedIndexChanged, AddressOf selectorControl_SelectedIndexChanged
      AddHandler saveButton.Click, AddressOf saveButton_Click
      AddHandler validateButton.Click, AddressOf validateButton_Click
    End Sub

#Region "General"

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
      ' The filter is registered in OnShown. It is removed here so the application stops routing
      ' messages to a disposed form.
      Application.RemoveMessageFilter(Me)
      dialog = Nothing
      ' The grid is disposed explicitly because, while the preview is hidden, it is not among this
      ' form's controls.
      If previewGrid IsNot Nothing Then previewGrid.Dispose()
      MyBase.Dispose(disposing)
    End Sub

    Private ReadOnly Property CloseButtonBounds As Rectangle
      Get
        ' A square icon at the right end of the header, just inside the text box's right edge,
        ' centred on the title's text row.
        Return New Rectangle(textBoxControl.Right - Display.IconSize - Display.DpiScaledPx(3), Display.DpiScaledPx(5) + (Display.DefaultFontHeight - Display.IconSize) \ 2, Display.IconSize, Display.IconSize)
      End Get
    End Property

    Protected Overrides Sub OnShown(ByVal e As System.EventArgs)
      textBoxControl.Focus()
      ' The filter is added only after the dialog is shown, so drag, Escape and wheel handling
      ' start with a visible dialog.
      Application.AddMessageFilter(Me)
    End Sub

    Protected Overrides Sub OnDeactivate(ByVal e As System.EventArgs)
      ' An unedited dialog closes as soon as it is deactivated, like a drop-down.
      ' A click on its own selector's drop-down, which lies over it, takes the activation: the
      ' dialog takes it back, so the keyboard stays with its text box.
      If Bounds.Contains(MousePosition) Then
        Activate() : textBoxControl.Focus()
      ElseIf Not isDirty AndAlso Not topMostChanging Then
        Me.Dispose()
      End If
    End Sub

#End Region

#Region "Components\Menus : Overrides"

#Region "IMessageFilter Members"

    Private Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
      'move the dialog by dragging its header
      If m.Msg = 513 Then 'WM_LBUTTONDOWN
        Dim clientPos As Point = Me.PointToClient(MousePosition)
        If clientPos.X >= 0 AndAlso clientPos.Y >= 0 AndAlso clientPos.X < textBoxControl.Right - Display.IconSize - Display.DpiScaledPx(10) AndAlso clientPos.Y < textBoxControl.Top Then
          lastMousePos = MousePosition
          Capture = True
          Return True
        Else : Return False
        End If
      End If
      If m.Msg = Win32.WM_LBUTTONUP AndAlso Capture Then
        Capture = False
      ElseIf m.Msg = Win32.WM_MOUSEMOVE AndAlso Capture Then
        Dim currentMousePos As Point = MousePosition
        ' Moves the form by the pointer's change in screen position. For example, going from
        ' (100,100) to (110,95) moves it 10 right and 5 up.
        Me.Location = New Point(Me.Left + currentMousePos.X - lastMousePos.X, Me.Top + currentMousePos.Y - lastMousePos.Y)
        lastMousePos = currentMousePos
        Return True
      End If

      'select next
      If m.Msg = Win32.WM_MOUSEWHEEL Then
        ' Wheel messages go to the focused window. When the pointer is over the field list but the
        ' message targets another window, it is reposted to the list's grid, so the list under the
        ' pointer scrolls.
        If fieldsControl.ClientRectangle.Contains(fieldsControl.PointToClient(MousePosition)) AndAlso m.HWnd <> fieldsControl.GridHandle Then
          Win32.PostMessage(fieldsControl.GridHandle, m.Msg, m.WParam, m.LParam)
          Return True
        End If
      End If

      'esc
      If m.Msg = Win32.WM_KEYDOWN AndAlso m.WParam.ToInt32 = Keys.Escape Then Me.Dispose() : Return True

      Return False
    End Function

#End Region

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
      ' The paint order is: background, one-pixel border, header strip across the top, centred
      ' title, then the close image over the strip.
      Settings.CurrentTheme.Colors.InputPanel.Default.FillRectangle(e.Graphics, Rectangle.Intersect(ClientRectangle, e.ClipRectangle))
      Using borderPen As New Pen(Settings.CurrentTheme.Colors.ToolStrip.MenuBorder)
        e.Graphics.DrawRectangle(borderPen, New Rectangle(0, 0, Me.Width - 1, Me.Height - 1))
      End Using
      Using backBrush As New SolidBrush(Settings.CurrentTheme.Colors.Panel.Header.Default.BackColor)
        e.Graphics.FillRectangle(backBrush, New Rectangle(1, 1, Me.Width - 2, TextBox.DefaultHeight + 2))
      End Using
      TextRenderer.DrawText(e.Graphics, Localisation.GetTranslation("TB.msg.TempEd", "Template Editor"), Fonts.Default, New Rectangle(Display.DpiScaledPx(10), Display.DpiScaledPx(5), textBoxControl.Width - Display.DpiScaledPx(22) - Display.IconSize, Display.DefaultFontHeight),
                            Settings.CurrentTheme.Colors.Panel.Header.Default.ForeColor, Settings.CurrentTheme.Colors.Panel.Header.Default.BackColor, TextFormatFlags.NoPrefix Or TextFormatFlags.VerticalCenter Or TextFormatFlags.HorizontalCenter)

      e.Graphics.DrawImage(If(Not closeHighlighted, closeImage, closeImageHighlighted), CloseButtonBounds.Location)
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
      ' The highlight and repaint change only when the state flips, so plain movement does not
      ' keep invalidating the button.
      If CloseButtonBounds.Contains(e.Location) Then
        If Not closeHighlighted Then closeHighlighted = True : Invalidate(CloseButtonBounds)
      Else : OnMouseLeave(e)
      End If
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As System.EventArgs)
      If closeHighlighted Then closeHighlighted = False : Invalidate(CloseButtonBounds)
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
      ' Reuses the hover test, so a click closes the dialog only when it lands on the close
      ' button.
      OnMouseMove(e)
      If closeHighlighted Then Me.Dispose()
    End Sub

#End Region

    Private Sub OnItemClick(ByVal text As String)
      ' Replaces the current selection with the given text and puts the caret after it. For
      ' example, with "abcd" and "c" selected, inserting "<X>" gives "ab<X>d" with the caret at 5.
      Dim selStart As Integer = textBoxControl.SelectionStart
      Dim newText As String = textBoxControl.Text.Substring(0, selStart) & text
      Dim selEnd As Integer = selStart + textBoxControl.SelectionLength
      If selEnd < textBoxControl.Text.Length Then newText &= textBoxControl.Text.Substring(selEnd)
      textBoxControl.Text = newText
      textBoxControl.Select(selStart + text.Length, 0)
      textBoxControl.Focus()
    End Sub

    Private Sub textBoxControl_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs)
      If prompt IsNot Nothing Then prompt.Dispose() : prompt = Nothing
      ' An edit makes any shown preview stale, so the button goes back to Preview, and the next
      ' click validates and rebuilds it.
      If validateButton.Text <> previewText Then validateButton.Text = previewText
      isDirty = True
      ' With an example file, the label shows a live sample: the formatted name plus the file's
      ' extension. It is cleared while the template does not validate.
      If sampleFile IsNot Nothing Then
        Dim txt As String = textBoxControl.Text.Replace(Environment.NewLine, "")
        Dim errorPos As Integer = NamingConvention.Validate(txt, TagCode.None)
        If errorPos <> -1 Then errorMessage.Text = "" : Return
        errorMessage.Text = NamingConvention.GetFormatedValue(txt, sampleFile, True) & sampleFile.Url.FilenameExtension
        errorMessage.ToolTipText = errorMessage.Text
      End If
    End Sub

    Private Sub fieldsControl_FieldAdded(ByVal fieldCode As TagCode, ByVal toIndex As Integer)
      ' Field mode inserts the field's display title in angle brackets. Function mode inserts the
      ' matching snippet and then switches back to field mode.
      If selectorControl.SelectedIndex = 0 Then
        OnItemClick("<" & Fields.GetDisplayTitle(fieldCode) & ">")
      Else
        Select Case fieldCode
          Case 0 : OnItemClick("$Contains(<field>,search-text)")
          Case 1 : OnItemClick("$Date(<field>,format)")
          Case 2 : OnItemClick("$First(<field>)")
          Case 3 : OnItemClick("$Group(<field>,2)")
          Case 4 : OnItemClick("$If(<field1>=<field2>,true-value,false-value)")
          Case 5 : OnItemClick("$IsMatch(<field>,regex-pattern)")
          Case 6 : OnItemClick("$IsNull(<field>,text,<field>)")
          Case 7 : OnItemClick("$Left(<field>,1)")
          Case 8 : OnItemClick("$Lower(<field>)")

          Case 9 : OnItemClick("$Pad(<field>,2)")
          Case 10 : OnItemClick("$RemoveSortWords(<field>)")
          Case 11 : OnItemClick("$Replace(<field>,search-text,replace-text)")
          Case 12 : OnItemClick("$RxReplace(<field>,regex-pattern,replace-text)")
          Case 13 : OnItemClick("$Right(<field>,1)")
          Case 14 : OnItemClick("$RomanNumerals(<field>)")
          Case 15 : OnItemClick("$RSplit(<field>,search-text,index)")
          Case 16 : OnItemClick("$RxSplit(<field>,regex-pattern,index)")
          Case 17 : OnItemClick("$Split(<field>,search-text,index)")
          Case 18 : OnItemClick("$Sort(<field>)")
          Case 19 : OnItemClick("$Trim(<field>)")
          Case 20 : OnItemClick("$Upper(<field>)")
        End Select
        ' Setting the index raises selectorControl_SelectedIndexChanged, which reloads the field
        ' list.
        selectorControl.SelectedIndex = 0
      End If
    End Sub

    Private Sub selectorControl_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
      ' Less than or equal covers -1 as well as 0, so any state without a selection shows the
      ' fields.
      If selectorControl.SelectedIndex <= 0 Then
        fieldsControl.AssignFields(allFieldCodes, 0)
      Else : fieldsControl.AssignFields(allFunctions)
      End If
      textBoxControl.Focus()
    End Sub

#Region "Main Commands"

#Region "Preview"

    Private Sub validateButton_Click(ByVal sender As Object, ByVal e As EventArgs)
      ' The button's label holds the toggle state. Any label other than Preview means the preview
      ' is showing, so the click hides it.
      If validateButton.Text <> previewText Then
        ShowPreview(False)
        validateButton.Text = previewText
        Return
      End If

      If ValidateFormula() Then
        validateButton.Text = Localisation.GetTranslation("TB.btn.Hide", "Hide")
        ShowPreview(True)
      End If
    End Sub

    Private Function ValidateFormula() As Boolean
      Dim txt As String = textBoxControl.Text.Replace(Environment.NewLine, "")
      Dim errorPos As Integer = NamingConvention.Validate(txt, TagCode.None)
      ' Validate returns -1 when the template is valid, and otherwise a character position for the
      ' error.
      If errorPos = -1 Then errorMessage.Text = "OK" : Return True

      ' The failure excerpt starts ten characters before the reported position, clamped to zero.
      ' For example, a position of 4 becomes 0 and the whole text is shown. A position at or past
      ' the end gives an empty excerpt.
      errorPos -= 10
      If errorPos < 0 Then errorPos = 0
      ' A regex error message, when there is one, takes the place of the position excerpt.
      Dim regexError As String = NamingConvention.GetLastRegExError()
      If regexError IsNot Nothing Then
        errorMessage.Text = String.Format("FAIL invalid regex: {0}", regexError)
      Else : errorMessage.Text = String.Format("FAIL @ ""{0}""", If(errorPos >= txt.Length, "", txt.Substring(errorPos)))
      End If
      Return False
    End Function

    Private Sub saveButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
      If ValidateFormula() Then
        ' Only a valid template is written back, without newlines, as a user change. The dialog
        ' then closes.
        textField.SetText(textBoxControl.Text.Replace(Environment.NewLine, ""), TextChangeSource.User)
        textField.Select(textField.Text.Length, 0)
        Me.Dispose()
      End If
    End Sub

    Private Sub ShowPreview(ByVal show As Boolean)
      If show Then
        previewTemplate = New NamingConvention
        previewTemplate.Parse(textBoxControl.Text.Replace(Environment.NewLine, ""))
        Dim templateFields As TagCode() = previewTemplate.GetFields

        previewFields.Clear()
        Dim isAlbumOutput As Boolean = False
        ' Column order is: Artist, or AlbumArtist only when Artist is absent; then Title; then the
        ' remaining fields in template order. For example, with template fields Title, AlbumArtist
        ' and Year, the columns after Result are AlbumArtist, Title and Year.
        If Array.IndexOf(templateFields, TagCode.Artist) <> -1 Then
          previewFields.Add(TagCode.Artist)
        ElseIf Array.IndexOf(templateFields, TagCode.AlbumArtist) <> -1 Then
          isAlbumOutput = True
          previewFields.Add(TagCode.AlbumArtist)
        End If
        If Array.IndexOf(templateFields, TagCode.Title) <> -1 Then previewFields.Add(TagCode.Title)
        For Each templateField As TagCode In templateFields
          Select Case templateField
            Case TagCode.Artist, TagCode.Title : Continue For
            Case TagCode.AlbumArtist
              ' AlbumArtist is skipped here only if it was already placed first. Otherwise it
              ' keeps its template position.
              If isAlbumOutput Then Continue For Else previewFields.Add(TagCode.AlbumArtist)
            Case Else : previewFields.Add(templateField)
          End Select
        Next

        ' The grid and result column are created once and reused. Only the columns are rebuilt on
        ' each show.
        If previewGrid Is Nothing Then
          previewGrid = New VirtualListView
          previewGrid.ShowBorders = False
          previewGrid.ScrollBars = ScrollBars.Both
          previewGrid.Bounds = previewBounds
          previewGrid.AutoFit = False
          previewGrid.SelectionMode = SelectionMode.One
          previewGrid.SetRetrieveHandlers(AddressOf preview_GetSubItemText, Nothing, Nothing)
          previewGrid.Initialise()

          resultsColumn = New ListView.ColumnHeader
          resultsColumn.Text = Localisation.GetTranslation("TB.msg.Result", "Result")
          resultsColumn.Width = Display.GetDpiScaledWidth(180)
        End If
        Dim columns As New List(Of ListView.ColumnHeader)
        columns.Add(resultsColumn)
        For i As Integer = 0 To previewFields.Count - 1
          columns.Add(New ListView.ColumnHeader(Fields.GetValue(previewFields(i))))
        Next
        previewGrid.Columns = columns.ToArray

        If previewFiles Is Nothing Then
          previewFiles = MusicBeeMain.CurrentTabPreviewFiles
          previewGrid.AddItems(previewFiles.Length)
        End If
        ' The dialog grows by the grid's height only on the transition to shown, and shrinks by
        ' the same amount when hidden. Repeated shows therefore do not stack heights.
        If Not previewDisplayed Then
          previewDisplayed = True
          previewGrid.AddControl(Me)
          Me.Height += previewGrid.Height + 1
        End If
        previewGrid.Invalidate(True)
      ElseIf previewDisplayed Then
        previewDisplayed = False
        previewGrid.RemoveControlFromParent()
        Me.Height -= previewGrid.Height + 1
      End If
    End Sub

    Private Function preview_GetSubItemText(ByVal itemIndex As Integer, ByVal colIndex As Integer) As String
      Dim f As MediaFile = previewFiles(itemIndex)
      ' Column 0 is the template's formatted value. The other columns read the raw field at that
      ' column index minus one.
      If colIndex = 0 Then Return previewTemplate.GetFormatedValue(f) _
      Else Return f(previewFields(colIndex - 1))
    End Function

#End Region

#End Region

  End Class

#End Region

#Region "Components\Fields and Controls"

  ''' <summary>
  ''' Raised before the editor opens, so handlers run first.
  ''' </summary>
  Public Event SelectorClick As EventHandler
  ''' <summary>
  ''' Text the editor starts with when this box is empty.
  ''' </summary>
  Public DefaultValue As String = ""
  Public IncludeTags As NamingTemplateFlags = NamingTemplateFlags.StandardTags Or NamingTemplateFlags.VirtualTags
  ''' <summary>
  ''' When set, the editor shows a live formatted sample for this file under the text.
  ''' </summary>
  Public ExampleFile As MediaFile = Nothing

#End Region

#Region "Components\Fields : Overrides and Inherits"

  Public Sub New()
    MyBase.New()
    ' The extra right padding keeps typed text clear of the selector button's icon.
    Me.Padding = New Padding(2, 2, Display.IconSize + 6, 2)
    Me.EnableSelectorButton(AddressOf selector_Click)
  End Sub

#End Region

#Region "Components\Events: Overrides"

  Private Sub selector_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    RaiseEvent SelectorClick(Me, e)
    Me.Focus()
    ' The current IncludeTags, DefaultValue and ExampleFile are read at click time, so changes
    ' made after construction take effect.
    TemplateBuilderDialog.Edit(Me.FindForm, Me, IncludeTags, DefaultValue, ExampleFile)
  End Sub

#End Region

#Region "Components\Events: Inherits"

  ''' <summary>
  ''' Sets IncludeTags after the base initialisation. This replaces the default Standard and Virtual
  ''' tags used by later openings.
  ''' </summary>
  Public Overloads Sub Initialise(ByVal includeTags As NamingTemplateFlags)
    MyBase.Initialise()
    Me.IncludeTags = includeTags
  End Sub

#End Region

End Class
End Namespace
