''' <summary>
''' Stores one equalizer preset: a name, a preamp factor and one gain per band. The default
''' constructor gives ten zero bands and a preamp of 1, and the parameterised one also turns a
''' preamp of 0 into 1. Both constructors and Clone copy gains into a fresh array, and Clone leaves
''' IsModified False.
''' </summary>
Friend NotInheritable Class EqualizerPreset
	Public Name As String
	Public Preamp As Single

	Public Gains As Single()
	Public IsModified As Boolean = False

	Public Sub New()
		Preamp = 1.0F
		Gains = New Single(9) {}
	End Sub

	Public Sub New(ByVal presetName As String, ByVal preampGain As Single, ByVal ParamArray bandGains As Single())
		Name = presetName
		Preamp = If(preampGain = 0, 1.0F, preampGain)
		Gains = New Single(bandGains.Length - 1) {}
		Array.Copy(bandGains, Gains, bandGains.Length)
	End Sub

	Public Function Clone() As EqualizerPreset
		Dim preset As EqualizerPreset = New EqualizerPreset()
		preset.Name = Name
		preset.Preamp = Preamp
		preset.Gains = New Single(Gains.Length - 1) {}
		Array.Copy(Gains, preset.Gains, Gains.Length)
		Return preset
	End Function
End Class
