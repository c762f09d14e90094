''' <summary>
''' Builds a 44-byte PCM WAV header for given audio parameters and converts between linear amplitude
''' and decibels. Multi-byte fields are written with Buffer.BlockCopy, which copies integers in the
''' host's byte order.
''' </summary>
Friend NotInheritable Class WavHeader

    ''' <summary>
    ''' Sizes use bitsPerSample \ 8 bytes per sample: 44100 Hz, 2 channels, 16 bits and 1000 samples
    ''' give byteRate 176400, blockAlign 4, data size 4000 and chunk size 4036. The products are
    ''' Integer arithmetic, and channels must fit in a byte for CByte.
    ''' </summary>
    Public Shared Function CreateWavHeader(ByVal sampleRate As Integer, ByVal channels As Integer, ByVal sampleCount As Integer, ByVal bitsPerSample As Integer) As Byte()
        Dim header As Byte() = New Byte(43) {}
        'ChunkID
        header(0) = &H52
        header(1) = &H49
        header(2) = &H46
        header(3) = &H46
        'chunkSize
        Buffer.BlockCopy(New Integer() {36 + sampleCount * channels * (bitsPerSample \ 8)}, 0, header, 4, 4)
        'Format
        header(8) = &H57
        header(9) = &H41
        header(10) = &H56
        header(11) = &H45
        'subchunk1ID
        header(12) = &H66
        header(13) = &H6D
        header(14) = &H74
        header(15) = &H20
        'subchunk1Size
        header(16) = 16
        header(17) = 0
        header(18) = 0
        header(19) = 0
        'audioFormat
        header(20) = 1
        header(21) = 0
        'numChannels
        header(22) = CByte(channels)
        header(23) = 0
        'sampleRate and byteRate
        System.Buffer.BlockCopy(New Integer() {sampleRate, sampleRate * channels * (bitsPerSample \ 8)}, 0, header, 24, 8)
        'blockAlign and bitsPerSample
        System.Buffer.BlockCopy(New Int16() {CShort(channels * (bitsPerSample \ 8)), CShort(bitsPerSample)}, 0, header, 32, 4)
        'subchunk2ID
        header(36) = &H64
        header(37) = &H61
        header(38) = &H74
        header(39) = &H61
        'subchunk2Size
        Buffer.BlockCopy(New Integer() {sampleCount * channels * (bitsPerSample \ 8)}, 0, header, 40, 4)

        Return header
    End Function

    ''' <summary>
    ''' Amplitude ratio to decibels: 0.5 gives about -6.02, and 0 gives negative infinity.
    ''' </summary>
    Public Shared Function ToDecibels(ByVal value As Double) As Double
        Return 20 * Math.Log10(value)
    End Function

    ''' <summary>
    ''' Inverse of ToDecibels: -6 gives about 0.501.
    ''' </summary>
    Public Shared Function FromDecibels(ByVal value As Double) As Double
        Return Math.Pow(10, value / 20)
    End Function

End Class
