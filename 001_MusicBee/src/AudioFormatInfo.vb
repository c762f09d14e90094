''' <summary>
''' Holds an encoder configuration and turns it into a display label. The codec, tier and preset
''' come from AlbumTrack; this class adds the bitrate mode, quality, sample rate and channel layout.
''' ToString hands every non-Custom preset to the base class. For Custom it joins a "PRO " prefix
''' for the Pro tier, then the quality (divided by 1000 with " kps" for CBR and ABR, or as a
''' percentage for VBR), then a label for one of eight known sample rates, then a channel label, and
''' ends with " CBR" or " VBR". For example, Pro, CBR, 192000, 44100 and JointStereo give "PRO 192
''' kps, 44 kHz, Stereo,  CBR". Clone rebuilds through the constructor, so IsDefault is not copied.
''' </summary>
Friend NotInheritable Class AudioFormatInfo
    Inherits AlbumTrack

    Public BitrateMode As BitrateKind
    Public Quality As Integer
    Public SampleRate As Integer
    Public ChannelMode As ChannelMode
    Public IsDefault As Boolean

    Public Sub New(newCodec As AudioFormat, newTier As LicenseTier, newPreset As EncodingPreset, newMode As BitrateKind, newQuality As Integer, newSampleRate As Integer, newChannels As ChannelMode)
        Me.Codec = newCodec
        Me.Tier = newTier
        Me.Preset = newPreset
        Me.BitrateMode = newMode
        Me.Quality = newQuality
        Me.SampleRate = newSampleRate
        Me.ChannelMode = newChannels
    End Sub

    Public Overrides Function Clone() As AlbumTrack
        Return New AudioFormatInfo(Me.Codec, Me.Tier, Me.Preset, Me.BitrateMode, Me.Quality, Me.SampleRate, Me.ChannelMode)
    End Function

    Public Overrides Function ToString() As String
        Dim text As String = Nothing
        If Me.Preset <> EncodingPreset.Custom Then
            Return MyBase.ToString()
        End If
        Select Case Me.Tier
            Case LicenseTier.Standard
                text = ""
            Case LicenseTier.Pro
                text = "PRO "
        End Select
        Select Case Me.BitrateMode
            Case BitrateKind.Cbr, BitrateKind.Abr
                text = text & (Me.Quality \ 1000).ToString() & " kps, "
            Case BitrateKind.Vbr
                text = text & Me.Quality & "% quality, "
        End Select
        Select Case Me.SampleRate
            Case 8000
                text &= "8 kHz, "
            Case 16000
                text &= "16 kHz, "
            Case 22050
                text &= "22 kHz, "
            Case 32000
                text &= "32 kHz, "
            Case 44100
                text &= "44 kHz, "
            Case 48000
                text &= "48 kHz, "
            Case 88200
                text &= "88 kHz, "
            Case 96000
                text &= "96 kHz, "
        End Select
        Select Case Me.ChannelMode
            Case ChannelMode.Mono
                text &= "Mono, "
            Case ChannelMode.Stereo, ChannelMode.JointStereo
                text &= "Stereo, "
            Case ChannelMode.Three
                text &= "3 Channels, "
            Case ChannelMode.Four
                text &= "4 Channels, "
            Case ChannelMode.Six
                text &= "5.1 Channels, "
            Case ChannelMode.Eight
                text &= "7.1 Channels, "
        End Select
        Select Case Me.BitrateMode
            Case BitrateKind.Cbr, BitrateKind.Abr
                Return text & " CBR"
            Case BitrateKind.Vbr
                Return text & " VBR"
        End Select
        Return text
    End Function
End Class
