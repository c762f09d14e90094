''' <summary>
''' Toggles a header bar. Each click flips HeaderVisible, which rewrites this item's Show/Hide
''' caption, and then sends the new state to the owner that matches parentPanel: the main-window
''' routine, a PlayingTracksPanel, or the compact player.
''' </summary>
Friend NotInheritable Class TogglePanelHeaderMenuItem
    Inherits Controls.CustomToolStripMenuItem
    Private ReadOnly parentPanel As Control
    Private ReadOnly parentControl As Win32Control
    Private headerIsVisible As Boolean

    Public Sub New(ByVal parentControl As Win32Control)
        Me.parentControl = parentControl
    End Sub

    Public Sub New(ByVal parentPanel As Control, ByVal parentControl As Win32Control)
        Me.parentPanel = parentPanel
        Me.parentControl = parentControl
    End Sub

    ''' <summary>
    ''' Setting this only changes the stored flag and the caption. Callers must set it to match the
    ''' real header state first, because clicks toggle from the stored value.
    ''' </summary>
    Public Property HeaderVisible As Boolean
        Get
            Return Me.headerIsVisible
        End Get
        Set(value As Boolean)
            headerIsVisible = value
            Me.Text = If(Me.headerIsVisible, _
                   Localisation.GetTranslation("Main.msg.HeaderHideT", "Sys.msg.HideHeaBar", "Hide Header Menu"), _
                   Localisation.GetTranslation("Main.msg.HeaderShowT", "Sys.msg.ShowHeaBar", "Show Header Menu"))
        End Set
    End Property

    Protected Overrides Sub OnClick(e As EventArgs)
        Me.HeaderVisible = Not headerIsVisible

        ' A Nothing panel, as left by the one-argument constructor, takes the main-window path.
        ' Any other panel type gets only the caption change.
        If parentPanel Is Nothing OrElse parentPanel Is MusicBeeApplication.MainWindow Then
            MusicBeeMain.SetHeaderBarVisibility(parentControl, Me.HeaderVisible)
        ElseIf TypeOf parentPanel Is PlayingTracksPanel Then
            DirectCast(parentPanel, PlayingTracksPanel).SetHeaderBarVisibility(parentControl, Me.HeaderVisible)
        ElseIf parentPanel Is MusicBeeApplication.CompactPlayer Then
            MusicBeeApplication.CompactPlayer.SetHeaderBarVisibility(parentControl, Me.HeaderVisible)
        End If
    End Sub
End Class
