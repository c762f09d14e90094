''' <summary>
''' A dialog that hosts a file organiser panel, fits itself to that panel and remembers its window
''' size or bounds between uses. Callers construct it and then call Load before showing it. Load
''' fills the panel, sizes the client area to it and restores any saved size. When the panel raises
''' PanelClosing, the dialog copies the panel's result into DialogResult and closes. Resizing
''' re-lays out the panel and stores the new size or bounds.
''' </summary>
Friend NotInheritable Class FileOrganiserDialog : Inherits MusicBee.Controls.Form

#Region "Private Member Variables"
Private ReadOnly mainPanel As FileOrganiserPanel
Private ReadOnly mouseHandler As New MouseMessageFilter(Me)
Private ReadOnly organisationType As FileOrganisationType
Private isInitialised As Boolean = False
Private saveWindowBounds As Boolean

''' <summary>Whether the user can resize the window (a sizable or a fixed dialog border).</summary>
Private Property isResizeable As Boolean
  Get
    Return Me.FormBorderStyle = FormBorderStyle.Sizable
  End Get
  Set(value As Boolean)
    Me.FormBorderStyle = If(value, FormBorderStyle.Sizable, FormBorderStyle.FixedDialog)
  End Set
End Property
#End Region

#Region "Public Constructors"
''' <summary>
''' Constructor
''' </summary>
''' <param name="location">Dialog location.</param>
''' <param name="organisationType">Whether organisation is manual or automatic.</param>
Public Sub New(location As Point, organisationType As FileOrganisationType)
  MyBase.New(organisationType = FileOrganisationType.Manual OrElse organisationType = FileOrganisationType.LibraryAutoOrganise)

  Me.organisationType = organisationType
  Me.mainPanel = New FileOrganiserPanel(Me, organisationType)

  Me.DisableControlsBox()
  Me.Text = Localisation.GetTranslation("Org.frm.369CCCDB", "File Organiser")

  ' An X of Integer.MinValue means the caller gave no position, so the default location is used
  ' and position plus size are saved under "Org.Bounds"; otherwise only the size is saved, under
  ' "Org.Size".
  Me.saveWindowBounds = (location.X = Integer.MinValue)
  If Not Me.saveWindowBounds Then Me.Location = location Else Me.Location = MusicBeeApplication.DefaultWindowLocation

  AddHandler mainPanel.PanelClosing, AddressOf mainPanel_PanelClosing

  ' The result stays Cancel unless PanelClosing supplies another one.
  Me.DialogResult = DialogResult.Cancel
End Sub
#End Region

#Region "Public Methods"
Public Sub Load(files As List(Of Media.MediaFile), copyFiles As Boolean)
  Me.mainPanel.Load(files, copyFiles)
  Me.mainPanel.Location = SetClientSize(mainPanel.Size)
  Me.Controls.Add(Me.mainPanel)
  ' This is set only after the panel has been added, so OnLayoutSizeChanged ignores earlier layout
  ' passes.
  Me.isInitialised = True

  Select Case Me.organisationType
    Case FileOrganisationType.Manual, FileOrganisationType.LibraryAutoOrganise
      ' The size that fits the panel becomes the floor, so a restored size cannot shrink the
      ' window below it.
      Me.MinimumSize = Me.Size

      If Not Me.saveWindowBounds Then
        Dim savedSize As Size = Settings.DialogStateSettings.GetValue(Of Size)("Org.Size")
        If Not savedSize.IsEmpty Then Me.Size = savedSize
      Else
        Dim savedBounds As Rectangle = Settings.DialogStateSettings.GetValue(Of Rectangle)("Org.Bounds")
        If Not savedBounds.IsEmpty Then Me.Bounds = savedBounds
      End If

      ' If the window is still at its minimum, for example when nothing was saved, the panel gets
      ' its default bounds here.
      If Me.Size = Me.MinimumSize Then
        Me.mainPanel.Bounds = Me.DefaultPanelBounds
      End If

    Case Else
      ' Other organisation types get a fixed border and restore no saved size.
      Me.isResizeable = False
  End Select

  MusicBee.Controls.Form.SetBoundedLocation(Me, Me.Location, True)
End Sub
#End Region

#Region "Public Properties"
Public ReadOnly Property IsActive As Boolean
  Get
    Return mainPanel.IsActive
  End Get
End Property

Public ReadOnly Property OrganisedFilename As Url
  Get
    Return mainPanel.OrganisedFilename
  End Get
End Property
#End Region

#Region "Protected Methods"
Protected Overrides Sub OnShown(e As EventArgs)
  MyBase.OnShown(e)
  ' The panel finishes its setup only once the form is visible.
  mainPanel.CompleteInitialisation()
End Sub

Protected Overrides Sub OnPaint(e As PaintEventArgs)
  MyBase.OnPaint(e)
  Settings.CurrentTheme.Colors.InputPanel.Default.FillRectangle(e.Graphics, Me.ClientRectangle)
End Sub
#End Region

#Region "Private Event Handlers"
Private Sub mainPanel_PanelClosing(result As DialogResult, state As Object)
  Me.DialogResult = result
  Me.Close()
End Sub

Protected Overrides Sub OnLocationChanged(e As EventArgs)
  MyBase.OnLocationChanged(e)
  ' Bounds are not stored while the window is minimised.
  If Me.saveWindowBounds AndAlso Me.IsHandleCreated AndAlso Me.WindowState <> FormWindowState.Minimized Then
    Settings.DialogStateSettings.SetValue("Org.Bounds", Me.Bounds)
  End If
End Sub

Protected Overrides Sub OnLayoutSizeChanged(invalidatedHorizontalArea As Rectangle, invalidatedVerticalArea As Rectangle)
  ' The panel is laid out again and the new size or bounds are saved under the same key Load
  ' reads.
  If Me.isInitialised Then
    Me.mainPanel.Bounds = Me.DefaultPanelBounds
    If Not Me.saveWindowBounds Then
      Settings.DialogStateSettings.SetValue("Org.Size", Me.Size)
    Else
      Settings.DialogStateSettings.SetValue("Org.Bounds", Me.Bounds)
    End If
    Me.Invalidate()
  End If
End Sub
#End Region

End Class
