' Stand-in for the iPod library (an iPod's database on a drive): no iPod can be had here, so
' GetiPodByDrive finds none on any drive. Only the members the library part calls.
Namespace MusicBeeIPod

  Public Enum IPodLoadAction
    DBandSYSINFO
  End Enum

  Public NotInheritable Class IPod
    Private Sub New()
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
