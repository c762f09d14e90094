' Dialog body that lets the user either open an existing library file or define a new library from
' a parent folder, a name, a set of folders to scan and an optional index, and packs the choice
' into LibrarySettings. The constructor lays out and themes the controls, then wires each text box
' twice: a change handler that ticks the matching mode check box and recomputes whether OK is
' enabled, and a Validating lambda that rejects clashing or nonexistent entries by cancelling
' validation and disabling OK. OnOkClick, or picking a file in the open dialog, fills
' LibrarySettings and calls ApplyAndClose, which hands the settings to AppState.ServiceHub.hvp
' only when AppState.wj.hxb accepts the selected folder and then reports DialogResult.OK. The host
' form gets its accept and cancel buttons through SetDefaultButtons.
Partial Friend NotInheritable Class LibraryEditDialog

   ''' <summary>
   ''' Filled by OnOkClick or OnLibraryFileClick, read by ApplyAndClose, and left public so the
   ''' caller can read the choice after the dialog result is raised.
   ''' </summary>
   Public ReadOnly LibrarySettings As New FilterState

   ''' <summary>
   ''' Receives the default buttons and anchors the position of the folder chooser window.
   ''' </summary>
   Private ReadOnly _hostForm As FormBase

   ''' <summary>
   ''' Configured in the constructor and assigned to FolderGrid.qnn in this order. FillFolderGrid
   ''' supplies an empty string and the folder text for each row, one value per column.
   ''' </summary>
   Private ReadOnly _checkColumn As New GridControlBase.ListColumn
   Private ReadOnly _folderColumn As New GridControlBase.ListColumn

   ''' <summary>
   ''' Evaluated once per process: AppEnvironment.adil when AppEnvironment.adim is True, otherwise
   ''' the My Music folder. It seeds FolderTextBox and serves as the fallback start folder for the
   ''' open dialog.
   ''' </summary>
   Private Shared ReadOnly DefaultFolder As FolderPath = New FolderPath(If(AppEnvironment.adim, AppEnvironment.adil, AppEnvironment.MyMusicFolder.ToString))

   Public Sub New(ByVal hostForm As FormBase)
      _hostForm = hostForm

      SuspendLayout()
      InitializeComponent()

      With _checkColumn
         .rcl = ""
         .rct(CheckBoxControl2.TextInset)
      End With
      With _folderColumn
         .rcl = ""
         .rcp = 391
      End With

      FolderGrid.qnn = New GridControlBase.ListColumn() {
         _checkColumn, _folderColumn
      }

      ' Translations are applied before ResizeAndTheme and the manual positioning below, so those
      ' steps work on the translated controls.
      Localiser.ApplyTranslations("Lib", Controls)

      ResizeAndTheme()

      ' Order matters: the suffix label is placed 6 pixels right of the text box only after the
      ' text box has been moved next to the check box.
      DirectCast(IndexTextBox, ScrollHost).LeftEdge = IndexCheckBox.RightEdge
      IndexSuffixLabel.LeftEdge = DirectCast(IndexTextBox, ScrollHost).RightEdge + 6

      DirectCast(ChooseFoldersButton, TooltipControl).Font = Fonts.SmallFont

      InputErrorProvider.SetIconAlignment(LibraryFileTextBox, ErrorIconAlignment.MiddleLeft)
      InputErrorProvider.SetIconAlignment(FolderTextBox, ErrorIconAlignment.MiddleLeft)
      InputErrorProvider.SetIconAlignment(NameTextBox, ErrorIconAlignment.MiddleLeft)
      ' OnFolderChanged is passed to FolderTextBox.ajyk only further down, so this initial text
      ' does not tick CreateNewCheckBox.
      FolderTextBox.Text = CStr(DefaultFolder)
      FolderTextBox.akaf(AddressOf OnFolderClick)
      LibraryFileTextBox.akaf(AddressOf OnLibraryFileClick)

      OkButton.ApplyButtonLayout(ArrangeMode.aejq)
      CancelDialogButton.ApplyButtonType(ArrangeMode.aejs)
      ResumeLayout()

      ' The lambda clears any earlier error and then compares the typed file's folder with each
      ' known library folder. A match keeps focus in the box, shows the clashing folder's name and
      ' disables OK. For example, typing X\Lib\Library.mbl when X\Lib is already known fails.
      LibraryFileTextBox.ajyk(AddressOf OnLibraryFileChanged)
      AddHandler LibraryFileTextBox.Validating,
         Sub(sender, e)
            LibraryFileTextBox.ajyy()
            InputErrorProvider.SetError(LibraryFileTextBox, "")

            If LibraryFileTextBox.Text.Length > 0 Then
               Dim zFile As New FilePath2(LibraryFileTextBox.Text)
               For Each zLibrary As FolderPath In AppSettings2.KnownLibraries
                  If zLibrary = zFile.GetDirectory Then
                     e.Cancel = True
                     InputErrorProvider.SetError(LibraryFileTextBox, String.Format(Localiser.GetText("Lib.msg.Liaitlsl", "Library '{0}' is already in the library selection list"), zLibrary.GetFileName))
                     OkButton.EnabledFlag = False
                     Return
                  End If
               Next
            End If
         End Sub

      ' Empty text passes this check. In create mode, UpdateOkEnabled still keeps OK disabled
      ' until both the folder and the name are filled.
      FolderTextBox.ajyk(AddressOf OnFolderChanged)
      AddHandler FolderTextBox.Validating,
         Sub(sender, e)
            InputErrorProvider.SetError(FolderTextBox, "")
            FolderTextBox.ajyy()

            If FolderTextBox.Text.Length > 0 AndAlso Not FileServices.FileServices.FileSearch.yqw(CType(FolderTextBox.Text, FolderPath)) Then
               e.Cancel = True
               InputErrorProvider.SetError(FolderTextBox, String.Format(Localiser.GetText("Lib.msg.Fdne-pcae", "Folder '{0}' does not exist - choose an existing folder"), FolderTextBox.Text))
               OkButton.EnabledFlag = False
            End If
         End Sub

      ' The name is compared case-insensitively with the file name of each AppState.wj.hwz item
      ' that HasTimestamp, so "Jazz" clashes with an existing "jazz".
      NameTextBox.ajyk(AddressOf OnNameChanged)
      AddHandler NameTextBox.Validating,
         Sub(sender, e)
            NameTextBox.ajyy()
            InputErrorProvider.SetError(NameTextBox, "")

            If NameTextBox.Text.Length > 0 Then
               For Each zItem As TimestampedItem In AppState.wj.hwz
                  If zItem.HasTimestamp AndAlso String.Compare(zItem.Track.GetFileName, NameTextBox.Text, StringComparison.OrdinalIgnoreCase) = 0 Then
                     e.Cancel = True
                     InputErrorProvider.SetError(NameTextBox, String.Format(Localiser.GetText("Lib.msg.Tiaaln-pe", "There is already a library named '{0}' - enter another name"), NameTextBox.Text))
                     OkButton.EnabledFlag = False
                     Return
                  End If
               Next
            End If
         End Sub

      AddHandler ChooseFoldersButton.Click, AddressOf OnChooseFoldersClick
      AddHandler OkButton.Click, AddressOf OnOkClick
      AddHandler CancelDialogButton.Click, AddressOf OnCancelClick
   End Sub

   ''' <summary>
   ''' Makes Enter press OK and Esc press Cancel on the host form, and puts the initial focus in the
   ''' name box.
   ''' </summary>
   Public Sub SetDefaultButtons()

      _hostForm.CancelButton = CancelDialogButton
      _hostForm.AcceptButton = OkButton
      _hostForm.ActiveControl = NameTextBox
   End Sub

   ''' <summary>
   ''' Typing a library file path switches to open mode by setting OpenExistingCheckBox.aoju before
   ''' OK is re-evaluated.
   ''' </summary>
   Private Sub OnLibraryFileChanged( _
            ByVal sender As Object, _
            ByVal e As TrackChangedEventArgs)
      OpenExistingCheckBox.aoju = True
      UpdateOkEnabled()
   End Sub

   Private Sub LibraryFileTextBox_Validating( _
            ByVal sender As Object, _
            ByVal e As System.ComponentModel.CancelEventArgs)
      LibraryFileTextBox.ajyy()
      InputErrorProvider.SetError(LibraryFileTextBox, "")

      If LibraryFileTextBox.Text.Length > 0 Then
         Dim zFile As New FilePath2(LibraryFileTextBox.Text)
         For Each zLibrary As FolderPath In AppSettings2.KnownLibraries
            If zLibrary = zFile.GetDirectory Then
               e.Cancel = True
               InputErrorProvider.SetError(LibraryFileTextBox, String.Format(Localiser.GetText("Lib.msg.Liaitlsl", "Library '{0}' is already in the library selection list"), zLibrary.GetFileName))
               OkButton.EnabledFlag = False
               Return
            End If
         Next
      End If
   End Sub

   ''' <summary>
   ''' Choosing a file here finishes the dialog at once without pressing OK: open mode, with the
   ''' file's folder as the selection. The browser starts in the current text's folder, or in
   ''' DefaultFolder when the box is empty.
   ''' </summary>
   Private Sub OnLibraryFileClick( _
            ByVal sender As Object, _
            ByVal e As EventArgs)
      Using dialog As New OpenFileDialog
         dialog.Title = Localiser.GetText("Lib.msg.OpMuLi", "Open Music Library")
         Dim zFile As FilePath2 = New FilePath2(LibraryFileTextBox.Text)
         dialog.InitialDirectory = CStr(If(Not zFile.IsEmpty, zFile.GetDirectory, DefaultFolder))
         dialog.Filter = "MusicBee Library (*.mbl)|*.mbl"
         dialog.FilterIndex = 0

         If dialog.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
            zFile = New FilePath2(dialog.FileName)
            LibrarySettings._isActive = False
            LibrarySettings._selected = zFile.GetDirectory
            ApplyAndClose()
         End If
      End Using
   End Sub

   ''' <summary>
   ''' Editing the folder switches to create mode before OK is re-evaluated.
   ''' </summary>
   Private Sub OnFolderChanged( _
            ByVal sender As Object, _
            ByVal e As TrackChangedEventArgs)
      CreateNewCheckBox.aoju = True
      UpdateOkEnabled()
   End Sub

   Private Sub FolderTextBox_Validating( _
            ByVal sender As Object, _
            ByVal e As System.ComponentModel.CancelEventArgs)
      InputErrorProvider.SetError(FolderTextBox, "")
      FolderTextBox.ajyy()

      If FolderTextBox.Text.Length > 0 AndAlso Not FileServices.FileServices.FileSearch.yqw(CType(FolderTextBox.Text, FolderPath)) Then
         e.Cancel = True
         InputErrorProvider.SetError(FolderTextBox, String.Format(Localiser.GetText("Lib.msg.Fdne-pcae", "Folder '{0}' does not exist - choose an existing folder"), FolderTextBox.Text))
         OkButton.EnabledFlag = False
      End If
   End Sub

   ''' <summary>
   ''' The browser starts at the current text, and the text box changes only when the user confirms.
   ''' </summary>
   Private Sub OnFolderClick( _
            ByVal sender As Object, _
            ByVal e As EventArgs)
      Using dialog As New SpecialFolderBrowser
         dialog.Description = Localiser.GetText("Lib.msg.Stfywtlci", "Select the folder you want the library created in:")
         dialog.SelectedFolder = CType(FolderTextBox.Text, FolderPath)
         If dialog.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
            FolderTextBox.Text = CStr(dialog.SelectedFolder)
         End If
      End Using
   End Sub

   ''' <summary>
   ''' Editing the name also switches to create mode.
   ''' </summary>
   Private Sub OnNameChanged( _
            ByVal sender As Object, _
            ByVal e As TrackChangedEventArgs)
      CreateNewCheckBox.aoju = True
      UpdateOkEnabled()
   End Sub

   Private Sub NameTextBox_Validating( _
            ByVal sender As Object, _
            ByVal e As System.ComponentModel.CancelEventArgs)
      NameTextBox.ajyy()
      InputErrorProvider.SetError(NameTextBox, "")

      If NameTextBox.Text.Length > 0 Then
         For Each zItem As TimestampedItem In AppState.wj.hwz
            If zItem.HasTimestamp AndAlso String.Compare(zItem.Track.GetFileName, NameTextBox.Text, StringComparison.OrdinalIgnoreCase) = 0 Then
               e.Cancel = True
               InputErrorProvider.SetError(NameTextBox, String.Format(Localiser.GetText("Lib.msg.Tiaaln-pe", "There is already a library named '{0}' - enter another name"), NameTextBox.Text))
               OkButton.EnabledFlag = False
               Return
            End If
         Next
      End If
   End Sub

   ''' <summary>
   ''' Seeds the chooser with the currently checked grid folders, kept sorted in zStartupFolders. On
   ''' OK, the grid is rebuilt from that same list that was handed to LoadShares. Cancelling leaves
   ''' the grid untouched.
   ''' </summary>
   Private Sub OnChooseFoldersClick( _
            ByVal sender As Object, _
            ByVal e As EventArgs)
      Using chooser As New NetworkShareForm(_hostForm, New Point(_hostForm.Left + 10, _hostForm.Top + 20), Localiser.GetText("Lib.msg.ChFo", "Choose Folders..."), Localiser.GetText("Lib.msg.Sftbs", "Select folders to be scanned"))
         Dim zStartupFolders As New SortedItemList
         For i As Integer = 0 To FolderGrid.qth - 1
            Dim row As GridControlBase.GridRow = FolderGrid.qtg(i)
            If row.qxz Then
               zStartupFolders.InsertSorted(CType(row.qyc, FolderPath))
            End If
         Next

         chooser.LoadShares(zStartupFolders, DialogMode.ael)

         If chooser.ShowDialog() = Windows.Forms.DialogResult.OK Then
            FillFolderGrid(BuildFolderRows(zStartupFolders.AsList))
         End If
      End Using
   End Sub

   ''' <summary>
   ''' The SortedList keyed under PathComparer.sql removes paths it judges equal and orders the
   ''' rest, so [B, A, B] becomes [A, B]. Every row starts flagged True.
   ''' </summary>
   Private Function BuildFolderRows(ByVal folders As List(Of FolderPath)) As List(Of amr)
      Dim list As New SortedList(Of FolderPath, amr)(PathComparer.sql)

      For Each folder As FolderPath In folders
         list(folder) = New amr(folder, True)
      Next

      Return New List(Of amr)(list.Values)
   End Function

   ''' <summary>
   ''' Clears and refills the grid between FolderGrid.quo and FolderGrid.qup. Each row carries the
   ''' folder as its value and row.rcv as its flag, which OnOkClick and OnChooseFoldersClick read
   ''' back through qyc and qxz.
   ''' </summary>
   Private Sub FillFolderGrid(ByVal rows As List(Of amr))
      Dim zNewFolders As New List(Of FolderPath)

      FolderGrid.quo()
      FolderGrid.__nfaa4735e26e9f2f6504cc52d()

      For Each row As amr In rows
         If row.rcv Then
            zNewFolders.Add(row.rcu)
         End If

         FolderGrid.qur(New LabelSet(New String() {"", row.rcu.ToString}, row.rcu, row.rcv))
      Next

      FolderGrid.qup()
   End Sub

   ''' <summary>
   ''' Open mode needs only a library file path. Create mode needs both a folder and a name.
   ''' </summary>
   Private Sub UpdateOkEnabled()
      If OpenExistingCheckBox.aoju Then
         OkButton.EnabledFlag = LibraryFileTextBox.Text.Length > 0
      Else
         OkButton.EnabledFlag = FolderTextBox.Text.Length > 0 AndAlso NameTextBox.Text.Length > 0
      End If
   End Sub

   Private Sub OnOkClick( _
            ByVal sender As Object, _
            ByVal e As EventArgs)
      ' And binds tighter than OrElse, so this tests (create mode with no name) OrElse (open mode
      ' with no file). Focus moves to whichever box is empty.
      If CreateNewCheckBox.aoju = True AndAlso NameTextBox.Text.Length = 0 OrElse OpenExistingCheckBox.aoju = True AndAlso LibraryFileTextBox.Text.Length = 0 Then
         If CreateNewCheckBox.aoju Then
            NameTextBox.FocusControl()
         Else
            LibraryFileTextBox.FocusControl()
         End If
         MessageDialog.ShowError(Localiser.GetText("Lib.msg.Ynteanftl", "You need to enter a name for the library"))
         Return
      End If

      ' The CreateNewCheckBox flag decides the mode. Open mode stores only the chosen file's
      ' folder.
      LibrarySettings._isActive = CreateNewCheckBox.aoju
      If Not LibrarySettings._isActive Then
         Dim zFile As New FilePath2(LibraryFileTextBox.Text)
         LibrarySettings._selected = zFile.GetDirectory
      Else
         LibrarySettings._selected = FolderPath.acpw(FolderTextBox.Text, NameTextBox.Text)
         LibrarySettings._selectedItems = New List(Of FolderPath)
         ' Only checked grid rows become scan folders, in grid order.
         For i As Integer = 0 To FolderGrid.qth - 1
            Dim row As GridControlBase.GridRow = FolderGrid.qtg(i)
            If row.qxz Then
               LibrarySettings._selectedItems.Add(CType(row.qyc, FolderPath))
            End If
         Next

         If IndexCheckBox.Checked Then
            ' TryParse leaves _index at 0 on non-numeric text. With the check box cleared, _index
            ' keeps whatever value it already had.
            Integer.TryParse(IndexTextBox.Text, LibrarySettings._index)
         End If
         LibrarySettings._isDirty = False
         LibrarySettings._isExpanded = False
         LibrarySettings._isLocked = False
         LibrarySettings._isVisible = False
      End If

      ApplyAndClose()
   End Sub

   ''' <summary>
   ''' When AppState.wj.hxb rejects the selected folder, _isActive is cleared and hvp is not called.
   ''' OK is reported either way.
   ''' </summary>
   Private Sub ApplyAndClose()
      If Not AppState.wj.hxb(LibrarySettings._selected) Then
         LibrarySettings._isActive = False
      Else
         AppState.ServiceHub.hvp(LibrarySettings)
      End If
      RaiseDialogResult(Windows.Forms.DialogResult.OK)
   End Sub

   ''' <summary>
   ''' Nothing is written to LibrarySettings on cancel.
   ''' </summary>
   Private Sub OnCancelClick( _
            ByVal sender As Object, _
            ByVal e As EventArgs)
      RaiseDialogResult(Windows.Forms.DialogResult.Cancel)
   End Sub

End Class
