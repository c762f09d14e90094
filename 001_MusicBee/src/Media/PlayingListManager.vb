Namespace Media

  ''' <summary>
  ''' The order in which a list of files is played when shuffled: by track, album or artist,
  ''' at random, favouring higher ratings, keeping or spreading artists, with a bias towards
  ''' staying with the artist just played. Used by smart playlists, radio mixes and Auto DJ.
  ''' </summary>
  Friend NotInheritable Class PlayingListManager

    Public SourceFiles As List(Of MediaFile)
    Private ReadOnly shuffle As ShuffleMode
    Private ReadOnly sameArtistBias As Double
    Private ReadOnly shuffleBy As ShuffleByMode
    Private ReadOnly random As New Random()
    Private order As List(Of MediaFile)
    Private position As Integer

    Public Sub New(ByVal files As IEnumerable(Of MediaFile), ByVal copyFiles As Boolean, ByVal shuffle As ShuffleMode, ByVal sameArtistBias As Double, ByVal shuffleBy As ShuffleByMode, ByVal repeat As RepeatMode)
      SourceFiles = If(copyFiles OrElse Not TypeOf files Is List(Of MediaFile), New List(Of MediaFile)(files), DirectCast(files, List(Of MediaFile)))
      Me.shuffle = shuffle
      Me.sameArtistBias = Math.Max(0, Math.Min(1, sameArtistBias))
      Me.shuffleBy = shuffleBy
    End Sub

    ''' <summary>
    ''' Every file, in the shuffled order.
    ''' </summary>
    Public Function GetAllFiles() As List(Of MediaFile)
      Return BuildOrder()
    End Function

    ''' <summary>
    ''' The next file to play; the files are shuffled again once all were played. Nothing when
    ''' there are none.
    ''' </summary>
    Public Function GetNextFile() As MediaFile
      If SourceFiles.Count = 0 Then Return Nothing
      If order Is Nothing OrElse position >= order.Count Then
        order = BuildOrder()
        position = 0
      End If
      position += 1
      Return order(position - 1)
    End Function

    ''' <summary>
    ''' Auto DJ picks from other files from now on.
    ''' </summary>
    Public Sub ResetAutoDjSourceFiles(ByVal files As IEnumerable(Of MediaFile))
      SourceFiles = New List(Of MediaFile)(files)
      order = Nothing
      position = 0
    End Sub

    Private Function GetArtist(ByVal file As MediaFile) As String
      Return file(TagCode.AlbumArtist)
    End Function

    ''' <summary>
    ''' The files grouped into the units that are shuffled: a track each, or the tracks of one
    ''' album or one artist in their list order.
    ''' </summary>
    Private Function GetUnits() As List(Of List(Of MediaFile))
      Dim units As New List(Of List(Of MediaFile))
      If shuffleBy = ShuffleByMode.Track Then
        For Each file As MediaFile In SourceFiles
          units.Add(New List(Of MediaFile) From {file})
        Next
        Return units
      End If
      Dim groups As New Dictionary(Of String, List(Of MediaFile))(StringComparer.OrdinalIgnoreCase)
      For Each file As MediaFile In SourceFiles
        Dim key As String = If(shuffleBy = ShuffleByMode.Album, file.AlbumUniqueId.ToString(), GetArtist(file))
        Dim unit As List(Of MediaFile) = Nothing
        If Not groups.TryGetValue(key, unit) Then
          unit = New List(Of MediaFile)
          groups(key) = unit
          units.Add(unit)
        End If
        unit.Add(file)
      Next
      Return units
    End Function

    Private Function BuildOrder() As List(Of MediaFile)
      Dim units As List(Of List(Of MediaFile)) = GetUnits()
      If shuffle = ShuffleMode.None Then Return Flatten(units)
      ' Fisher-Yates first; the other modes reorder the shuffled units.
      For i As Integer = units.Count - 1 To 1 Step -1
        Dim j As Integer = random.Next(i + 1)
        Dim unit As List(Of MediaFile) = units(i)
        units(i) = units(j)
        units(j) = unit
      Next
      Select Case shuffle
        Case ShuffleMode.HigherRating
          ' Each unit draws a key weighted by its mean rating, so better rated units tend to
          ' come first while every unit can come anywhere.
          Dim keys As New Dictionary(Of List(Of MediaFile), Double)
          For Each unit As List(Of MediaFile) In units
            Dim rating As Double = 0
            For Each file As MediaFile In unit
              rating += Math.Max(0, file.Rating)
            Next
            keys(unit) = Math.Pow(random.NextDouble(), 1.0 / (1.0 + rating / unit.Count / 20.0))
          Next
          units.Sort(Function(a, b) keys(b).CompareTo(keys(a)))
        Case ShuffleMode.SameArtist
          Dim artistOrder As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
          For Each unit As List(Of MediaFile) In units
            If Not artistOrder.ContainsKey(GetArtist(unit(0))) Then artistOrder(GetArtist(unit(0))) = artistOrder.Count
          Next
          units = units.OrderBy(Function(unit) artistOrder(GetArtist(unit(0)))).ToList()
        Case ShuffleMode.DifferentArtist
          units = SpreadArtists(units)
      End Select
      If sameArtistBias > 0 Then units = ApplyArtistBias(units)
      Return Flatten(units)
    End Function

    ''' <summary>
    ''' Takes units so that the next unit's artist differs from the one before where any other
    ''' is left.
    ''' </summary>
    Private Function SpreadArtists(ByVal units As List(Of List(Of MediaFile))) As List(Of List(Of MediaFile))
      Dim result As New List(Of List(Of MediaFile))(units.Count)
      Dim remaining As New List(Of List(Of MediaFile))(units)
      Dim previousArtist As String = Nothing
      Do While remaining.Count > 0
        Dim index As Integer = remaining.FindIndex(Function(unit) String.Compare(GetArtist(unit(0)), previousArtist, StringComparison.OrdinalIgnoreCase) <> 0)
        If index = -1 Then index = 0
        result.Add(remaining(index))
        previousArtist = GetArtist(remaining(index)(0))
        remaining.RemoveAt(index)
      Loop
      Return result
    End Function

    ''' <summary>
    ''' With the bias as chance, the next unit is one of the same artist as the one before.
    ''' </summary>
    Private Function ApplyArtistBias(ByVal units As List(Of List(Of MediaFile))) As List(Of List(Of MediaFile))
      Dim result As New List(Of List(Of MediaFile))(units.Count)
      Dim remaining As New List(Of List(Of MediaFile))(units)
      Do While remaining.Count > 0
        Dim index As Integer = 0
        If result.Count > 0 AndAlso random.NextDouble() < sameArtistBias Then
          Dim previousArtist As String = GetArtist(result(result.Count - 1)(0))
          Dim sameIndex As Integer = remaining.FindIndex(Function(unit) String.Compare(GetArtist(unit(0)), previousArtist, StringComparison.OrdinalIgnoreCase) = 0)
          If sameIndex <> -1 Then index = sameIndex
        End If
        result.Add(remaining(index))
        remaining.RemoveAt(index)
      Loop
      Return result
    End Function

    Private Shared Function Flatten(ByVal units As List(Of List(Of MediaFile))) As List(Of MediaFile)
      Dim files As New List(Of MediaFile)
      For Each unit As List(Of MediaFile) In units
        files.AddRange(unit)
      Next
      Return files
    End Function

  End Class

  ''' <summary>
  ''' The category of each genre (Rock, Jazz, ...), as Configuration.xml lists them.
  ''' </summary>
  Friend NotInheritable Class GenreCategories
    Private Shared mappingValue As Dictionary(Of String, String)

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property Mapping As Dictionary(Of String, String)
      Get
        If mappingValue Is Nothing Then
          Dim genres As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
          For Each pair As KeyValuePair(Of String, String) In EnvironmentSettings.DefaultGenreCategoryMapping
            If Not genres.ContainsKey(pair.Key) Then genres(pair.Key) = If(pair.Value, "")
          Next
          mappingValue = genres
        End If
        Return mappingValue
      End Get
    End Property

    ''' <summary>
    ''' Takes the mapping edited in the genre mapping editor as the one the files' genre
    ''' categories are read from, and writes it as the Genre elements of Configuration.xml, where
    ''' the next start reads it.
    ''' </summary>
    Public Shared Sub Save(mapping As Dictionary(Of String, String))
      mappingValue = New Dictionary(Of String, String)(mapping, StringComparer.OrdinalIgnoreCase)
      Dim configurationUrl As Url = FileLocation.BuildUrl(EnvironmentSettings.StartupPath, "Configuration.xml")
      Dim configuration As XDocument
      Using stream As IO.FileStream = Win32.NativeIO.File.OpenReadStream(configurationUrl, IO.FileShare.Read, IO.FileOptions.SequentialScan, False)
        configuration = XDocument.Load(stream)
      End Using
      configuration.Root.Elements("Genre").Remove()
      For Each pair As KeyValuePair(Of String, String) In mappingValue
        configuration.Root.Add(New XElement("Genre", New XAttribute("Name", pair.Key), New XAttribute("Category", If(pair.Value, ""))))
      Next
      Using stream As IO.FileStream = Win32.NativeIO.File.OpenWriteStream(configurationUrl, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None, 4096, False)
        configuration.Save(stream)
      End Using
    End Sub
  End Class

End Namespace
