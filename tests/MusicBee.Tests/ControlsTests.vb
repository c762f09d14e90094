Imports System.Drawing
Imports System.Windows.Forms
Imports Xunit
Imports MusicBee

' The program's own controls (MusicBee.Controls) as they paint under Mono.
Public Class ControlsTests

    ''' <summary>
    ''' A 20 px button in the small font (Scan Folders' "Choose Folders") shows its caption: under
    ''' Mono the hosted native button dropped a text line taller than its text box.
    ''' </summary>
    <Fact>
    Public Sub SmallFontButtonShowsItsText()
        Fonts.Initialise()
        Using host As New System.Windows.Forms.Form()
            Dim button As New MusicBee.Controls.Button With {.Text = "Choose Folders", .Bounds = New Rectangle(0, 0, 117, 20)}
            host.Controls.Add(button)
            button.Initialise()
            button.Font = Fonts.Small
            Dim native As Control = button.Controls(0)
            Using shot As New Bitmap(native.Width, native.Height)
                native.DrawToBitmap(shot, New Rectangle(0, 0, native.Width, native.Height))
                Assert.True(CountDarkPixels(shot, New Rectangle(10, 4, native.Width - 20, native.Height - 8)) > 20)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' A disabled check box still writes its label (in the input panel's Disabled colours).
    ''' </summary>
    <Fact>
    Public Sub DisabledCheckBoxShowsItsLabel()
        Fonts.Initialise()
        Using box As New MusicBee.Controls.CheckBox With {.Text = "include audio files"}
            box.Initialise()
            box.Enabled = False
            Using shot As New Bitmap(box.Width, box.Height)
                Using g As Graphics = Graphics.FromImage(shot)
                    GetType(Control).GetMethod("OnPaint", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(box, {New PaintEventArgs(g, box.ClientRectangle)})
                End Using
                ' Right of the box and its margin.
                Assert.True(CountDarkPixels(shot, New Rectangle(box.CheckBoxWidth + box.LabelMargin, 0, box.Width - box.CheckBoxWidth - box.LabelMargin, box.Height)) > 20)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' A "..." folder button's FolderBrowser, where there is no Windows shell, shows Windows Forms'
    ''' folder dialog with its Description at its SelectedPath; OK there gives that folder in the
    ''' program's path form.
    ''' </summary>
    <Fact>
    Public Sub TheFolderBrowserGivesTheFolderChosenInItsDialog()
        Dim folder As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "FolderBrowser")).FullName
        Using user As New Timer With {.Interval = 100}, browser As New MusicBee.Controls.FolderBrowser With {.Description = "Choose the backup folder", .SelectedPath = Win32.NativeIO.FromSystemPath(folder)}
            AddHandler user.Tick, Sub() Application.OpenForms.OfType(Of Form)().Where(Function(f) f.Controls.OfType(Of Label)().Any(Function(l) l.Text = browser.Description)).ToList().ForEach(Sub(f) f.AcceptButton.PerformClick())
            user.Start()
            Assert.Equal(DialogResult.OK, browser.ShowDialog())
            Assert.Equal(New FolderLocation(Win32.NativeIO.FromSystemPath(folder)), browser.SelectedPath)
        End Using
    End Sub

    ''' <summary>
    ''' Ticking every child of a folder ticks the folder too: it showed partly ticked.
    ''' </summary>
    <Fact>
    Public Sub TickingEveryChildTicksTheParent()
        Dim tree As New MusicBee.Controls.Tree
        Dim music As MusicBee.Controls.Tree.TreeNode = tree.Root.AddNode("Music")
        music.AddNode("Jazz").Checked = True
        music.AddNode("Rock").Checked = True
        Assert.Equal(CheckState.Checked, music.CheckState)
    End Sub

    ''' <summary>
    ''' A disabled text box stays closed to typing when it is made writeable.
    ''' </summary>
    <Fact>
    Public Sub ADisabledTextBoxMadeWriteableStaysReadOnly()
        Fonts.Initialise()
        Using box As New MusicBee.Controls.TextBox With {.ReadOnly = True}
            box.Initialise()
            box.Enabled = False
            box.ReadOnly = False
            Assert.True(DirectCast(box.Controls(0), System.Windows.Forms.TextBox).ReadOnly)
        End Using
    End Sub

    Private Shared Function CountDarkPixels(ByVal shot As Bitmap, ByVal area As Rectangle) As Integer
        Dim count As Integer = 0
        For x As Integer = area.Left To area.Right - 1
            For y As Integer = area.Top To area.Bottom - 1
                If shot.GetPixel(x, y).GetBrightness() < 0.5 Then count += 1
            Next
        Next
        Return count
    End Function
    ''' <summary>
    ''' A scrolling panel moves the controls it holds (Preferences > Layout (1)): the system's
    ''' window scroll is not to be had here, so the controls stayed where they were.
    ''' </summary>
    <Fact>
    Public Sub ScrolledPanelMovesItsControls()
        Fonts.Initialise()
        Using host As New System.Windows.Forms.Form()
            Dim panel As New MusicBee.Controls.Panel With {.ScrollBars = ScrollBars.Vertical, .Size = New Size(300, 150)}
            Dim content As New System.Windows.Forms.Panel With {.Bounds = New Rectangle(0, 0, 280, 600)}
            panel.Initialise()
            panel.Controls.Add(content)
            host.Controls.Add(panel)
            host.CreateControl()
            panel.AutoScrollHeight = content.Height
            panel.VerticalScrollPosition = 200
            Assert.Equal(-200, content.Top)
        End Using
    End Sub

    ''' <summary>
    ''' A bordered panel with narrow bars scrolls through an inner panel; giving it a new height
    ''' keeps the width it scrolls across.
    ''' </summary>
    <Fact>
    Public Sub BorderedPanelKeepsItsScrollWidthWhenItsHeightIsSet()
        Fonts.Initialise()
        Dim narrow As Boolean = MusicBee.Settings.GuiSettings.EffectiveNarrowScrollBars
        MusicBee.Settings.GuiSettings.EffectiveNarrowScrollBars = True
        Try
            Using host As New System.Windows.Forms.Form()
                Dim panel As New MusicBee.Controls.Panel With {.ScrollBars = ScrollBars.Both, .ShowBorders = True, .Size = New Size(300, 150)}
                panel.Initialise()
                host.Controls.Add(panel)
                host.CreateControl()
                panel.AutoScrollSize = New Size(900, 600)
                panel.AutoScrollHeight = 800
                Assert.Equal(New Size(900, 800), panel.AutoScrollSize)
            End Using
        Finally
            MusicBee.Settings.GuiSettings.EffectiveNarrowScrollBars = narrow
        End Try
    End Sub

    ''' <summary>
    ''' A drag over a track list reports the pointer to the shell's drag image helper; where the
    ''' system has none, creating it aborted the whole player (Mono has no COM).
    ''' </summary>
    <Fact>
    Public Sub DragOverAListGoesOnWithoutTheShellsDragImageHelper()
        MusicBee.Win32.CustomDragDrop.OnDragOver(New Point(10, 10), DragDropEffects.Move)
        MusicBee.Win32.CustomDragDrop.OnDragLeave()
    End Sub

    ''' <summary>
    ''' A Shift+click range runs from the last row clicked without Shift, also after a Shift+click
    ''' that shrank the range: click row 5, Shift+click rows 2, 3 and 6 gives rows 5-6.
    ''' </summary>
    <Fact>
    Public Sub ShiftClickRangeStartsAtTheLastPlainClickedRow()
        Fonts.Initialise()
        Using list As New MusicBee.Controls.ListView With {.SelectionMode = SelectionMode.MultiExtended}
            list.AddItems(6)
            Dim grid As Control = list.Controls(0)
            Dim setSelection = grid.GetType().GetMethod("SetSelectedIndexUsingKeyModifier", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            setSelection.Invoke(grid, {4, Keys.None})
            For Each row As Integer In {1, 2, 5}
                setSelection.Invoke(grid, {row, Keys.Shift})
            Next
            Assert.Equal({4, 5}, list.SelectedIndices.ToArray())
        End Using
    End Sub

    ''' <summary>
    ''' Rows added after Clear start unchecked: a check list that was cleared and filled again
    ''' showed the new rows with the old rows' ticks.
    ''' </summary>
    <Fact>
    Public Sub RowsAddedAfterClearStartUnchecked()
        Fonts.Initialise()
        Using list As New MusicBee.Controls.ListView With {.CheckBoxes = True}
            list.AddItems({New MusicBee.Controls.ListViewItemData({"old"}, Nothing, True)})
            list.Clear()
            list.AddItems({"new"})
            Assert.False(list.ItemChecked(0))
        End Using
    End Sub

    ''' <summary>
    ''' An arrow key in a list with no selectable row (an album layout showing only headers)
    ''' returns: the search for the next row bounced between the ends for ever and hung the player.
    ''' </summary>
    <Fact>
    Public Sub ArrowKeyInAListWithoutSelectableRowsReturns()
        Fonts.Initialise()
        Using list As New MusicBee.Controls.ListView()
            AddHandler list.BeforeRowSelect, Sub(sender, e) e.Cancel = True
            list.AddItems(3)
            Dim grid As Control = list.Controls(0)
            Dim gotoNextItem = grid.GetType().GetMethod("GotoNextItem", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            Dim moved = Threading.Tasks.Task.Run(Function() gotoNextItem.Invoke(grid, {1, Keys.Down, Keys.None}))
            Assert.True(moved.Wait(10000))
            Assert.False(CBool(moved.Result))
        End Using
    End Sub

    ''' <summary>
    ''' Delete on an open list's row (File Organiser's presets) takes the item off the list, so
    ''' the list opened again shows the rows that are left.
    ''' </summary>
    <Fact>
    Public Sub DeletingARowOfAnOpenListTakesTheItemOff()
        Fonts.Initialise()
        Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
        Using host As New System.Windows.Forms.Form()
            Dim combo As New MusicBee.Controls.ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
            host.Controls.Add(combo)
            combo.Initialise()
            host.Show()
            combo.AddItems("first", "second", "<New>")
            combo.SelectedIndex = 1
            AddHandler combo.ItemDelete, Sub(sender, e) e.Cancel = False
            GetType(MusicBee.Controls.ComboBox).GetMethod("OpenPopupListBox", flags).Invoke(combo, Nothing)
            GetType(MusicBee.Controls.ComboBox).GetMethod("ProcessCmdKey", flags).Invoke(combo, {New Message(), Keys.Delete})
            GetType(MusicBee.Controls.ComboBox).GetMethod("ClosePopupListBox", flags, Nothing, {GetType(Boolean)}, Nothing).Invoke(combo, {False})
            Assert.Equal({"first", "<New>"}, Enumerable.Range(0, combo.ItemCount).Select(Function(i) combo(i).ToString()).ToArray())
        End Using
    End Sub

    ''' <summary>
    ''' A 3.5 rating hovered at five stars, with empty stars hidden: the half-rated fourth star is
    ''' drawn whole under the hover, its right half too.
    ''' </summary>
    <Fact>
    Public Sub AHalfStarUnderAHigherHoverIsDrawnWhole()
        Dim rating As New StarRating With {.Colors = New ColorElement With {.ForeColor = Color.Black, .ForeColor2 = Color.Gray}}
        rating.Bounds = New Rectangle(Point.Empty, StarRating.FixedSize)
        Using shot As New Bitmap(StarRating.FixedSize.Width, StarRating.FixedSize.Height)
            Using g As Graphics = Graphics.FromImage(shot)
                rating.DrawStars(g, 3.5, 5, False)
            End Using
            ' The fourth star takes the fourth fifth of the width; its right half is the second half of that.
            Dim fifth As Integer = StarRating.FixedSize.Width \ 5
            Dim drawn As Integer = 0
            For x As Integer = 3 * fifth + fifth \ 2 + 1 To 4 * fifth - 1
                For y As Integer = 0 To shot.Height - 1
                    If shot.GetPixel(x, y).A > 0 Then drawn += 1
                Next
            Next
            Assert.True(drawn > 3, "pixels drawn in the fourth star's right half: " & drawn)
        End Using
    End Sub

    ''' <summary>
    ''' The mouse moving from a hover above the rating to a point below it repaints the stars, so
    ''' the rating shows again in place of the hover.
    ''' </summary>
    <Fact>
    Public Sub MovingTheMouseBelowTheRatingRepaintsTheStars()
        Using host As New Control With {.Size = New Size(200, 40)}
            host.CreateControl()
            Dim rating As New StarRating(host)
            rating.Bounds = New Rectangle(Point.Empty, StarRating.FixedSize)
            rating.Value = 3
            Dim repaints As Integer = 0
            AddHandler host.Invalidated, Sub() repaints += 1
            rating.OnMouseMove(New Point(StarRating.FixedSize.Width - 2, 5))
            Assert.Equal(1, repaints)
            rating.OnMouseMove(New Point(StarRating.FixedSize.Width \ 5 - 2, 5))
            Assert.Equal(2, repaints)
        End Using
    End Sub

End Class
