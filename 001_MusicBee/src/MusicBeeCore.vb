' Small shared helpers: a track path with its start time, a resource manager that picks size and
' style variants of bitmaps and scales them to the display, a tag pair, a menu item that adapts to
' multiple screens, and a holder for three strings. ImageResources holds the real logic:
' GetTintedBitmap and GetTintedSlimBitmap call GetPreferredBitmap, which calls LoadScaledBitmap.
Imports MusicBee.Media

Friend NotInheritable Class TimestampedItem
	Public Track As FolderPath
	Public TimeStarted As Date

	Public Sub New(ByVal trackPath As FolderPath, ByVal started As Date)
		Me.Track = trackPath
		Me.TimeStarted = started
	End Sub

	''' <summary>
	''' A Date left at its default value (Nothing) counts as having no timestamp.
	''' </summary>
	Public Function HasTimestamp() As Boolean
		Return Me.TimeStarted <> Nothing
	End Function

	Public Overrides Function ToString() As String
		' Shows the file name first, then the parent folder.
		Return Me.Track.GetFileName() & " - " & Me.Track.GetParent()
	End Function
End Class

Friend NotInheritable Class ImageResources
	Inherits System.Resources.ResourceManager

	Public Sub New()
		' Reads the resource set named MusicBee.Images from this assembly.
		MyBase.New("MusicBee.Images", System.Reflection.Assembly.GetExecutingAssembly())
	End Sub

	Public Function GetBitmap(ByVal imagename As String) As Bitmap
		Return CType(Me.GetObject(imagename), Bitmap)
	End Function

	Public Function GetTintedBitmap(ByVal imagename As String) As Bitmap
		Dim bmp2 As Bitmap = GetPreferredBitmap(imagename)

		' Tints only when the skin colour xtu is set; GetTintedSlimBitmap also requires xwf.
		If bmp2 IsNot Nothing AndAlso Not BarImageRenderer.SkinColors.xtu.IsEmpty Then
			ImageLoader.ezz(bmp2, BarImageRenderer.SkinColors.xtu)
		End If

		Return bmp2
	End Function

	Public Function GetTintedSlimBitmap(ByVal imagename As String) As Bitmap
		Dim bmp2 As Bitmap = GetPreferredBitmap(imagename)

		If bmp2 IsNot Nothing AndAlso BarImageRenderer.DisplayConfig.xwf AndAlso Not BarImageRenderer.SkinColors.xtu.IsEmpty Then
			ImageLoader.ezz(bmp2, BarImageRenderer.SkinColors.xtu)
		End If

		Return bmp2
	End Function

	Public Function GetPreferredBitmap(ByVal imagename As String) As Bitmap
		' With xwf set, the image name with the suffix Slim is tried first, falling back to the
		' plain name.
		If BarImageRenderer.DisplayConfig.xwf Then
			Dim slimBitmap As Bitmap = LoadScaledBitmap(imagename & "Slim")
			If slimBitmap IsNot Nothing Then Return slimBitmap
		End If

		Return LoadScaledBitmap(imagename)
	End Function

	Private Function LoadScaledBitmap(ByVal imagename As String) As Bitmap
		' Picks the largest size variant that BaseUnit allows and scales it to 16 × ScaleFactor.
		' At ScaleFactor 1.5 with BaseUnit 24, a _24 image scales by 24/24 = 1.0, while the plain
		' image would scale by 24/16 = 1.5. A missing _32 falls through to _24, and _20 is tried
		' only when BaseUnit is from 20 to 23.
		Dim scale As Double = 16.0F * DisplayScale.ScaleFactor
		Dim resource As Object = Nothing

		If DisplayScale.BaseUnit >= 32 Then
			resource = Me.GetObject(imagename & "_32")
			If resource IsNot Nothing Then scale /= 32.0
		End If

		If resource Is Nothing Then
			If DisplayScale.BaseUnit >= 24 Then
				resource = Me.GetObject(imagename & "_24")
				If resource IsNot Nothing Then scale /= 24.0
			ElseIf DisplayScale.BaseUnit >= 20 Then
				resource = Me.GetObject(imagename & "_20")
				If resource IsNot Nothing Then scale /= 20.0
			End If
		End If

		If resource Is Nothing Then
			resource = Me.GetObject(imagename)
			' Returns Nothing when neither a variant nor the base image exists.
			If resource Is Nothing Then Return Nothing
			scale /= 16.0
		End If

		Dim large_bitmap As Bitmap = CType(resource, Bitmap)
		' At 100% scale the bitmap is returned without resizing, only stamped with the display
		' DPI.
		If DisplayScale.ScaleFactor = 1.0F Then
			large_bitmap.SetResolution(DisplayScale.Dpi, DisplayScale.Dpi)
			Return large_bitmap
		Else
			Return ImageLoader.ezs(large_bitmap, New Size(CInt(large_bitmap.Width * scale), CInt(large_bitmap.Height * scale)))
		End If
	End Function

	Public Function GetIcon(ByVal iconname As String) As Icon
		Return CType(Me.GetObject(iconname), Icon)
	End Function
End Class

Friend Structure TagPair
	Public Target As FunctionKind
	Public PrimaryTag As TagCode
	Public SecondaryTag As TagCode

	Public Sub New(ByVal kind As FunctionKind, ByVal primary As TagCode, ByVal secondary As TagCode)
		Target = kind
		' An Album primary tag is always stored as AlbumUniqueId.
		PrimaryTag = If(primary = TagCode.Album, TagCode.AlbumUniqueId, primary)
		SecondaryTag = secondary
	End Sub
End Structure

Friend Class ScreenAwareMenuItem
	Inherits ToolStripMenuItem

	Public Sub New()
		Me.Font = Fonts.BaseFont
		' With more than one screen, the default drop-down is disposed and replaced by a
		' MultiScreenContextMenu. The overload taking singleScreen never does this, whatever the
		' flag's value.
		If Screen.AllScreens.Length > 1 Then
			Me.DropDown.Dispose()
			Me.DropDown = New MultiScreenContextMenu()
		End If
	End Sub

	Public Sub New(ByVal text As String)
		MyBase.New(text)
		Me.Font = Fonts.BaseFont
		If Screen.AllScreens.Length > 1 Then
			Me.DropDown.Dispose()
			Me.DropDown = New MultiScreenContextMenu()
		End If
	End Sub

	Public Sub New(ByVal text As String, ByVal singleScreen As Boolean)
		MyBase.New(text)
		Me.Font = Fonts.BaseFont
	End Sub

	Public Sub New(ByVal text As String, ByVal onClick As EventHandler)
		MyBase.New(text, Nothing, onClick)
		Me.Font = Fonts.BaseFont
		If Screen.AllScreens.Length > 1 Then
			Me.DropDown.Dispose()
			Me.DropDown = New MultiScreenContextMenu()
		End If
	End Sub

	Public Sub New(ByVal text As String, ByVal onClick As EventHandler, ByVal tagValue As Object)
		MyBase.New(text, Nothing, onClick)
		Me.Tag = tagValue
		Me.Font = Fonts.BaseFont
		If Screen.AllScreens.Length > 1 Then
			Me.DropDown.Dispose()
			Me.DropDown = New MultiScreenContextMenu()
		End If
	End Sub

	Protected NotOverridable Overrides ReadOnly Property DefaultPadding As Padding
		Get
			' Vertical padding is zero at normal scale and ScaleTable(1) at large scale; left and
			' right keep the base defaults.
			If Not DisplayScale.IsLargeScale() Then
				Return New Padding(MyBase.DefaultPadding.Left, 0, MyBase.DefaultPadding.Right, 0)
			Else
				Return New Padding(MyBase.DefaultPadding.Left, DisplayScale.ScaleTable(1), MyBase.DefaultPadding.Right, DisplayScale.ScaleTable(1))
			End If
		End Get
	End Property
End Class

Friend NotInheritable Class StringTriplet
	Public PrimaryText As String
	Public SecondaryText As String
	Public TertiaryText As String
End Class
