<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class DiscBurnForm
    Inherits ThemedUserControl

    Private _burnButton As MessageButton
    Private _cancelButton As MessageButton
    Private _pathWarningLabel As TextLabel
    Private _trackList As ListLayoutControl
    Private _headerPanel As StaticStateControl
    Private _minimiseCheckBox As CheckBoxControl2
    Private _burnerLabel As TextLabel
    Private _burnerComboBox As ComboBoxControl
    Private _volumeCaption As TextLabel
    Private _volumeLabelBox As TextBoxControl
    Private _speedLabel As TextLabel
    Private _removeFilesCheckBox As CheckBoxControl2
    Private _playSoundCheckBox As CheckBoxControl2
    Private _afterBurnLabel As TextLabel
    Private _ejectCheckBox As CheckBoxControl2
    Private _dataDiscRadio As CheckBoxControl
    Private _audioCdRadio As CheckBoxControl
    Private _discTypeLabel As TextLabel
    Private _gapLabel As TextLabel
    Private _speedComboBox As ComboBoxControl
    Private _gapComboBox As ComboBoxControl
    Private _capacityLabel As TextLabel
    Private _levelVolumeCheckBox As CheckBoxControl2
    Private _playlistFoldersCheckBox As CheckBoxControl2
    Private _templateLabel As TextLabel
    Private _templateBox As CommandItem2
    Private _mp3CheckBox As CheckBoxControl2
    Private _audioOptionsPanel As ScrollHost
    Private _albumGainRadio As CheckBoxControl
    Private _trackGainRadio As CheckBoxControl
    Private _dataOptionsPanel As ScrollHost
    Private _toolStrip As ThemedToolStrip
    Private _moveUpButton As StatefulToolStripButton
    Private _moveDownButton As ImageToolStripButton
    Private _dropHintLabel As TextLabel
    Private _totalSizeLabel As TextLabel
    Private _statusLabel As TextLabel
    Private _sizeCaption As TextLabel
    Private _discsCaption As TextLabel
    Private _discCountLabel As TextLabel
    Private _durationLabel As TextLabel
    Private _durationCaption As TextLabel
    Private _mp3NoteLabel As TextLabel
    Private _artworkCheckBox As CheckBoxControl2
    Private _capacityComboBox As ComboBoxControl
    Private _overburnCheckBox As CheckBoxControl2

    Protected Overrides Sub Dispose(disposing As Boolean)
        DeviceRegistry.RemoveDeviceEventHandler(New DeviceRegistry.DeviceEventHandler(AddressOf Me.OnDeviceChanged))
        Me.StopWorkers()
        MyBase.Dispose(disposing)
    End Sub

End Class
