''' <summary>
''' The strip above the Auto DJ list: "Preview" lists the tracks Auto DJ would pick now with the
''' Auto DJ settings (PreviewFileAdded for each, then PreviewListCompleted); "Start Auto DJ" starts
''' it.
''' </summary>
Friend NotInheritable Class AutoDjControlsPanel
    Inherits Win32Control

    Public Event PreviewFileAdded(ByVal file As Media.MediaFile)
    Public Event PreviewListCompleted()

    Private ReadOnly previewButton As New Controls.Button()
    Private ReadOnly startButton As New Controls.Button()
    Private previewThread As Threading.Thread = Nothing

    Public Sub New()
        Colors = Settings.CurrentTheme.Colors.Panel.Body
        previewButton.Text = Localisation.GetTranslation("Main.btn.Preview", "Preview")
        startButton.Text = Localisation.GetTranslation("Main.btn.StartAutoDj", "Start Auto DJ")
        Height = Global.MusicBee.Controls.Button.DefaultHeight + Display.DpiScaledPx(12)
        Me.Controls.AddRange(New Control() {previewButton, startButton})
        AddHandler previewButton.Click, AddressOf previewButton_Click
        AddHandler startButton.Click, AddressOf startButton_Click
    End Sub

    Protected Overrides Sub OnLayoutSizeChanged()
        Dim margin As Integer = Display.DpiScaledPx(6)
        Dim buttonWidth As Integer = Display.DpiScaledPx(110)
        previewButton.Bounds = New Rectangle(margin, margin, buttonWidth, Global.MusicBee.Controls.Button.DefaultHeight)
        startButton.Bounds = New Rectangle(previewButton.Right + margin, margin, buttonWidth, Global.MusicBee.Controls.Button.DefaultHeight)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Colors.Default.FillRectangle(e.Graphics, e.ClipRectangle)
    End Sub

    ''' <summary>
    ''' Picks as many tracks as Auto DJ puts in a new list, from the playing track on, in the
    ''' background; an earlier preview still running is stopped first.
    ''' </summary>
    Private Sub previewButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        If previewThread IsNot Nothing AndAlso previewThread.IsAlive Then previewThread.Abort()
        previewThread = New Threading.Thread(Sub()
                                                 Try
                                                     Dim manager As New Media.AutoDjPlayManager()
                                                     manager.SetConfiguration(Media.Player.CurrentMedia)
                                                     For i As Integer = 1 To Math.Max(1, Settings.PlayerSettings.AutoDj.InitialPlaylistSize)
                                                         Dim file As Media.MediaFile = manager.GetNextFile()
                                                         If file Is Nothing Then Exit For
                                                         RaiseEvent PreviewFileAdded(file)
                                                     Next
                                                 Catch ex As Threading.ThreadAbortException
                                                 Catch ex As Exception
                                                     ErrorHandler.LogError(ex)
                                                 End Try
                                                 RaiseEvent PreviewListCompleted()
                                             End Sub) With {.IsBackground = True}
        previewThread.Start()
    End Sub

    Private Sub startButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Media.PlayManager.AutoDj.Start(Nothing, False)
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If previewThread IsNot Nothing AndAlso previewThread.IsAlive Then previewThread.Abort()
        MyBase.Dispose(disposing)
    End Sub

End Class
