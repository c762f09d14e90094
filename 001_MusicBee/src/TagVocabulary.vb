' Builds and caches, per tag field, the list of values offered for that field. Fixed lists are set
' up by InitializeTables, and the library-derived lists are filled lazily by the first
' GetTagValues call. That call walks every track through TagSetCollector and replaces the empty or
' seed arrays with sorted, de-duplicated values. MergeTrackValues then keeps those arrays current
' as single files change, and relies on each array staying sorted with
' AppEnvironment.PathComparer.
Imports MusicBee.Media

Friend NotInheritable Class TagVocabulary

#Region "Fields"
   ''' <summary>
   ''' Shared by all members, with one array per tag code. The library-derived entries must stay
   ''' sorted with AppEnvironment.PathComparer because MergeTrackValues binary-searches them.
   ''' </summary>
   Private Shared m_FieldValuesDictionary As Dictionary(Of TagCode, String())
   ''' <summary>
   ''' Reset by InitializeTables so that the next GetTagValues call rescans the library.
   ''' </summary>
   Private Shared m_SortedValuesResourcesLoaded As Boolean = False
#End Region

#Region "InitializeResources"
   ''' <summary>
   ''' Runs once before first use, so the dictionary and its keys exist before any other shared
   ''' member touches them.
   ''' </summary>
   Shared Sub New()

      InitializeTables()
   End Sub
#End Region

#Region "InitializeTables"
   ''' <summary>
   ''' Replaces the whole dictionary and clears the loaded flag, so library values gathered earlier
   ''' are dropped until GetTagValues reloads them.
   ''' </summary>
   Public Shared Sub InitializeTables()

      m_SortedValuesResourcesLoaded = False

      Dim FieldValues As Dictionary(Of TagCode, String())
      Dim list_1 As New List(Of String)
      ' Gives nine entries such as "FLAC " followed by the localised "audio file" text.
      For Each Format As String In {"MPEG", "AAC", "ALAC", "FLAC", "MusePack", "OGG", "WavPack", "Wave", "WMA"}
         list_1.Add(Format & " " & Localiser.GetText("Main.msg.AudioFile", "audio file"))
      Next

      FieldValues = New Dictionary(Of TagCode, String())

      FieldValues.Add(TagCode.Year, New String() {"1920s", "1930s", "1940s", "1950s", "1960s", "1970s", "1980s", "1990s", "2000s", "2010s", "2020s"})
      ' Empty placeholders; LoadSortedValuesResources fills these keys from the library on first
      ' access.
      FieldValues.Add(TagCode.Genre, New String() {})
      FieldValues.Add(TagCode.Genres, New String() {})
      FieldValues.Add(TagCode.GenreCategory, New String() {})
      FieldValues.Add(TagCode.Rating, New String() {"Highest", "High", "Medium", "Fair", "Poor"})
      FieldValues.Add(TagCode.Grouping, New String() {})
      FieldValues.Add(TagCode.Mood, New String() {})
      FieldValues.Add(TagCode.Occasion, New String() {})
      FieldValues.Add(TagCode.BeatsPerMin, New String() {"Very Slow", "Slow", "Moderate", "Fast", "Very Fast"})
      FieldValues.Add(TagCode.ChannelCount, New String() {"Mono", "Stereo", "Joint Stereo", "Dual", "Three", "Four", "Five", "Six", "Seven", "Eight"})
      FieldValues.Add(TagCode.Format, list_1.ToArray())
      FieldValues.Add(TagCode.LoveBan, New String() {Localiser.GetText("Main.msg.Loved", "Loved"), Localiser.GetText("Main.msg.Banned", "Banned")})
      FieldValues.Add(TagCode.Keywords, New String() {})
      FieldValues.Add(TagCode.MediaKind, New String() {Localiser.GetText("Main.menu.Video", "Video"), Localiser.GetText("Tag.msg.MVideo", "Music Video"), Localiser.GetText("Tag.msg.Film", "Film"), Localiser.GetText("Tag.msg.Show", "TV Show")})

      m_FieldValuesDictionary = FieldValues
   End Sub
#End Region

#Region "GetTagValues()"
   ''' <summary>
   ''' Returns the shared dictionary itself, not a copy, and triggers the library scan only on the
   ''' first call after initialisation.
   ''' </summary>
   Public Shared Function GetTagValues() As Dictionary(Of TagCode, String())
      If Not m_SortedValuesResourcesLoaded Then
         LoadSortedValuesResources()
         m_SortedValuesResourcesLoaded = True
      End If

      Return m_FieldValuesDictionary
   End Function
#End Region

#Region "LoadSortedValuesResources"
   Private Shared Sub LoadSortedValuesResources()

      Dim collector As TagVocabulary.TagSetCollector
      ' The variable is still Nothing here, so the constructor copies no sets; the With block
      ' assigns every set before use.
      collector = New TagVocabulary.TagSetCollector(collector)

      With collector
         ' Case-insensitive, so "Rock" and "rock" count once and the first spelling added is the
         ' one kept.
         .GenreSet = New HashSet(Of String)(521, StringComparer.OrdinalIgnoreCase)
         .KeywordSet = New HashSet(Of String)(521, StringComparer.OrdinalIgnoreCase)
         .GroupingSet = New HashSet(Of String)(521, StringComparer.OrdinalIgnoreCase)
         .MoodSet = New HashSet(Of String)(521, StringComparer.OrdinalIgnoreCase)
         .OccasionSet = New HashSet(Of String)(521, StringComparer.OrdinalIgnoreCase)

         ' Seeding from the current arrays keeps any Mood and Occasion values already stored, even
         ' if no track uses them.
         Dim Values As String() = m_FieldValuesDictionary(TagCode.Mood)

         For i As Integer = 0 To Values.Length - 1
            .MoodSet.Add(Values(i))
         Next

         Dim Values3 As String() = m_FieldValuesDictionary(TagCode.Occasion)

         For i As Integer = 0 To Values3.Length - 1
            .OccasionSet.Add(Values3(i))
         Next

         ' CollectTracks is passed as a callback and fills the five sets from the tracks it
         ' receives.
         TrackLibrary.ForEachTrack(AddressOf .CollectTracks)

         Dim SortedArray As String()

         ' A set of count 0 gives ReDim with an upper bound of -1, which yields an empty array
         ' rather than an error.
         ReDim SortedArray(.GenreSet.Count - 1)
         .GenreSet.CopyTo(SortedArray)
         Array.Sort(SortedArray, AppEnvironment.PathComparer)

         ' Genres is taken before the stored Genre values are merged in, so it holds only values
         ' found on tracks.
         m_FieldValuesDictionary(TagCode.Genres) = SortedArray

         Dim Values2 As String() = m_FieldValuesDictionary(TagCode.Genre)

         For i As Integer = 0 To Values2.Length - 1
            .GenreSet.Add(Values2(i))
         Next

         ReDim SortedArray(.GenreSet.Count - 1)
         .GenreSet.CopyTo(SortedArray)
         Array.Sort(SortedArray, AppEnvironment.PathComparer)

         m_FieldValuesDictionary(TagCode.Genre) = SortedArray


         m_FieldValuesDictionary(TagCode.GenreCategory) = ckn.ajvt()

         ReDim SortedArray(.GroupingSet.Count - 1)
         .GroupingSet.CopyTo(SortedArray)
         Array.Sort(SortedArray, AppEnvironment.PathComparer)

         m_FieldValuesDictionary(TagCode.Grouping) = SortedArray

         ReDim SortedArray(.MoodSet.Count - 1)
         .MoodSet.CopyTo(SortedArray)
         Array.Sort(SortedArray, AppEnvironment.PathComparer)

         m_FieldValuesDictionary(TagCode.Mood) = SortedArray

         ReDim SortedArray(.OccasionSet.Count - 1)
         .OccasionSet.CopyTo(SortedArray)
         Array.Sort(SortedArray, AppEnvironment.PathComparer)

         m_FieldValuesDictionary(TagCode.Occasion) = SortedArray

         ReDim SortedArray(.KeywordSet.Count - 1)
         .KeywordSet.CopyTo(SortedArray)
         Array.Sort(SortedArray, AppEnvironment.PathComparer)

         m_FieldValuesDictionary(TagCode.Keywords) = SortedArray

      End With

   End Sub
#End Region

#Region "SetTagValues()"
   ''' <summary>
   ''' The caller must pass an array already sorted with AppEnvironment.PathComparer, or later
   ''' binary searches in MergeTrackValues can miss values and add duplicates.
   ''' </summary>
   Public Shared Sub SetTagValues(ByVal TagCode As TagCode, ByVal SortedValues As String())
      m_FieldValuesDictionary(TagCode) = SortedValues
   End Sub
#End Region

#Region "MergeTrackValues"
   ''' <summary>
   ''' For each of the five fields, adds any value from the file that is not yet in that field's
   ''' array and keeps the array sorted.
   ''' </summary>
   Public Shared Sub MergeTrackValues(ByVal file As MediaFile)

      If file Is Nothing Then Return
      Dim Count As Integer
      Dim i As Integer

      ' A fixed buffer of 100 slots is reused for every field.
      Dim FieldValues(99) As String
      Dim Fields As TagCode() = {TagCode.Genre, TagCode.Grouping, TagCode.Mood, TagCode.Occasion, TagCode.Keywords}


      For Each field As TagCode In Fields
         Count = file.aejs(field, FieldValues)
         ' The loop covers indexes 0 through Count inclusive.
         For i = 0 To Count

            Dim Index As Integer = Array.BinarySearch(m_FieldValuesDictionary(field), FieldValues(i), AppEnvironment.PathComparer)
            ' A negative result means no match. For example, a missing mood added to a 5-entry
            ' array gives 6 entries, which are then re-sorted.
            If Index < 0 Then

               Dim StoredValues As String() = m_FieldValuesDictionary(field)

               Array.Resize(StoredValues, StoredValues.Length + 1)
               StoredValues(StoredValues.Length - 1) = FieldValues(i)

               Array.Sort(StoredValues, AppEnvironment.PathComparer)

               m_FieldValuesDictionary(field) = StoredValues

            End If
         Next
      Next
   End Sub
#End Region

   ''' <summary>
   ''' Holds the five sets that LoadSortedValuesResources reads back once the library walk ends.
   ''' </summary>
   Friend NotInheritable Class TagSetCollector

      Public GenreSet As HashSet(Of String)
      Public GroupingSet As HashSet(Of String)
      Public MoodSet As HashSet(Of String)
      Public OccasionSet As HashSet(Of String)
      Public KeywordSet As HashSet(Of String)

      ''' <summary>
      ''' Shares the other instance's set references rather than copying their contents.
      ''' </summary>
      Public Sub New(ByVal original As TagVocabulary.TagSetCollector)
         If original IsNot Nothing Then
            GenreSet = original.GenreSet
            GroupingSet = original.GroupingSet
            MoodSet = original.MoodSet
            OccasionSet = original.OccasionSet
            KeywordSet = original.KeywordSet
         End If

      End Sub

      Friend Sub CollectTracks(ByVal setFiles As ICollection(Of MediaFile))
         Dim Values(99) As String

         For Each file As MediaFile In setFiles
            ' Only non-podcast, non-radio tracks in the audio category contribute values.
            If file.IsNotPodcastOrRadio() AndAlso file.HasAudioCategory() Then

               Dim i As Integer

               ' Reads the Genres code here, whereas MergeTrackValues reads Genre for the same set
               ' of fields.
               Dim genreCount As Integer = file.aejs(TagCode.Genres, Values)
               For i = 0 To genreCount
                  GenreSet.Add(Values(i))
               Next

               Dim groupingCount As Integer = file.aejs(TagCode.Grouping, Values)
               For i = 0 To groupingCount
                  GroupingSet.Add(Values(i))
               Next

               Dim MoodCount As Integer = file.aejs(TagCode.Mood, Values)
               For i = 0 To MoodCount
                  MoodSet.Add(Values(i))
               Next

               Dim occasionCount As Integer = file.aejs(TagCode.Occasion, Values)
               For i = 0 To occasionCount
                  OccasionSet.Add(Values(i))
               Next

               Dim keywordCount As Integer = file.aejs(TagCode.Keywords, Values)
               For i = 0 To keywordCount
                  KeywordSet.Add(Values(i))
               Next

            End If
         Next
      End Sub
   End Class
End Class
