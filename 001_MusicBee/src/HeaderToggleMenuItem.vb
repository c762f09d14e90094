''' <summary>
''' Menu item that toggles header visibility when invoked from a context menu
''' </summary>
Friend NotInheritable Class HeaderToggleMenuItem
    Inherits ScreenAwareMenuItem

    ''' <summary>
    ''' Control the menu was opened from; the single-argument constructor leaves it Nothing, which
    ''' sends clicks down the main-window path.
    ''' </summary>
    Private ReadOnly _source As Control

    Private ReadOnly _tag As TooltipControl

    ''' <summary>
    ''' Starts False, so the first click sets it to True.
    ''' </summary>
    Private _hideHeaders As Boolean

    Public Sub New(ByVal source As TooltipControl)

        Me._tag = source

    End Sub

    Public Sub New(ByVal source As Control, ByVal tag As TooltipControl)

        Me._source = source
        Me._tag = tag

    End Sub

    Public Function IsHeaderHidden() As Boolean

        Return Me._hideHeaders

    End Function

    ''' <summary>
    ''' Keeps the flag and the caption in step, using a localised lookup with an English fallback.
    ''' </summary>
    Public Sub SetHeaderHidden(ByVal hideHeaders As Boolean)

        Me._hideHeaders = hideHeaders

        Me.Text = If(Me._hideHeaders,
            Localiser.GetTextWithFallback("Main.msg.HeaderHideT", "Sys.msg.HideHeaBar", "Hide Header Menu"),
            Localiser.GetTextWithFallback("Main.msg.HeaderShowT", "Sys.msg.ShowHeaBar", "Show Header Menu"))

    End Sub

    ''' <summary>
    ''' The state flips before dispatch, so every receiver gets the new value; any other source only
    ''' has its state and caption changed.
    ''' </summary>
    Protected Overrides Sub OnClick(ByVal e As EventArgs)

        Me.SetHeaderHidden(Not Me.IsHeaderHidden())

        If (Me._source Is Nothing) OrElse (Me._source Is Program.MainWindow) Then

            StatusReporter.ipn(Me._tag, Me.IsHeaderHidden())

            Return

        End If

        ' Checked before the compact player.
        Dim artworkPanel = TryCast(Me._source, ArtworkPanel)

        If artworkPanel IsNot Nothing Then

            artworkPanel.__n3d3b0a3814ade42947fe0358(Me._tag, Me.IsHeaderHidden())

            Return

        End If

        If Me._source Is Program.CompactPlayerForm Then

            Program.CompactPlayerForm.moq(Me._tag, Me.IsHeaderHidden())

        End If

    End Sub

End Class
