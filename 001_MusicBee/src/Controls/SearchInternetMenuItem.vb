' Menu item that looks up cover art online for an artist together with an album or a title. On
' click it builds the search arguments, may divert to multiAlbumHandler when the files span
' albums, and lets searchBeginHandler adjust or cancel the arguments. It then runs the query on a
' background thread. Results come back on the UI thread, where they either go to
' searchCompleteHandler (hosted) or are saved into SourceFiles, followed by a call to
' saveCompleteHandler. The public fields act as inputs and, once the begin handler has run, hold
' its updated values.
Imports System.Threading, System.Windows.Forms
Imports MusicBee, MusicBee.Api, MusicBee.Api.Drivers, MusicBee.Api.Framework, MusicBee.Core, MusicBee.Net
Imports MusicBee.Media

Namespace Controls
Friend NotInheritable Class SearchInternetMenuItem
    Inherits CustomToolStripMenuItem

    Public SourceFiles As List(Of MediaFile) = Nothing, ArtistName As String = Nothing, AlbumName As String = Nothing, TrackTitle As String = Nothing

    Private searchThread As Thread = Nothing
    ''' <summary>
    ''' Only one of searchCompleteHandler and saveCompleteHandler is set, chosen by hosted in the
    ''' constructor.
    ''' </summary>
    Private ReadOnly multiAlbumHandler As MethodInvoker, searchBeginHandler As SearchBeginEventHandler, searchCompleteHandler, saveCompleteHandler As SearchCompleteEventHandler,
                     callerParameters As Object

    Public Sub New(hosted As Boolean, multiAlbumHandler As MethodInvoker, searchBeginHandler As SearchBeginEventHandler, searchCompleteHandler As SearchCompleteEventHandler, Optional ByVal callerParameters As Object = Nothing)
        Me.searchBeginHandler = searchBeginHandler
        If hosted Then
            Text = Localisation.GetTranslation("Main.menu.SeIn", "Search Internet")
            Me.searchCompleteHandler = searchCompleteHandler
        Else
            Text = Localisation.GetTranslation("Main.menu.SIfP", "Search Internet for Picture")
            saveCompleteHandler = searchCompleteHandler
        End If
        Me.multiAlbumHandler = multiAlbumHandler
        Me.callerParameters = callerParameters
    End Sub
    Protected Overrides Sub Dispose(disposing As Boolean)
        ' A search that is still running is aborted when the item is disposed.
        If searchThread IsNot Nothing AndAlso searchThread.IsAlive Then
            searchThread.Abort()
            searchThread = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

    Protected Overrides Sub OnClick(e As EventArgs)
        Dim args As New PictureSearchBeginEventArgs(SourceFiles, ArtistName, AlbumName, TrackTitle, searchBeginHandler, searchCompleteHandler, callerParameters)
        ' With more than one file, the first file whose album artist or album differs from the
        ' arguments (ignoring case) hands control to multiAlbumHandler, and no search starts.
        If multiAlbumHandler IsNot Nothing AndAlso SourceFiles IsNot Nothing AndAlso SourceFiles.Count > 1 Then
            For Each file In SourceFiles
                If String.Compare(file(TagCode.AlbumArtist), args.ArtistName, StringComparison.OrdinalIgnoreCase) <> 0 OrElse
                    String.Compare(file(TagCode.Album), args.AlbumName, StringComparison.OrdinalIgnoreCase) <> 0 Then
                    multiAlbumHandler.Invoke()
                    Exit Sub
                End If
            Next
        End If
        If searchBeginHandler IsNot Nothing Then searchBeginHandler.Invoke(Me, args)
        If Not args.Cancel Then
            ArtistName = args.ArtistName : AlbumName = args.AlbumName : TrackTitle = args.TrackTitle : SourceFiles = args.SourceFiles 'the search begin handler may have overridden our arguments
            ' Artist plus album or title is required: artist "A" with title "T" searches, while
            ' "A" alone shows an error.
            If Not String.IsNullOrEmpty(ArtistName) AndAlso (Not String.IsNullOrEmpty(AlbumName) OrElse Not String.IsNullOrEmpty(TrackTitle)) Then
                ' A background thread does not keep the process alive if the application exits
                ' mid-search.
                searchThread = New Thread(AddressOf ExecuteSearchInternet) With {.IsBackground = True}
                searchThread.Start(args)
            Else
                ' The save completion handler is still called, with Nothing, so the caller can
                ' restore state such as its cursor.
                If saveCompleteHandler IsNot Nothing Then saveCompleteHandler.Invoke(Me, Nothing)
                ConfirmationDialog.ShowError(Localisation.GetTranslation("Main.msg.Scbdwtaaao", "Search cannot be done without the artist and album or title"))
            End If
        End If
    End Sub
    Private Sub ExecuteSearchInternet(parameters As Object)
        Try
            Dim args = DirectCast(parameters, PictureSearchBeginEventArgs), image As ArtworkInformation = Nothing
            ' Lookup failures are swallowed and leave image as Nothing, which is then reported as
            ' not found.
            Try
                image = Media.WebServices.ArtworkQuery.GetArtwork(ArtistName, AlbumName, TrackTitle, False, args.ProgressChangeHandler, args.ProgressChangeCallerParameters)
            Catch
            End Try
            Dim eventArgs As New PictureSearchCompleteEventArgs(SourceFiles, ArtistName, AlbumName, TrackTitle, image, callerParameters)
            ' Messages, handlers and saving run on the application's UI thread, not on the search
            ' thread.
            MusicBeeApplication.Invoke(Sub()
                       Try
                           If image Is Nothing Then
                               ' Without an album the message names the title instead.
                               If String.IsNullOrEmpty(AlbumName) Then
                                   ConfirmationDialog.ShowInformation(String.Format(Localisation.GetTranslation("Main.msg.Utlapftb", "Unable to locate any pictures for title '{0}' by '{1}'"), TrackTitle, ArtistName))
                               Else
                                   ConfirmationDialog.ShowInformation(String.Format(Localisation.GetTranslation("Main.msg.Utlapfab", "Unable to locate any pictures for album '{0}' by '{1}'"), AlbumName, ArtistName))
                               End If
                           End If
                           If searchCompleteHandler IsNot Nothing Then
                               searchCompleteHandler.Invoke(Me, eventArgs)
                           Else
                               If image IsNot Nothing Then
                                   ' SourceFiles(0) is the reference file for the save-location
                                   ' prompt, and Nothing from the prompt skips saving.
                                   Dim picture = ArtworkHelper.GetPrimaryPictureSaveToInformation(MusicBeeApplication.ActiveWindow, SourceFiles(0), image, Url.Empty, TriState.UseDefault)
                                   If picture IsNot Nothing Then
                                       ArtworkHelper.SaveArtwork(SourceFiles, picture, 0, True, True)
                                       MusicBeeApplication.OnNotifyFilesUpdated(SourceFiles, TagCode.Artwork, False)
                                       ' The status bar shows how many files were updated.
                                       MusicBeeMain.StatusActivityText = StringHelper.GetFilesUpdatedCount(SourceFiles.Count)
                                   End If
                               End If
                               If saveCompleteHandler IsNot Nothing Then saveCompleteHandler.Invoke(Me, eventArgs)
                           End If
                       Catch ex As Exception
                           ErrorHandler.ReportError(ex, Nothing)
                       End Try
                   End Sub)
        Catch
        End Try
    End Sub
End Class
End Namespace
