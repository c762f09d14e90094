' Lets the user edit the genre-to-category mapping as plain text, one "left: right" pair per line.
' The constructor lays out the controls, copies the stored mapping into the mapping list and
' writes it out sorted by genre. Each sort button first parses the current text back into the list
' through ResetMappingList, which uses sortedByGenre to tell which side of the colon is the genre,
' then re-sorts the list and rewrites the text. Saving parses the text the same way and checks for
' conflicts. Parse and conflict errors go to the errors panel, and only an error-free mapping is
' passed to Media.GenreCategories.Save.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Windows.Forms
Imports System.Collections.Generic
Imports System.ComponentModel

Partial Friend NotInheritable Class GenreMappingEditor
   Inherits Controls.Form

   Private isLoadCompleted As Boolean = False
   ''' <summary>
   ''' Always holds genre as Key and category as Value, whichever column order the text shows; it is
   ''' cleared and rebuilt from the text on every parse.
   ''' </summary>
   Private mapping As List(Of KeyValuePair(Of String, String))
   ''' <summary>
   ''' Must describe the layout of the text currently in mappingPanel, because ResetMappingList
   ''' relies on it to decide which side of each colon is the genre.
   ''' </summary>
   Private sortedByGenre As Boolean = True

#Region "Initialisation"
   Public Sub New(ByVal location As Point)
      Me.SuspendLayout()
      '
      ' Apply Settings.
      '
      Me.Text = Localisation.GetTranslation("gCat.frm.A03A88D3", "Genre Categorisation Editor")
      Me.AutoScaleMode = AutoScaleMode.None

      '
      'errorsPanel
      '
      Me.errorsPanel.Bounds = New Rectangle(10, 241, 391, 45)
      Me.errorsPanel.MultiLine = True
      Me.errorsPanel.ReadOnly = True
      Me.errorsPanel.ScrollBars = ScrollBars.Vertical
      Me.errorsPanel.TabStop = False
      Me.errorsPanel.Visible = False

      '
      'sortByLabel
      '
      Me.sortByLabel.Location = New System.Drawing.Point(11, 46)
      Me.sortByLabel.Name = "sortByLabel"
      Me.sortByLabel.Text = "sort by:"

      '
      'sortByGenre
      '
      Me.sortByGenre.Checked = True
      Me.sortByGenre.Location = New System.Drawing.Point(63, 46)
      Me.sortByGenre.TabIndex = 1
      Me.sortByGenre.Text = MusicBee.Media.Fields.GetDisplayTitle(Media.TagCode.Genre)

      '
      'sortByGenreCategory
      '
      Me.sortByGenreCategory.Location = New System.Drawing.Point(132, 46)
      Me.sortByGenreCategory.TabIndex = 2
      Me.sortByGenreCategory.Text = MusicBee.Media.Fields.GetDisplayTitle(Media.TagCode.GenreCategory)
      '
      'infoLabel
      '
      Me.infoLabel.AutoSize = False
      Me.infoLabel.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
      Me.infoLabel.Bounds = New Rectangle(11, 9, 389, 29)
      Me.infoLabel.Name = "infoLabel"
      Me.infoLabel.Text = "Genres can be grouped into broad categories and are available for sorting, filtering and file naming using the 'Genre Category' tag"
      Me.infoLabel.TextTrimStyle = TextTrimStyle.WordBreak

      '
      'mappingPanel
      '
      Me.mappingPanel.Bounds = New Rectangle(10, 66, 391, 220)
      Me.mappingPanel.MultiLine = True
      Me.mappingPanel.ScrollBars = ScrollBars.Vertical

      '
      'actionbutton
      '
      Me.actionButton.Bounds = New Rectangle(240, 325, 75, 21)
      Me.actionButton.Padding = New Padding(0)
      Me.actionButton.Text = Localisation.SaveValue

      '
      'closebutton
      '
      Me.closeButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
      Me.closeButton.Bounds = New Rectangle(325, 325, 75, 21)
      Me.closeButton.Text = Localisation.CloseValue

      Me.mainPanel.Size = New System.Drawing.Size(414, 356)
      Me.mainPanel.Controls.AddRange(New System.Windows.Forms.Control() {Me.actionButton, _
            Me.closeButton, _
            Me.errorsPanel, _
            Me.sortByGenreCategory, _
            Me.sortByGenre, _
            Me.infoLabel, _
            Me.mappingPanel, _
            Me.sortByLabel})
      Me.mainPanel.ScaleToFont()
      Me.mainPanel.Location = Me.SetClientSize(Me.mainPanel.Size)

      '
      ' Localise
      '
      Localisation.SetTranslatedValues("gCat", Me.mainPanel.Controls)

      '
      ' Enforce control sizes, re-align controls after applying localised strings
      '
      Me.sortByGenre.Left = Me.sortByLabel.Right + 5
      Me.sortByGenreCategory.Left = Me.sortByGenre.Right + 5
      ' Fits 15 text lines plus 6 pixels of border; if that comes within one font height of the
      ' buttons, one line is dropped.
      Me.mappingPanel.Height = 6 + 15 * Display.DefaultFontHeight
      If Me.mappingPanel.Bottom >= (Me.actionButton.Top - Display.DefaultFontHeight) Then
         Me.mappingPanel.Height -= Display.DefaultFontHeight
      End If

      Me.errorsPanel.Height = 6 + 3 * (Display.DefaultFontHeight + 1)
      ' Sized for 3 lines and aligned to the mapping panel's bottom edge, so when SaveSettings
      ' shrinks the mapping panel the errors fill the freed space with a 5 pixel gap.
      Me.errorsPanel.Top = Me.mappingPanel.Bottom - Me.errorsPanel.Height
      '
      ' Add Controls
      '
      Me.Controls.Add(Me.mainPanel)

      SetBoundedLocation(Me, location, True)

      Me.AcceptButton = actionButton
      Me.CancelButton = closeButton

      Me.ResumeLayout()

      '
      ' Populate
      '
      Me.mapping = New List(Of KeyValuePair(Of String, String))(Media.GenreCategories.Mapping)
      PopulateMappingSortedByGenre()

      Me.ResumeLayout(False)

      ' Closing by any route other than a successful save reports Cancel.
      Me.DialogResult = Windows.Forms.DialogResult.Cancel

      AddHandler sortByGenre.Click, AddressOf sortByGenre_Click
      AddHandler sortByGenreCategory.Click, AddressOf sortByGenreCategory_Click
      AddHandler actionButton.Click, AddressOf actionButton_Click
      AddHandler closeButton.Click, AddressOf closeButton_Click
   End Sub

#End Region

#Region "Settings"

   Private Function SaveSettings() As Boolean
      Dim errors As List(Of String) = ResetMappingList()

      ' build a dictionary and record errors
      Dim newMapping As New Dictionary(Of String, String)
      Dim existingCategory As String = Nothing
      ' Walks backwards so RemoveAt(i) cannot shift entries not yet visited. For "Jazz: Smooth"
      ' followed by "Jazz: smooth", the later line is kept and the earlier one is dropped as a
      ' case-insensitive duplicate. For "Jazz: Smooth" and "Jazz: Cool", a conflict error is
      ' recorded. Genre keys themselves are matched case-sensitively by the dictionary.
      For i As Integer = mapping.Count - 1 To 0 Step -1
         If Not newMapping.TryGetValue(mapping(i).Key, existingCategory) Then
            newMapping.Add(mapping(i).Key, mapping(i).Value)
         ElseIf String.Compare(existingCategory, mapping(i).Value, StringComparison.OrdinalIgnoreCase) <> 0 Then
            errors.Add(String.Format(Localisation.GetTranslation("gCat.msg.Gimtmcat", "Genre: '{0}' is mapped to multiple categories: '{1}' and '{2}'"), mapping(i).Key, existingCategory, mapping(i).Value))
         Else
            mapping.RemoveAt(i)
         End If
      Next i

      ' Parse errors from ResetMappingList and conflict errors share this list, so any single
      ' error blocks the save.
      If errors.Count > 0 Then
         Dim errorMessage As New System.Text.StringBuilder(4096)
         For j As Integer = 0 To errors.Count - 1
            errorMessage.Append(errors(j))
            errorMessage.Append(Environment.NewLine)
         Next

         ' Shrinks the mapping panel only when the errors panel first appears, so repeated failed
         ' saves do not keep shrinking it.
         If Not errorsPanel.Visible Then
            Me.mappingPanel.Height -= Me.errorsPanel.Height + 5
            Me.errorsPanel.Visible = True
         End If

         Me.errorsPanel.Text = errorMessage.ToString()

         ' Returning False keeps the dialog open so the user can correct the text.
         Return False
      End If

      ' save
      Media.GenreCategories.Save(newMapping)

      Return True
   End Function

   Private Sub actionButton_Click(ByVal sender As Object, ByVal e As EventArgs)
      ' The dialog closes with OK only after the mapping has been saved.
      If SaveSettings() Then
         Me.DialogResult = Windows.Forms.DialogResult.OK
         Me.Close()
      End If
   End Sub

   Private Sub closeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
      Me.Close()
   End Sub

   Private Sub sortByGenre_Click(ByVal sender As Object, ByVal e As EventArgs)
      ' Re-parsing before re-rendering keeps any unsaved edits; errors from the parse are
      ' discarded here, so lines that cannot be parsed simply disappear from the text.
      ResetMappingList()
      PopulateMappingSortedByGenre()
   End Sub

   Private Sub sortByGenreCategory_Click(ByVal sender As Object, ByVal e As EventArgs)
      ResetMappingList()
      PopulateMappingSortedByCategory()
   End Sub

   ''' <summary>
   ''' Rebuilds mapping from the text and returns error messages for lines without exactly one
   ''' colon. Lines where either side trims to empty are dropped without an error. When the text is
   ''' sorted by category, "Pop: Synthpop" becomes Key "Synthpop", Value "Pop".
   ''' </summary>
   Private Function ResetMappingList() As List(Of String)
      Dim keyIndex As Integer
      Dim valueIndex As Integer

      If sortedByGenre Then
         keyIndex = 0
         valueIndex = 1
      Else
         keyIndex = 1
         valueIndex = 0
      End If

      mapping.Clear()
      Dim splitMapping As String()
      Dim errors As New List(Of String)
      Dim line As Integer = 1
      ' StringSplitOptions.None keeps empty lines, so the line counter still matches the visible
      ' line numbers.
      For Each item As String In mappingPanel.Text.Split(New String() {Environment.NewLine}, StringSplitOptions.None)
         If (Not String.IsNullOrEmpty(item)) Then
            splitMapping = item.Split(":"c)
            If (splitMapping.Length = 2) Then
               splitMapping(0) = splitMapping(0).Trim()
               splitMapping(1) = splitMapping(1).Trim()
               ' Blank lines are skipped without an error but still advance the counter.
               If splitMapping(0).Length > 0 AndAlso splitMapping(1).Length > 0 Then
                  mapping.Add(New KeyValuePair(Of String, String)(splitMapping(keyIndex), splitMapping(valueIndex)))
               End If
            ElseIf splitMapping.Length = 1 Then ' if there's no : then just show it in the error box
               ' Add the errors
               errors.Add(CStr(line) + ": " + String.Format(Localisation.GetTranslation("gCat.msg.Mf0imis", "Genre '{0}' has no mapping - "":"" is missing"), splitMapping(0)))
            ElseIf splitMapping.Length > 2 Then
               ' A line such as "a: b: c" is rejected as a whole rather than split at its first
               ' colon.
               errors.Add(CStr(line) + ": " + String.Format(Localisation.GetTranslation("gCat.msg.Mf0hmacp", "Mapping '{0}' has multiple "":"" and cannot be parsed"), item))
            End If
         End If
         line += 1
      Next

      Return errors
   End Function

   Private NotInheritable Class GenreMappingComparer
      Inherits Comparer(Of KeyValuePair(Of String, String))

      ''' <summary>
      ''' Orders by genre and then by category, using culture-sensitive, case-sensitive
      ''' String.Compare.
      ''' </summary>
      Public Overrides Function Compare(ByVal item1 As System.Collections.Generic.KeyValuePair(Of String, String), ByVal item2 As System.Collections.Generic.KeyValuePair(Of String, String)) As Integer
         Dim result As Integer = String.Compare(item1.Key, item2.Key)
         If result <> 0 Then Return result

         Return String.Compare(item1.Value, item2.Value)
      End Function
   End Class

   Private NotInheritable Class CategoryMappingComparer
      Inherits Comparer(Of KeyValuePair(Of String, String))

      Public Overrides Function Compare(ByVal item1 As System.Collections.Generic.KeyValuePair(Of String, String), ByVal item2 As System.Collections.Generic.KeyValuePair(Of String, String)) As Integer
         ' Orders by category first and then by genre, so pairs with the same category sit
         ' together.
         Dim result As Integer = String.Compare(item1.Value, item2.Value)
         If result <> 0 Then Return result

         Return String.Compare(item1.Key, item2.Key)
      End Function
   End Class


   ''' <summary>
   ''' Writes one "genre: category" line per pair. The flag is set together with the text so the
   ''' next parse reads the columns in the right order.
   ''' </summary>
   Private Sub PopulateMappingSortedByGenre()
      mapping.Sort(New GenreMappingComparer())
      sortedByGenre = True

      Dim mappingText As New System.Text.StringBuilder(16834)
      For i As Integer = 0 To mapping.Count - 1
         mappingText.Append(mapping(i).Key)
         mappingText.Append(": ")
         mappingText.Append(mapping(i).Value)
         mappingText.Append(Environment.NewLine)
      Next
      Me.mappingPanel.Text = mappingText.ToString()
      ' Puts the caret at the start without selecting any text.
      Me.mappingPanel.Select(0, 0)
   End Sub

   ''' <summary>
   ''' Writes one "category: genre" line per pair, the reverse of the genre view; sortedByGenre =
   ''' False tells ResetMappingList to swap the columns back.
   ''' </summary>
   Private Sub PopulateMappingSortedByCategory()
      mapping.Sort(New CategoryMappingComparer())
      sortedByGenre = False

      Dim mappingText As New System.Text.StringBuilder(16834)
      For i As Integer = 0 To mapping.Count - 1
         mappingText.Append(mapping(i).Value)
         mappingText.Append(": ")
         mappingText.Append(mapping(i).Key)
         mappingText.Append(Environment.NewLine)
      Next
      Me.mappingPanel.Text = mappingText.ToString()
      Me.mappingPanel.Select(0, 0)
   End Sub
#End Region

End Class
