' Updates the track selection inside an album panel that has been expanded in the artwork view,
' for single clicks, toggle clicks and range selections. SelectTrack collects indices to drop and
' to add, then applies the difference to SelectedIndices, using anchorIndex as the fixed end of a
' range and LastActiveIndex as the moving end. It then redraws the tracks, scrolls the parent so
' the chosen cell is on screen, and notifies the parent only when the selection actually changed.
Imports System.Timers
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Windows.Forms.VisualStyles
Imports System.Security.Permissions
Imports System.Media

Partial Friend NotInheritable Class MusicBeeMain
    Inherits MusicBee.Controls.Form
    Implements MusicBeeParentWindow, MusicBeeMain.IHeaderPanel, IMessageFilter

#Region "MediaArtworkPanel"
    Partial Private Class MediaArtworkPanel
        Inherits Win32Control
        Implements MusicBeeMain.IMainMediaFilePanel, IMediaFileGrid, ISelectablePanel, IMessageFilter

#Region "PicturesDisplayPanel"
        Partial Private Class PicturesDisplayPanel
            Inherits MusicBee.Controls.Panel
            Implements ISelectablePanel


#Region "ExpandingPanel"

            Partial Private Class ExpandedAlbumPanel
                Public Sub SelectTrack(ByVal trackIndex As Integer, ByVal selectionMode As SelectionType, ByVal ensureVisible As Boolean)
                    ' Changes are gathered first and applied afterwards, so an index that is both
                    ' dropped and re-added is left untouched.
                    Dim listToRemove As New List(Of Integer)
                    Dim listToAdd As New List(Of Integer)
                    Select Case selectionMode
                        Case SelectionType.MultiSelectInclusive
                            ' Example: anchor 3, LastActiveIndex 1, track 5 removes 1 and 2, adds
                            ' 4 and 5 where those cells hold a file, and the trailing loop from 6
                            ' to 1 does not run.
                            If trackIndex >= anchorIndex Then
                                For i As Integer = Me.LastActiveIndex To anchorIndex - 1
                                    listToRemove.Add(i)
                                Next
                                For i As Integer = anchorIndex + 1 To trackIndex
                                    If Me.Cells(i).File IsNot Nothing Then listToAdd.Add(i)
                                Next
                                For i As Integer = trackIndex + 1 To Me.LastActiveIndex
                                    listToRemove.Add(i)
                                Next
                            ElseIf trackIndex < anchorIndex Then
                                For i As Integer = Me.LastActiveIndex To anchorIndex + 1 Step -1
                                    listToRemove.Add(i)
                                Next
                                ' Clamping to 0 keeps a track index of -1 from reading a cell
                                ' before the first one.
                                For i As Integer = anchorIndex - 1 To Math.Max(trackIndex, 0) Step -1
                                    If Me.Cells(i).File IsNot Nothing Then listToAdd.Add(i)
                                Next
                                For i As Integer = trackIndex - 1 To Me.LastActiveIndex Step -1
                                    listToRemove.Add(i)
                                Next
                            End If

                            ' The range end moves to the clicked track, but the anchor stays where
                            ' it is for the next extended selection.
                            Me.LastActiveIndex = trackIndex
                        Case SelectionType.MultiSelectToggle
                            If trackIndex <> -1 Then
                                If Not Me.SelectedIndices.Contains(trackIndex) Then
                                    ' Cells without a file cannot be selected, and LastActiveIndex
                                    ' is left unchanged for them.
                                    If Me.Cells(trackIndex).File IsNot Nothing Then
                                        listToAdd.Add(trackIndex)
                                        Me.LastActiveIndex = trackIndex
                                    End If
                                Else
                                    listToRemove.Add(trackIndex)
                                    Me.LastActiveIndex = trackIndex
                                End If
                            End If
                        Case Else
                            listToRemove.AddRange(Me.SelectedIndices)
                            If trackIndex <> -1 AndAlso Me.Cells(trackIndex).File IsNot Nothing Then
                                listToAdd.Add(trackIndex)
                                Me.LastActiveIndex = trackIndex
                            End If
                            ' A plain selection resets the anchor, even to -1, so later range
                            ' selections start from here.
                            anchorIndex = trackIndex
                    End Select

                    Dim selectionChanged As Boolean = False
                    For Each i As Integer In listToRemove
                        ' Indices that are also being added are skipped, so extending a range does
                        ' not flicker them off and on.
                        If Not listToAdd.Contains(i) Then
                            selectionChanged = True
                            Me.SelectedIndices.Remove(i)
                        End If
                    Next

                    For Each i As Integer In listToAdd
                        If Not Me.SelectedIndices.Contains(i) Then
                            selectionChanged = True
                            Me.SelectedIndices.Add(i)
                        End If
                    Next

                    ' The redraw runs even when nothing changed.
                    RedrawTracks()

                    If ensureVisible AndAlso trackIndex <> -1 Then
                        'check if the track is visible
                        If Me.Area.Y + Me.Cells(trackIndex).Bounds.Bottom >= Me.parent.Height Then
                            ' Scrolls down so the cell's bottom lines up with the parent's bottom.
                            ' Example: Area.Y 100, bottom 250, height 300 gives 350 ≥ 300, so the
                            ' position grows by 50.
                            parent.VerticalScrollPosition = parent.paintAutoScrollPosition - (Me.parent.Height - Me.Area.Y - Me.Cells(trackIndex).Bounds.Bottom)
                        ElseIf Me.Area.Y + Me.Cells(trackIndex).Bounds.Top < 0 Then
                            ' The first track uses offset 0, so the panel's top edge, not just the
                            ' cell's top, is scrolled into view.
                            parent.VerticalScrollPosition = parent.paintAutoScrollPosition - (0 - Me.Area.Y - If(trackIndex = 0, 0, Me.Cells(trackIndex).Bounds.Top))
                        End If
                    End If

                    If selectionChanged Then
                        ' The parent is told only when at least one index was actually added or
                        ' removed.
                        Me.parent.OnSelectedIndexChanged(True)
                    End If
                End Sub

            End Class
#End Region
        End Class
#End Region

    End Class
#End Region

End Class
