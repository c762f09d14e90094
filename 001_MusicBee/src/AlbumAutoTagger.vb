' Shows an AlbumAutoTaggerPanel in a resizable dialog and keeps the window bounds in the
' "aTag.Bounds" dialog setting. The constructor sizes the client area to the panel and fixes that
' size as the minimum before it restores any saved bounds. Callers pass the files in through Load.
' The panel finishes its setup when the form is first shown. Its PanelClosing event sets the
' dialog result and closes the form.
Imports MusicBee.Controls
Imports MusicBee.Media
Imports System.ComponentModel

Friend NotInheritable Class AlbumAutoTagger
    Inherits Form

    Private isInitialised As Boolean = False
    Private ReadOnly mainPanel As New AlbumAutoTaggerPanel(Me)
    Private ReadOnly mouseHandler As New MouseMessageFilter(Me)

    Public Sub New()
        MyBase.New(True)

        DisableControlsBox()
        Text = Localisation.GetTranslation("aTag.frm.9B783590", "Album Auto-Tagger")

        Me.mainPanel.Location = SetClientSize(Me.mainPanel.Size)
        Controls.Add(Me.mainPanel)

        ' The minimum is the window size that just fits the panel at its designed size, so the
        ' window can never be made smaller than the panel.
        MinimumSize = New Size(Width, Height)

        ' Until this flag is set, OnLayoutSizeChanged ignores size changes, so the resizes made
        ' while adding the panel are neither saved nor used to refit it.
        Me.isInitialised = True

        Dim savedBounds = Settings.DialogStateSettings.GetValue(Of Rectangle)("aTag.Bounds")
        If Not savedBounds.IsEmpty Then
            Bounds = savedBounds
        Else
            Location = MusicBeeApplication.DefaultWindowLocation
        End If

        ' When the window is no larger than its minimum, either because nothing was saved or the
        ' saved size was the minimum, the panel gets its default layout bounds.
        If Size = MinimumSize Then
            Me.mainPanel.Bounds = DefaultPanelBounds
        End If
        SetBoundedLocation(Me, Location, True)

        AddHandler Me.mainPanel.PanelClosing, AddressOf mainPanel_PanelClosing
    End Sub

    Public Sub Load(files As List(Of MediaFile))
        Me.mainPanel.Load(files)
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        Me.mainPanel.CompleteInitialisation()
    End Sub

    Private Sub mainPanel_PanelClosing(result As DialogResult, state As Object)
        DialogResult = result
        Close()
    End Sub

    Protected Overrides Sub OnLocationChanged(e As EventArgs)
        If IsHandleCreated AndAlso WindowState <> FormWindowState.Minimized Then
            Settings.DialogStateSettings.SetValue("aTag.Bounds", Bounds)
        End If
    End Sub

    Protected Overrides Sub OnLayoutSizeChanged(invalidatedHorizontalArea As Rectangle, invalidatedVerticalArea As Rectangle)
        If Me.isInitialised Then
            ' Every resize after construction refits the panel and, unless minimised, saves the
            ' new bounds.
            Me.mainPanel.Bounds = DefaultPanelBounds
            If WindowState <> FormWindowState.Minimized Then
                Settings.DialogStateSettings.SetValue("aTag.Bounds", Bounds)
            End If
            Invalidate()
        End If
    End Sub
End Class
