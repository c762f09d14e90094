Partial Class HelpPanel
    Inherits FormBase

    Private ReadOnly titleLabel As TextLabel
    Private ReadOnly logoImage As ImageBox
    Private ReadOnly contentHost As ScrollHost
    Private ReadOnly helpText As TextBoxControl
    Private ReadOnly sectionLabel1 As TextLabel
    Private ReadOnly sectionLabel2 As TextLabel
    Private ReadOnly sectionLabel3 As TextLabel
    Private ReadOnly detailText As TextBoxControl
    Private ReadOnly forumButton As MessageButton
    Private ReadOnly closeButton As MessageButton

End Class
