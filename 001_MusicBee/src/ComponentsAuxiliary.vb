''' <summary>
''' ArtworkWindow hosts an ArtworkPickerForm. The constructor places the window and forwards the
''' picker's dialog result to the window's own DialogResult. ShowArtwork sets the localised title,
''' passes the artwork data to the picker, positions the picker and only then adds it to the window.
''' PaintContext bundles the drawing state for one paint call around a Graphics fixed at
''' construction.
''' </summary>
Friend NotInheritable Class ArtworkWindow
    Inherits FormBase
    Private ReadOnly _picker As ArtworkPickerForm
    Public Sub New(ByVal position As Point)
        Me._picker = New ArtworkPickerForm(Me)
        Me.Location = position
        Me._picker.AddResultHandler(New ThemedUserControl.DialogResultHandler(AddressOf Me.OnPickerResult))
    End Sub
    Public Sub ShowArtwork(ByVal context As QueryContext, ByVal artPath As FilePath2, ByVal title As String, ByVal picture As PictureInfo, ByVal track As MediaFile, ByVal folder As FilePath2, ByVal firstOption As Boolean, ByVal secondOption As Boolean)
        Me.Text = String.Format(Localiser.GetText("Art.msg.Ar0", "Artwork: {0}"), title)
        Me._picker.abbe(context, artPath, picture, track, folder, firstOption, secondOption)
        Me._picker.Location = Me.ammi(Me._picker.Size)
        Me.Controls.Add(Me._picker)
        FormBase.amod(Me, Me.Location)
    End Sub
    Private Sub OnPickerResult(ByVal result As DialogResult)
        Me.DialogResult = result
    End Sub
End Class
Friend NotInheritable Class PaintContext
    Inherits EventArgs
    Public ReadOnly Graphics As Graphics
    Public Clip As Rectangle
    Public Theme As CheckTree.NodeHandle
    Public Track As ArtworkRenderer
    Public IsSelected, IsHot As Boolean
    Public Thumbnail As Bitmap
    Public Origin As Point
    Public Label As String
    ''' <summary>
    ''' Kind starts as TextTrimming.None, so label text is not trimmed unless a caller sets it.
    ''' </summary>
    Public Kind As TextTrimming = TextTrimming.None
    Public Font As Font

    Public Sub New(ByVal canvas As Graphics)
        Me.Graphics = canvas
    End Sub
End Class
