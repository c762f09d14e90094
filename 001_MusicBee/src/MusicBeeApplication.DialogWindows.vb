' Sends a tag-edit request to the right editor (radio station, podcast subscription, a floating
' TagEditorWindow or the editor embedded in the main window). It keeps one shared floating editor
' in the tagEditor field, creating it on first use and saving its pending edits before it is
' reused or closed.
Imports System.IO, System.ComponentModel, System.Threading
Imports MusicBee.Settings

Partial Friend Class MusicBeeApplication

    Partial Friend Class DialogWindows

#Region "tag editor"

        Public Shared Sub Dispose()
            If tagEditor IsNot Nothing Then tagEditor.Dispose()
        End Sub

        Public Shared ReadOnly Property IsTagEditorOpen As Boolean
            Get
                Return tagEditor IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Only files(0) decides which editor opens. Podcast items go to the subscription editor
        ''' only when they are not on a device and that episode has no Guid. If the file cannot be
        ''' found or located, nothing opens.
        ''' </summary>
        Public Shared Sub EditTags(parentControl As IMediaFileGrid, files As ItemList(Of Media.MediaFile), origin As ContentLocation)
            If origin.Type = ContentType.Radio Then
                EditRadioStation(files(0))
                Return
            ElseIf origin.Type <> ContentType.Podcast OrElse origin.DeviceId IsNot Nothing OrElse DirectCast(files(0), Media.PodcastEpisode).Guid IsNot Nothing Then
                If Media.FileHelper.CheckFileExistsAndLocate(files(0), True) Then
                    ' The floating editor is used unless it is docked in the content pane, the
                    ' main window is active and the main panel is uncovered. EditFiles(Nothing)
                    ' first empties the embedded editor.
                    If PanelConfiguration.MainForm.TagEditorDock <> WindowDock.ContentPane OrElse ActiveWindow IsNot MainWindow OrElse MusicBeeMain.IsMainPanelCovered Then
                        MusicBeeMain.EditFiles(Nothing)
                        Dim isTagEditorOpen As Boolean = (tagEditor IsNot Nothing)
                        If Not isTagEditorOpen Then
                            tagEditor = New TagEditorWindow()
                            AddHandler tagEditor.Closing, AddressOf tagEditor_Closing
                            AddHandler tagEditor.Closed, AddressOf tagEditor_Closed
                        Else
                            ' When the open editor is reused, unsaved edits on its current file
                            ' are dealt with first, and it then flashes rather than opening a
                            ' second window.
                            SaveTagEditorFileIfDirty(True)
                        End If
                        tagEditor.Show(ActiveWindow, parentControl, If(isTagEditorOpen, ShowState.FlashIfOpen, ShowState.Show), files)
                        Return
                    Else
                        ' On the embedded path the floating editor is disposed, so only one editor
                        ' holds the files.
                        DisposeTagEditor()
                        MusicBeeMain.EditFiles(files)
                        Return
                    End If
                End If
            Else
                EditPodcastSubscription(Media.SubscriptionManager.GetSubscription(DirectCast(files(0), Media.PodcastEpisode).SubscriptionId))
            End If
        End Sub

        Private Shared Sub tagEditor_Closing(sender As Object, e As CancelEventArgs)
            ' Closing is cancelled only when the user cancels the save prompt, so unsaved edits
            ' are never dropped silently.
            e.Cancel = (SaveTagEditorFileIfDirty(False) = DialogResult.Cancel)
        End Sub

        Public Shared Sub EditSave(gotoNext As Boolean)
            ' A save reaches whichever editor is showing: the embedded one while it covers the main
            ' panel, else an open floating one.
            If PanelConfiguration.MainForm.TagEditorDock <> WindowDock.ContentPane OrElse ActiveWindow IsNot MainWindow OrElse (tagEditor IsNot Nothing AndAlso Not MusicBeeMain.IsMainPanelCovered) Then
                If tagEditor IsNot Nothing Then
                    ' With gotoNext the editor advances one track instead of saving. With no
                    ' floating editor open, nothing happens.
                    If Not gotoNext Then tagEditor.Save() Else tagEditor.GotoNextTrack(1)
                End If
            Else
                MusicBeeMain.EditSave(gotoNext)
            End If
        End Sub


#End Region
#Region "other dialogs"

#End Region
    End Class
End Class
