''' <summary>
''' Helpers for paths, a playlist header menu, a small XML reader and two drag overlays.
''' PathResolver completes driveless paths with the drive of the path given at construction, and can
''' rewrite them through a source-to-target folder mapping. PlaylistHeaderMenu toggles a header
''' setting for all playlists and a tri-state override on one playlist, and reports each change to
''' the handler given at construction. XmlScanner turns nested XML bytes into dotted name/value
''' pairs, with matching escape and unescape helpers. DragOverlay and DragPreviewForm are
''' translucent owned forms that follow the mouse along one axis during a drag and report the result
''' through a callback.
''' </summary>
Friend NotInheritable Class PathResolver
  ''' <summary>
  ''' Text before the first backslash of the constructor's path, e.g. "D:" for "D:\Music\lib"; stays
  ''' Nothing when the path is Nothing or has no backslash.
  ''' </summary>
  Private ReadOnly driveRoot As String
  Private mappingEnabled As Boolean = False
  Private sourceResolver As PathResolver2
  Private targetResolver As PathResolver2

  Sub New(path As String)
    If path IsNot Nothing Then
      Dim index As Int32 = path.IndexOf("\"c)
      If index <> -1 Then driveRoot = path.Substring(0, index)
    End If
  End Sub

  ''' <summary>
  ''' After this call ResolvePath sends every non-empty path through both resolvers, and nothing in
  ''' the class turns mapping off again.
  ''' </summary>
  Public Sub SetMapping(source As FolderPath, target As FolderPath)
    mappingEnabled = True

    sourceResolver = New PathResolver2(CStr(source), CStr(Nothing))
    targetResolver = New PathResolver2(CStr(target), CStr(Nothing))
  End Sub

  Public Function ResolvePath(path As String) As String
    If String.IsNullOrEmpty(path) Then Return Nothing

    ' A path that starts with one backslash, such as "\Music\a.mp3", gets the stored drive in
    ' front, giving "D:\Music\a.mp3". A UNC path starting with "\\" is left alone.
    If path.Chars(0) = "\"c AndAlso Not path.StartsWith("\\", StringComparison.Ordinal) Then path = driveRoot & path
    Dim resolved As FilePath2
    If mappingEnabled Then
      ' The path is expanded by the source resolver and handed to the target resolver. If mapping
      ' fails, the drive-completed path is returned instead of Nothing.
      If targetResolver.TryResolvePath(sourceResolver.ExpandShortPath(path), resolved) Then
        path = CStr(resolved)
      End If
    End If

    Return path
  End Function

  ''' <summary>
  ''' Reverses the drive completion in ResolvePath: in portable mode a path on the stored drive
  ''' loses its prefix, so "D:\Music\a.mp3" becomes "\Music\a.mp3". Outside portable mode, or on
  ''' another drive, the path comes back unchanged.
  ''' </summary>
  Public Function ToRelativePath(path As String) As String
    If String.IsNullOrEmpty(path) Then Return Nothing
    If Not AppEnvironment.IsPortable OrElse Not path.StartsWith(driveRoot, StringComparison.OrdinalIgnoreCase) Then Return path

    Return path.Substring(driveRoot.Length)
  End Function
End Class

Friend NotInheritable Class PlaylistHeaderMenu
  Inherits ScreenAwareMenuItem

  ''' <summary>
  ''' The playlist is passed by reference, so a handler can assign the playlist that the override
  ''' items then act on.
  ''' </summary>
  Public Delegate Sub HeaderStateHandler(ByRef playlist As PlaylistFile)

  Private headerHandlers As HeaderStateHandler
  Private ReadOnly changedHandler As EventHandler
  Private playlist As PlaylistFile
  Private ReadOnly defaultLabel As ScreenAwareMenuItem
  Private ReadOnly defaultHideItem As ScreenAwareMenuItem
  Private ReadOnly defaultShowItem As ScreenAwareMenuItem
  Private ReadOnly overrideLabel As ScreenAwareMenuItem
  Private ReadOnly overrideHideItem As ScreenAwareMenuItem
  Private ReadOnly overrideShowItem As ScreenAwareMenuItem

  Public Sub New(onChanged As EventHandler)
    defaultLabel = New ScreenAwareMenuItem(Localiser.GetText("Main.msg.defallpla", "default for all playlists:")) With {.Enabled = False}
    defaultHideItem = New ScreenAwareMenuItem(Localiser.GetText("Main.msg.HideHeadP", "Hide Header"), Sub(sender As Object, e As EventArgs)
                                                                                                      SettingsHub.PlaylistManagerSettings.ShowHeader = False
                                                                                                      changedHandler(Me, EventArgs.Empty)
                                                                                                    End Sub)
    defaultShowItem = New ScreenAwareMenuItem(Localiser.GetText("Main.msg.ShowHeadP", "Show Header"), New EventHandler(AddressOf ShowHeaderClick))

    overrideLabel = New ScreenAwareMenuItem(Localiser.GetText("Main.msg.curplaov", "current playlist override:")) With {.Enabled = False}
    overrideHideItem = New ScreenAwareMenuItem(Localiser.GetText("Main.msg.HideHeadP", "Hide Header"), Sub(sender As Object, e As EventArgs)
                                                                                                       If playlist IsNot Nothing Then
                                                                                                         ' Each override item toggles. If the override
                                                                                                         ' already holds this item's value it returns to
                                                                                                         ' UseDefault, otherwise it takes that value. With no
                                                                                                         ' playlist a click does nothing and no change is
                                                                                                         ' reported.
                                                                                                         playlist.SetRefreshSetting(If(playlist.GetRefreshSetting() = TriState.False, TriState.UseDefault, TriState.False))
                                                                                                         changedHandler(Me, EventArgs.Empty)
                                                                                                       End If
                                                                                                     End Sub)
    overrideShowItem = New ScreenAwareMenuItem(Localiser.GetText("Main.msg.ShowHeadP", "Show Header"), Sub(sender As Object, e As EventArgs)
                                                                                                       If playlist IsNot Nothing Then
                                                                                                         playlist.SetRefreshSetting(If(playlist.GetRefreshSetting() = TriState.True, TriState.UseDefault, TriState.True))
                                                                                                         changedHandler(Me, EventArgs.Empty)
                                                                                                       End If
                                                                                                     End Sub)

    Me.Text = Localiser.GetText("Main.msg.ShowPlHead", "Playlist Header")
    ' Set after the items are built; the click lambdas read this field only when clicked, by which
    ' time it holds the handler.
    changedHandler = onChanged
    MyBase.DropDownItems.AddRange(New ToolStripItem() {defaultLabel, defaultHideItem, defaultShowItem, New ToolStripSeparator(), overrideLabel, overrideHideItem, overrideShowItem})
    ' Check marks are recomputed each time the dropdown opens, not when a setting changes.
    AddHandler MyBase.DropDown.Opening, New System.ComponentModel.CancelEventHandler(AddressOf DropDownOpening)
  End Sub

  ''' <summary>
  ''' Lock-free add: the combined delegate replaces the field only if the field still holds the
  ''' value it was built from. Otherwise CompareExchange returns the newer value and the loop
  ''' rebuilds from it.
  ''' </summary>
  Public Sub AddHeaderHandler(handler As HeaderStateHandler)
    Dim current, previous As HeaderStateHandler
    current = headerHandlers
    Do
      previous = current
      current = Threading.Interlocked.CompareExchange(Of HeaderStateHandler)(headerHandlers, DirectCast([Delegate].Combine(previous, handler), HeaderStateHandler), previous)
    Loop While current IsNot previous
  End Sub

  ''' <summary>
  ''' Same retry loop as AddHeaderHandler. Delegate.Remove drops the last matching entry and leaves
  ''' the list as it is when the handler is absent.
  ''' </summary>
  Public Sub RemoveHeaderHandler(handler As HeaderStateHandler)
    Dim current, previous As HeaderStateHandler
    current = headerHandlers
    Do
      previous = current
      current = Threading.Interlocked.CompareExchange(Of HeaderStateHandler)(headerHandlers, DirectCast([Delegate].Remove(previous, handler), HeaderStateHandler), previous)
    Loop While current IsNot previous
  End Sub

  Private Sub DropDownOpening(sender As Object, e As System.ComponentModel.CancelEventArgs)
    ' Copied to a local so a concurrent removal cannot clear the field between the check and the
    ' call. The handlers run first, since they may assign the playlist field through the ByRef
    ' parameter that the check marks below read.
    Dim handlers As HeaderStateHandler = headerHandlers
    If handlers IsNot Nothing Then handlers.Invoke(playlist)

    ' Exactly one default item is checked, mirroring the single Boolean setting.
    defaultShowItem.CheckState = If(SettingsHub.PlaylistManagerSettings.ShowHeader, CheckState.Checked, CheckState.Unchecked)
    defaultHideItem.CheckState = If(Not SettingsHub.PlaylistManagerSettings.ShowHeader, CheckState.Checked, CheckState.Unchecked)

    ' UseDefault, or no playlist, leaves both override items unchecked.
    overrideShowItem.Checked = (playlist IsNot Nothing AndAlso playlist.GetRefreshSetting() = TriState.True)
    overrideHideItem.Checked = (playlist IsNot Nothing AndAlso playlist.GetRefreshSetting() = TriState.False)
  End Sub

  Private Sub ShowHeaderClick(sender As Object, e As EventArgs)
    SettingsHub.PlaylistManagerSettings.ShowHeader = True

    changedHandler(Me, EventArgs.Empty)
  End Sub
End Class

''' <summary>
''' Byte-level reader for XML made only of nested elements. Each element below the root becomes a
''' pair whose name joins the ancestor tag names with dots, leaving out the root.
''' </summary>
Friend NotInheritable Class XmlScanner
  Private Shared ReadOnly SpecialChars() As Char = {"<"c, "&"c, ">"c, "'"c, """"c, ControlChars.Tab}

  ''' <summary>
  ''' Reads the whole file into one array and parses it with a starting list capacity of 4096
  ''' entries.
  ''' </summary>
  Public Shared Function ReadEntriesFromFile(path As String) As List(Of StringPair)
    Dim data As Byte()
    Using stream As IO.FileStream = FileServices.FileServices.FileService.OpenFile(path, IO.FileShare.Read, System.IO.FileOptions.SequentialScan, False)
      ReDim data(CInt(stream.Length) - 1)
      stream.Read(data, 0, data.Length)
    End Using

    Return ParseEntries(data, 4096)
  End Function

  Public Shared Function ParseEntries(data() As Byte, capacity As Int32) As List(Of StringPair)
    ' A UTF-8 byte order mark is removed by shifting the bytes left three places and shrinking the
    ' array.
    If data(0) = 239 AndAlso data(1) = 187 AndAlso data(2) = 191 Then
      Array.Copy(data, 3, data, 0, data.Length - 3)
      Array.Resize(data, data.Length - 3)
    End If
    Dim pos, tagEnd, depth As Int32
    Dim path As String = Nothing
    Dim entries As New List(Of StringPair)(capacity)

    ' Byte 60 is '<'. Searching from index 1 passes over a '<' at index 0, such as an XML
    ' declaration. The next '<' is treated as the root and the one after it as its first child, so
    ' depth 1 means directly inside the root.
    pos = Array.IndexOf(data, CByte(60), 1)
    pos = Array.IndexOf(data, CByte(60), pos + 1)
    depth = 1

    While True
      ' Running out of '<' before the root closes is reported as invalid data.
      If pos = -1 Then Throw New IO.InvalidDataException
      pos += 1
      ' Byte 47 is '/', so this is a closing tag; closing the root brings depth to 0 and ends the
      ' scan.
      If data(pos) = 47 Then
        depth -= 1
        If depth = 0 Then Exit While
        ' Drops the last dotted segment, so "A.B" becomes "A". At depth 1 the path is kept,
        ' because the next top-level element replaces it outright.
        If depth > 1 Then path = path.Substring(0, path.LastIndexOf("."c))
        pos = Array.IndexOf(data, CByte(60), pos + 1)
      Else
        ' Byte 62 is '>'. The name is every byte between '<' and this point.
        tagEnd = Array.IndexOf(data, CByte(62), pos)
        ' Self-closing element such as "<C />": tagEnd steps back onto the '/' and then past the
        ' spaces, giving the name "C". It is stored with an empty string, not Nothing.
        If data(tagEnd - 1) = 47 Then
          tagEnd -= 1
          While data(tagEnd - 1) = 32
            tagEnd -= 1
          End While
          Dim name As String
          If depth = 1 Then
            name = System.Text.Encoding.UTF8.GetString(data, pos, tagEnd - pos)
          Else
            name = path & "." & System.Text.Encoding.UTF8.GetString(data, pos, tagEnd - pos)
          End If
          entries.Add(New StringPair(name, ""))
          pos = Array.IndexOf(data, CByte(60), tagEnd + 1)
        Else
          ' Opening tag: its name is added to the dotted path and depth goes up.
          If depth = 1 Then
            path = System.Text.Encoding.UTF8.GetString(data, pos, tagEnd - pos)
          Else
            path = path & "." & System.Text.Encoding.UTF8.GetString(data, pos, tagEnd - pos)
          End If
          depth += 1
          pos = tagEnd + 1
          ' If the next '<' starts a closing tag, the text between is the value. Otherwise the
          ' element has children and is stored with Nothing. Example: "<A><B>x</B></A>" inside the
          ' root gives ("A", Nothing), then ("A.B", "x").
          tagEnd = Array.IndexOf(data, CByte(60), pos)
          If data(tagEnd + 1) = 47 Then
            entries.Add(New StringPair(path, ReadValue(data, pos, tagEnd)))
          ElseIf depth > 1 Then
            entries.Add(New StringPair(path, Nothing))
          End If
          ' pos stays on that '<', and the increment at the top of the loop moves onto the tag's
          ' first character.
          pos = tagEnd
        End If
      End If
    End While

    Return entries
  End Function

  ''' <summary>
  ''' Writes into the caller's array: tab, LF and CR bytes become spaces in place before decoding,
  ''' so multi-line values come back on one line. The entity pass runs only if an '&amp;' byte (38)
  ''' was seen.
  ''' </summary>
  Private Shared Function ReadValue(data() As Byte, startIndex As Int32, endIndex As Int32) As String
    Dim current As Byte
    Dim index As Int32
    Dim hasEntity As Boolean = False

    For index = startIndex To endIndex - 1
      current = data(index)
      Select Case current
        Case 9, 10, 13
          data(index) = 32

        Case 38
          hasEntity = True
      End Select
    Next

    Dim value As String = System.Text.Encoding.UTF8.GetString(data, startIndex, endIndex - startIndex)
    If hasEntity Then
      value = UnescapeXml(value)
    End If
    Return value
  End Function

  ''' <summary>
  ''' Returns the input itself when no special character occurs. Otherwise it copies each run
  ''' between special characters and replaces each of those characters with its entity, so "a&lt;b"
  ''' becomes "a&amp;lt;b".
  ''' </summary>
  Public Shared Function EscapeXml(value As String) As String
    Dim index As Int32 = value.IndexOfAny(XmlScanner.SpecialChars)
    If index = -1 Then Return value

    Dim start As Int32 = 0
    Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder(256 + value.Length * 4 \ 100)

    Do
      sb.Append(value, start, index - start)
      Select Case value.Chars(index)
        Case "&"c
          sb.Append("&amp;")
        Case "<"c
          sb.Append("&lt;")
        Case ">"c
          sb.Append("&gt;")
        Case "'"c
          sb.Append("&apos;")
        Case """"c
          sb.Append("&quot;")
        ' Tabs are written as &#9; because ReadValue turns raw tabs into spaces. The reference
        ' survives that step and is decoded afterwards. Line breaks are not escaped, so they are
        ' read back as spaces.
        Case ControlChars.Tab
          sb.Append("&#9;")
      End Select
      ' The next run begins just after the replaced character.
      start = index + 1
      index = value.IndexOfAny(XmlScanner.SpecialChars, start)
    Loop While index <> -1

    sb.Append(value, start, value.Length - start)
    Return sb.ToString
  End Function

  ''' <summary>
  ''' Walks from each '&amp;' to the next ';'. The five named entities and numeric references are
  ''' decoded, and anything else, including a number that fails to parse, is copied through
  ''' unchanged.
  ''' </summary>
  Public Shared Function UnescapeXml(value As String) As String
    Dim start As Int32 = 0
    Dim index As Int32 = value.IndexOf("&"c)
    If index = -1 Then Return value

    Dim entity As String
    Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder(value.Length)
    Dim code As Int32

    Do
      sb.Append(value, start, index - start)
      Dim semicolon As Int32 = value.IndexOf(";"c, index + 1)
      If semicolon = -1 Then
        ' An '&' with no later ';' stops decoding; start points back at it, so the final append
        ' copies it and the rest of the text verbatim.
        start = index
        Exit Do
      End If

      entity = value.Substring(index, semicolon - index + 1)
      ' Named entities match case-insensitively, so "&AMP;" also gives '&'.
      If String.Compare(entity, "&amp;", StringComparison.OrdinalIgnoreCase) = 0 Then
        sb.Append("&"c)
      ElseIf String.Compare(entity, "&lt;", StringComparison.OrdinalIgnoreCase) = 0 Then
        sb.Append("<"c)
      ElseIf String.Compare(entity, "&gt;", StringComparison.OrdinalIgnoreCase) = 0 Then
        sb.Append(">"c)
      ElseIf String.Compare(entity, "&quot;", StringComparison.OrdinalIgnoreCase) = 0 Then
        sb.Append(""""c)
      ElseIf String.Compare(entity, "&apos;", StringComparison.OrdinalIgnoreCase) = 0 Then
        sb.Append("'"c)
      ElseIf entity.Length > 3 AndAlso entity.Chars(1) = "#"c Then
        If entity.Chars(2) = "x"c Then
          If Int32.TryParse(entity.Substring(3, entity.Length - 4), System.Globalization.NumberStyles.HexNumber, Nothing, code) Then sb.Append(ChrW(code)) Else sb.Append(entity)
        ElseIf Int32.TryParse(entity.Substring(2, entity.Length - 3), code) Then
          sb.Append(ChrW(code))
        Else
          sb.Append(entity)
        End If

      Else
        sb.Append(entity)
      End If
      ' Resumes after the whole entity, whether it was decoded or copied.
      start = index + entity.Length
      index = value.IndexOf("&"c, start)
    Loop While index <> -1

    sb.Append(value, start, value.Length - start)
    Return sb.ToString
  End Function
End Class

''' <summary>
''' Translucent bar that follows the mouse along one axis while the button is held, then reports the
''' distance moved through the handler. It takes mouse capture and registers as an application
''' message filter, so moves, button release and Escape are handled before other controls see them;
''' Dispose removes the filter.
''' </summary>
Friend NotInheritable Class DragOverlay
  Inherits OverlayForm
  Implements System.Windows.Forms.IMessageFilter

  ''' <summary>
  ''' True from ShowOver until Dispose, so other code can tell that a drag is in progress.
  ''' </summary>
  Public Shared IsActive As Boolean = False
  Public Shared ReadOnly GripHalfExtent As Int32 = DisplayScale.ScaleTable(6) \ 2
  Public Shared ReadOnly DashSpacing As Int32 = DisplayScale.ScaleTable(2) + 1
  Private Shared current As DragOverlay
  ''' <summary>
  ''' Screen position of the mouse when ShowOver ran; the drop distance is measured from here, not
  ''' from the bar.
  ''' </summary>
  Private Shared mouseStart As Point
  Private dragOrientation As Windows.Forms.Orientation
  ''' <summary>
  ''' Subtracted from the mouse coordinate to give the edge position the bar should have.
  ''' </summary>
  Private grabOffset As Int32
  Private stepSize As Int32
  Private dropHandler As IndexedEventHandler
  Private dropTag As Object

  Private Sub New(area As Rectangle, fillColor As Color)
    MyBase.New(False)

    MyBase.SetStyle(ControlStyles.Opaque, False)

    MyBase.SuspendLayout()
    MyBase.Bounds = area
    BackColor = fillColor
    Opacity = 0.6
    MyBase.Region = New Region(New Rectangle(0, 0, area.Width, area.Height))
    MyBase.ResumeLayout()

    Me.Capture = True
    Application.AddMessageFilter(Me)
  End Sub

  Public Shared Sub ShowOver(owner As FormBase, area As Rectangle, offset As Int32, stepValue As Int32, fillColor As Color, handler As IndexedEventHandler, tag As Object)
    DragOverlay.mouseStart = Control.MousePosition
    Dim newOrientation As System.Windows.Forms.Orientation
    ' An area wider than tall becomes a horizontal bar that moves up and down; otherwise it is a
    ' vertical bar that moves sideways. Half the thickness is added to offset and the bar is
    ' shifted back by the sum, so a 200x10 area with offset 0 gets grabOffset 5 and moves up 5
    ' pixels.
    If area.Width > area.Height Then
      offset += area.Height \ 2
      area.Y -= offset
      newOrientation = Orientation.Horizontal
    Else
      offset += area.Width \ 2
      area.X -= offset
      newOrientation = Orientation.Vertical
    End If
    ' The initialiser sets these fields after the constructor has already taken capture and added
    ' the message filter.
    current = New DragOverlay(area, fillColor) With {.dragOrientation = newOrientation, .grabOffset = offset, .stepSize = stepValue, .dropHandler = handler, .dropTag = tag}
    current.ShowOwned(owner)
    IsActive = True
  End Sub

  Protected Overrides Sub Dispose(disposing As Boolean)
    IsActive = False

    Application.RemoveMessageFilter(Me)
    Region.Dispose()

    MyBase.Dispose(disposing)
  End Sub

  ''' <summary>
  ''' Clears to black, then draws a dotted line in the back colour for each row or column. The dash
  ''' offset alternates between 1 and 0 on neighbouring lines, giving a fine checker pattern.
  ''' </summary>
  Protected Overrides Sub OnPaint(e As PaintEventArgs)
    e.Graphics.Clear(Color.Black)

    Using dashPen As Pen = New Pen(Me.BackColor)
      dashPen.DashStyle = Drawing2D.DashStyle.Dot
      Dim y, x As Int32
      If dragOrientation = Orientation.Horizontal Then
        For y = 0 To Height - 1
          dashPen.DashOffset = (y + 1) Mod 2
          e.Graphics.DrawLine(dashPen, 0, y, Width, y)
        Next

      Else
        For x = 0 To Width - 1
          dashPen.DashOffset = (x + 1) Mod 2
          e.Graphics.DrawLine(dashPen, x, 0, x, Height)
        Next
      End If
    End Using
  End Sub

  Private Function PreFilterMessage(ByRef m As System.Windows.Forms.Message) As Boolean Implements System.Windows.Forms.IMessageFilter.PreFilterMessage
    Try
      ' &H200 is WM_MOUSEMOVE. A horizontal bar snaps to multiples of stepSize: with stepSize 20,
      ' a pull of 47 moves it 40 and a pull under 20 leaves it still. A vertical bar follows the
      ' mouse freely. The message is consumed either way.
      If m.Msg = &H200 Then
        If dragOrientation = Orientation.Horizontal Then
          Dim delta As Int32 = Control.MousePosition.Y - grabOffset - Top
          If Math.Abs(delta) >= stepSize Then
            delta = (delta \ stepSize) * stepSize
            Top += delta
          End If
        Else
          Left = Control.MousePosition.X - grabOffset
        End If
        Return True
      ElseIf m.Msg = &H202 Then
        Me.Capture = False
        Try
          If dragOrientation = Orientation.Horizontal Then
            Dim moved As Int32 = ((Control.MousePosition.Y - DragOverlay.mouseStart.Y) \ stepSize) * stepSize
            dropHandler.Invoke(moved, dropTag)
          Else
            dropHandler.Invoke(Control.MousePosition.X - DragOverlay.mouseStart.X, dropTag)
          End If
        Catch
        End Try
        MyBase.Dispose()
        current = Nothing
        Return True
      ElseIf m.Msg = &H100 AndAlso (Control.ModifierKeys Or (m.WParam.ToInt32 And &HFFFF)) = Keys.Escape Then
        Me.Capture = False
        Try
          dropHandler.Invoke(0, dropTag)
        Catch
        End Try
        MyBase.Dispose()
        current = Nothing
        Return True
      End If
    Catch
    End Try
    ' Any other message, or one whose handling threw, goes on to its normal target.
    Return False
  End Function
End Class

''' <summary>
''' One reused translucent form that shows the renderer's image and slides along one axis with the
''' mouse, as long as the hit-test callback approves each step. Releasing the button or the owner
''' form deactivating ends the drag and reports whether it was accepted.
''' </summary>
Friend NotInheritable Class DragPreviewForm
  Inherits OverlayForm

  ''' <summary>
  ''' Created on the first Start and reused for every later drag.
  ''' </summary>
  Private Shared instance As DragPreviewForm

  Private sourceControl As Control
  Private hitTest As HitTestHandler
  Private completedHandler As DragEndHandler
  Private dragOrientation As Windows.Forms.Orientation
  Private lastMouse As Point
  Private previewBounds As Rectangle
  Private renderer As FileServices.AlbumArtRenderer

  Private Sub New()
    MyBase.New(False)
  End Sub

  Public Shared Sub Start(target As Control, origin As Point, previewOpacity As Double, newOrientation As System.Windows.Forms.Orientation, artRenderer As FileServices.AlbumArtRenderer, hitTestHandler As HitTestHandler, onCompleted As DragEndHandler)
    If DragPreviewForm.instance Is Nothing Then DragPreviewForm.instance = New DragPreviewForm
    DragPreviewForm.instance.BeginDrag(target, origin, previewOpacity, newOrientation, artRenderer, hitTestHandler, onCompleted)
  End Sub

  Private Sub BeginDrag(target As Control, origin As Point, previewOpacity As Double, newOrientation As System.Windows.Forms.Orientation, artRenderer As FileServices.AlbumArtRenderer, hitTestHandler As HitTestHandler, onCompleted As DragEndHandler)
    Dim ownerForm As Form = target.FindForm
    ' Any drag still running ends as not accepted before the new one starts. This comes before the
    ' visibility check, so an abandoned drag is closed even when the new one does not start.
    EndDrag(False)
    If ownerForm Is Nothing OrElse Not FileServices.IsFormVisible(ownerForm) Then Return

    ' Removed again in EndDrag; RemoveHandler with a new delegate still matches because delegates
    ' compare by target and method.
    AddHandler ownerForm.Deactivate, New EventHandler(AddressOf OwnerDeactivate)

    Me.sourceControl = target
    Me.renderer = artRenderer
    Me.hitTest = hitTestHandler
    Me.completedHandler = onCompleted
    Me.dragOrientation = newOrientation

    Me.lastMouse = Control.MousePosition

    ' The preview sits at origin in screen coordinates, sized by the renderer. Region and bounds
    ' are rebuilt only when this rectangle differs from the last one, and EndDrag resets the last
    ' one to empty.
    Dim newBounds As Rectangle = New Rectangle(target.PointToScreen(origin), renderer.GetSize())
    If newBounds <> Me.previewBounds Then
      Me.previewBounds = newBounds
      If Me.Region IsNot Nothing Then Me.Region.Dispose()
      Me.Region = New Region(New Rectangle(0, 0, previewBounds.Width, previewBounds.Height))
      Me.Bounds = Me.previewBounds
    End If
    Opacity = previewOpacity
    MyBase.ShowOwned(ownerForm)

    ' Capture routes the mouse moves and the button release to this form for the rest of the drag.
    Me.Capture = True
  End Sub

  Protected Overrides Sub OnMouseMove(e As System.Windows.Forms.MouseEventArgs)
    Dim mouse As Point = Control.MousePosition
    ' The hit test gets the preview's rectangle in the source control's coordinates and the
    ' movement along the axis since the last accepted point. Example: horizontal, lastMouse.X 100,
    ' mouse at 112, and the test passes, so the form moves right 12 and lastMouse becomes 112. If
    ' the test refuses, lastMouse stays, so the next move is measured from 100.
    If Me.Capture AndAlso Me.hitTest.Invoke(New Rectangle(Me.sourceControl.PointToClient(Me.Location), previewBounds.Size), If(dragOrientation = Orientation.Horizontal, mouse.X - Me.lastMouse.X, mouse.Y - Me.lastMouse.Y)) Then
      If Me.dragOrientation = Orientation.Horizontal Then
        If mouse.X <> Me.lastMouse.X Then Left += mouse.X - Me.lastMouse.X
      Else
        If mouse.Y <> Me.lastMouse.Y Then Top += mouse.Y - Me.lastMouse.Y
      End If
      Me.lastMouse = mouse
    End If
  End Sub

  Protected Overrides Sub OnMouseUp(e As System.Windows.Forms.MouseEventArgs)
    ' The drag counts as accepted only if capture was still held at release.
    EndDrag(Me.Capture)
  End Sub

  Private Sub OwnerDeactivate(sender As Object, e As EventArgs)
    EndDrag(False)
  End Sub

  ''' <summary>
  ''' Clearing Owner before the handler runs means a second call returns early, so the completion
  ''' handler fires once per drag.
  ''' </summary>
  Private Sub EndDrag(accepted As Boolean)
    Me.Capture = False

    If Owner Is Nothing Then Exit Sub
    RemoveHandler Owner.Deactivate, New EventHandler(AddressOf OwnerDeactivate)
    Owner = Nothing
    Visible = False

    Me.previewBounds = Rectangle.Empty
    Me.hitTest = Nothing
    ' The handler is told the outcome after the form is hidden.
    Me.completedHandler.Invoke(accepted)
    Me.completedHandler = Nothing
  End Sub

  Protected Overrides Sub OnPaint(e As PaintEventArgs)
    ' Draws at the top-left corner; BeginDrag sized the form to the renderer's size.
    Me.renderer.Draw(e.Graphics, New Point(0, 0))
  End Sub
End Class
