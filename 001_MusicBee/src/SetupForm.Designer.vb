<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class SetupForm
    Inherits ActionHost

#Region "Controls"
    Private HeaderLabel As TextLabel
    Private StateDisplay As StaticStateControl
#End Region

End Class
