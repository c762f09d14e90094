<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class DownloadSettingsPage
    Inherits ActionHost
    Private ProxyPortTextBox As TextBoxControl
    Private ProxyPasswordTextBox As TextBoxControl
    Private ProxyUserTextBox As TextBoxControl
    Private Label1 As TextLabel
    Private ProxyHostTextBox As TextBoxControl
    Private ProxyHeading As TextLabel
    Private UseProxyCheckBox As CheckBoxControl2
    Private Separator1 As StaticStateControl
    Private Label2 As TextLabel
    Private Label3 As TextLabel
    Private FilenameFormatTextBox As CommandItem2
    Private DownloadFolderTextBox As TextBoxControl
    Private Label4 As TextLabel
    Private Label5 As TextLabel
    Private MaxDownloadsTextBox As TextBoxControl
    Private MaxDownloadsLabel As TextLabel
    Private DownloadsHeading As TextLabel
    Private Separator2 As StaticStateControl
    Private ErrorProvider1 As ErrorProvider
    Private components As System.ComponentModel.IContainer
    Private LinksHeading As TextLabel
    Private Separator3 As StaticStateControl
    Private LinksHint As TextLabel
    Private LinkNameHeader As TextLabel
    Private LinkUrlHeader As TextLabel
    Private LinksFooter As TextLabel
End Class
