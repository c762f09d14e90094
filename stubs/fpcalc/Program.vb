' Stand-in for fpcalc, the audio fingerprinter the track auto-tagger runs on a file (the real one
' can't be had here). For a PCM WAV file it prints, as fpcalc does:
'   FILE=path
'   DURATION=seconds
'   FINGERPRINT=...
' The fingerprint is computed from the audio: for each half second, the tone's frequency in tens of
' Hz (from the zero crossings of the channels' mix), two hex digits each. The web services
' stand-in's AcoustID lookup resolves it through its data (fingerprints.tsv).
Imports System.IO

Module Program

    Function Main(args As String()) As Integer
        If args.Length = 0 Then
            Console.Error.WriteLine("usage: fpcalc FILE")
            Return 2
        End If
        Dim bytes As Byte()
        Try
            bytes = File.ReadAllBytes(args(0))
        Catch ex As Exception
            Console.Error.WriteLine("ERROR: unable to open the file " & args(0))
            Return 1
        End Try
        Dim rate, channels, bits As Integer
        Dim data As Integer = -1, dataLength As Integer
        Dim position As Integer = 12
        If bytes.Length >= 12 AndAlso Text.Encoding.ASCII.GetString(bytes, 0, 4) = "RIFF" AndAlso Text.Encoding.ASCII.GetString(bytes, 8, 4) = "WAVE" Then
            While position + 8 <= bytes.Length
                Dim id As String = Text.Encoding.ASCII.GetString(bytes, position, 4)
                Dim size As Integer = Math.Min(BitConverter.ToInt32(bytes, position + 4), bytes.Length - position - 8)
                If id = "fmt " AndAlso BitConverter.ToUInt16(bytes, position + 8) = 1 Then
                    channels = BitConverter.ToUInt16(bytes, position + 10)
                    rate = BitConverter.ToInt32(bytes, position + 12)
                    bits = BitConverter.ToUInt16(bytes, position + 22)
                ElseIf id = "data" Then
                    data = position + 8
                    dataLength = size
                    Exit While
                End If
                position += 8 + size + (size And 1)
            End While
        End If
        If data = -1 OrElse rate = 0 OrElse channels = 0 OrElse (bits <> 8 AndAlso bits <> 16) Then
            Console.Error.WriteLine("ERROR: unable to decode the audio of " & args(0))
            Return 1
        End If
        Dim frameBytes As Integer = channels * bits \ 8
        Dim frames As Integer = dataLength \ frameBytes
        Dim blockFrames As Integer = rate \ 2
        Dim fingerprint As New Text.StringBuilder()
        For block As Integer = 0 To frames \ blockFrames - 1
            Dim crossings As Integer = 0
            Dim previous As Double = 0
            For frame As Integer = block * blockFrames To (block + 1) * blockFrames - 1
                Dim mix As Double = 0
                For channel As Integer = 0 To channels - 1
                    Dim offset As Integer = data + frame * frameBytes + channel * bits \ 8
                    mix += If(bits = 8, bytes(offset) - 128, BitConverter.ToInt16(bytes, offset) / 256.0)
                Next
                If mix <> 0 Then
                    If previous <> 0 AndAlso Math.Sign(mix) <> Math.Sign(previous) Then crossings += 1
                    previous = mix
                End If
            Next
            ' Two crossings a cycle in half a second: crossings is the frequency in Hz.
            fingerprint.Append(Math.Min(255, CInt(Math.Round(crossings / 10.0))).ToString("x2"))
        Next
        Console.WriteLine("FILE=" & args(0))
        Console.WriteLine("DURATION=" & CInt(Math.Round(frames / rate)))
        Console.WriteLine("FINGERPRINT=" & fingerprint.ToString())
        Return 0
    End Function

End Module
