' Defines a menu item that searches the internet for pictures for given tracks and tag values, in
' one of two modes chosen at construction. A click first checks that multiple tracks share one
' album and album artist, lets a caller-supplied handler adjust the request and then starts a
' background thread. That thread runs the search and returns to the UI thread through
' Program.InvokeOnUi. There the result either goes to the search callback or is added as artwork
' to the tracks before the picture callback runs.
Imports System.Threading
Imports System.Windows.Forms
Imports MusicBee.Media

Friend NotInheritable Class SearchInternetMenuItem
    Inherits ScreenAwareMenuItem

    ''' <summary>
    ''' Tracks and TagValues must be set before a click; OnClick replaces both with what the
    ''' before-search handler leaves in the event args.
    ''' </summary>
    Public Tracks As List(Of MediaFile)
    Public TagValues As TagValue2()
    Private searchThread As Thread = Nothing
    Private ReadOnly multipleAlbumsHandler As MethodInvoker
    Private ReadOnly beforeSearchHandler As SessionEventHandler
    Private ReadOnly searchCallback As ItemEventHandler
    Private ReadOnly pictureCallback As ItemEventHandler
    Private ReadOnly userState As Object

    ''' <summary>
    ''' isSearch decides both the caption and which callback field receives imagecallback; the other
    ''' field stays Nothing, and SearchPictures branches on whether searchCallback is set.
    ''' </summary>
    Public Sub New(isSearch As Boolean, invoker As MethodInvoker, callback As SessionEventHandler, imagecallback As ItemEventHandler, Optional state As Object = Nothing)
        beforeSearchHandler = callback
        If isSearch Then
            Text = Localiser.GetText("Main.menu.SeIn", "Search Internet")
            searchCallback = imagecallback
        Else
            Text = Localiser.GetText("Main.menu.SIfP", "Search Internet for Picture")
            pictureCallback = imagecallback
        End If
        multipleAlbumsHandler = invoker
        userState = state
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' A search still running when the item is disposed is aborted.
        If searchThread IsNot Nothing AndAlso searchThread.IsAlive Then
            searchThread.Abort()
            searchThread = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

    Protected Overrides Sub OnClick(e As EventArgs)
        Dim args As New TagEditEventArgs(Tracks, TagValues, userState)
        ' With more than one track, any track whose album or album artist differs from TagValues,
        ' ignoring case, hands control to multipleAlbumsHandler and no search starts.
        If multipleAlbumsHandler IsNot Nothing AndAlso Tracks IsNot Nothing AndAlso Tracks.Count > 1 Then
            Dim album As String = TagValue2.FindValue(TagCode.Album, TagValues)
            Dim albumArtist As String = TagValue2.FindValue(TagCode.AlbumArtist, TagValues)
            For Each track As MediaFile In Tracks
                If String.Compare(track.GetTagValue(TagCode.AlbumArtist), albumArtist, StringComparison.OrdinalIgnoreCase) <> 0 OrElse String.Compare(track.GetTagValue(TagCode.Album), album, StringComparison.OrdinalIgnoreCase) <> 0 Then
                    multipleAlbumsHandler.Invoke()
                    Return
                End If
            Next track
        End If
        If beforeSearchHandler IsNot Nothing Then
            beforeSearchHandler.Invoke(Me, args)
        End If
        Tracks = args.Tags
        TagValues = args.Fields
        ' A background thread keeps the search off the UI thread and does not keep the process
        ' alive.
        searchThread = New Thread(New ParameterizedThreadStart(AddressOf SearchPictures)) With {
            .IsBackground = True
        }
        searchThread.Start(args)
    End Sub

    Private Sub SearchPictures(state As Object)
        ' Errors outside the UI-thread block, such as from the cast or the hand-off to the UI, are
        ' swallowed.
        Try
            Dim args As TagEditEventArgs = CType(state, TagEditEventArgs)
            Dim context As QueryContext = Nothing
            Try
                ' Any failure in the search leaves context as Nothing, which is then treated the
                ' same as finding nothing.
                context = ArtSearchService.ArtworkSearchApi.fjr(TagValues)
            Catch
            End Try
            Program.InvokeOnUi(Sub()
                                   Try
                                       Dim itemArgs As New ItemEventArgs(context, userState)
                                       ' The not-found message is shown, but the callbacks below
                                       ' still run with a Nothing context.
                                       If context Is Nothing Then
                                           MessageDialog.ShowInformation(String.Format(Localiser.GetText("Main.msg.Utlapfab", "Unable to locate any pictures for album '{0}' by '{1}'"), TagValue2.FindValue(TagCode.Album, TagValues), TagValue2.FindValue(TagCode.AlbumArtist, TagValues)))
                                       End If
                                       If searchCallback IsNot Nothing Then
                                           searchCallback.Invoke(Me, itemArgs)
                                       Else
                                           If context IsNot Nothing Then
                                               ' The picture is added using the first track, then
                                               ' applied to every track and reported as a count of
                                               ' updated files.
                                               Dim picture As PictureInfo = ArtworkService.AddArtwork(Program.GetActiveForm(), Tracks(0), context, TriState.UseDefault, 0)
                                               If picture IsNot Nothing Then
                                                   ArtworkService.ApplyArtworkToTracks(Tracks, picture, 0)
                                                   Program.UpdateTracks(Tracks, TagCode.Artwork, False)
                                                   StatusReporter.ikj(TextUtilities.FilesUpdatedMessage(Tracks.Count, 0))
                                               End If
                                           End If
                                           pictureCallback.Invoke(Me, itemArgs)
                                       End If
                                   Catch ex As Exception
                                       ErrorLog.ShowStartupError(ex, Nothing)
                                   End Try
                               End Sub)
        Catch
        End Try
    End Sub
End Class
