' Holds layout options for a track-detail view and an album-and-tracks view as public fields and
' fixed-size arrays, each class offering a Clone that returns a shallow copy.
Imports MusicBee.Media

Namespace Settings
Friend Class TrackDetailLayoutOptions
	Public HeaderFont as Font
	Public HeaderContrast as Integer
	''' <summary>
	''' A bound of 10 gives eleven slots, indices 0 to 10.
	''' </summary>
	Public HidePanels() as Boolean = New Boolean(10) {}

	''' <summary>
	''' MemberwiseClone copies only array references, so the clone and the original share
	''' HidePanels, and changing an element in one changes it in both.
	''' </summary>
	Public Function Clone() as TrackDetailLayoutOptions
		Return DirectCast(Me.MemberwiseClone(), TrackDetailLayoutOptions)
	End Function
End Class

Friend Class AlbumAndTracksLayoutOptions

	Public CompressTracksDefault as Boolean
	Public CompressTracksPlaylists as Boolean
	Public MinTracksShowArtwork as Integer
	Public PadSubHeader As Boolean
	Public TextOnRight As Boolean
	Public ShowHeaderDefault As Boolean
	Public ShowHeaderPlaylists As Boolean
	''' <summary>
	''' Bounds (1, 1) give a 2 by 2 grid, and bound 6 below gives seven slots.
	''' </summary>
	Public HeaderFont(,) As System.Drawing.Font = New System.Drawing.Font(1, 1) {}
	Public HeaderField(,) As TagCode = New TagCode(1, 1) {}
	Public HeaderContrast(,) As Integer = New Integer(1, 1) {}
	Public Font() As System.Drawing.Font = New System.Drawing.Font(6) {}
	Public Field() As TagCode = New TagCode(6) {}
	Public Contrast() As Integer = New Integer(6) {}
	Public HidePanels() As Boolean = New Boolean(10) {}

	Public Function Clone() As AlbumAndTracksLayoutOptions
		Return DirectCast(Me.MemberwiseClone(), AlbumAndTracksLayoutOptions)
	End Function

End Class

End Namespace
