' Stand-in for the Windows Media Player library (a Windows COM library that can't be had here):
' the media collection of this machine's player is empty. Only the members the library part calls.
Namespace WMPLib

  Public Interface IWMPMedia
    ReadOnly Property sourceURL As String
    Function getItemInfo(ByVal name As String) As String
  End Interface

  Public Interface IWMPPlaylist
    ReadOnly Property count As Integer
    Default ReadOnly Property Item(ByVal index As Integer) As IWMPMedia
  End Interface

  Public NotInheritable Class MediaCollection
    ''' <summary>
    ''' Every item of the player's library: none here.
    ''' </summary>
    Public Function getAll() As IWMPPlaylist
      Return New EmptyPlaylist()
    End Function

    Private NotInheritable Class EmptyPlaylist
      Implements IWMPPlaylist

      Public ReadOnly Property count As Integer Implements IWMPPlaylist.count
        Get
          Return 0
        End Get
      End Property

      Default Public ReadOnly Property Item(ByVal index As Integer) As IWMPMedia Implements IWMPPlaylist.Item
        Get
          Throw New ArgumentOutOfRangeException(NameOf(index))
        End Get
      End Property
    End Class
  End Class

  Public NotInheritable Class WindowsMediaPlayer
    Public ReadOnly mediaCollection As New MediaCollection()
  End Class

End Namespace
