' Shared helpers that fill ComboBox controls with tag fields or contrast percentages, convert the
' selected contrast entry to and from a number, and look up Field objects by TagCode.
Imports MusicBee.Controls

Namespace Media
    Friend Class FieldHelper
        Public Shared ReadOnly CommonBrowseFields As TagCode() = {TagCode.Album, TagCode.AlbumAndYear, TagCode.Artist, TagCode.AlbumArtist, TagCode.Composer, TagCode.Conductor, TagCode.Decade, TagCode.FolderName, TagCode.Genre, TagCode.GenreCategory, TagCode.Mood, TagCode.Occasion, TagCode.Rating, TagCode.YearOnly}

#Region "ComboBox loading"

        ''' <summary>
        ''' Item 0 is always the None field. restrictedFields acts as an allow-list and
        ''' excludeFields as a block-list, Artwork is never listed, and disc/track numbers appear
        ''' only when allowed. When defaultField is missing or filtered out, item 0 stays selected.
        ''' </summary>
        Public Shared Sub PopulateFieldBox(ByVal control As ComboBox, ByVal defaultField As TagCode, Optional ByVal allowDiscAndTrackNo As Boolean = True, Optional ByVal restrictedFields() As TagCode = Nothing, Optional ByVal excludeFields() As TagCode = Nothing)
            control.BeginUpdate()
            control.Clear()
            control.AddItem(Fields.GetValue(TagCode.None))
            Dim selectedIndex As Integer = 0
            For Each displayField As Field In Fields.GetValues(FieldOperations.Display, True)
                If restrictedFields Is Nothing OrElse Array.IndexOf(restrictedFields, displayField.Code) <> -1 Then
                    If excludeFields Is Nothing OrElse Array.IndexOf(excludeFields, displayField.Code) = -1 Then
                        Select Case displayField.Code
                            Case TagCode.Artwork
                                ' do nothing
                            Case TagCode.DiscAndTrackNo, TagCode.TrackNo
                                If allowDiscAndTrackNo Then control.AddItem(displayField)
                            Case Else
                                control.AddItem(displayField)
                        End Select
                        ' The reference check confirms that this field was actually added in this
                        ' pass. Without it, a filtered-out default would select whichever item was
                        ' added before it.
                        If displayField.Code = defaultField AndAlso control(control.ItemCount - 1) Is displayField Then selectedIndex = control.ItemCount - 1
                    End If
                End If
            Next
            control.SelectedIndex = selectedIndex
            control.EndUpdate()
        End Sub

        Public Shared Sub PopulateFieldBox(ByVal control As ComboBox, ByVal fieldSet As List(Of TagCode), ByVal index As Integer)
            ' An index past the end of fieldSet selects None; for example, a set of 3 with index 3
            ' selects None.
            PopulateFieldBox(control, If(index >= fieldSet.Count, TagCode.None, fieldSet(index)), True, Nothing, Nothing)
        End Sub

#End Region

#Region "CheckBox Contrast"

        ''' <summary>
        ''' Eight entries from 100% down to 30% in steps of 10. The box is 57 px wide, or that width
        ''' scaled to the font with the standard text box height when scaleSize is set.
        ''' </summary>
        Public Shared Function PopulateContrastBox(ByVal location As Point, ByVal tabIndex As Integer, Optional ByVal scaleSize As Boolean = False) As ComboBox
            Dim contrastControl As New ComboBox
            contrastControl.Bounds = New Rectangle(location, If(Not scaleSize, New Size(57, 19), New Size(Display.GetFontScaledWidth(57), TextBox.DefaultHeight)))
            contrastControl.DropDownStyle = ComboBoxStyle.DropDownList
            contrastControl.MaxDropDownItems = 16
            contrastControl.TabIndex = tabIndex
            contrastControl.Initialise()
            contrastControl.AddItems(New String() {"100%", "90%", "80%", "70%", "60%", "50%", "40%", "30%"})
            Return contrastControl
        End Function

        ''' <summary>
        ''' 0 and anything above 90 select 100%. Other values round up to the next listed step, so
        ''' 65 selects 70% (index 3), and anything at or below 30, negatives included, selects 30%.
        ''' </summary>
        Public Shared Sub SetContrastBox(ByVal contrastControl As ComboBox, ByVal value As Integer)
            Select Case value
                Case 0
                    contrastControl.SelectedIndex = 0
                Case Is <= 30
                    contrastControl.SelectedIndex = 7
                Case Is <= 40
                    contrastControl.SelectedIndex = 6
                Case Is <= 50
                    contrastControl.SelectedIndex = 5
                Case Is <= 60
                    contrastControl.SelectedIndex = 4
                Case Is <= 70
                    contrastControl.SelectedIndex = 3
                Case Is <= 80
                    contrastControl.SelectedIndex = 2
                Case Is <= 90
                    contrastControl.SelectedIndex = 1
                Case Else
                    contrastControl.SelectedIndex = 0
            End Select
        End Sub

        ''' <summary>
        ''' The 100% entry (index 0) returns 0, not 100, so 0 stands for full contrast. 0 and 100
        ''' both return 0 after a round trip through SetContrastBox.
        ''' </summary>
        Public Shared Function GetContrastValue(ByVal contrastControl As ComboBox) As Integer
            Select Case contrastControl.SelectedIndex
                Case 1
                    Return 90
                Case 2
                    Return 80
                Case 3
                    Return 70
                Case 4
                    Return 60
                Case 5
                    Return 50
                Case 6
                    Return 40
                Case 7
                    Return 30
                Case Else
                    Return 0
            End Select
        End Function

#End Region

        Public Shared Function GetFields(ByVal ParamArray keys As TagCode()) As Field()
            ' With no keys, keys.Length - 1 is -1, which gives an empty array; otherwise there is
            ' one Field per key, in key order.
            Dim fieldList(keys.Length - 1) As Field
            For i As Integer = 0 To keys.Length - 1
                fieldList(i) = Fields.GetValue(keys(i))
            Next
            Return fieldList
        End Function
    End Class
End Namespace
