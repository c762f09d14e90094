' Supplies equaliser presets by name and reads and writes them as .sde text files in the Equaliser
' folder. Get checks the two built-in names first, then a case-insensitive cache, then the file on
' disk. If none of these gives a preset, it returns the flat 10-band preset. SavePreset writes the
' file and replaces the cached entry, so a later Get returns the saved values. The shared fields
' also hold flat 10- and 15-band presets and the frequency lists for both band layouts.
Option Strict On
Option Explicit On

Imports System.IO

Friend NotInheritable Class EqualiserPresets
    Public Shared _presetFolder As FolderPath = FolderPath.acpw(If(AppEnvironment.adim, AppEnvironment.adil, AppEnvironment.adin.ToString()), "Equaliser")
    ''' <summary>
    ''' New Single(9) {} and New Single(14) {} are zero-filled arrays of 10 and 15 gains.
    ''' </summary>
    Public Shared ReadOnly _flatPreset As New EqualizerPreset("", 1, New Single(9) {})
    Public Shared ReadOnly _flatPreset15 As New EqualizerPreset("", 1, New Single(14) {})
    Public Shared ReadOnly _bands10Hz As Single() = New Single() {31.25F, 62.5F, 125, 250, 500, 1000, 2000, 4000, 8000, 16000}
    Public Shared ReadOnly _bands15Hz As Single() = New Single() {31.25F, 49.2F, 77.5F, 122, 192.3F, 302.9F, 477, 751.3F, 1183.3F, 1863.7F, 2935.3F, 4623.1F, 7281.4F, 11468.3F, 18062.5F}
    Public Shared ReadOnly _autoSelectPreset As New EqualizerPreset()
    Private Shared ReadOnly usersPresets As New Dictionary(Of String, EqualizerPreset)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Marks the auto-select preset as modified and gives it the exact name that Get matches.
    ''' </summary>
    Shared Sub New()
        _autoSelectPreset.IsModified = True
        _autoSelectPreset.Name = "Auto-Select by Genre"
    End Sub

    Public Shared Function [Get](ByVal presetName As String) As EqualizerPreset
        If Not String.IsNullOrEmpty(presetName) Then

            If String.Compare(presetName, "Manual", StringComparison.OrdinalIgnoreCase) = 0 Then
                Return AppSettings.AudioProcessingSettings.ManualEqualiser
            End If

            If String.Compare(presetName, "Auto-Select by Genre", StringComparison.OrdinalIgnoreCase) = 0 Then
                Return _autoSelectPreset
            End If

            Dim ret As EqualizerPreset = Nothing
            ' Names are cached case-insensitively, so "rock" and "Rock" share one entry.
            If usersPresets.TryGetValue(presetName, ret) Then Return ret

            Try

                ret = ReadPresetFile(TempFiles.ResolveFile(_presetFolder, presetName & ".sde"))
                If ret IsNot Nothing Then

                    ' The entry is cached under the name ReadPresetFile takes from the file path.
                    usersPresets.Add(ret.Name, ret)
                    Return ret

                End If

            Catch
                'just continue
            End Try

        End If

        ' A null or empty name ends up here, and so does a preset file that yields no preset.
        Return _flatPreset
    End Function


    ''' <summary>
    ''' Lists names without extension from the top level of the preset folder only. The built-in
    ''' Manual and Auto-Select by Genre names aren't included.
    ''' </summary>
    Public Shared Function ListPresetNames() As List(Of String)

        Dim ret As New List(Of String)
        For Each item As FilePath2 In FileServices.FileServices.FileSearch.yrh(_presetFolder, "*.sde", FileServices.SearchOption.TopDirectoryOnly, False)
            ret.Add(item.GetNameWithoutExtension())
        Next item

        Return ret

    End Function

    ''' <summary>
    ''' The first line must be [Equalizer]. Only Left lines are applied, and Right and Bands lines
    ''' are ignored. Any exception gives Nothing.
    ''' </summary>
    Private Shared Function ReadPresetFile(ByVal filePath As FilePath2) As EqualizerPreset

        Dim ret As EqualizerPreset = Nothing

        Try

            Using fileStream As FileStream = FileServices.FileServices.FileService.yqj(filePath, FileShare.Read, FileOptions.SequentialScan, True)

                If fileStream IsNot Nothing Then

                    ret = New EqualizerPreset()
                    Dim eqIndex As Integer
                    Dim currBand As Integer

                    Using sr As StreamReader = New StreamReader(fileStream)

                        Dim line As String = sr.ReadLine

                        If String.Compare(line, "[Equalizer]", StringComparison.OrdinalIgnoreCase) = 0 Then

                            ret.Name = filePath.GetNameWithoutExtension()

                            Do
                                line = sr.ReadLine
                                If line Is Nothing Then Exit Do
                                line = TextUtilities.RemoveSpaces(line).Replace("."c, AppEnvironment.adix)
                                If line.StartsWith("LeftPreamp=", StringComparison.OrdinalIgnoreCase) Then

                                    Dim preamp As Double
                                    ' 11 is the length of "LeftPreamp=". The value is in decibels
                                    ' and is converted with FromDecibels, while a value that
                                    ' doesn't parse gives a preamp of 1.
                                    If Not Double.TryParse(line.Substring(11), preamp) Then
                                        ret.Preamp = 1
                                    Else
                                        ret.Preamp = CSng(WavHeader.FromDecibels(preamp))
                                    End If

                                ElseIf line.Length > 6 Then

                                    If line.StartsWith("Left", StringComparison.OrdinalIgnoreCase) Then
                                        ' The fifth character is read as a digit, so "Left3=-2"
                                        ' gives eqIndex 3 and sets Gains(2) from the text after
                                        ' "=".
                                        eqIndex = AscW(line.Chars(4)) - 48
                                        If eqIndex < 1 OrElse eqIndex > 9 Then
                                        ElseIf line.Chars(5) = "="c Then
                                            Single.TryParse(line.Substring(6), ret.Gains(eqIndex - 1))
                                        ElseIf eqIndex <> 1 Then
                                        Else
                                            ' Only Left1 can begin a two-digit band. "Left12=4"
                                            ' gives currBand 2 and sets Gains(11), and bands 11 to
                                            ' 15 grow the array to 15. Left10 writes Gains(9).
                                            currBand = AscW(line.Chars(5)) - 48
                                            If currBand < 0 OrElse currBand > 5 Then
                                            Else
                                                If currBand > 0 AndAlso ret.Gains.Length < 15 Then Array.Resize(ret.Gains, 15)
                                                Single.TryParse(line.Substring(7), ret.Gains(9 + currBand))
                                            End If
                                        End If
                                    End If
                                End If

                            Loop
                        End If

                    End Using
                End If

            End Using

        Catch
            ret = Nothing
        End Try

        Return ret

    End Function


    ''' <summary>
    ''' Renames the clone after the target file before writing it. The file gets a header, then the
    ''' preamp in decibels with one decimal on a Left and a Right line. Each gain follows as a Left
    ''' and a Right line, and a closing Bands count ends the file. With 15 gains it writes Left1 to
    ''' Left15, Right1 to Right15 and Bands=15. Write errors aren't caught here, and the cache
    ''' changes only after the file is written.
    ''' </summary>
    Public Shared Sub SavePreset(ByVal preset As EqualizerPreset, ByVal filePath As FilePath2)

        Dim presetName As String = filePath.GetNameWithoutExtension()
        preset = preset.Clone
        preset.Name = presetName

        Using fileStream As FileStream = FileServices.FileServices.FileService.yqk(filePath, FileMode.Create, FileAccess.Write, FileShare.None, 4096, False), sw As StreamWriter = New StreamWriter(fileStream)

            sw.WriteLine("[Equalizer]")

            Dim presetPreAmp As Double = WavHeader.ToDecibels(preset.Preamp)

            sw.WriteLine("LeftPreamp=" & presetPreAmp.ToString("0.0"))
            sw.WriteLine("RightPreamp=" & presetPreAmp.ToString("0.0"))

            Dim presetBand As Single
            Dim num As Integer = preset.Gains.Length
            For i As Integer = 1 To num

                presetBand = preset.Gains(i - 1)
                sw.WriteLine("Left" & i & "=" & presetBand.ToString("0.0"))
                sw.WriteLine("Right" & i & "=" & presetBand.ToString("0.0"))

            Next

            sw.WriteLine("Bands=" & preset.Gains.Length)

        End Using

        If usersPresets.ContainsKey(presetName) Then
            ' Replacing the cached entry lets Get return the saved values without reading the file
            ' again.
            usersPresets.Item(presetName) = preset
        Else
            usersPresets.Add(presetName, preset)
        End If

    End Sub

End Class
