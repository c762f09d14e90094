''' <summary>
''' Scroll host panel that takes its back and fore colours from the current skin colour set and
''' paints its own background. OnPaint hands PaintHelper.yna a callback that fills the clip area
''' with BackColor and then runs the base painting through PaintBase.
''' </summary>
Friend Class ThemedPanel
    Inherits ScrollHost

    Public Host As PluginHost2

    Public Sub New(Optional ByVal kind As PanelKind = PanelKind.Control)
        MyBase.New(kind)
        _themeSet = BarImageRenderer.SkinColors.xry.yaw
        Colors = BarImageRenderer.SkinColors.xry.ybe
        BackColor = _themeSet.hac.gyq
        ForeColor = _themeSet.hac.gyt
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim callback As New FileServices.PaintCallback(
            Sub(g As Graphics)
                Try
                    Using brush As New SolidBrush(Me.BackColor)
                        g.FillRectangle(brush, e.ClipRectangle)
                    End Using
                    ' Base painting is skipped for an empty clip, and exceptions while drawing are
                    ' swallowed so they do not leave the paint handler.
                    If Not e.ClipRectangle.IsEmpty Then
                        Using args As New PaintEventArgs(g, e.ClipRectangle)
                            Me.PaintBase(args)
                        End Using
                    End If
                Catch ex As Exception
                End Try
            End Sub)
        FileServices.PaintHelper.yna(e.Graphics, callback, Me.ClientRectangle(), e.ClipRectangle)
    End Sub

    Protected Overrides Sub OnPreferredSizeChanged()
        MyBase.OnPreferredSizeChanged()
        ' The panel is repainted whenever its preferred size changes.
        Invalidate()
    End Sub

    Private Sub PaintBase(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
    End Sub
End Class
