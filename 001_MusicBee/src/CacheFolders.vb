''' <summary>
''' Locations of the cache subfolders under InternalCache. The getters return paths only and never
''' create the folders.
''' </summary>
Friend NotInheritable Class CacheFolders
    ''' <summary>
    ''' Location of the internal cache of the library
    ''' </summary>
    Private Shared ReadOnly PrivateData As FolderPath = FolderPath.acpw(AppEnvironment.adio, "InternalCache")
    ''' <summary>
    ''' Location of the icons folder
    ''' </summary>
    Private Shared Icons As FolderPath

    ''' <summary>
    ''' Runs once, on first use. If InternalCache is missing, its contents are copied from the old
    ''' location, unless adim is set. Otherwise an empty folder is created.
    ''' </summary>
    Shared Sub New()
        'if the private data folder doesn't exist:
        If Not FileServices.FileServices.FileSearch.yqw(PrivateData) Then
            Dim copiedDataOK As Boolean = False

            If Not AppEnvironment.adim Then
                'Copy the contents from any alternative old location
                Dim oldClientDataPath As FolderPath = FolderPath.acpw(AppEnvironment.adin, "InternalCache")
                If FileServices.FileServices.FileSearch.yqw(oldClientDataPath) Then
                    'create the parent of the data folder
                    FileServices.FileServices.FileSearch.yqy(PrivateData.GetParent(), True)
                    'copy the old folder into the new folder
                    If FileServices.FileServices.FileSearch.yrb(oldClientDataPath, PrivateData, True) Then
                        copiedDataOK = True
                    End If
                End If
            End If

            'if not copying the old data to InternalCache, then just create a blank one
            If Not copiedDataOK Then FileServices.FileServices.FileSearch.yqy(PrivateData, True)
        End If
    End Sub

    ''' <summary>
    ''' Returns the location of the internal cache of the library
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetRootFolder() As FolderPath
        Return PrivateData
    End Function

    ''' <summary>
    ''' Returns the location of the artist data folder
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetArtistDataFolder() As FolderPath
        Return FolderPath.acpw(PrivateData, "ArtistData\")
    End Function

    ''' <summary>
    ''' Returns the location of the artwork folder for artists' thumbnails
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetArtistThumbsFolder() As FolderPath
        Return FolderPath.acpw(PrivateData, "ArtistThumbs\")
    End Function

    ''' <summary>
    ''' Returns the location of the artwork folder for artists' backdrops
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetArtistBackdropsFolder() As FolderPath
        Return FolderPath.acpw(PrivateData, "ArtistBackdrops\")
    End Function

    Public Shared Function GetBackdropTempFile(ByVal source As FilePath2) As FilePath2
        ' The file name is built from two case-insensitive hashes in hex: one of the host and one
        ' of the full source. For example, hashes -1 and 16 give "FFFFFFFF_10.tmp".
        Return TempFiles.ResolveFile(GetArtistBackdropsFolder(), Hex(StringComparer.OrdinalIgnoreCase.GetHashCode(source.GetHost())) & "_" & Hex(StringComparer.OrdinalIgnoreCase.GetHashCode(CStr(source))) & ".tmp")
    End Function

    ''' <summary>
    ''' Returns the location of the artwork folder for album covers
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetAlbumCoversFolder() As FolderPath
        Return FolderPath.acpw(PrivateData, "AlbumCovers\")
    End Function

    ''' <summary>
    ''' Returns the location of the subscriptions folder
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetSubscriptionsFolder() As FolderPath
        Return FolderPath.acpw(PrivateData, "Subscriptions\")
    End Function

    ''' <summary>
    ''' Returns the location of the lyrics folder
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetLyricsFolder() As FolderPath
        Return FolderPath.acpw(PrivateData, "Lyrics\")
    End Function

    ''' <summary>
    ''' Returns the location of the icons folder
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetIconsFolder() As FolderPath
        'Icons folder - once set this will be faster
        If Icons.IsEmpty() Then
            ' The result is cached in Icons after the first call. A single folder means the
            ' portable layout. Otherwise the first folder is used if it exists, else the second,
            ' even if that one is missing too.
            Dim cdps() As FolderPath = AppEnvironment.GetFolders("Icons")
            If cdps.Length = 1 Then 'for portable edition
                Icons = cdps(0)
            Else
                If FileServices.FileServices.FileSearch.yqw(cdps(0)) Then
                    Icons = cdps(0)
                Else
                    'fallback
                    Icons = cdps(1)
                End If
            End If
        End If
        Return Icons
    End Function

    ''' <summary>
    ''' Ensures the icons folder exists and returns its location
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function EnsureIconsFolder() As FolderPath
        ' Unlike GetIconsFolder, this creates the folder if needed and does not cache the result.
        ' Any failure returns FolderPath.Empty.
        Dim cdps() As FolderPath = AppEnvironment.GetFolders("Icons")
        Dim ipath As FolderPath = cdps(0)
        Try
            If Not FileServices.FileServices.FileSearch.yqw(ipath) Then
                If cdps.Length = 1 Then 'for portable edition
                    FileServices.FileServices.FileSearch.yqy(ipath, False)
                Else
                    ' In the non-portable layout, a missing first folder falls back to the second,
                    ' which is created if absent.
                    ipath = cdps(1)
                    If Not FileServices.FileServices.FileSearch.yqw(ipath) Then
                        FileServices.FileServices.FileSearch.yqy(ipath, False)
                    End If
                End If
            End If
            Return ipath
        Catch
        End Try
        Return FolderPath.Empty
    End Function
End Class
