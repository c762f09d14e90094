' Identifies a media file by passing it to the AcoustID lookup and returning that result directly.
Imports System.IO
Imports MusicBee.Net
Imports MusicBee.Settings

Namespace Media
Partial Friend Class WebServices
    Public Class TrackIdentityQuery

        Public Shared Function IdentifyTrack([file] As MediaFile) As RequestResponse
            Return AcoustIdApi.IdentifyTrack([file])
        End Function

    End Class
End Class
End Namespace
