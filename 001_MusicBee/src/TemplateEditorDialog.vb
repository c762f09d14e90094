' Edits a naming template string in a borderless dialog. The shared constructor builds, once, the
' grouped field lists, the sorted function names with their matching insertion templates, and the
' format codes. ShowEditor creates the single instance below the source control and shows it
' modally. Choosing a reference inserts text through TempI_Add; validation runs through
' NamingTemplate.Validate with line breaks removed; saving writes the text back to the source
' control, invokes the callback and disposes the dialog. The dialog draws its own border, title
' and close button, and can be dragged by the area above the template box. A message filter, added
' in OnShown and removed in Dispose, closes it on Escape.
Partial Friend NotInheritable Class TemplateEditorDialog
    Inherits OverlayForm
    Implements IMessageFilter

#Region "Owner"

#Region "Declarations"

    ''' <summary>
    '''     Invoked when the template has been saved.
    ''' </summary>
    Private ReadOnly TemplateChanged As EventHandler

    ''' <summary>
    '''     Box containing the editable template.
    ''' </summary>
    Private ReadOnly ctl_TempC As TextBoxControl

    ''' <summary>
    '''     Selects which kind of reference is listed.
    ''' </summary>
    Private ReadOnly ctl_References As ComboBoxControl

    ''' <summary>
    '''     List of insertable references.
    ''' </summary>
    Private ReadOnly ctl_RefList As FieldPickerPopup.TagListBox

    Private ReadOnly ctl_Validate As MessageButton

    ''' <summary>
    '''     Toggles the preview.
    ''' </summary>
    Private ReadOnly ctl_Preview As MessageButton

    ''' <summary>
    '''     Contains information about the validity of the template.
    ''' </summary>
    Private ReadOnly ctl_ValLbl As TextLabel

    ''' <summary>
    ''' Disposed in Dispose through a null-conditional call, so it may never have been created.
    ''' </summary>
    Dim TempEd As ListLayoutControl

    Private CurBounds As Rectangle

#End Region ' Declarations

#Region "Properties"

    ''' <summary>
    ''' Disposed and reset to Nothing by SrptR.
    ''' </summary>
    Private HoverPreview As GridControlBase.ListColumn

    Private PreviewLabel As TextLabel

    ''' <summary>
    '''     The control whose template is being edited.
    ''' </summary>
    Private ReadOnly ctl_TemplateContainer As TooltipControl

    ''' <summary>
    ''' When this is 0, the reference list and insertion always use the format codes (kind 2),
    ''' whatever the combo shows.
    ''' </summary>
    Private ReadOnly CmdKind As CommandKind

    ''' <summary>
    ''' Passed to the reference list, with 0 as the second argument, whenever the fields kind is
    ''' selected.
    ''' </summary>
    Private ReadOnly FieldCodes As List(Of MusicBee.Media.TagCode)

#End Region ' Properties

#Region "Events"

    ''' <summary>
    ''' True while the mouse is over the close button. OnPaint uses it to choose between the normal
    ''' and hover close images.
    ''' </summary>
    Private IsHoverPreview As Boolean
    ''' <summary>
    ''' Screen position at the previous drag step. Each move shifts the form by the difference from
    ''' it.
    ''' </summary>
    Private MouseLoc As Point
    Private IsDragging As Boolean

    ''' <summary>
    '''     Files used for the preview.
    ''' </summary>
    Dim Deft_FldVals As List(Of MediaFile)

    ''' <summary>
    ''' Formats a preview file for section 0 in GetFieldIndex.
    ''' </summary>
    Dim Samp_Engine As NamingTemplate

    ''' <summary>
    ''' Section n of GetFieldIndex, for n of 1 or more, reads tag ColumnCodes(n - 1).
    ''' </summary>
    Private ReadOnly ColumnCodes As List(Of MusicBee.Media.TagCode)

#End Region ' Events

#End Region ' Owner

End Class

''' <summary>
'''     Provides a graphical interface for exploring and preparing strings and scripts.
''' </summary>
Partial Friend NotInheritable Class TemplateEditorDialog

    ''' <summary>
    ''' The dialog currently shown. ShowEditor replaces it and Dispose clears it.
    ''' </summary>
    Private Shared _instance As TemplateEditorDialog

    ''' <summary>
    ''' Runs once before first use. Artwork is skipped. The nine core fields go to Flds_Vr only, and
    ''' this check comes before the registry test. Fields with a registry lookup other than -1 go to
    ''' Flds_Bt. FileName and FileExtension go to Flds_Fl. Every other field goes to Flds_Pr, and
    ''' also to Flds_Ot unless it is in the listed file and statistics codes.
    ''' </summary>
    Shared Sub New()
        FormatNames = New List(Of String)({"{color: r, g, b}", "{color: default}", "{font: name; style; size}", "{font: default}", "{contrast: n}", "{contrast: default}", "{tab: n}"})
        Flds_Vr = New List(Of ColumnDefinition)()
        Flds_Bt = New List(Of ColumnDefinition)()
        Flds_Fl = New List(Of ColumnDefinition)()
        Flds_Pr = New List(Of ColumnDefinition)()
        Flds_Ot = New List(Of ColumnDefinition)()
        PreviewText = Localiser.GetText("Main.btn.Preview", "Preview")
        ' Tag code 108 is appended, so it is sorted by the same rules as the listed tags.
        Dim fields As List(Of ColumnDefinition) = TagCache.GetTagList(CType(8, TagFlags), True)
        fields.Add(TagCache.GetTagInfo(CType(108, MusicBee.Media.TagCode)))
        For i = 0 To fields.Count - 1
            Dim fld = fields(i)
            Select Case fld.Code
                Case MusicBee.Media.TagCode.Artwork
                    Continue For
                Case MusicBee.Media.TagCode.Album, MusicBee.Media.TagCode.AlbumArtist, MusicBee.Media.TagCode.Artist, MusicBee.Media.TagCode.Composer, MusicBee.Media.TagCode.DiscAndTrackNo, MusicBee.Media.TagCode.Genre, MusicBee.Media.TagCode.Title, MusicBee.Media.TagCode.TrackNo, MusicBee.Media.TagCode.Year
                    Flds_Vr.Add(fld)
                    Continue For
            End Select
            If TagReader.MediaCatalog.TagRegistry.gkm(fld.Code) <> -1 Then
                Flds_Bt.Add(fld)
            ElseIf fld.Code = MusicBee.Media.TagCode.FileName OrElse fld.Code = MusicBee.Media.TagCode.FileExtension Then
                Flds_Fl.Add(fld)
            Else
                ' The first case has no body. Its codes, including the ranges 94 to 95 and 144 to
                ' 148, are kept out of Flds_Ot but still reach Flds_Pr below.
                Select Case fld.Code
                    Case MusicBee.Media.TagCode.FileUrl, MusicBee.Media.TagCode.FileDateModified, MusicBee.Media.TagCode.FileLastPlayed, MusicBee.Media.TagCode.FilePlayCount, MusicBee.Media.TagCode.FileSkipCount, MusicBee.Media.TagCode.Highlight,
                         MusicBee.Media.TagCode.Playlists, CType(94, MusicBee.Media.TagCode) To CType(95, MusicBee.Media.TagCode),
                         MusicBee.Media.TagCode.FilePath, CType(144, MusicBee.Media.TagCode) To CType(148, MusicBee.Media.TagCode)
                    Case Else
                        Flds_Ot.Add(fld)
                End Select
                Flds_Pr.Add(fld)
            End If
        Next
        ' names and templates are parallel: entry i of names is what is listed, and entry i of
        ' templates is what is inserted. When adding a built-in function, add it at the same
        ' position in both lists.
        Dim names As New List(Of String)({"$Abs(field)", "$Add(field1,field2)", "$And(cond1,cond2)", "$Contains(field,search)", "$Count(grouping-field)", "$Count(field,grouping-field)", "$CutLeft(field,length)", "$CutRight(field,length)", "$Date(field,format)", "$Div(field1, field2)", "$First(field)", "$Group(field,2)", "$If(field1=field2,text,text)", "$IsMatch(field,regex)", "$IsNull(field,text,field)", "$Left(field,1)", "$Len(field)", "$Lower(field)", "$Max(field,grouping-field)", "$Min(field,grouping-field)", "$Mod(field1,field2)", "$Mul(field1,field2)", "$Not(cond)", "$Or(cond1,cond2)", "$Pad(field,2)", "$RemoveSortWords(field)", "$Replace(field,search,text)", "$RxReplace(field,regex,text)", "$RxMatch(field,regex)", "$Right(field,1)", "$RomanNumerals(field)", "$RSplit(field,search,index)", "$RxSplit(field,regex,index)", "$Split(field,search,index)", "$Sort(field)", "$Sub(field1,field2)", "$Sum(field,grouping-field)", "$Trim(field)", "$Upper(field)"})
        Dim templates As New List(Of String)({"$Abs(<field>)", "$Add(<field>,<field>)", "$And(<field1>=<field2>,<field3>=<field4>)", "$Contains(<field>,search-text)", "$Count(<grouping-field>)", "$Count(<field>,<grouping-field>)", "$CutLeft(<field>,length)", "$CutRight(<field>,length)", "$Date(<field>,format)", "$Div(<field>,<field>)", "$First(<field>)", "$Group(<field>,2)", "$If(<field1>=<field2>,true-value,false-value)", "$IsMatch(<field>,regex-pattern)", "$IsNull(<field>,text,<field>)", "$Left(<field>,1)", "$Len(<field>)", "$Lower(<field>)", "$Max(<field>,<grouping-field>)", "$Min(<field>,<grouping-field>)", "$Mod(<field>,<field>)", "$Mul(<field>,<field>)", "$Not(<field1>=<field2>)", "$Or(<field1>=<field2>,<field3>=<field4>)", "$Pad(<field>,2)", "$RemoveSortWords(<field>)", "$Replace(<field>,search-text,replace-text)", "$RxReplace(<field>,regex-pattern,replace-text)", "$RxMatch(<field>,regex-pattern)", "$Right(<field>,1)", "$RomanNumerals(<field>)", "$RSplit(<field>,search-text,index)", "$RxSplit(<field>,regex-pattern,index)", "$Split(<field>,search-text,index)", "$Sort(<field>)", "$Sub(<field>,<field>)", "$Sum(<field>,<grouping-field>)", "$Trim(<field>)", "$Upper(<field>)"})
        ' Plugin values are appended to both lists. The display names come from the True call and
        ' the insertion texts from the False call, so the pairing relies on the two calls
        ' returning matching counts in the same order.
        names.AddRange(PluginManager.CollectPluginValues(True))
        Dim nameArr = names.ToArray()
        templates.AddRange(PluginManager.CollectPluginValues(False))
        Dim templateArr = templates.ToArray()
        ' Sorts the names case-insensitively and reorders the templates identically, so the pairs
        ' stay aligned. Array.Sort throws if the items array is shorter than the keys.
        Array.Sort(nameArr, templateArr, StringComparer.OrdinalIgnoreCase)
        FunctionNames = New List(Of String)(nameArr)
        FunctionTemplates = New List(Of String)(templateArr)
        ' Code 172 joins Flds_Pr after the loop, outside the grouping rules.
        Flds_Pr.Add(TagCache.GetTagInfo(CType(172, MusicBee.Media.TagCode)))
        Dim scheme As ColorScheme = Nothing
        scheme.BorderColor = BarImageRenderer.Shell.xrd.ColorPalette.gza(0.5)
        scheme.BackColor = BarImageRenderer.Shell.xrd.ColorPalette.gyq
        scheme.AccentColor = BarImageRenderer.Shell.xrd.ColorPalette.gza(0.8)
        ' The normal and hover close images share border and accent colors. Only the back color
        ' changes before the hover bitmap is built.
        CloseImage = ArtworkIcons.CreateButtonBitmap(scheme, False)
        scheme.BackColor = BarImageRenderer.Shell.xrd.ColorPalette.gza(0.15)
        CloseImageHover = ArtworkIcons.CreateButtonBitmap(scheme, True)
    End Sub

#Region "Public methods"

#Region "Shared methods"

    ''' <summary>
    '''     Shows the template editor for the given control.
    ''' </summary>
    Public Shared Sub ShowEditor(owner As Form, sender As TooltipControl, applyTo As CommandKind,
                                 tagCtrl As String, isTagD As Boolean,
                                 onTemplateChanged As EventHandler)
        ' The sender is focused first. The dialog opens 200 pixels left of the sender's top-left
        ' corner and one line plus 5 scaled units below it, in screen coordinates.
        sender.FocusControl()
        _instance = New TemplateEditorDialog(sender.PointToScreen(New Point(-200, DisplayScale.LineHeight + DisplayScale.ScaleTable(5))),
                          sender, applyTo, tagCtrl, isTagD, onTemplateChanged)
        ' Modal, and owned by the given form or else the active form. Without an owner, the active
        ' form is reactivated after the dialog closes.
        _instance.ShowDialog(If(owner, Program.GetActiveForm()))
        'After editing template, reactivate the application form.
        If owner Is Nothing Then
            Program.GetActiveForm().Activate()
        End If
    End Sub

#End Region ' Shared methods

#End Region ' Public methods

#Region "Protected methods"

#Region "Overrides"

    ''' <summary>
    '''     Removes the message filter and releases resources.
    ''' </summary>
    Protected Overrides Sub Dispose(disp As Boolean)
        ' Dispose is reached from Escape, the close button and save. It stops the Escape filter
        ' and frees the shared slot before the base disposal.
        Application.RemoveMessageFilter(Me)
        _instance = Nothing
        TempEd?.Dispose()
        MyBase.Dispose(disp)
    End Sub


    ''' <summary>
    '''     Gets the bounds of the close button.
    ''' </summary>
    Private Function GetCloseBounds() As Rectangle
        ' A square of BaseUnit size, 3 scaled units inside the template box's right edge, and
        ' vertically centred in the title line that starts 5 scaled units down. For example, with
        ' LineHeight 20, BaseUnit 16 and ScaleTable(5) equal to 5, the top is 5 + 2 = 7.
        Return New Rectangle(DirectCast(ctl_TempC, ScrollHost).RightEdge - DisplayScale.BaseUnit - DisplayScale.ScaleTable(3), DisplayScale.ScaleTable(5) + (DisplayScale.LineHeight - DisplayScale.BaseUnit) \ 2, DisplayScale.BaseUnit, DisplayScale.BaseUnit)
    End Function


    ''' <summary>
    '''     Focuses the template box and starts filtering messages.
    ''' </summary>
    ''' <param name="e">Provides data for the event.</param>
    Protected Overrides Sub OnShown(e As EventArgs)
        'Set focus on the template entry box.
        ctl_TempC.FocusControl()
        'Initialise command filtering.
        Application.AddMessageFilter(Me)
    End Sub


    ''' <summary>
    '''     Paints the titlebar and suchlike.
    ''' </summary>
    ''' <param name="e">The PaintEventArgs.</param>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        ' Hover changes invalidate exactly the close-button rectangle. When the clip equals it,
        ' only the button image is redrawn and the background, border and title are skipped.
        If e.ClipRectangle <> GetCloseBounds() Then
            BarImageRenderer.Shell.xtk.RenderHelper.gzj(e.Graphics, Rectangle.Intersect(ClientRectangle, e.ClipRectangle))
            ' Draw a border around the window.
            Using pen As New Pen(BarImageRenderer.Shell.PenPalette.xzr)
                e.Graphics.DrawRectangle(pen, 0, 0, Width - 1, Height - 1)
            End Using

            'Fill the title bar area.
            Using bru As New SolidBrush(BarImageRenderer.Shell.xrd.ColorPalette.gyq)
                e.Graphics.FillRectangle(bru, New Rectangle(1, 1, Width - 2, TextBoxControl.ajxq + 2))
            End Using
            'Draw the title bar text.
            TextRenderer.DrawText(e.Graphics, Localiser.GetText("TB.msg.TempEd", "Template Editor"), Fonts.BaseFont, New Rectangle(DisplayScale.ScaleTable(10), DisplayScale.ScaleTable(5), DirectCast(ctl_TempC, ScrollHost).ItemWidth - DisplayScale.ScaleTable(22) - DisplayScale.BaseUnit, DisplayScale.LineHeight), BarImageRenderer.Shell.xrd.ColorPalette.gyt, BarImageRenderer.Shell.xrd.ColorPalette.gyq,
                              TextFormatFlags.HorizontalCenter Or TextFormatFlags.NoPrefix Or TextFormatFlags.VerticalCenter)
        End If
        'Draw the close button.
        e.Graphics.DrawImage(If(Not IsHoverPreview, CloseImage, CloseImageHover), GetCloseBounds().Location)
    End Sub

#End Region ' Overrides

#End Region ' Protected methods

#Region "Private methods"

#Region "Instance methods"

    ''' <summary>
    '''     Closes the form when escape is pressed.
    ''' </summary>
    Private Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
        ' &H100 is the Windows key-down message and 27 the Escape key code. Escape is swallowed by
        ' returning True after the dialog disposes, while every other message passes on.
        If m.Msg = &H100 Then
            If m.WParam.ToInt32() = 27 Then
                Dispose()
                Return True
            End If
        End If
        Return False
    End Function

#End Region ' Instance methods

#Region "Event handlers"

#Region "Overrides"

    ''' <summary>
    '''     Closes the form or starts a drag operation.
    ''' </summary>
    ''' <param name="e">The MouseEventArgs.</param>
    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        ' A click on the close button disposes the dialog. A click above the template box (its top
        ' edge minus 2) records the screen point and captures the mouse to start a drag.
        If GetCloseBounds().Contains(e.Location) Then
            Dispose()
        Else
            If e.Y < DirectCast(ctl_TempC, ScrollHost).TopEdge - 2 Then
                MouseLoc = PointToScreen(e.Location)
                Capture = True
            End If
        End If
    End Sub


    ''' <summary>
    '''     Ends a drag operation.
    ''' </summary>
    ''' <param name="e">The MouseEventArgs.</param>
    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        If Capture Then
            Capture = False
        End If
    End Sub


    ''' <summary>
    '''     Moves the form while dragging, otherwise tracks hovering over the close button.
    ''' </summary>
    ''' <param name="e">[in] The MouseEventArgs.</param>
    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        ' Screen coordinates are used because the form moves under the cursor, so client
        ' coordinates would shift with each step.
        If Capture Then
            Dim screenLoc = PointToScreen(e.Location)
            Location = New Point(Left + screenLoc.X - MouseLoc.X, Top + screenLoc.Y - MouseLoc.Y)
            MouseLoc = screenLoc
        Else
            ' Hover state changes trigger a repaint only when they flip, not on every move.
            ' Leaving the button is handled through OnMouseLeave.
            If GetCloseBounds().Contains(e.Location) Then
                If IsHoverPreview = False Then
                    IsHoverPreview = True
                    Invalidate(GetCloseBounds())
                End If
            Else
                OnMouseLeave(e)
            End If
        End If
    End Sub


    ''' <summary>
    '''     Redraws the close button without hover.
    ''' </summary>
    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        If IsHoverPreview Then
            IsHoverPreview = False
            Invalidate(GetCloseBounds())
        End If
    End Sub

#End Region ' Overrides

    ''' <summary>
    '''     Insert an item into the template box.
    ''' </summary>
    ''' <param name="e">Text to insert.</param>
    Private Sub TempI_Add(e As String)
        ' Text is cut at position aokr and resumes aoks characters later, with e placed between.
        ' For example, with aokr 1 and aoks 2 on "abcd", inserting "X" gives "aXd", and ajzt
        ' receives 2, the end of the insertion.
        Dim SPos = ctl_TempC.aokr
        Dim inss = ctl_TempC.Text.Substring(0, SPos) & e
        Dim ss2 = SPos + ctl_TempC.aoks
        If ss2 < ctl_TempC.Text.Length Then inss &= ctl_TempC.Text.Substring(ss2)
        ctl_TempC.Text = inss
        ctl_TempC.ajzt(SPos + e.Length, 0)
        ctl_TempC.FocusControl()
    End Sub


    ''' <summary>
    '''     Removes the preview label and resets the preview button.
    ''' </summary>
    Private Sub SrptR(sender As Object, e As TrackChangedEventArgs)
        ' Removes any preview label and restores the button's preview caption. The caption also
        ' acts as the preview-hidden marker in Srif_Clk.
        If PreviewLabel IsNot Nothing Then
            PreviewLabel.Dispose()
            PreviewLabel = Nothing
        End If
        If ctl_Preview.Text <> PreviewText Then ctl_Preview.Text = PreviewText
    End Sub

    ''' <summary>
    '''     Inserts a chosen reference into the template box.
    ''' </summary>
    Private Sub SrptC(obj As FieldPickerPopup.TagListBox, nt As MusicBee.Media.TagCode, nti As Integer)
        ' Kind 0 inserts a field as <TagName>. Kind 1 treats nt as an index into
        ' FunctionTemplates, because the list was filled from FunctionNames in the same order.
        ' Kind 2 inserts a sample for each FormatNames entry by position. After a function or
        ' format is inserted, the combo returns to fields.
        Select Case If(CInt(CmdKind) = 0, 2, ctl_References.aoie)
            Case 0 'Fields
                TempI_Add("<" & TagCache.GetTagName(nt) & ">")
            Case 1 'Functions
                TempI_Add(FunctionTemplates(CInt(nt)))
                ctl_References.aoie = 0
            Case 2
                Select Case CInt(nt)
                    Case 0
                        TempI_Add("{color: 255, 0, 0}")
                    Case 1
                        TempI_Add("{color: default}")
                    Case 2
                        TempI_Add("{font: Segoe UI Semibold; Regular; 9}")
                    Case 3
                        TempI_Add("{font: default}")
                    Case 4
                        TempI_Add("{contrast: 40}")
                    Case 5
                        TempI_Add("{contrast: default}")
                    Case 6
                        TempI_Add("{tab: 150}")
                End Select
                ctl_References.aoie = 0
        End Select
    End Sub

    ''' <summary>
    '''     Fills the reference list for the selected kind.
    ''' </summary>
    Private Sub CxtL_Dpdn(sender As Object, e As EventArgs)
        Select Case If(CInt(CmdKind) = 0, 2, ctl_References.aoie)
            ' Also catches -1, so a combo with no selection lists fields.
            Case Is <= 0
                ctl_RefList.SetCodes(FieldCodes, 0)
            Case 1
                ctl_RefList.SetNames(FunctionNames)
            Case 2
                ctl_RefList.SetNames(FormatNames)
        End Select
        ctl_TempC.FocusControl()
    End Sub

    ''' <summary>
    '''     Toggles the preview.
    ''' </summary>
    Private Sub Srif_Clk(sender As Object, e As EventArgs)
        ' Any caption other than PreviewText means the preview is showing. The preview opens only
        ' if the template validates.
        If ctl_Preview.Text <> PreviewText Then
            SetPreviewState(False)
            ctl_Preview.Text = PreviewText
        Else
            If EditTemp_Val() Then
                ctl_Preview.Text = Localiser.GetText("TB.btn.Hide", "Hide")
                SetPreviewState(True)
            End If
        End If
    End Sub


    Private Function EditTemp_Val() As Boolean
        ' Line breaks are removed before validating, as they are before saving. Nothing means the
        ' template is valid.
        Dim errorDescription = NamingTemplate.Validate(ctl_TempC.Text.Replace(Environment.NewLine, ""), MusicBee.Media.TagCode.None)
        If errorDescription Is Nothing Then
            ctl_ValLbl.Text = "OK"
            Return True
        Else
            ctl_ValLbl.Text = errorDescription
            Return False
        End If
    End Function


    ''' <summary>
    '''     Save the string.
    ''' </summary>
    Private Sub Sv_Clk(sender As Object, e As EventArgs)
        ' Saves only a valid template. A TextBoxControl target receives the text through ajyw and
        ' then ajzt with its length; other controls get Text directly. The callback runs before
        ' the dialog disposes itself.
        If EditTemp_Val() Then
            Dim tmpc = TryCast(ctl_TemplateContainer, TextBoxControl)
            If tmpc IsNot Nothing Then
                tmpc.ajyw(ctl_TempC.Text.Replace(Environment.NewLine, ""), CType(1, ValidationFlag))
                tmpc.ajzt(ctl_TemplateContainer.Text.Length, 0)
            Else
                ctl_TemplateContainer.Text = ctl_TempC.Text.Replace(Environment.NewLine, "")
            End If
            If TemplateChanged IsNot Nothing Then TemplateChanged.Invoke(Me, EventArgs.Empty)
            Dispose()
        End If
    End Sub

#End Region ' Event handlers

    ''' <summary>
    ''' Section 0 returns file i formatted with the template engine. Section n of 1 or more returns
    ''' the raw tag ColumnCodes(n - 1), so section 2 reads ColumnCodes(1).
    ''' </summary>
    Private Function GetFieldIndex(i As Integer, section As Integer) As String
        Dim f2 As String
        Dim fv = Deft_FldVals(i)
        If section = 0 Then
            f2 = Samp_Engine.Format(fv, CType(5, FormatMode))
        Else
            f2 = fv.GetTagValue(ColumnCodes(section - 1))
        End If
        Return f2
    End Function
#End Region ' Private methods

#Region "Private fields"

    ''' <summary>
    '''     Contains the function names as listed.
    ''' </summary>
    Private Shared ReadOnly FunctionNames As List(Of String)

    ''' <summary>
    '''     Contains the function templates that are inserted.
    ''' </summary>
    Private Shared ReadOnly FunctionTemplates As List(Of String)

    ''' <summary>
    '''     Contains the formatting codes as listed.
    ''' </summary>
    Private Shared ReadOnly FormatNames As List(Of String)

    ''' <summary>
    ''' The nine core fields, such as Artist, Album and Title.
    ''' </summary>
    Private Shared ReadOnly Flds_Vr As List(Of ColumnDefinition)

    ''' <summary>
    ''' Fields whose registry lookup is not -1.
    ''' </summary>
    Private Shared ReadOnly Flds_Bt As List(Of ColumnDefinition)

    ''' <summary>
    '''     Holds the file name fields list.
    ''' </summary>
    Private Shared ReadOnly Flds_Fl As List(Of ColumnDefinition)

    ''' <summary>
    ''' Every field not placed in the other groups, plus code 172.
    ''' </summary>
    Private Shared ReadOnly Flds_Pr As List(Of ColumnDefinition)

    ''' <summary>
    ''' The subset of Flds_Pr outside the listed file and statistics codes.
    ''' </summary>
    Private Shared ReadOnly Flds_Ot As List(Of ColumnDefinition)

    ''' <summary>
    ''' Built once in the shared constructor. The hover image differs only in back color and the
    ''' True flag.
    ''' </summary>
    Private Shared ReadOnly CloseImage As Bitmap
    Private Shared ReadOnly CloseImageHover As Bitmap
    ''' <summary>
    ''' Localised once. It is both the button caption and the marker that tells whether the preview
    ''' is hidden.
    ''' </summary>
    Private Shared ReadOnly PreviewText As String

#End Region ' Private fields

End Class
