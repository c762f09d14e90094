Partial Friend NotInheritable Class ErrorReportForm

    Private ReadOnly PanelContent As ScrollHost
    Private ReadOnly ButtonCopy As MessageButton
    Private ReadOnly ButtonClose As MessageButton
    Private ReadOnly LabelMessage As TextLabel
    Private ReadOnly TextBoxError As TextBoxControl
    Private ReadOnly LabelForum As TextLabel
End Class
