Namespace Media

  Partial Friend NotInheritable Class File

    ''' <summary>
    ''' The ReplayGain values of files: read from and written to their tags, and calculated by the
    ''' ReplayGain analyser.
    ''' </summary>
    Friend NotInheritable Class ReplayGain

      Private Sub New()
      End Sub

      ''' <summary>
      ''' The track and album values the file's tags hold.
      ''' </summary>
      Public Shared Function GetReplayGainValues(ByVal url As Url) As GainCollection
        Dim gains As New GainCollection()
        If url.Scheme = UrlScheme.Web OrElse Not IO.File.Exists(url.Location) Then Return gains
        Using tagFile As TagLib.File = OpenTagFile(url)
          Dim tag As TagLib.Tag = tagFile.Tag
          If Not Double.IsNaN(tag.ReplayGainTrackGain) Then gains.Add(GainType.Track, New GainInformation(tag.ReplayGainTrackGain, If(Double.IsNaN(tag.ReplayGainTrackPeak), 0, tag.ReplayGainTrackPeak)))
          If Not Double.IsNaN(tag.ReplayGainAlbumGain) Then gains.Add(GainType.Album, New GainInformation(tag.ReplayGainAlbumGain, If(Double.IsNaN(tag.ReplayGainAlbumPeak), 0, tag.ReplayGainAlbumPeak)))
        End Using
        Return gains
      End Function

      ''' <summary>
      ''' Analyses the files (as one album when more than one and the gain type is not Track),
      ''' keeps the values, shifted by the adjustment, in each file, and returns the highest peak
      ''' the files reach once gained (above 1 means clipping).
      ''' </summary>
      Public Shared Function CalculateReplayGainValues(ByVal files As IList(Of MediaFile), ByVal gainType As GainType, ByVal adjustmentDb As Double, ByVal progressHandler As ReplayGainAnalyseHandler) As Double
        If files.Count = 0 Then Return 0
        Dim results As GainInformation() = ReplayGainAnalyser.Analyse(files, progressHandler)
        Dim albumGain As GainInformation = If(gainType = GainType.Track, Nothing, results(files.Count))
        Dim maximumAmplitude As Double = 0
        For i As Integer = 0 To files.Count - 1
          If results(i) Is Nothing Then Continue For
          Dim gains As New GainCollection()
          Dim trackGain As New GainInformation(results(i).AdjustmentDb + adjustmentDb, results(i).PeakAmplitude)
          gains.Add(GainType.Track, trackGain)
          If albumGain IsNot Nothing Then gains.Add(GainType.Album, New GainInformation(albumGain.AdjustmentDb + adjustmentDb, albumGain.PeakAmplitude))
          files(i).SetGain(gains)
          ' The values are written to the file's tags too: the volume analysis reads them back
          ' from there.
          Using tagFile As TagLib.File = OpenTagFile(files(i).Url)
            tagFile.Tag.ReplayGainTrackGain = trackGain.AdjustmentDb
            tagFile.Tag.ReplayGainTrackPeak = trackGain.PeakAmplitude
            If albumGain IsNot Nothing Then
              tagFile.Tag.ReplayGainAlbumGain = gains(GainType.Album).AdjustmentDb
              tagFile.Tag.ReplayGainAlbumPeak = gains(GainType.Album).PeakAmplitude
            End If
            tagFile.Save()
          End Using
          Dim applied As GainInformation = If(albumGain IsNot Nothing AndAlso gainType <> GainType.Track, gains(GainType.Album), trackGain)
          maximumAmplitude = Math.Max(maximumAmplitude, results(i).PeakAmplitude * Math.Pow(10, applied.AdjustmentDb / 20))
        Next
        Return maximumAmplitude
      End Function

      ''' <summary>
      ''' Writes the files' ReplayGain values to their tags, calculating first those of files that
      ''' have none (all of them when recalculate is set), album by album.
      ''' </summary>
      Public Shared Sub ApplyReplayGain(ByVal files As IList(Of MediaFile), ByVal progressHandler As ReplayGainAnalyseHandler, ByVal recalculate As Boolean)
        Dim albums As New Dictionary(Of String, List(Of MediaFile))(StringComparer.OrdinalIgnoreCase)
        For Each file As MediaFile In files
          If Not IsGainCalculateSupported(file.Url) Then Continue For
          If Not recalculate AndAlso Not file.IsReplayGainAnyValuesMissing() Then Continue For
          Dim key As String = file(TagCode.AlbumArtist) & ChrW(0) & file(TagCode.Album)
          If Not albums.ContainsKey(key) Then albums(key) = New List(Of MediaFile)
          albums(key).Add(file)
        Next
        For Each album As List(Of MediaFile) In albums.Values
          CalculateReplayGainValues(album, If(album.Count > 1, GainType.All, GainType.Track), 0, progressHandler)
        Next
        For Each file As MediaFile In files
          If Not IsGainCalculateSupported(file.Url) Then Continue For
          Dim trackGain As GainInformation = file.GetReplayGainValues(GainType.Track)
          Dim albumGain As GainInformation = file.GetReplayGainValues(GainType.Album)
          Using tagFile As TagLib.File = OpenTagFile(file.Url)
            Dim tag As TagLib.Tag = tagFile.Tag
            tag.ReplayGainTrackGain = If(trackGain.IsEmpty, Double.NaN, trackGain.AdjustmentDb)
            tag.ReplayGainAlbumGain = If(albumGain.IsEmpty, Double.NaN, albumGain.AdjustmentDb)
            tagFile.Save()
          End Using
        Next
      End Sub

      ''' <summary>
      ''' Removes the ReplayGain values from the file's tags.
      ''' </summary>
      Public Shared Sub RemoveGain(ByVal file As MediaFile)
        Using tagFile As TagLib.File = OpenTagFile(file.Url)
          Dim tag As TagLib.Tag = tagFile.Tag
          tag.ReplayGainTrackGain = Double.NaN
          tag.ReplayGainTrackPeak = Double.NaN
          tag.ReplayGainAlbumGain = Double.NaN
          tag.ReplayGainAlbumPeak = Double.NaN
          tagFile.Save()
        End Using
      End Sub

    End Class

  End Class

End Namespace
