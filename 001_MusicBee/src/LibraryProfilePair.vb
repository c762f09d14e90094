''' <summary>
''' Mutable pair of a CdDrive and a DeviceAction, both public fields set by the constructor.
''' </summary>
Friend NotInheritable Class LibraryProfilePair
    Public Library As CdDrive
    Public Profile As DeviceAction

    Public Sub New(ByVal newLibrary As CdDrive, ByVal newProfile As DeviceAction)
        Me.Library = newLibrary
        Me.Profile = newProfile
    End Sub
End Class
