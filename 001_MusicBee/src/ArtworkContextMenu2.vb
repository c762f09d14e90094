' Provides the context menu for an artwork picture: it lists each image of the current track and
' lets the user pick one, toggle image rotation, add artwork to the chosen tracks or remove it.
' LoadTracks must run before the menu opens, because it stores the track, the target tracks and
' the current image index, and rebuilds the image entries at the top of Items. Picking an entry
' raises the image-chosen delegate in the now-playing view, and otherwise passes the index to
' ArtworkRetriever. New artwork goes through TagImage to ArtworkService and then to
' Program.UpdateTracks.
Imports System.ComponentModel
Imports System.Threading

Friend NotInheritable Class ArtworkContextMenu2
    Inherits PictureMenuBase

    ''' <summary>
    ''' Multicast delegate, changed only through the lock-free add and remove methods below.
    ''' </summary>
    Private _imageChosen As IndexChosenHandler
    Private ReadOnly ParentControl As Control
    Private CurrentInitTrack As MediaFile
    Private ReadOnly CurrentTracks As List(Of MediaFile) = New List(Of MediaFile)
    Private CurrentPlSh As ViewMode
    ''' <summary>
    ''' Nothing until the first LoadTracks, which then also inserts the separator that divides the
    ''' image entries from the rest of the menu.
    ''' </summary>
    Private ImageMenuItems As List(Of ToolStripItem) = Nothing
    ''' <summary>
    ''' -1 means no image is current; aioc is derived from this in LoadTracks.
    ''' </summary>
    Private CurrentInitImageIndex As Integer = 0
    Private ReadOnly OnGetNowPlList As ArtworkProvider
    Private ReadOnly mnuRotate As ScreenAwareMenuItem = New ScreenAwareMenuItem(Localiser.GetText("Main.menu.RotIma", "Enable Image Rotation"), AddressOf mnuRotate_Click)
    Private ReadOnly mnuSep As New ToolStripSeparator

    Public Delegate Sub IndexChosenHandler(ByVal index As Integer)

    ' -------------------------------------------------------------------------------------------------------------
    Public Sub New(ByVal owner As Control, ByVal provider As ArtworkProvider)

        ParentControl = owner
        OnGetNowPlList = provider

        ' The init handler hands the tracks to the picture item and shows a wait cursor; the
        ' second handler restores the default cursor.
        AddPictureItem(False, New SessionEventHandler(AddressOf RichMenu_OnInitParams), New ItemEventHandler(Sub(a, b) ParentControl.Cursor = Cursors.Default), Nothing)
        aioe = New ItemHandler(AddressOf TagImage)
        ' Rotation and its separator start at the top; LoadTracks later inserts its own separator
        ' and the image entries above them.
        Items.Insert(0, mnuRotate)
        Items.Insert(1, mnuSep)
        aioj.Visible = True
        aiog.Visible = True
        ' Clicking aiog removes the image at CurrentInitImageIndex from every track in
        ' CurrentTracks.
        AddHandler aiog.Click, AddressOf cx_click
    End Sub

    ' -------------------------------------------------------------------------------------------------------------
    Public Sub AddImageChosenHandler(ByVal handler As IndexChosenHandler)

        Dim current As IndexChosenHandler = _imageChosen
        Dim previous As IndexChosenHandler
        Do
            previous = current
            ' Compare-and-swap loop: the combined delegate is stored only if _imageChosen still
            ' equals the value read. Otherwise CompareExchange returns the newer value, and the
            ' combine is retried on that value.
            Dim combined = CType([Delegate].Combine(previous, handler), IndexChosenHandler)
            current = Interlocked.CompareExchange(_imageChosen, combined, previous)
        Loop While current IsNot previous
    End Sub

    ' -------------------------------------------------------------------------------------------------------------
    Public Sub RemoveImageChosenHandler(ByVal handler As IndexChosenHandler)

        Dim current As IndexChosenHandler = _imageChosen
        Dim previous As IndexChosenHandler
        Do
            previous = current
            ' Same retry loop as AddImageChosenHandler; removing a handler that is not registered
            ' leaves the delegate unchanged.
            Dim remaining = CType([Delegate].Remove(previous, handler), IndexChosenHandler)
            current = Interlocked.CompareExchange(_imageChosen, remaining, previous)
        Loop While current IsNot previous
    End Sub

    ' -------------------------------------------------------------------------------------------------------------
    Protected Overrides Sub OnOpening(ce As CancelEventArgs)

        MyBase.OnOpening(ce)

        ' Set every time the menu opens, so the check mark follows the current setting.
        mnuRotate.Checked = Settings.CoverArtEnabled
        Dim hasTracks = CurrentTracks.Count > 0
        ' aiol and aiok are enabled only when LoadTracks supplied at least one track.
        aiol.Enabled = hasTracks
        aiok.Enabled = hasTracks
    End Sub

    ' -------------------------------------------------------------------------------------------------------------
    Protected Overrides Function __nfc5eadf1e1c52396de1d180d() As ByteBuffer
        Return OnGetNowPlList.Invoke()
    End Function

    ' -------------------------------------------------------------------------------------------------------------
    Public Sub LoadTracks(ByVal track As MediaFile, ByVal mode As ViewMode, ByVal imageIndex As Integer, ByVal flag As Boolean, ByVal tracks As List(Of MediaFile))

        CurrentInitTrack = track
        CurrentTracks.Clear()
        If track IsNot Nothing Then
            ' Without a list, the single track is the only target; when a list is given, only its
            ' contents are used and the track is not added separately.
            If tracks Is Nothing Then
                CurrentTracks.Add(track)
            Else
                CurrentTracks.AddRange(tracks)
            End If

            ' Set only when a track is given; otherwise aiol keeps the previous directory.
            aiol.egt = track.Path.GetDirectory()
        End If

        CurrentPlSh = mode
        CurrentInitImageIndex = imageIndex
        aioc = imageIndex <> -1
        aiod = flag

        SuspendLayout()

        If ImageMenuItems Is Nothing Then
            ImageMenuItems = New List(Of ToolStripItem)
            ' This separator becomes Items(0), above the rotation item and the separator added by
            ' the constructor.
            Items.Insert(0, New ToolStripSeparator)
        Else
            ' Image entries occupy indices 0 to Count - 1 of Items, so removing from the end
            ' downward keeps the remaining indices valid; each entry is also disposed.
            For i = ImageMenuItems.Count - 1 To 0 Step -1
                Items.RemoveAt(i)
                ImageMenuItems(i).Dispose()
            Next
            ImageMenuItems.Clear()
        End If

        If track Is Nothing OrElse track.Artwork.alxw() = 0 Then
            ' With no image entries, Items(0) is the separator, which is hidden so the menu does
            ' not start with a divider.
            Items(0).Visible = False
            aioi.Visible = False
        Else
            aioi.Visible = True
            Dim list As New List(Of String)

            For Each artwork As ArtworkLink In track.Artwork

                ' A Holder of 0 is shown as "Not Labeled"; any other value uses its picture type
                ' name.
                If CByte(artwork.Holder) = 0 Then
                    list.Add(Localiser.GetText("Main.menu.UnknCat", "Not Labeled"))
                Else
                    list.Add(PictureInfo.GetPictureTypeName(artwork.Holder))
                End If
            Next

            ' Set before the inserts, so it still targets the separator.
            Items(0).Visible = True
            For i = 0 To list.Count - 1
                Dim mnuItem = New ScreenAwareMenuItem(String.Format(Localiser.GetText("Main.menu.Image", "Image {0}: {1}"), i + 1, list(i)), AddressOf RichMenu_Image_Click)
                mnuItem.Tag = i

                ' The current image gets the indeterminate mark; for example, imageIndex 1 marks
                ' "Image 2: ...".
                mnuItem.CheckState = If(i = imageIndex, CheckState.Indeterminate, CheckState.Unchecked)
                ImageMenuItems.Add(mnuItem)
                ' Inserting at i keeps the entries in order above the separator.
                Items.Insert(i, mnuItem)
            Next
        End If

        ResumeLayout()
    End Sub

    ' -------------------------------------------------------------------------------------------------------------
    Private Sub RichMenu_Image_Click(ByVal sender As Object, ByVal e As EventArgs)

        Dim mnuItem = CType(sender, ScreenAwareMenuItem)
        Dim i As Integer

        ' Clears the checks on the image entries, which run from the top of Items down to the
        ' first separator.
        For i = 0 To Items.Count - 1

            If TypeOf Items(i) Is ToolStripSeparator Then
                Exit For
            Else
                CType(Items(i), ScreenAwareMenuItem).Checked = False
            End If
        Next

        Dim ImageIndex As Integer = CInt(mnuItem.Tag)
        mnuItem.Checked = True

        If CurrentPlSh = ViewMode.NowPlaying Then
            ' Copied to a local so a concurrent removal cannot set the delegate to Nothing between
            ' the check and the call.
            Dim handler = _imageChosen
            If handler IsNot Nothing Then
                handler.Invoke(ImageIndex)
            End If
        Else
            ArtworkService2.ArtworkRetriever.SetCurrentIndex(ImageIndex)
        End If
    End Sub

    ' -------------------------------------------------------------------------------------------------------------
    Private Sub mnuRotate_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Toggles the stored setting and passes the new value to
        ' ArtworkRetriever.SetRefreshInterval.
        Settings.CoverArtEnabled = Not Settings.CoverArtEnabled
        ArtworkService2.ArtworkRetriever.SetRefreshInterval(Settings.CoverArtEnabled)
    End Sub

    ' -------------------------------------------------------------------------------------------------------------
    Protected Overrides Sub ApplyPicture(ByVal item As ByteBuffer, ByVal previouslyOpen As Boolean, Optional ByVal path As FilePath2 = Nothing)
        TagImage(item, previouslyOpen)
    End Sub

    ' -------------------------------------------------------------------------------------------------------------
    Private Sub TagImage(ByVal item As ByteBuffer)
        TagImage(item, False)
    End Sub

    ' -------------------------------------------------------------------------------------------------------------
    Private Sub TagImage(ByVal item As ByteBuffer, ByVal previouslyOpen As Boolean)
        If CurrentTracks.Count > 0 AndAlso item.HasData() Then
            ' Becomes -1 when previouslyOpen is True, so no specific image index is passed to
            ' AddArtwork.
            Dim imageSpecified = If(previouslyOpen, -1, CurrentInitImageIndex)
            Dim image = ArtworkService.AddArtwork(Program.GetActiveForm(), CurrentInitTrack, New QueryContext(item), TriState.UseDefault, imageSpecified)

            If image IsNot Nothing Then
                ' Passes the specified index when one was given, and otherwise the value of alxw()
                ' on CurrentInitTrack; for example, imageSpecified 2 passes 2, and -1 passes
                ' alxw().
                ArtworkService.ApplyArtworkToTracks(CurrentTracks, image, If(imageSpecified >= 0, imageSpecified, CurrentInitTrack.Artwork.alxw()))
                ' Tracks are refreshed only when AddArtwork returned an image.
                Program.UpdateTracks(CurrentTracks, MusicBee.Media.TagCode.Artwork, False)
            End If
        End If
    End Sub

    ' -------------------------------------------------------------------------------------------------------------
    Private Sub RichMenu_OnInitParams(ByVal sender As Object, ByVal e As TagEditEventArgs)
        ' A copy, so the receiver cannot change CurrentTracks.
        e.Tags = New List(Of MediaFile)(CurrentTracks)
        e.Fields = CurrentInitTrack.GetCoreTagEntries()
        ' The second handler registered in the constructor restores the default cursor.
        ParentControl.Cursor = Cursors.WaitCursor
    End Sub

    ' -------------------------------------------------------------------------------------------------------------
    Private Sub cx_click(ByVal sender As Object, ByVal e As EventArgs)
        ArtworkService.RemoveArtwork(CurrentTracks, CurrentInitImageIndex)
    End Sub
End Class
