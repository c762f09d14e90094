Namespace Media
''' <summary>
''' Value type pairing a PictureLocations value with a Url; assignment copies both fields.
''' </summary>
Friend Structure ArtworkLocation
    Public Location As PictureLocations
    Public Url As Url
    Public Sub New(ByVal location As PictureLocations, ByVal url As Url)
        Me.Location = location
        Me.Url = url
    End Sub
End Structure
End Namespace
