''' <summary>
''' Holds one device index and a dirty flag that starts as false.
''' </summary>
Friend NotInheritable Class DeviceState
    Public DeviceIndex As Integer
    Public IsDirty As Boolean = False
End Class
