' Defines a key made of a name and a tag code, and a form that hosts an album tag dialog.
' SetArtworks passes a track list to the dialog, and showing the form resets the dialog's album
' artist. When the form moves, or resizes once layoutReady is set, its window bounds are stored
' under one state key unless the window is minimized. A resize also fits the dialog to the client
' area and repaints.
Imports System.ComponentModel
Imports System.Windows.Forms

Friend Structure TagKey
    Public ReadOnly Name As String
    Public ReadOnly Code As MusicBee.Media.TagCode

    Public Sub New(ByVal keyName As String, ByVal tagCode As MusicBee.Media.TagCode)
        Name = keyName
        Code = tagCode
    End Sub
End Structure

Friend NotInheritable Class ArtworkForm
    Inherits FormBase

    Private ReadOnly layoutReady As Boolean
    Private ReadOnly tagDialog As AlbumTagDialog
    Private ReadOnly focusFilter As WebBrowserFocusFilter

    Public Sub SetArtworks(tracks As List(Of MediaFile))
        Me.tagDialog.LoadTracks(tracks)
    End Sub

#Region "Overriden methods"
    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        Me.tagDialog.ResetAlbumArtist()
    End Sub
    Private Sub CloseWithResult(value As DialogResult)
        DialogResult = value
        Close()
    End Sub

    Protected Overrides Sub OnLocationChanged(ByVal e As EventArgs)
        ' The handle check keeps bounds from being stored while the window is still being created,
        ' and the minimized check keeps them from being stored while it is minimized.
        If Me.IsHandleCreated AndAlso Me.WindowState <> FormWindowState.Minimized Then
            DialogStateStore.SetState("aTag.Bounds", GetWindowBounds())
        End If
    End Sub

    Protected Overrides Sub OnResized(oldBounds As Rectangle, newBounds As Rectangle)
        If Me.layoutReady Then
            tagDialog.Bounds = GetClientArea()
            If Me.WindowState <> FormWindowState.Minimized Then DialogStateStore.SetState("aTag.Bounds", GetWindowBounds())
            Invalidate()
        End If
    End Sub

#End Region

End Class
