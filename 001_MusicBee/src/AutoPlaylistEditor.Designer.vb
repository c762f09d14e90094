<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AutoPlaylistEditor
    Inherits ThemedUserControl

#Region "Windows Form Designer generated code"

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso Me.components IsNot Nothing Then
            Me.components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer
    Private btnSave As MessageButton
    Private btnCancel As MessageButton
    Private chkKeepBackup As CheckBoxControl2
    Private cboCombineMethod As ComboBoxControl
    Private lblConditions As TextLabel
    Private lblMatch As TextLabel
    Private chkLimit As CheckBoxControl2
    Private cboLimitBy As ComboBoxControl
    Private lblSelectedBy As TextLabel
    Private cboLimitType As ComboBoxControl
    Private txtLimitCount As TextBoxControl
    Private chkLibrary As CheckBoxControl
    Private lblSource As TextLabel
    Private chkFolders As CheckBoxControl
    Private txtFolders As TextBoxControl
    Private cboLibraries As ComboBoxControl
    Private toolTip As System.Windows.Forms.ToolTip
    Private chkPlaylists As CheckBoxControl
    Private cboPlaylists As ComboBoxControl
    Private cboLayout As ComboBoxControl
    Private lblLayout As TextLabel
    Private lblSelectBy As TextLabel
    Private cboSelectBy As ComboBoxControl
    Private txtDescription As TextBoxControl
    Private lblDescription As TextLabel
    Private btnExcluded As MessageButton
    Private chkOption As CheckBoxControl2
    Private btnIncluded As MessageButton
    Private lblShuffle As TextLabel
    Private lblSameArtist As TextLabel
    Private trkArtistWeight As SeekBar
    Private cboShuffle As ComboBoxControl
    Private lblDifferentArtist As TextLabel
    Private btnReset As MessageButton
    Private chkLiveUpdate As CheckBoxControl2
    Private btnUpdateNow As MessageButton
    Private chkFilterScope As CheckBoxControl2
    Private txtName As TextBoxControl
    Private lblName As TextLabel
    Private lblPresets As TextLabel
    Private btnLoadPreset As MessageButton
    Private btnSavePreset As MessageButton
    Private btnNew As MessageButton

#End Region

End Class
