' Binds the shared picture menu to a PictureBox. The box supplies the image for copying and
' saving, and chosen or pasted pictures are loaded back into it. Callers can append their own
' items, which this menu disposes along with itself.
Imports System.Windows.Forms
Imports MusicBee, MusicBee.Api
Imports MusicBee.Media

Namespace Controls
Friend NotInheritable Class PictureBoxContextMenu
    Inherits PictureBaseContextMenu

    Private ReadOnly parent As PictureBox, userControls As New List(Of CustomToolStripMenuItem)
    Public Sub New(parent As PictureBox, searchBeginHandler As SearchBeginEventHandler, searchCompleteHandler As SearchCompleteEventHandler, Optional ByVal callerParameters As Object = Nothing)
        Me.parent = parent
        ' Passing True sends search results straight to searchCompleteHandler instead of saving
        ' them to files.
        Initialise(True, searchBeginHandler, searchCompleteHandler, callerParameters)
    End Sub
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso userControls IsNot Nothing Then
            ' Items added by callers are disposed in reverse order when the menu is disposed.
            For i = userControls.Count - 1 To 0 Step -1
                userControls(i).Dispose()
            Next
        End If
        MyBase.Dispose(disposing)
    End Sub

    Protected Overrides Sub OnOpening(e As System.ComponentModel.CancelEventArgs)
        ' This must be set before the base OnOpening runs, because that method reads it to enable
        ' Save and Copy.
        hasImage = parent.Image IsNot Nothing OrElse parent.Picture IsNot Nothing
        MyBase.OnOpening(e)
    End Sub

    Public Sub AddMenuItem(menuItem As CustomToolStripMenuItem)
        ' The first added item brings a separator that divides caller items from the built-in
        ' ones.
        If userControls.Count = 0 Then
            Items.AddRange({New ToolStripSeparator(), menuItem})
        Else
            Items.Add(menuItem)
        End If
        userControls.Add(menuItem)
    End Sub
    Protected Overrides Function GetSourceImage() As BufferedData
        Return parent.GetImageData()
    End Function
    Protected Overrides Sub OnPictureChanging(imageData As BufferedData, Optional sourceUrl As Url = Nothing)
        parent.Load(New ArtworkInformation(imageData), sourceUrl, DragDropEffects.None)
    End Sub
End Class
End Namespace
