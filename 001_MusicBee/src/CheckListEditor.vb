' Defines three forms built on the program's own Controls library: a list picker, a reorderable
' checklist, and an application-lock settings dialog. Each constructor lays controls out in fixed
' unscaled pixels, then ScaleToFont and SetClientSize adapt them to the current font. ListSelector
' and ListSortDialog need Load to be called before they are shown; Load fills the list while
' isLoadCompleted is False, and ListSelector uses that flag to ignore selection changes made
' during filling. Results go back through DialogResult together with the public Items array, the
' caller's CheckedItem array rewritten in place, or values written straight into
' Settings.EnvironmentConfiguration.ApplicationLock.
#Region "ListSelection"

''' <summary>
''' The mode is chosen in Load: a plain list where clicking picks an item, a checkbox list with
''' Update and Cancel buttons, or an editable multiline text box with one item per line.
''' </summary>
Friend NotInheritable Class ListSelector
    Inherits Controls.Form

#Region "Delegates"
    Public Delegate Sub ItemsSelectedEventHandler(ByVal sender As Object, ByVal values() As String)
    Public Delegate Sub ItemSelectedEventHandler(ByVal sender As Object, ByVal item As Object)
#End Region

#Region "Public Events"
    Public Event ItemsSelected As ItemsSelectedEventHandler
    ''' <summary>
    ''' ItemSelected carries the Tag of the selected row, which is the original object passed to
    ''' Load rather than its display string.
    ''' </summary>
    Public Event ItemSelected As ItemSelectedEventHandler
    ''' <summary>
    ''' Stays Nothing until SetItems runs. It holds the checked rows' Tag strings in checkbox mode
    ''' and the trimmed non-empty lines in edit mode. In plain list mode it is set to an empty
    ''' array, so callers of that mode get the pick from ItemSelected instead.
    ''' </summary>
    Public Items() As String
#End Region

    ''' <summary>
    ''' Only the base layout is built here, in unscaled pixels; font scaling is deferred to Load
    ''' because Load still adds buttons and resizes the panel first.
    ''' </summary>
    Public Sub New(ByVal location As Point)
        Me.SuspendLayout()
        mainPanel.SuspendLayout()

        Me.Location = location
        Me.Text = Localisation.GetTranslation("Main.msg.LiSe", "List Selector")

        mainPanel.ShowBorders = True
        mainPanel.Size = New Size(330, 198)
        mainPanel.TabStop = False

        prompt.AutoSize = False
        prompt.Bounds = New Rectangle(6, 5, 310, 26)
        prompt.Text = Localisation.GetTranslation("Main.msg.Seanit", "Select an item")
        prompt.TextTrimStyle = TextTrimStyle.WordBreak

        selectionList.ShowHeader = False
        selectionList.Bounds = New Rectangle(6, 38, 316, 155)
        selectionList.TabStop = False
        ' Column 0 is a 1-pixel slot that Load widens only in checkbox mode; each row stores
        ' Nothing there and its text in column 1.
        Dim checkColumn As New Controls.ListView.ColumnHeader
        checkColumn.Width = 1
        Dim textColumn As New Controls.ListView.ColumnHeader
        textColumn.Width = selectionList.Width
        selectionList.Columns = New Controls.ListView.ColumnHeader() {checkColumn, textColumn}

        mainPanel.Controls.AddRange(New Control() {selectionList, prompt})
        prompt.Initialise()
        selectionList.Initialise()
        Me.Controls.Add(mainPanel)

        mainPanel.ResumeLayout()
        Me.ResumeLayout()

        AddHandler selectionList.SelectedIndexChanged, AddressOf Me.selectionList_SelectedIndexChanged
        AddHandler selectionList.MouseClick, AddressOf Me.selectionList_MouseClick
        AddHandler selectionList.MouseDoubleClick, AddressOf Me.selectionList_MouseDoubleClick

        Me.ActiveControl = selectionList

        ' Defaulting to Cancel means closing through the title bar or Escape reports Cancel, and
        ' only the accept paths switch it to OK.
        Me.DialogResult = DialogResult.Cancel
    End Sub

#Region "Private Declarations"

    ''' <summary>
    ''' Stays False while Load sets SelectedIndex, so filling the list does not raise ItemSelected.
    ''' </summary>
    Private isLoadCompleted As Boolean = False
    ''' <summary>
    ''' Set by Show or ShowDialog; in plain list mode a single click accepts the item only when the
    ''' form is modal.
    ''' </summary>
    Private showAsDialog As Boolean
    Private mainPanel As New Controls.Panel
    Private prompt As New Controls.Label
    Private selectionList As New Controls.ListView
    Private checkBoxes As Boolean
    Private editBox As Controls.TextBox
    Private actionButton, closeButton As Controls.Button
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Call this once, before showing. widthAdj widens the form, panel and prompt and shifts the
    ''' buttons right; for example, widthAdj = 50 puts Update at x = 225 and Cancel at x = 301
    ''' before scaling. selectedIndex is used only in list mode.
    ''' </summary>
    Public Overloads Sub Load(ByVal title As String, ByVal prompt As String, ByVal checkBoxes As Boolean, ByVal items() As Object, ByVal selectedIndex As Integer, ByVal allowEdit As Boolean, Optional ByVal widthAdj As Integer = 0)
        Me.isLoadCompleted = False

        If widthAdj > 0 Then
            Me.Width += widthAdj
            Me.mainPanel.Width += widthAdj
            Me.prompt.Width += widthAdj
        End If

        MyBase.Text = title
        Me.prompt.Text = prompt
        Me.checkBoxes = checkBoxes
        ' Both edit and checkbox modes need Update and Cancel, so the buttons are created here,
        ' but each branch adds them to the panel itself.
        If allowEdit OrElse checkBoxes Then
            Me.actionButton = New Controls.Button : Me.actionButton.Bounds = New Rectangle(175 + widthAdj, 167, 70, 21)
            Me.actionButton.Text = Localisation.GetTranslation("Main.btn.Update", "Update")
            Me.closeButton = New Controls.Button : Me.closeButton.Bounds = New Rectangle(251 + widthAdj, 167, 70, 21)
            Me.closeButton.DialogResult = DialogResult.Cancel
            Me.closeButton.Text = Localisation.CancelValue
        End If
        If allowEdit Then
            Me.selectionList.Visible = False
            Me.editBox = New Controls.TextBox
            Me.editBox.Bounds = New Rectangle(6, 40, 316 + widthAdj, 112)
            Me.editBox.MultiLine = True
            Me.editBox.Initialise()
            Me.mainPanel.Controls.AddRange(New Control() {Me.editBox, Me.actionButton, Me.closeButton})
            Me.closeButton.Initialise()
            Me.actionButton.Initialise()
            ' Every item, including the last, is followed by a newline; SetItems drops the
            ' resulting empty trailing line because it splits with RemoveEmptyEntries.
            Dim itemString As New System.Text.StringBuilder(4096)
            For i As Integer = 0 To items.Length - 1
                itemString.Append(items(i).ToString)
                itemString.Append(Environment.NewLine)
            Next
            Me.editBox.Text = itemString.ToString
            ' Puts the caret at the end of the text so typing appends a new item.
            Me.editBox.Select(Me.editBox.Text.Length, 0)
            Me.ActiveControl = Me.editBox
            Me.mainPanel.ScaleToFont()
            Me.mainPanel.Location = SetClientSize(Me.mainPanel.Size)
            ' Snaps the edit box to a whole number of text lines plus 6 scaled pixels of padding,
            ' leaving 8 pixels above the buttons. For example, at 1:1 scaling with a 13-pixel font
            ' and 127 pixels between the two tops: (127 - 14) \ 13 = 8 lines, giving 8 * 13 + 6 =
            ' 110 pixels.
            Me.editBox.Height = Display.DefaultFontHeight * ((Me.closeButton.Top - Me.editBox.Top - Display.DpiScaledPx(6 + 8)) \ Display.DefaultFontHeight) + Display.DpiScaledPx(6)
        Else
            ' Each row shows the item's ToString text but keeps the object itself as its Tag,
            ' which ItemSelected and SetItems read back.
            Me.selectionList.BeginUpdate()
            For Each o As Object In items
                Me.selectionList.AddItem(New Controls.ListViewItemData(New String() {Nothing, o.ToString}, o))
            Next
            Me.selectionList.SelectedIndex = selectedIndex
            Me.selectionList.EnsureVisible(selectedIndex)
            Me.selectionList.EndUpdate()
            If checkBoxes Then
                Me.mainPanel.Controls.AddRange(New Control() {Me.actionButton, Me.closeButton})
                Me.closeButton.Initialise()
                Me.actionButton.Initialise()
                ' The extra 32 pixels for the button row are added before ScaleToFont, so they are
                ' scaled together with the rest of the panel.
                Me.mainPanel.Height += 32
                Me.Height += 32
                Me.selectionList.CheckBoxes = True
                ' Column 0 is fixed at 16 scaled pixels to hold the checkbox, and column 1 takes
                ' the remaining list width.
                Me.selectionList.Columns(0).MinimumWidth = Display.DpiScaledPx(16)
                Me.selectionList.Columns(0).MaximumWidth = Display.DpiScaledPx(16)
                Me.selectionList.Columns(1).UnconstrainedWidth = 0
                Me.selectionList.Columns(1).Width = selectionList.Width - Display.DpiScaledPx(16)
            End If
            Me.mainPanel.ScaleToFont()
            Me.mainPanel.Location = SetClientSize(Me.mainPanel.Size)
            ' FitHeight may change the list height; the difference is then added to the panel and
            ' the form so they grow or shrink with it, and the buttons are moved to 7 scaled
            ' pixels below the list.
            Dim originalHeight As Integer = selectionList.Height
            selectionList.FitHeight(8)
            If checkBoxes Then closeButton.Top = selectionList.Bottom + Display.DpiScaledPx(7) : actionButton.Top = selectionList.Bottom + Display.DpiScaledPx(7)
            Me.mainPanel.Height += Me.selectionList.Height - originalHeight
            Me.Height += Me.selectionList.Height - originalHeight
        End If

        If allowEdit OrElse checkBoxes Then
            Me.CancelButton = Me.closeButton
            AddHandler Me.actionButton.Click, AddressOf Me.actionButton_Click
            AddHandler Me.closeButton.Click, AddressOf Me.closeButton_Click
        End If
        ' Runs after all resizing so the bounding uses the form's final size.
        SetBoundedLocation(Me, Me.Location, True)
        Me.isLoadCompleted = True
    End Sub

    ''' <summary>
    ''' Returns activation to the owner only when the user closes the form, not when the program or
    ''' the system closes it.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(ByVal e As System.Windows.Forms.FormClosingEventArgs)
        If Not Me.Owner Is Nothing AndAlso e.CloseReason = CloseReason.UserClosing Then
            Me.Owner.Activate()
        End If
    End Sub

    ''' <summary>
    ''' The form is shown modeless without taking focus from the owner; Update paints it at once
    ''' instead of waiting for the message loop.
    ''' </summary>
    Public Overloads Sub Show(ByVal owner As Control)
        showAsDialog = False

        MyBase.Show(owner)

        owner.Focus()

        Me.Update()
    End Sub

    ''' <summary>
    ''' Plain list mode has no buttons, so a small Cancel button is added in the top-right corner
    ''' and the prompt is narrowed to make room. Checkbox and edit modes reuse the Cancel button
    ''' Load already made.
    ''' </summary>
    Public Overloads Function ShowDialog(ByVal owner As Control) As DialogResult
        showAsDialog = True
        If Me.closeButton Is Nothing Then
            Me.prompt.Width -= Display.GetFontScaledWidth(30 + 15)
            Me.closeButton = New Controls.Button
            Dim closeButtonWidth As Integer = Display.GetFontScaledWidth(18 + 30)
            Me.closeButton.Bounds = New Rectangle(Me.mainPanel.Width - closeButtonWidth - Display.DpiScaledPx(10), Display.GetDpiScaledHeight(10),
                closeButtonWidth, Display.DpiScaledPx(18))
            Me.closeButton.Font = Fonts.Small
            Me.closeButton.DialogResult = DialogResult.Cancel
            Me.closeButton.Text = Localisation.CancelValue
            Me.mainPanel.Controls.Add(Me.closeButton)
            Me.closeButton.Initialise()
            closeButton.BringToFront()
        End If
        Me.CancelButton = Me.closeButton
        Return MyBase.ShowDialog(owner)
    End Function
#End Region

    ''' <summary>
    ''' Raises only after Load has finished and while a row is selected, so deselection (-1)
    ''' produces no event.
    ''' </summary>
    Private Sub selectionList_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        If Me.isLoadCompleted AndAlso Me.selectionList.SelectedIndex <> -1 Then
            Me.Update()
            RaiseEvent ItemSelected(Me, Me.selectionList.SelectedItem.Tag)
        End If
    End Sub

    ''' <summary>
    ''' In checkbox mode a click right of x = 21 toggles the selected row, so clicking the text also
    ''' checks it; clicks over the check column are not toggled here. item is typed Object, so
    ''' Checked is resolved at run time.
    ''' </summary>
    Private Sub selectionList_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If Me.checkBoxes Then
            If Me.selectionList.SelectedIndex <> -1 Then
                If e.Location.X > 16 + 5 Then
                    Dim item As Object = Me.selectionList.SelectedItem
                    item.Checked = Not item.Checked
                End If
            End If
        ElseIf showAsDialog Then
            SetItems()
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Double-click accepts in every mode, modal or not, and in checkbox mode it collects whatever
    ''' is currently checked.
    ''' </summary>
    Private Sub selectionList_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        SetItems()
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub closeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub actionButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        SetItems()
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' Builds Items from the current mode; in plain list mode neither branch applies, so Items
    ''' becomes an empty array.
    ''' </summary>
    Private Sub SetItems()
        Dim selectedItems As New List(Of String)
        If Me.checkBoxes Then
            For i As Integer = 0 To Me.selectionList.ItemCount - 1
                If Me.selectionList.ItemChecked(i) Then selectedItems.Add(Me.selectionList(i).Tag.ToString)
            Next
        ElseIf Not Me.editBox Is Nothing Then
            ' Lines that hold only spaces pass the split but become empty after Trim and are
            ' skipped below.
            Dim lines() As String = Me.editBox.Text.Split(New String() {Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
            For Each currentString As String In lines
                currentString = currentString.Trim
                If currentString.Length > 0 Then selectedItems.Add(currentString)
            Next
        End If
        Me.Items = selectedItems.ToArray
    End Sub

End Class

#End Region

#Region "ListTag"

''' <summary>
''' A checklist whose rows can also be reordered with up and down buttons. Derived classes can react
''' to check changes through OnCheckChanged and can veto Update through OnValidate.
''' </summary>
Friend Class ListSortDialog
    Inherits Controls.Form

    Protected isLoadCompleted As Boolean = False
    Protected items() As CheckedItem
    Protected mainPanel As New Controls.Panel
    Protected prompt As New Controls.Label
    Protected selectionList As New Controls.ListBox
    Protected navigatorToolBar As New Controls.CustomToolStrip
    ''' <summary>
    ''' With As New, each name declared on this line gets its own instance, so every button is a
    ''' separate control.
    ''' </summary>
    Protected moveUpButton, moveDownButton As New ToolStripButton
    Protected actionButton, closeButton As New Controls.Button

    Public Sub New(ByVal location As Point)
        Me.SuspendLayout()
        mainPanel.SuspendLayout()
        navigatorToolBar.SuspendLayout()

        mainPanel.ShowBorders = True
        mainPanel.Size = New Size(330, 215)
        mainPanel.TabStop = False

        navigatorToolBar.Dock = DockStyle.None
        navigatorToolBar.GripStyle = ToolStripGripStyle.Hidden
        navigatorToolBar.Items.AddRange(New ToolStripItem() {moveUpButton, moveDownButton})
        navigatorToolBar.LayoutStyle = ToolStripLayoutStyle.VerticalStackWithOverflow
        navigatorToolBar.Padding = New Padding(0)
        ' The two buttons are stacked vertically in a borderless strip to the right of the list.
        navigatorToolBar.Bounds = New Rectangle(298, 35, 25, 48)
        navigatorToolBar.ShowBorders = False

        moveUpButton.DisplayStyle = ToolStripItemDisplayStyle.Image
        ' A neutral image gives the button its size; the actual arrow is drawn by the Paint
        ' handlers and switches to the highlight image while hovered.
        moveUpButton.Image = ImageGallery.MoveUpDownNull
        moveUpButton.Margin = New Padding(1)
        moveUpButton.ToolTipText = Localisation.GetTranslation("Main.help.Mtahp", "Move to a higher priority")
        moveDownButton.DisplayStyle = ToolStripItemDisplayStyle.Image
        moveDownButton.Image = ImageGallery.MoveUpDownNull
        moveDownButton.Margin = New Padding(1)
        moveDownButton.ToolTipText = Localisation.GetTranslation("Main.help.Mtalp", "Move to a lower priority")

        mainPanel.Controls.AddRange(New Control() {navigatorToolBar, actionButton, closeButton, selectionList, prompt})

        actionButton.Bounds = New Rectangle(140, 185, 70, 21)
        actionButton.Text = Localisation.GetTranslation("Main.btn.Update", "Update")
        closeButton.DialogResult = DialogResult.Cancel
        closeButton.Bounds = New Rectangle(221, 185, 70, 21)
        closeButton.Text = Localisation.CloseValue

        prompt.AutoSize = False
        prompt.Bounds = New Rectangle(11, 7, 305, 26)
        prompt.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        prompt.TextTrimStyle = TextTrimStyle.WordBreak

        selectionList.CheckBoxes = True
        selectionList.Bounds = New Rectangle(11, 40, 280, 130)
        selectionList.SelectionMode = SelectionMode.MultiExtended
        selectionList.TabStop = False

        ' Unlike ListSelector, this form is scaled in the constructor because its layout does not
        ' change after Load.
        mainPanel.ScaleToFont()
        mainPanel.Location = SetClientSize(mainPanel.Size)
        Me.Controls.Add(mainPanel)
        Me.CancelButton = closeButton
        Me.Location = location

        mainPanel.ResumeLayout()
        navigatorToolBar.ResumeLayout()
        Me.ResumeLayout()

        Me.DialogResult = DialogResult.Cancel
        Me.ActiveControl = selectionList

        AddHandler selectionList.ItemCheck, AddressOf Me.selectionList_ItemCheck
        AddHandler selectionList.SelectedIndexChanged, AddressOf Me.selectionList_SelectedIndexChanged
        AddHandler moveUpButton.Paint, AddressOf Me.moveUpButton_Paint
        AddHandler moveUpButton.Click, AddressOf Me.moveUpButton_Click
        AddHandler moveDownButton.Paint, AddressOf Me.moveDownButton_Paint
        AddHandler moveDownButton.Click, AddressOf Me.moveDownButton_Click
        AddHandler actionButton.Click, AddressOf Me.actionButton_Click
        AddHandler closeButton.Click, AddressOf Me.closeButton_Click
    End Sub

    ''' <summary>
    ''' Keeps a reference to the caller's array, so OnValidate's writes reorder and update that same
    ''' array. Rows appear in array order with their stored check states.
    ''' </summary>
    Public Overloads Sub Load(ByVal title As String, ByVal prompt As String, ByVal items() As CheckedItem)
        Me.isLoadCompleted = False

        MyBase.Text = title
        Me.prompt.Text = prompt

        Me.items = items

        For i As Integer = 0 To items.Length - 1
            Me.selectionList.AddItem(items(i))
            Me.selectionList.ItemChecked(i) = items(i).Checked
        Next

        ' Selecting the first row runs the handler that sets which move buttons are enabled.
        Me.selectionList.SelectedIndex = 0
        Me.isLoadCompleted = True
    End Sub

    ''' <summary>
    ''' A check change is undone unless the mouse is within 20 pixels of the list's left edge, so
    ''' clicking a row's text only selects it. The test reads the mouse position even when the
    ''' change comes from the keyboard.
    ''' </summary>
    Private Sub selectionList_ItemCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs)
        If Me.selectionList.PointToClient(MousePosition).X > 15 + 5 Then
            e.NewValue = e.CurrentValue
        Else
            OnCheckChanged(e)
        End If
    End Sub

    ''' <summary>
    ''' Empty in the base class; it is called only for check changes that are kept.
    ''' </summary>
    Protected Overridable Sub OnCheckChanged(ByVal e As System.Windows.Forms.ItemCheckEventArgs)

    End Sub

    ''' <summary>
    ''' The enabled states are the only guard against moving past either end. With 3 rows: index 0
    ''' enables only Down, index 2 only Up, index 1 both; a single row, or no selection (-1),
    ''' disables both.
    ''' </summary>
    Private Sub selectionList_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        If Me.selectionList.SelectedIndex <= 0 Then
            Me.moveUpButton.Enabled = False
            Me.moveDownButton.Enabled = Me.selectionList.SelectedIndex = 0 AndAlso Me.selectionList.ItemCount > 1
        ElseIf Me.selectionList.SelectedIndex = Me.selectionList.ItemCount - 1 Then
            Me.moveUpButton.Enabled = True
            Me.moveDownButton.Enabled = False
        Else
            Me.moveUpButton.Enabled = True
            Me.moveDownButton.Enabled = True
        End If
    End Sub

    Private Sub moveUpButton_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)
        e.Graphics.DrawImage(If(Me.moveUpButton.Selected, ImageGallery.MoveUpHighlight, ImageGallery.MoveUp), New Point(2 + 1, 2))
    End Sub

    ''' <summary>
    ''' Swaps the selected row with the one above, moving the check state separately from the value.
    ''' Selecting the new index then refreshes the button states.
    ''' </summary>
    Private Sub moveUpButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim currentIndex As Integer = Me.selectionList.SelectedIndex
        Dim currentValue As Object = Me.selectionList(currentIndex - 1)
        Dim currentChecked As Boolean = Me.selectionList.ItemChecked(currentIndex - 1)
        Me.selectionList(currentIndex - 1) = Me.selectionList(currentIndex)
        Me.selectionList.ItemChecked(currentIndex - 1) = Me.selectionList.ItemChecked(currentIndex)
        Me.selectionList(currentIndex) = currentValue
        Me.selectionList.ItemChecked(currentIndex) = currentChecked
        Me.selectionList.SelectedIndex = currentIndex - 1
    End Sub

    Private Sub moveDownButton_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)
        e.Graphics.DrawImage(If(Me.moveDownButton.Selected, ImageGallery.MoveDownHighlight, ImageGallery.MoveDown), New Point(2 + 1, 2))
    End Sub

    ''' <summary>
    ''' Mirror of moveUpButton_Click, swapping with the row below.
    ''' </summary>
    Private Sub moveDownButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim currentIndex As Integer = Me.selectionList.SelectedIndex
        Dim currentValue As Object = Me.selectionList(currentIndex + 1)
        Dim currentChecked As Boolean = Me.selectionList.ItemChecked(currentIndex + 1)
        Me.selectionList(currentIndex + 1) = Me.selectionList(currentIndex)
        Me.selectionList.ItemChecked(currentIndex + 1) = Me.selectionList.ItemChecked(currentIndex)
        Me.selectionList(currentIndex) = currentValue
        Me.selectionList.ItemChecked(currentIndex) = currentChecked
        Me.selectionList.SelectedIndex = currentIndex + 1
    End Sub

    ''' <summary>
    ''' The dialog stays open when OnValidate returns False, so an override can reject the current
    ''' choices.
    ''' </summary>
    Private Sub actionButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        If OnValidate(False) Then
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds items(i) from list row i, so after reordering the caller's array holds the new
    ''' order and checks. This relies on the list still having exactly items.Length rows.
    ''' </summary>
    Protected Overridable Function OnValidate(ByVal custom As Boolean) As Boolean
        For i As Integer = 0 To Me.items.Length - 1
            Me.items(i) = New CheckedItem(Me.selectionList.ItemChecked(i), CType(Me.selectionList(i), CheckedItem).Value)
        Next
        Return True
    End Function

    Private Sub closeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
End Class

''' <summary>
''' A value type, so copies are independent; that is why OnValidate stores new instances into the
''' array instead of changing the rows. Value must not be Nothing, because ToString, which supplies
''' the list text, calls Value.ToString.
''' </summary>
Friend Structure CheckedItem
    Public [Checked] As Boolean
    Public Value As Object

    Public Sub New(ByVal [checked] As Boolean, ByVal value As Object)
        Me.Checked = [checked]
        Me.Value = value
    End Sub

    Public Overrides Function ToString() As String
        Return Me.Value.ToString
    End Function
End Structure

#End Region

#Region "Lock"
''' <summary>
''' Works in two modes. By default it edits the lock password, web-access and full-screen options.
''' When UnlockOnly is set, it only checks an entered password, and that layout is applied in
''' OnShown, so the flag must be set before the form is shown.
''' </summary>
Friend NotInheritable Class LockSettingsDialog
    Inherits Controls.Form

    Private ReadOnly mainPanel As New Controls.Panel
    Private ReadOnly password As New Controls.TextBox
    Private ReadOnly lockPasswordEnabled As New Controls.CheckBox
    Private ReadOnly fullScreenEnabled As New Controls.CheckBox
    Private ReadOnly unlockLabel As New Controls.Label
    Private ReadOnly disableWebAccess As New Controls.CheckBox
    Private ReadOnly closeButton As New Controls.Button
    Private ReadOnly actionButton As New Controls.Button
    ''' <summary>
    ''' Read in OnShown and actionButton_Click; changing it after the form is shown changes the
    ''' button's behaviour but not the layout.
    ''' </summary>
    Public UnlockOnly As Boolean = False

    Public Sub New()
        Me.SuspendLayout()
        Me.Text = Localisation.GetTranslation("Lock.frm.AC12382A", "Lockdown Settings")
        mainPanel.SuspendLayout()

        mainPanel.Size = New System.Drawing.Size(414, 156)
        mainPanel.ShowBorders = True
        mainPanel.TabIndex = 0

        lockPasswordEnabled.Location = New Point(20, 27)
        lockPasswordEnabled.Name = "lockPasswordEnabled"
        lockPasswordEnabled.TabIndex = 1
        lockPasswordEnabled.Text = "require password to unlock:"

        unlockLabel.Location = New Point(21, 53)
        unlockLabel.Name = "unlockLabel"
        unlockLabel.Text = "enter password to unlock:"
        unlockLabel.Visible = False

        password.Enabled = False
        password.Bounds = New Rectangle(185, 25, 130, 19)
        password.TabIndex = 2

        disableWebAccess.Location = New Point(20, 50)
        disableWebAccess.Name = "disableWebAccess"
        disableWebAccess.TabIndex = 3
        disableWebAccess.Text = "disable web access"

        fullScreenEnabled.Location = New Point(20, 73)
        fullScreenEnabled.Name = "fullScreenEnabled"
        fullScreenEnabled.Size = New Size(302, 15)
        fullScreenEnabled.TabIndex = 4
        fullScreenEnabled.Text = "full screen mode (switching to other applications disabled)"

        actionButton.Bounds = New Rectangle(233, 117, 70, 21)
        actionButton.Name = "actionButton"
        actionButton.Padding = New Padding(0)
        actionButton.Text = "Lock"

        closeButton.DialogResult = DialogResult.Cancel
        closeButton.Bounds = New Rectangle(313, 117, 70, 21)
        closeButton.Text = Localisation.CancelValue

        mainPanel.Controls.AddRange(New Control() {disableWebAccess, unlockLabel, fullScreenEnabled, password, lockPasswordEnabled, actionButton, closeButton})
        Localisation.SetTranslatedValues("Lock", mainPanel.Controls)

        mainPanel.ScaleToFont()
        FitToPrompts(New Win32Control() {lockPasswordEnabled}, New Win32Control() {password})
        mainPanel.Location = SetClientSize(mainPanel.Size)
        Me.Controls.Add(mainPanel)

        mainPanel.ResumeLayout()

        Me.AcceptButton = actionButton
        Me.CancelButton = closeButton
        Me.DialogResult = DialogResult.Cancel
        SetBoundedLocation(Me, MusicBeeApplication.DefaultWindowLocation, True)
        Me.ResumeLayout()

        ' The handler is attached before Checked is set, so a stored password enables the password
        ' box. With no stored password, Checked stays False, no event fires, and the box stays
        ' disabled from construction.
        AddHandler lockPasswordEnabled.CheckedChanged, AddressOf Me.lockPasswordEnabled_CheckedChanged
        lockPasswordEnabled.Checked = Not String.IsNullOrEmpty(Settings.EnvironmentConfiguration.ApplicationLock.Password)
        ' In unlock mode OnShown clears this text and masks the box, so the stored password is not
        ' shown there.
        password.Text = Settings.EnvironmentConfiguration.ApplicationLock.Password
        disableWebAccess.Checked = Settings.EnvironmentConfiguration.ApplicationLock.DisableWebAccess
        fullScreenEnabled.Checked = Settings.EnvironmentConfiguration.ApplicationLock.LockMode = ApplicationLockMode.FullScreen
        AddHandler Me.actionButton.Click, AddressOf Me.actionButton_Click
        AddHandler Me.closeButton.Click, AddressOf Me.closeButton_Click
    End Sub

    ''' <summary>
    ''' Hides the lock options and moves the password box to the right of the unlock label, with the
    ''' button now reading Unlock.
    ''' </summary>
    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        If UnlockOnly Then
            Me.lockPasswordEnabled.Visible = False
            Me.disableWebAccess.Visible = False
            Me.unlockLabel.Visible = True
            Me.password.Location = New Point(Me.unlockLabel.Right + 2, Me.unlockLabel.Top - 2)
            Me.password.Enabled = True
            Me.password.EditMask = MusicBee.Controls.StandardEditMask.Password
            Me.password.Text = ""
            Me.fullScreenEnabled.Visible = False
            Me.actionButton.Text = Localisation.GetTranslation("Lock.btn.Unlock", "Unlock")
        End If
    End Sub

    Private Sub lockPasswordEnabled_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        If Not Me.lockPasswordEnabled.Checked Then
            Me.password.Enabled = False
        Else
            Me.password.Enabled = True
        End If
    End Sub

    Private Sub actionButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Me.UnlockOnly Then
            ' The comparison is ordinal and ignores case, so "Abc" matches "aBC". A wrong entry
            ' shows an error and keeps the dialog open with focus back in the password box.
            If String.Compare(password.Text, Settings.EnvironmentConfiguration.ApplicationLock.Password, StringComparison.OrdinalIgnoreCase) = 0 Then
                Me.DialogResult = DialogResult.OK
                Me.Close()
            Else
                MusicBee.Controls.ConfirmationDialog.ShowError(Localisation.GetTranslation("Lock.msg.Pinc-pri", "Password is not correct - please re-enter it"))
                Me.password.Focus()
            End If
        Else
            ' An empty password means no password; this matches the constructor, which leaves the
            ' checkbox clear when the stored password is null or empty.
            If Not Me.lockPasswordEnabled.Checked Then
                Settings.EnvironmentConfiguration.ApplicationLock.Password = ""
            Else
                Settings.EnvironmentConfiguration.ApplicationLock.Password = Me.password.Text
            End If
            Settings.EnvironmentConfiguration.ApplicationLock.DisableWebAccess = Me.disableWebAccess.Checked
            ' Only two lock modes are written from here: FullScreen when the box is checked,
            ' otherwise FileAndCommands.
            If Me.fullScreenEnabled.Checked Then
                Settings.EnvironmentConfiguration.ApplicationLock.LockMode = ApplicationLockMode.FullScreen
            Else
                Settings.EnvironmentConfiguration.ApplicationLock.LockMode = ApplicationLockMode.FileAndCommands
            End If
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub closeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
End Class
#End Region
