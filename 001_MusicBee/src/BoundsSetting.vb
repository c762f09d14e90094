''' <summary>
''' Dialog form built on an ExportPanel with fixed base arguments.
''' </summary>
Friend NotInheritable Class BoundsSetting
    Inherits DialogFormBase

    Public Sub New()
        MyBase.New(New ExportPanel(), "ePlay.Bounds", Program.DefaultLocation, False)
    End Sub

End Class
