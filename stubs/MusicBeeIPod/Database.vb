' Stand-in for the iPod library's database model (tracks, playlists, artwork formats, device
' information) as the player's iPod device code uses it. No iPod is ever found here (see IPod.vb),
' so these only hold in memory what is put in them. Only the members the device code calls.
Imports System.Drawing

Namespace MusicBeeIPod

  Public Enum IPodFamily
    Unknown
    iPodGen2
    iPodGen3
    iPodGen4
    iPodGen42
    iPodGen5
    iPodMini
    iPodShuffle1
    iPodShuffle2
    iPodShuffle3
    iPodNano1
    iPodNano2
    iPodNano3
    iPodNano4
    iPodNano5
    iPodClassic6
    iPhone2G
    iTouchGen1
    iPhone3G
  End Enum

  ''' <summary>What the device says about itself.</summary>
  Public Class DeviceInfo
    Public Property SerialNumber As String
    Public Property FirewireId As String
    Public Property Family As IPodFamily = IPodFamily.Unknown
    Public ReadOnly Property SupportedArtworkFormats As New List(Of Parsers.Artwork.IPodImageFormat)
  End Class

  ''' <summary>The iPod's drive.</summary>
  Public Class FileSystem
    Public Property Name As String
    Public Property DriveLetter As String
    Public Property ArtworkFolderPath As String

    Public ReadOnly Property TotalSize As Long
      Get
        Return New IO.DriveInfo(DriveLetter).TotalSize
      End Get
    End Property

    Public ReadOnly Property AvailableFreeSpace As Long
      Get
        Return New IO.DriveInfo(DriveLetter).AvailableFreeSpace
      End Get
    End Property

    ''' <summary>Marks the start of a synchronisation: the database is rewritten at its end.</summary>
    Public Sub StartSync()
      IsSyncing = True
    End Sub

    Public Property IsSyncing As Boolean
  End Class

  ''' <summary>A track to be copied to the iPod.</summary>
  Public Class NewTrack
    Public Property FilePath As String
    Public Property ArtworkFile As String
    Public Property IsVideo As Boolean
    Public Property Bitrate As UInteger
    Public Property Length As UInteger
    Public Property Title As String
    Public Property Artist As String
    Public Property AlbumArtist As String
    Public Property Album As String
    Public Property Year As UInteger
    Public Property Comments As String
    Public Property Composer As String
    Public Property Genre As String
    Public Property DescriptionText As String
    Public Property DiscNumber As UInteger
    Public Property TotalDiscCount As UInteger
    Public Property TrackNumber As UInteger
    Public Property AlbumTrackCount As UInteger
  End Class

  Namespace DataTypes

    ''' <summary>A rating in stars (0 to 5).</summary>
    Public Structure IPodRating
      Public ReadOnly StarRating As Integer

      Public Sub New(ByVal stars As Integer)
        StarRating = stars
      End Sub
    End Structure

    ''' <summary>A date as the iPod database stores it.</summary>
    Public Structure IPodDateTime
      Public ReadOnly DateTime As Date

      Public Sub New(ByVal value As Date)
        DateTime = value
      End Sub
    End Structure

    ''' <summary>A track's length.</summary>
    Public Structure IPodTrackLength
      Public ReadOnly MilliSeconds As UInteger

      Public Sub New(ByVal milliSeconds As UInteger)
        Me.MilliSeconds = milliSeconds
      End Sub
    End Structure

  End Namespace

  Namespace Parsers.Artwork

    ''' <summary>One stored size of a track's artwork.</summary>
    Public Class IPodImageFormat
      Public Property Width As UInteger
      Public Property Height As UInteger
      Public Property FileName As String
    End Class

  End Namespace

  Namespace Parsers.iTunesDB

    ''' <summary>A track in the iPod database.</summary>
    Public Class Track
      Public Property Id As Integer
      Public Property FilePath As String
      Public Property MediaType As UInteger
      Public Property PodcastFlag As Boolean
      Public Property Title As String
      Public Property Artist As String
      Public Property AlbumArtist As String
      Public Property Album As String
      Public Property Genre As String
      Public Property Comment As String
      Public Property Composer As String
      Public Property DescriptionText As String
      Public Property Year As UInteger
      Public Property TrackNumber As UInteger
      Public Property AlbumTrackCount As UInteger
      Public Property DiscNumber As UInteger
      Public Property TotalDiscCount As UInteger
      Public Property IsCompilation As Boolean
      Public Property PlayCount As UInteger
      Public Property SampleRate As UInteger
      Public Property Bitrate As UInteger
      Public Property VolumeAdjustment As Integer
      Public Property RememberPlaybackPosition As Boolean
      Public Property Length As DataTypes.IPodTrackLength
      Public Property Rating As DataTypes.IPodRating
      Public Property DateAdded As DataTypes.IPodDateTime
      Public Property DateLastPlayed As DataTypes.IPodDateTime
      Public Property DateLastModified As DataTypes.IPodDateTime
      Public ReadOnly Property Artwork As New List(Of Parsers.Artwork.IPodImageFormat)

      ''' <summary>Artwork from an image file.</summary>
      Public Sub SetArtwork(ByVal imageFile As String)
        Using image As New Bitmap(imageFile)
          SetArtwork(image)
        End Using
      End Sub

      ''' <summary>Artwork from an image: one stored format of its size.</summary>
      Public Sub SetArtwork(ByVal image As Bitmap)
        Artwork.Clear()
        Artwork.Add(New Parsers.Artwork.IPodImageFormat With {.Width = CUInt(image.Width), .Height = CUInt(image.Height), .FileName = Id.ToString()})
      End Sub

      Public Sub RemoveArtwork()
        Artwork.Clear()
      End Sub
    End Class

    ''' <summary>The tracks of the database.</summary>
    Public Class TrackList
      Inherits List(Of Track)

      Private nextId As Integer = 1

      Public Function FindById(ByVal id As Integer) As Track
        Return Find(Function(t) t.Id = id)
      End Function

      ''' <summary>Adds a track copied to the iPod and returns it with its new id.</summary>
      Public Overloads Function Add(ByVal newTrack As NewTrack) As Track
        Dim track As New Track With {
          .Id = nextId, .FilePath = newTrack.FilePath, .Title = newTrack.Title, .Artist = newTrack.Artist,
          .AlbumArtist = newTrack.AlbumArtist, .Album = newTrack.Album, .Genre = newTrack.Genre,
          .Comment = newTrack.Comments, .Composer = newTrack.Composer, .DescriptionText = newTrack.DescriptionText,
          .Year = newTrack.Year, .TrackNumber = newTrack.TrackNumber, .AlbumTrackCount = newTrack.AlbumTrackCount,
          .DiscNumber = newTrack.DiscNumber, .TotalDiscCount = newTrack.TotalDiscCount, .Bitrate = newTrack.Bitrate,
          .Length = New DataTypes.IPodTrackLength(newTrack.Length),
          .DateAdded = New DataTypes.IPodDateTime(Date.UtcNow), .DateLastModified = New DataTypes.IPodDateTime(Date.UtcNow)}
        nextId += 1
        MyBase.Add(track)
        Return track
      End Function
    End Class

    ''' <summary>A playlist in the iPod database.</summary>
    Public Class Playlist
      Public Property Name As String
      Public Property IsMaster As Boolean
      Public Property IsPodcastPlaylist As Boolean
      Public ReadOnly Property Tracks As New List(Of Track)

      Public Sub AddTrack(ByVal track As Track)
        Tracks.Add(track)
      End Sub

      Public Sub RemoveTrack(ByVal track As Track)
        Tracks.Remove(track)
      End Sub
    End Class

    ''' <summary>The playlists of the database.</summary>
    Public Class PlaylistList
      Inherits List(Of Playlist)

      Public Function GetPlaylistByName(ByVal name As String) As Playlist
        Return Find(Function(p) String.Compare(p.Name, name, StringComparison.OrdinalIgnoreCase) = 0)
      End Function

      Public Overloads Function Add(ByVal name As String) As Playlist
        Dim playlist As New Playlist With {.Name = name}
        MyBase.Add(playlist)
        Return playlist
      End Function

      ''' <summary>Removes a playlist (its tracks too when asked).</summary>
      Public Overloads Sub Remove(ByVal playlist As Playlist, ByVal deleteTracks As Boolean)
        MyBase.Remove(playlist)
        If deleteTracks Then playlist.Tracks.Clear()
      End Sub
    End Class

  End Namespace

End Namespace
