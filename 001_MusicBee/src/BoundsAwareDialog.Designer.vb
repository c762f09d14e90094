Partial Friend NotInheritable Class BoundsAwareDialog
    Inherits FormBase

    Private ReadOnly volLevelling As VolumeAnalysisDialog

End Class
