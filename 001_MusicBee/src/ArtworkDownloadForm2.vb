' Embeds an artwork downloader control in a dialog window and passes queries and track loading
' straight through to it. The constructor creates the control, centres it in the window, adds it
' and registers OnSetResult. When the control reports a dialog result, the window takes that
' result and closes. Later bound changes stretch the control over the client area.
Partial Friend NotInheritable Class ArtworkDownloadForm2

    Private ReadOnly focusFilter As WebBrowserFocusFilter

    Public Sub New()
        Me.artworkDownloader = New ArtworkDownloadForm(Me)
        Me.focusFilter = New WebBrowserFocusFilter(Me)

        Me.Text = Localiser.GetText("ArtA.frm.F050E7F7", "Artwork Downloader")
        Me.artworkDownloader.Location = Me.RelativeCenter(Me.artworkDownloader.Size)
        Me.Controls.Add(Me.artworkDownloader)
        FormBase.ApplyDefaultLocation(Me, Program.DefaultLocation)
        Me.artworkDownloader.AddResultHandler(New ThemedUserControl.DialogResultHandler(AddressOf OnSetResult))
    End Sub

#Region " Artwork Manager "
    Public Function GetArtworkSource() As ArtworkSource
        Return Me.artworkDownloader.Source
    End Function

    Public Function GetSelectedCount() As Integer
        Return Me.artworkDownloader.SelectedCount
    End Function

    Public Sub SetTracks(ByVal files As IList(Of MediaFile), ByVal source As ArtworkSource)
        Me.artworkDownloader.LoadTracks(files, source)
    End Sub
#End Region

#Region " Artwork Manager "
    Private Sub OnSetResult(ByVal value As System.Windows.Forms.DialogResult)
        Me.DialogResult = value
        Me.Close()
    End Sub
#End Region

#Region " Window Position "
    Protected Overrides Sub OnBoundsChanged(ByVal oldRelBounds As System.Drawing.Rectangle, ByVal oldRestoreBounds As System.Drawing.Rectangle)
        ' Resizing waits until the window handle exists, so bound changes made earlier keep the
        ' centred placement from the constructor.
        If Me.IsHandleCreated Then _
            Me.artworkDownloader.Bounds = Me.RelClientRect()
    End Sub
#End Region

End Class
