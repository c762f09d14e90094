' Keeps gain values keyed by source kind in insertion order. Lookups scan the list and return the
' first match. ParseReplayGainTags adds at most one track entry and one album entry from
' ReplayGain text tags. FormatTags writes the list back as null-terminated ReplayGain gain and
' peak pairs, or as R128 tags when a reference gain is given. AddGain allows duplicate keys:
' readers see the first one, and RemoveGain deletes all of them.
Imports System.Globalization

Friend NotInheritable Class ReplayGainList
    Inherits List(Of KeyValuePair(Of SourceKind, Decibels))

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Returns Nothing when the kind is absent; TryGetGain or HasGainFor tells absence apart from a
    ''' stored value.
    ''' </summary>
    Default Public Overloads ReadOnly Property Item(kind As SourceKind) As Decibels
        Get
            For Each pair As KeyValuePair(Of SourceKind, Decibels) In Me
                If pair.Key = kind Then
                    Return pair.Value
                End If
            Next
            Return Nothing
        End Get
    End Property

    Public Function HasGainFor(kind As SourceKind) As Boolean
        For Each pair As KeyValuePair(Of SourceKind, Decibels) In Me
            If pair.Key = kind Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Function TryGetGain(kind As SourceKind, ByRef gain As Decibels) As Boolean
        For Each pair As KeyValuePair(Of SourceKind, Decibels) In Me
            If pair.Key = kind Then
                gain = pair.Value
                Return True
            End If
        Next
        Return False
    End Function

    Public Sub AddGain(kind As SourceKind, gain As Decibels)
        Add(New KeyValuePair(Of SourceKind, Decibels)(kind, gain))
    End Sub

    Public Sub RemoveGain(kind As SourceKind)
        ' Walks backwards so RemoveAt does not shift entries that are still to be visited; every
        ' matching entry is removed.
        For index As Integer = Count - 1 To 0 Step -1
            If MyBase.Item(index).Key = kind Then
                RemoveAt(index)
            End If
        Next
    End Sub

    Public Sub ParseReplayGainTags(tags As String())
        Dim tag As String
        Dim trackGain As New Decibels()
        Dim albumGain As New Decibels()
        For Each tag In tags
            ' Each recognised prefix is 22 characters, so Substring(22) is the value:
            ' "replaygain_track_gain=-6.5 dB" passes "-6.5 dB". The length check only drops short
            ' or null strings early.
            If tag IsNot Nothing AndAlso tag.Length > 16 Then
                If tag.StartsWith("replaygain_track_gain=", StringComparison.OrdinalIgnoreCase) Then
                    trackGain.TryParseDecibels(tag.Substring(22))
                ElseIf tag.StartsWith("replaygain_track_peak=", StringComparison.OrdinalIgnoreCase) Then
                    ' The peak is parsed with invariant culture into aitn, and a failed parse sets
                    ' it to 0.
                    Double.TryParse(tag.Substring(22), NumberStyles.Float, CultureInfo.InvariantCulture, trackGain.aitn)
                ElseIf tag.StartsWith("replaygain_album_gain=", StringComparison.OrdinalIgnoreCase) Then
                    albumGain.TryParseDecibels(tag.Substring(22))
                ElseIf tag.StartsWith("replaygain_album_peak=", StringComparison.OrdinalIgnoreCase) Then
                    Double.TryParse(tag.Substring(22), NumberStyles.Float, CultureInfo.InvariantCulture, albumGain.aitn)
                End If
            End If
        Next
        ' Entries are added after all tags are read, so the track entry always comes before the
        ' album entry whatever the tag order, and a value whose IsUnset is true is not added.
        If Not trackGain.IsUnset() Then
            AddGain(SourceKind.Track, trackGain)
        End If
        If Not albumGain.IsUnset() Then
            AddGain(SourceKind.Album, albumGain)
        End If
    End Sub

    Public Function FormatTags(referenceGain As String) As String
        Dim result As String = ""
        Dim r128Gain As Short
        Dim reference As Double
        If Not String.IsNullOrEmpty(referenceGain) Then
            Double.TryParse(referenceGain, reference)
            For Each pair As KeyValuePair(Of SourceKind, Decibels) In Me
                ' Gain minus reference, in 1/256 dB steps, rounded away from zero. A gain of -6.5
                ' with reference "5" gives -11.5 * 256 = -2944. The reference is parsed with the
                ' current culture and stays 0 if it is unparsable, and a result outside the Short
                ' range makes CShort throw.
                r128Gain = CShort(Math.Round((pair.Value.GetDecibels() - reference) * 256.0, MidpointRounding.AwayFromZero))
                If pair.Key = SourceKind.Track Then
                    result = result & "R128_TRACK_GAIN=" & CStr(CInt(r128Gain)) & vbNullChar
                ElseIf pair.Key = SourceKind.Album Then
                    result = result & "R128_ALBUM_GAIN=" & CStr(CInt(r128Gain)) & vbNullChar
                End If
            Next
        Else
            ' Without a reference, ReplayGain gain and peak pairs are written using
            ' invariant-culture number formatting.
            For Each pair As KeyValuePair(Of SourceKind, Decibels) In Me
                If pair.Key = SourceKind.Track Then
                    result = result & "replaygain_track_gain=" & pair.Value.GetDecibels().ToString(CultureInfo.InvariantCulture) & vbNullChar & "replaygain_track_peak=" & pair.Value.aitn.ToString(CultureInfo.InvariantCulture) & vbNullChar
                ElseIf pair.Key = SourceKind.Album Then
                    result = result & "replaygain_album_gain=" & pair.Value.GetDecibels().ToString(CultureInfo.InvariantCulture) & vbNullChar & "replaygain_album_peak=" & pair.Value.aitn.ToString(CultureInfo.InvariantCulture) & vbNullChar
                End If
            Next
        End If
        Return result
    End Function
End Class
