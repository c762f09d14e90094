' A picture context menu for an ImageBox: it reads the image bytes from the control and applies a
' chosen picture back to it. Extra items added through AddItem are kept in openMenus, so they can
' be disposed along with the menu.
Option Strict On
Option Explicit On

Imports System.ComponentModel

Friend NotInheritable Class TrackContextMenu
    Inherits PictureMenuBase


    Private ReadOnly imageControl As ImageBox
    Private ReadOnly openMenus As List(Of ScreenAwareMenuItem)

    Public Sub New(ByVal imageControl As ImageBox, ByVal sessionHandler As SessionEventHandler, ByVal itemHandler As ItemEventHandler, Optional ByVal tag As Object = Nothing)

        openMenus = New List(Of ScreenAwareMenuItem)

        Me.imageControl = imageControl
        AddPictureItem(True, sessionHandler, itemHandler, tag)

    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        If openMenus IsNot Nothing Then

            ' Items added through AddItem are disposed before the base Dispose runs.
            For i As Integer = openMenus.Count - 1 To 0 Step -1

                openMenus(i).Dispose()

            Next

        End If

        MyBase.Dispose(disposing)

    End Sub

    Protected Overrides Sub OnOpening(ByVal e As CancelEventArgs)
        ' Set before the base opening logic runs. It is true when the control already has an image
        ' or can create a snapshot.
        aioc = imageControl.CurrentImage IsNot Nothing OrElse imageControl.CreateSnapshot() IsNot Nothing

        MyBase.OnOpening(e)
    End Sub


    Public Sub AddItem(ByVal oim As ScreenAwareMenuItem)
        ' Only the first added item is preceded by a separator, and later items follow it
        ' directly.
        If openMenus.Count = 0 Then Items.AddRange(New ToolStripItem() {New ToolStripSeparator(), oim}) Else Items.Add(oim)

        openMenus.Add(oim)
    End Sub



    Protected Overrides Function __nfc5eadf1e1c52396de1d180d() As ByteBuffer

        Return imageControl.GetImageData()

    End Function


    Protected Overrides Sub ApplyPicture(ByVal data As ByteBuffer, ByVal handled As Boolean, ByVal target As FilePath2)

        imageControl.SetImageSource(New QueryContext(data), target, DragDropEffects.None)

    End Sub


End Class
