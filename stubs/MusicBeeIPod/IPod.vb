' Stand-in for the iPod library (an iPod's database on a drive): no iPod can be had here, so
' GetiPodByDrive finds none on any drive. Only the members the player's device code calls.
Namespace MusicBeeIPod

  Public Enum IPodLoadAction
    DBandSYSINFO
  End Enum

  Public NotInheritable Class IPod
    Private Sub New()
    End Sub

    Public ReadOnly Property DeviceInfo As New DeviceInfo
    Public ReadOnly Property FileSystem As New FileSystem
    Public ReadOnly Property Tracks As New Parsers.iTunesDB.TrackList
    Public ReadOnly Property Playlists As New Parsers.iTunesDB.PlaylistList
    Public Property IsWritable As Boolean
    Public Property NeedsSaving As Boolean
    Private isLocked As Boolean

    Public ReadOnly Property DriveLetter As String
      Get
        Return FileSystem.DriveLetter
      End Get
    End Property

    ''' <summary>Takes the lock on the iPod's database: only one owner at a time.</summary>
    Public Sub AcquireLock()
      If isLocked Then Throw New Exceptions.BaseSharePodLibException("The iPod is locked.")
      isLocked = True
    End Sub

    Public Sub ReleaseLock()
      isLocked = False
    End Sub

    ''' <summary>Writes the database: here there is no database file, so it only ends the changes.</summary>
    Public Sub SaveChanges()
      NeedsSaving = False
      FileSystem.IsSyncing = False
    End Sub

    ''' <summary>Ejects the iPod: the stand-in has no drive to eject, so it only lets go of the lock.</summary>
    Public Sub Eject()
      ReleaseLock()
    End Sub

    ''' <summary>
    ''' The iPod on the drive: Nothing, as there is none to be had.
    ''' </summary>
    Public Shared Function GetiPodByDrive(ByVal drive As String, ByVal loadAction As IPodLoadAction) As IPod
      Return Nothing
    End Function
  End Class

  Namespace Exceptions
    Public Class BaseSharePodLibException
      Inherits Exception

      Public Sub New(ByVal message As String)
        MyBase.New(message)
      End Sub
    End Class
  End Namespace

End Namespace
