''' <summary>
''' Orders TrackEntry2 items by ReleaseDate, ascending unless the upcoming-releases Descending
''' setting is on, and that setting is read on every comparison. Equal dates fall back to Artist and
''' then Title, both compared case-insensitively by ordinal and always ascending.
''' </summary>
Friend NotInheritable Class FileEntryComparer
	Inherits Comparer(Of TrackEntry2)
	Public Overrides Function Compare(ByVal x As TrackEntry2, ByVal y As TrackEntry2) As Integer
		Dim result As Integer
		If x.ReleaseDate < y.ReleaseDate Then
			If PluginSettings.UpcomingReleasesSettings.Descending Then
				result = 1
			Else
				result = -1
			End If
		ElseIf x.ReleaseDate > y.ReleaseDate Then
			If PluginSettings.UpcomingReleasesSettings.Descending Then
				result = -1
			Else
				result = 1
			End If
		Else
			Dim cmp As Integer = String.Compare(x.Artist, y.Artist, StringComparison.OrdinalIgnoreCase)
			If cmp <> 0 Then
				result = cmp
			Else
				result = String.Compare(x.Title, y.Title, StringComparison.OrdinalIgnoreCase)
			End If
		End If

		Return result
	End Function
End Class
