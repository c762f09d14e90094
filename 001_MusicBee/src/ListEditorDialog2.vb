''' <summary>
''' Dialog handlers that, on OK, copy the speaker arrangement and ASIO DSD choices from combo boxes
''' into AppSettings.OutputDeviceSettings, close without saving on Cancel, and pass the stored
''' selected index to PlaybackService on Test.
''' </summary>
Friend NotInheritable Class ListEditorDialog2
    Private ReadOnly selectedIndex As Integer
    Private ReadOnly speakerCombos As List(Of ComboBoxControl)
    Private ReadOnly channelCount As Integer

    Private Sub TestButton_Click(sender As Object, e As EventArgs)
        PlaybackService.ajjc(selectedIndex)
    End Sub

    Private Sub OkButton_Click(sender As Object, e As EventArgs)
        ' The array grows only when it is shorter than the combo list; a longer array is kept, so
        ' entries past the combo count keep their earlier values.
        If AppSettings.OutputDeviceSettings.SpeakerArrangement.Length < speakerCombos.Count Then
            AppSettings.OutputDeviceSettings.SpeakerArrangement = New AppSetting(speakerCombos.Count - 1) {}
        End If
        For index As Integer = 0 To speakerCombos.Count - 1
            AppSettings.OutputDeviceSettings.SpeakerArrangement(index) = CType(speakerCombos(index).aoie, AppSetting)
        Next
        AppSettings.OutputDeviceSettings.AsioDsd = CType(asioDsdCombo.aoie, UserSettings)
        Close()
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As EventArgs)
        Close()
    End Sub
End Class
