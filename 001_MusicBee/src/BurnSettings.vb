' Holds the disc-burning options as shared fields, filled in by LoadSettings from a settings
' reader and written back by SaveSettings in the same key order. The fields only carry stored
' values after LoadSettings has run. When no filename template parts are stored, a built-in
' default template is used instead. Enum options are stored as plain integers and cast back on
' load.
Imports MusicBee.Media

Friend NotInheritable Class BurnSettings
	Public Shared BurnSpeedOffset As Integer

	Public Shared BurnDataDisc As Boolean

	Public Shared BurnAudioCdCapacity As Integer

	Public Shared BurnNoGap As Boolean

	Public Shared BurnLevelVolume As Boolean

	Public Shared BurnLevelMode As SourceKind

	Public Shared BurnMp3Cd As Boolean

	Public Shared BurnPlaylistSubFolders As Boolean
	Public Shared BurnSaveArtwork As Boolean

	Public Shared BurnEjectDisc As Boolean
	Public Shared BurnPlaySound As Boolean

	Public Shared FilenameTemplate As PathPattern = New PathPattern()

	Public Shared Sub LoadSettings(ByVal reader As SettingsReader)
		BurnSpeedOffset = reader.GetInteger("BurnSpeedOffset")
		BurnDataDisc = reader.GetBoolean("BurnDataDisc")
		BurnAudioCdCapacity = reader.GetInteger("BurnAudioCdCapacity")
		BurnNoGap = reader.GetBoolean("BurnNoGap")
		BurnLevelVolume = reader.GetBoolean("BurnLevelVolume")
		' The stored integer is cast straight to SourceKind, so a number with no matching member
		' still loads without an error.
		BurnLevelMode = CType(reader.GetInteger("BurnLevelMode"), SourceKind)
		BurnMp3Cd = reader.GetBoolean("BurnMp3Cd")
		Dim parts As TagValue() = reader.GetTagValues("BurnFilenameTemplate.NamingRule")
		' No stored parts means building the default template: a literal "Music\" prefix, a
		' function node, an AlbumArtist tag with "-", and one more tag.
		If parts.Length = 0 Then
			Dim node As TagValue = New TagValue(TagCode.None, "-")
			node.Details = New QueryNode()
			node.Details.Target = New TagValue() {New TagValue(CType(78, TagCode))}
			node.Details.Kind = CType(4, FunctionKind)
			node.Details.SetTarget(New TagValue() {New TagValue(CType(78, TagCode))})
			node.Details.Payload = 3
			parts = New TagValue() {New TagValue(TagCode.None, "Music\"), node, New TagValue(TagCode.AlbumArtist, "-"), New TagValue(CType(65, TagCode))}
		End If

		' Replaces the template's parts with the loaded or default set before the remaining
		' booleans are read.
		FilenameTemplate.SetParts(parts, False)
		BurnPlaylistSubFolders = reader.GetBoolean("BurnPlaylistSubFolders")
		BurnSaveArtwork = reader.GetBoolean("BurnSaveArtwork")
		BurnEjectDisc = reader.GetBoolean("BurnEjectDisc")
		BurnPlaySound = reader.GetBoolean("BurnPlaySound")
	End Sub

	Public Shared Sub SaveSettings(ByVal writer As XmlSettingsWriter)
		writer.WriteElement("BurnSpeedOffset", BurnSpeedOffset)
		writer.WriteElement("BurnDataDisc", BurnDataDisc)
		writer.WriteElement("BurnAudioCdCapacity", BurnAudioCdCapacity)
		writer.WriteElement("BurnNoGap", BurnNoGap)
		writer.WriteElement("BurnLevelVolume", BurnLevelVolume)
		' Saved as an integer so that the cast on load can restore it.
		writer.WriteElement("BurnLevelMode", CInt(BurnLevelMode))
		writer.WriteElement("BurnMp3Cd", BurnMp3Cd)
		writer.WriteElement("BurnFilenameTemplate", CType(FilenameTemplate.Nodes, IList(Of TagValue)))
		writer.WriteElement("BurnPlaylistSubFolders", BurnPlaylistSubFolders)
		writer.WriteElement("BurnSaveArtwork", BurnSaveArtwork)
		writer.WriteElement("BurnEjectDisc", BurnEjectDisc)
		writer.WriteElement("BurnPlaySound", BurnPlaySound)
	End Sub
End Class
