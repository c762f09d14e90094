' Reads a skin layout description from either an XML file or a compact binary ".xmlc" file and
' pushes the results into BarImageRenderer's shared state: layout panels, placement tables,
' spacing and theme flags. SkinFileReader works as a forward-only cursor: a caller advances with
' ReadNextElement and then uses the accessors for the current element. In binary mode ReadPanelId
' reads the whole attribute record into private fields, so it must run before GetColor, GetStyle,
' ReadText or ReadImage for that element. ImageSetting and ParseState share one reader through
' their copy constructors. The file also holds a decibel gain value type, a column comparer, an
' auto-tag submenu and small pair holders.
Partial Friend NotInheritable Class BarImageRenderer
	Friend NotInheritable Class ImageSetting
		''' <summary>
		''' A copy constructor that takes only Value from the source; a Nothing source leaves Value
		''' at 0, and _readerRef is never copied.
		''' </summary>
		Sub New(source As BarImageRenderer.ImageSetting)
			If source IsNot Nothing Then Value = source.Value
		End Sub
		Public Value As Integer
		Public _readerRef As BarImageRenderer.ParseState
		''' <summary>
		''' Parses the current element's text and maps values 1 to 128 through
		''' DisplayScale.ScaleTable; text that fails to parse gives 0, which, like anything above
		''' 128, stores 0.
		''' </summary>
		Friend Sub ResolveIndex()
			Dim val As Integer
			Integer.TryParse(_readerRef.reader.ReadText, val)
			If val <= 0 OrElse val > 128 Then
				Value = 0
			Else
				Value = DisplayScale.ScaleTable(val)
			End If
		End Sub
	End Class
	Friend NotInheritable Class ParseState
		''' <summary>
		''' Copies the reader reference, so both states advance the same underlying file.
		''' </summary>
		Sub New(source As BarImageRenderer.ParseState)
			If source IsNot Nothing Then reader = source.reader
		End Sub
		Public reader As SkinFileReader
	End Class
	Private Delegate Sub FileHandler(path As FilePath2)
	Friend NotInheritable Class SkinFileReader
		Implements IDisposable
		Public ElementName As String
		Public Margins As Padding
		Public HasOverlayPlacements As Boolean = False
		Public LayoutIndex As Integer = 0
		''' <summary>
		''' Two slots per overlay: index 0 holds the default layout and index 1 holds the layout
		''' chosen by flag 90, selected through LayoutIndex.
		''' </summary>
		Public ReadOnly SpectrumPlacements(1) As ChannelState
		Public ReadOnly RatingPlacements(1) As ChannelState
		Public ReadOnly LovePlacements(1) As ChannelState
		Public _isCompact As Boolean = False
		Private ReadOnly _isBinary As Boolean
		Private _stream As System.IO.FileStream
		Private _xmlReader As System.Xml.XmlTextReader
		Private _binaryReader As System.IO.BinaryReader
		''' <summary>
		''' Filled by LoadColorNames and looked up by ParseColor; keys ignore case, so "Red" and
		''' "red" are one entry.
		''' </summary>
		Private ReadOnly _colorNames As New Dictionary(Of String, Color)(59, StringComparer.OrdinalIgnoreCase)
		''' <summary>
		''' In binary mode these hold the attributes of the current panel; ReadPanelId clears them
		''' and then refills them.
		''' </summary>
		Private _backColor, _backColor2, _foreColor, _foreColor2, _borderColor As Color
		Private _text As String
		Private _image As Bitmap
		''' <summary>
		''' The scale factor of the binary section being read; ReadScaledImage divides by it to
		''' resize images to the display factor.
		''' </summary>
		Private _scale As Double = 1.0

		Sub New(path As FilePath2)
			' The format is chosen only by extension, compared without regard to case; every other
			' extension is read as XML.
			_isBinary = (String.Compare(path.GetExtension, ".xmlc", StringComparison.OrdinalIgnoreCase) = 0)
			_stream = FileServices.FileServices.FileService.yqj(path, IO.FileShare.Read, IO.FileOptions.SequentialScan, False)
			If _isBinary Then
				_binaryReader = New System.IO.BinaryReader(_stream)
				' Skips the leading 32-bit header of the binary file.
				_binaryReader.ReadInt32()
			Else
				_xmlReader = New System.Xml.XmlTextReader(_stream)
				' With no resolver, the XML reader does not fetch external entities or DTDs.
				_xmlReader.XmlResolver = Nothing
			End If
			' Seeds only slot 0 of each placement table; slot 1 stays at its default until a tag 4
			' record fills it.
			SpectrumPlacements(0) = New ChannelState(ChannelMode2.Row1, -DisplayScale.ScaleTable(7), ControlId.TrackInfoPanel)
			LovePlacements(0) = New ChannelState(ChannelMode2.Row1, 0, ControlId.TrackRating)
			RatingPlacements(0) = New ChannelState(ChannelMode2.Row1, 0, ControlId.TrackPosition)
		End Sub
		''' <summary>
		''' Closes the active reader before the stream and sets each to Nothing, so a second call
		''' does nothing.
		''' </summary>
		Public Sub Dispose() Implements IDisposable.Dispose
			If _isBinary Then
				If _binaryReader IsNot Nothing Then
					_binaryReader.Close()
					_binaryReader = Nothing
				End If
			Else
				If _xmlReader IsNot Nothing Then
					_xmlReader.Close()
					_xmlReader = Nothing
				End If
			End If
			If _stream IsNot Nothing Then
				_stream.Dispose()
				_stream = Nothing
			End If
			GC.SuppressFinalize(Me)
		End Sub
		''' <summary>
		''' Advances to the next element and reports False at end of input. The binary loop handles
		''' section markers (byte 0) itself and keeps reading until it meets an element byte.
		''' </summary>
		Public Function ReadNextElement() As Boolean
			If _isBinary Then
				Do
					Select Case _binaryReader.ReadByte
						Case 1
							ElementName = "element"
							Return True
						Case 2
							ElementName = "root"
							Return True
						Case 3
							ElementName = "layout"
							Return True
						Case 0
							If _binaryReader.BaseStream.Position >= _binaryReader.BaseStream.Length Then Return False
							Dim len As Integer = _binaryReader.ReadInt32
							If len > 0 Then ReadBlock(len)
							Dim flags As Integer = _binaryReader.ReadInt32
							' Flag 90 selects the compact layout and switches later placements to
							' slot 1.
							_isCompact = (flags = 90)
							Select Case flags
								Case 90
									LayoutIndex = 1
								Case 91
									Dim options As Integer = _binaryReader.ReadInt32
									' The sign bit of the options word forces the dark theme, and
									' that also turns ShowAlbumLine on.
									BarImageRenderer._forceDarkTheme = (options And Integer.MinValue) <> 0
									SettingsHub.PlayerControlSettings.ShowAlbumLine = SettingsHub.PlayerControlSettings.ShowAlbumLine OrElse BarImageRenderer._forceDarkTheme
									' Bits 19 to 30 hold spacing in hundredths: with options
									' &H01900000 the masked value shifted right by 19 is 50, so
									' ExtraSpacing becomes 0.5.
									options = (options And &H7FFF0000) >> 19
									If options > 0 Then BarImageRenderer.ExtraSpacing = options / 100.0F
								Case 92 To 99
									len = _binaryReader.ReadInt32
									If len > 0 Then ReadBlock(len)
								Case Is > 100
									' Scaled sections come in rising order, and reading stops once
									' the current scale reaches the display's. With ScaleFactor
									' 1.5, markers 125, 150 and 200 set _scale to 1.25 and then
									' 1.5, and the 200 marker returns False.
									If _scale >= DisplayScale.ScaleFactor Then Return False
									_scale = (flags / 100.0)
									_binaryReader.ReadInt32()
								Case Else
									Return False
							End Select
						Case Else
							Return True
					End Select
				Loop
			Else
				Do While _xmlReader.Read
					If _xmlReader.NodeType = System.Xml.XmlNodeType.Element Then
						ElementName = _xmlReader.Name
						Return True
					End If
				Loop
			End If
			Return False
		End Function
		''' <summary>
		''' In XML mode the id is the ordinal hash of the "id" attribute. In binary mode it is the
		''' stored Int32, or -1 once a tag 8 frame record appears, and the attribute fields are
		''' reloaded until tag 0.
		''' </summary>
		Public Function ReadPanelId() As Integer
			If _isBinary Then
				Dim panelId As Integer = _binaryReader.ReadInt32
				Dim frameIndex As Integer = 0
				Dim rescaled As Boolean = False
				_backColor = Color.Empty
				_backColor2 = Color.Empty
				_foreColor = Color.Empty
				_foreColor2 = Color.Empty
				_borderColor = Color.Empty
				_text = Nothing
				_image = Nothing
				Do
					Dim tag As Byte = _binaryReader.ReadByte
					Select Case tag
						Case 0
							Exit Do
						Case 1
							_backColor = Color.FromArgb(_binaryReader.ReadInt32)
						Case 2
							_backColor2 = Color.FromArgb(_binaryReader.ReadInt32)
						Case 3
							_foreColor = Color.FromArgb(_binaryReader.ReadInt32)
						Case 4
							_foreColor2 = Color.FromArgb(_binaryReader.ReadInt32)
						Case 5
							_borderColor = Color.FromArgb(_binaryReader.ReadInt32)
						Case 6
							_text = _binaryReader.ReadString
						Case 7
							Dim imageLength As Integer = _binaryReader.ReadInt32
							_image = ImageLoader.ezo(ReadBlock(imageLength))
						Case 8
							panelId = -1
							Dim length As Integer
							tag = _binaryReader.ReadByte
							length = _binaryReader.ReadInt32
							Dim normalImage As Bitmap = ImageLoader.ezo(ReadBlock(length))
							length = _binaryReader.ReadInt32
							' A zero length for the hover or pressed image reuses the normal
							' image, so all three frame slots are always set.
							Dim hoverImage As Bitmap = If((length = 0), normalImage, ImageLoader.ezo(ReadBlock(length)))
							length = _binaryReader.ReadInt32
							Dim pressedImage As Bitmap = If((length = 0), normalImage, ImageLoader.ezo(ReadBlock(length)))
							Dim frames As Bitmap() = New Bitmap() {normalImage, hoverImage, pressedImage}
							' The first record for a panel whose stored scale differs from this
							' section's, and every later record in the same call, replaces frames
							' by index instead of appending, so frames from a better-matching
							' section overwrite earlier ones.
							If (BarImageRenderer.LayoutPanels(tag)._scaleFactor <> _scale) OrElse rescaled Then
								BarImageRenderer.LayoutPanels(tag)._scaleFactor = _scale
								rescaled = True
								BarImageRenderer.LayoutPanels(tag).SetFrame(frameIndex, frames)
								BarImageRenderer.LayoutPanels(tag)._scaledFrames(frameIndex) = frames
								' The second frame set of panel 6 is also installed as the first
								' frame of panel 7.
								If (tag = 6) AndAlso (frameIndex = 1) Then
									BarImageRenderer.LayoutPanels(7)._scaleFactor = _scale
									BarImageRenderer.LayoutPanels(7).SetFrame(0, frames)
									BarImageRenderer.LayoutPanels(7)._scaledFrames(0) = frames
								End If
								frameIndex += 1
							Else
								BarImageRenderer.LayoutPanels(tag).AddFrame(frames)
							End If
					End Select
				Loop
				Return panelId
			End If
			Return System.StringComparer.Ordinal.GetHashCode(_xmlReader.GetAttribute("id"))
		End Function
		''' <summary>
		''' Binary mode answers only Background and Foreground from the cached fields; any other
		''' role gives Color.Empty.
		''' </summary>
		Public Function GetColor(role As ColorRole) As Color
			If _isBinary Then
				Select Case role
					Case ColorRole.Background
						Return _backColor
					Case ColorRole.Foreground
						Return _foreColor
				End Select
				Return Color.Empty
			Else
				Dim attributeName As String = Nothing
				Select Case role
					Case ColorRole.Background
						attributeName = "bg"
					Case ColorRole.Foreground
						attributeName = "fg"
				End Select
				Return ParseColor(_xmlReader.GetAttribute(attributeName))
			End If
		End Function
		''' <summary>
		''' Both formats follow the same fallbacks: the border takes the back color when it is
		''' missing, and the gradient end takes the back color unless a second back color exists,
		''' which alone switches GradientStyle to Gradient.
		''' </summary>
		Public Function GetStyle() As ColorScheme
			If _isBinary Then
				Dim scheme As New ColorScheme
				scheme.BackColor = _backColor
				scheme.BorderColor = If(_borderColor.IsEmpty, _backColor, _borderColor)
				scheme.AccentColor = _foreColor
				scheme.HoverColor = _foreColor2
				If _backColor2.IsEmpty Then
					scheme.GradientEndColor = _backColor
				Else
					scheme.GradientEndColor = _backColor2
					scheme.GradientStyle = GradientMode.Gradient
				End If
				Return scheme
			End If
			Return ParseStyle(_xmlReader.GetAttribute("bdr"), _xmlReader.GetAttribute("fg"), _xmlReader.GetAttribute("fg2"), _xmlReader.GetAttribute("bg"), _xmlReader.GetAttribute("bg2"))
		End Function
		Private Function ParseStyle(border As String, fore As String, fore2 As String, back As String, back2 As String) As ColorScheme
			Dim scheme As New ColorScheme
			If String.IsNullOrEmpty(back) Then
				scheme.BackColor = Color.Empty
			Else
				scheme.BackColor = ParseColor(back)
			End If
			If String.IsNullOrEmpty(border) Then
				scheme.BorderColor = scheme.BackColor
			Else
				scheme.BorderColor = ParseColor(border)
			End If
			If String.IsNullOrEmpty(back2) Then
				scheme.GradientEndColor = scheme.BackColor
			Else
				scheme.GradientEndColor = ParseColor(back2)
				scheme.GradientStyle = GradientMode.Gradient
			End If
			If String.IsNullOrEmpty(fore) Then
				scheme.AccentColor = Color.Empty
			Else
				scheme.AccentColor = ParseColor(fore)
			End If
			If String.IsNullOrEmpty(fore2) Then
				scheme.HoverColor = Color.Empty
			Else
				scheme.HoverColor = ParseColor(fore2)
			End If
			Return scheme
		End Function
		''' <summary>
		''' Takes "r,g,b" or "a,r,g,b" in decimal, with alpha first as Color.FromArgb expects, or a
		''' single name defined through LoadColorNames; Nothing or an unknown name gives
		''' Color.Empty.
		''' </summary>
		Private Function ParseColor(value As String) As Color
			If (value IsNot Nothing) Then
				Dim parts As String() = value.Split(","c)
				If (parts.Length = 3) Then
					Return Color.FromArgb(CInt(parts(0)), CInt(parts(1)), CInt(parts(2)))
				End If
				If (parts.Length = 4) Then
					Return Color.FromArgb(CInt(parts(0)), CInt(parts(1)), CInt(parts(2)), CInt(parts(3)))
				End If
				Dim namedColor As Color
				If (parts.Length = 1) AndAlso _colorNames.TryGetValue(parts(0), namedColor) Then
					Return namedColor
				End If
			End If
			Return Color.Empty
		End Function
		Public Function GetDependsOn() As String
			If _isBinary Then Return Nothing
			Return _xmlReader.GetAttribute("dependsOn")
		End Function
		Public Function ReadText() As String
			' Binary text is the value cached by ReadPanelId under tag 6, not read from the stream
			' here.
			If _isBinary Then Return _text
			Return _xmlReader.ReadString
		End Function
		Public Function ReadImage() As Bitmap
			Dim img As Bitmap
			If _isBinary Then
				' An embedded image record (tag 7) takes priority; otherwise the cached text is
				' read as Base64.
				img = If((_image Is Nothing), ImageLoader.ezo(System.Convert.FromBase64String(_text)), _image)
			Else
				img = ImageLoader.ezo(System.Convert.FromBase64String(_xmlReader.ReadString))
			End If
			' Setting the resolution to the display DPI keeps the image's physical size in step
			' with the screen's scaling.
			If img IsNot Nothing Then img.SetResolution(DisplayScale.Dpi, DisplayScale.Dpi)
			Return img
		End Function
		Public Function ReadScaledImage() As Bitmap
			Dim img As Bitmap = ReadImage()
			' Resizes from the section's scale to the display's: a 30-pixel-wide image from a 1.5
			' section on a 2.0 display becomes 30 * 2.0 / 1.5 = 40 pixels.
			Return ImageLoader.ezs(img, New Size(CInt(img.Width * DisplayScale.ScaleFactor / _scale), CInt(img.Height * DisplayScale.ScaleFactor / _scale)))
		End Function
		Public Function ReadTintedImage() As Bitmap
			Dim img As Bitmap = ReadScaledImage()
			' Applies ImageLoader.ezz only when SkinColors.xtu is set.
			If Not BarImageRenderer.SkinColors.xtu.IsEmpty Then ImageLoader.ezz(img, BarImageRenderer.SkinColors.xtu)
			Return img
		End Function
		''' <summary>
		''' Reads one binary panel record: a kind byte, a signed secondary kind, then tagged records
		''' up to tag 0. The result is rebuilt through the full ButtonImages constructor with the
		''' collected rows and frames.
		''' </summary>
		Public Function ReadSkinPanel() As ButtonImages
			Dim newImages As New ButtonImages(CType(_binaryReader.ReadByte, ControlId))
			newImages.SecondaryKind = CType(_binaryReader.ReadSByte, ControlId)
			Dim images As ButtonImages = newImages
			Dim rows(3) As ChannelState
			' Rows 0 and 1 default to the player panel with zero offset; rows 2 and 3 start
			' unanchored (None).
			rows(0) = New ChannelState(ChannelMode2.Row1, 0, ControlId.PlayerPanel)
			rows(1) = New ChannelState(ChannelMode2.Row2, 0, ControlId.PlayerPanel)
			rows(2).agly = ControlId.None
			rows(3).agly = ControlId.None
			Dim frames As New List(Of Bitmap())
			Do
				Dim tag As Byte = _binaryReader.ReadByte
				Select Case tag
					Case 0
						Exit Do
					Case 1
						Dim row As ChannelMode2 = CType(_binaryReader.ReadByte, ChannelMode2)
						Dim anchor As ControlId = CType(_binaryReader.ReadByte, ControlId)
						Dim mode As ChannelMode2 = CType(_binaryReader.ReadByte, ChannelMode2)
						rows(row) = New ChannelState(mode, _binaryReader.ReadInt32, anchor)
					Case 2
						Margins.Top = _binaryReader.ReadInt32
						Margins.Bottom = _binaryReader.ReadInt32
						Margins.Left = _binaryReader.ReadInt32
						Margins.Right = _binaryReader.ReadInt32
					Case 3
						' The grid, mirror, animation and frozen header comes only with the first
						' frame set; later tag 3 records carry images alone.
						If (frames.Count = 0) Then
							images._columns = _binaryReader.ReadInt32
							images._rows = _binaryReader.ReadInt32
							Dim options As Integer = _binaryReader.ReadInt32
							' Bit 31 of the options word marks the images as mirrored and bit 30
							' as animated; the Int32 after it is read and discarded.
							images._isMirrored = (options And Integer.MinValue) <> 0
							images._isAnimated = (options And 1073741824) <> 0
							_binaryReader.ReadInt32()
							images._isFrozen = _binaryReader.ReadBoolean
						End If
						Dim len As Integer = _binaryReader.ReadInt32
						Dim bmp As Bitmap() = New Bitmap(2) {}
						bmp(0) = ImageLoader.ezo(ReadBlock(len))
						len = _binaryReader.ReadInt32
						' Unlike ReadPanelId, a missing hover or pressed image here is left
						' Nothing rather than reusing the normal image.
						If len = 0 Then
							bmp(1) = Nothing
						Else
							bmp(1) = ImageLoader.ezo(ReadBlock(len))
						End If
						len = _binaryReader.ReadInt32
						If len = 0 Then
							bmp(2) = Nothing
						Else
							bmp(2) = ImageLoader.ezo(ReadBlock(len))
						End If
						frames.Add(bmp)
					Case 4
						' An overlay placement record turns this panel into Ignore and stores the
						' placement for the spectrum, love or rating control in the slot picked by
						' LayoutIndex.
						images.Kind = ControlId.Ignore
						Dim target As ControlId = CType(_binaryReader.ReadByte, ControlId)
						Dim anchor As ControlId = CType(_binaryReader.ReadByte, ControlId)
						Dim mode As ChannelMode2 = CType(_binaryReader.ReadByte, ChannelMode2)
						Dim placement As New ChannelState(mode, _binaryReader.ReadInt32, anchor)
						If (target = ControlId.Spectrum) Then
							SpectrumPlacements(LayoutIndex) = placement
						ElseIf (target = ControlId.TrackLove) Then
							LovePlacements(LayoutIndex) = placement
						ElseIf (target = ControlId.TrackRating) Then
							RatingPlacements(LayoutIndex) = placement
						End If
						HasOverlayPlacements = True
				End Select
			Loop
			' When row 2 was given but row 3 was not, row 3 copies row 1.
			If (rows(3).agly = ControlId.None) AndAlso (rows(2).agly <> ControlId.None) Then rows(3) = rows(1)
			' At least one empty frame set always exists; a progress bar with fewer than three
			' sets gets one more empty set.
			If (frames.Count = 0) Then frames.Add(New Bitmap(2) {})
			If (images.Kind = ControlId.ProgressBar) AndAlso (frames.Count < 3) Then frames.Add(New Bitmap(2) {})
			images = New ButtonImages(images.Kind, rows, frames.ToArray, images.SecondaryKind, images._isFrozen, images._columns, images._rows, images._isMirrored, images._isAnimated)
			' Regions are rescaled only on displays scaled above 1.
			If (DisplayScale.ScaleFactor > 1) Then images.ScaleRegions()
			Return images
		End Function
		''' <summary>
		''' Clamps the request to the bytes left in the stream: with 10 bytes remaining, a request
		''' for 50 returns 10 bytes.
		''' </summary>
		Private Function ReadBlock(length As Integer) As Byte()
			Dim remaining As Long = _binaryReader.BaseStream.Length - _binaryReader.BaseStream.Position
			If length > remaining Then length = CInt(Math.Max(0L, remaining))
			Return _binaryReader.ReadBytes(length)
		End Function
		''' <summary>
		''' Reads the current element's text as lines of name=value with quotes stripped from the
		''' value; for a repeated name the first definition wins, and lines without exactly one "="
		''' are skipped.
		''' </summary>
		Public Sub LoadColorNames()
			For Each line As String In Me.ReadText.Split(New Char() {ControlChars.Lf})
				Dim parts As String() = line.Split(New Char() {"="c})
				If (parts.Length = 2) Then
					Dim key As String = parts(0).Trim
					If Not Me._colorNames.ContainsKey(key) Then Me._colorNames.Add(key, Me.ParseColor(parts(1).Replace("""", "")))
				End If
			Next
		End Sub
	End Class
End Class
Friend Structure ItemPair
	Public First As FolderPath
	Public Second As FolderPath
	Public Sub New(first As FolderPath, second As FolderPath)
		Me.First = first : Me.Second = second
	End Sub
End Structure
Friend NotInheritable Class ItemComparer3
	Inherits Comparer(Of ColumnDefinition)
	Private ReadOnly _byLabel As Boolean
	Public Sub New(byLabel As Boolean)
		_byLabel = byLabel
	End Sub
	''' <summary>
	''' Orders columns by Label or by Caption through FileServices.yem, as fixed at construction.
	''' </summary>
	Public Overrides Function Compare(x As ColumnDefinition, y As ColumnDefinition) As Integer
		If _byLabel Then Return FileServices.yem(x.Label, y.Label)
		Return FileServices.yem(x.Caption, y.Caption)
	End Function
End Class
''' <summary>
''' Holds a gain in decibels plus a peak, with a separate unset flag so that "no value" differs from
''' 0 dB.
''' </summary>
Friend NotInheritable Class Decibels
	Private _gain As Double
	Public Peak As Double
	Private _isUnset As Boolean
	Public Sub New()
		_isUnset = True : _gain = 0 : Peak = 0
	End Sub
	Public Sub New(gain As Double, peak As Double)
		' A zero gain is stored as 1E-10, so the value is not exactly zero; this constructor
		' leaves the value marked as set.
		If gain = 0 Then _gain = 0.0000000001 Else _gain = gain
		Me.Peak = peak
	End Sub
	Public Shared Function CreateDefault() As Decibels
		Return New Decibels
	End Function
	Public Function IsUnset() As Boolean
		Return _isUnset
	End Function
	Public Function GetDecibels() As Double
		Return _gain
	End Function
	Public Sub SetDecibels(value As Double)
		_isUnset = False : _gain = value
	End Sub
	''' <summary>
	''' Rounds to two decimals before converting: -6.02 dB gives 10^(-0.301), about 0.5.
	''' </summary>
	Public Function ToLinear() As Double
		Return 10 ^ (Math.Round(GetDecibels, 2) / 20)
	End Function
	''' <summary>
	''' Empty text marks the value unset and fails. Any other text marks it set even if parsing then
	''' fails, because _isUnset is assigned before the parse.
	''' </summary>
	Public Function TryParseDecibels(text As String) As Boolean
		text = text.Trim
		_isUnset = text.Length = 0
		If _isUnset Then Return False
		' The number ends at the first space, or else just before "dB" or its translated form, so
		' "-3,5 dB" and "-3,5dB" both leave "-3,5".
		Dim index As Integer = text.IndexOf(" "c)
		If index = -1 Then
			index = text.IndexOf("dB", StringComparison.OrdinalIgnoreCase)
			If (index = -1) AndAlso Localiser.IsLargeTranslation Then index = text.IndexOf(Localiser.GetText("Main.msg.dB", "dB"), StringComparison.OrdinalIgnoreCase)
			If index <> -1 Then text = text.Substring(0, index).TrimEnd()
		Else
			text = text.Substring(0, index)
		End If
		' Swaps separators toward AppEnvironment.adix before parsing with the current culture:
		' with "." as adix, "-3,5" becomes "-3.5" and parses to -3.5.
		If AppEnvironment.adix = "."c Then Return Double.TryParse(text.Replace(","c, "."c), Globalization.NumberStyles.AllowLeadingSign Or Globalization.NumberStyles.AllowDecimalPoint, Nothing, _gain)
		Return Double.TryParse(text.Replace("."c, AppEnvironment.adix), Globalization.NumberStyles.AllowLeadingSign Or Globalization.NumberStyles.AllowDecimalPoint, Nothing, _gain)
	End Function
	Public Overrides Function ToString() As String
		If _isUnset Then Return ""
		Dim str As String = _gain.ToString("#0.0")
		' Non-zero gains that would show as 0.0 get two decimals: 0.04 shows "0.04 dB" instead of
		' "0.0 dB".
		If (_gain.ToString("#0.0", Globalization.CultureInfo.InvariantCulture) = "0.0") AndAlso (_gain <> 0) Then str = _gain.ToString("#0.00")
		Return (str & " " & Localiser.GetText("Main.msg.dB", "dB"))
	End Function
End Class
Friend NotInheritable Class AutoTagMenu
	Inherits ScreenAwareMenuItem
	Private ReadOnly _identifyItem, _artworkItem, _lyricsItem, _inferItem As CommandMenuItem
	''' <summary>
	''' Builds four command items whose captions are localised with English fallbacks; each item is
	''' bound to its application command.
	''' </summary>
	Public Sub New()
		_identifyItem = New CommandMenuItem(Localiser.GetText("Main.menu.ITaUT", "Identify Track and Update Tags"), MusicBee.ApplicationCommand.ToolsAutoTagAll)
		_artworkItem = New CommandMenuItem(Localiser.GetText("Main.menu.UpMiAr", "Update Missing Artwork"), MusicBee.ApplicationCommand.ToolsAutoTagMissingPictures)
		_lyricsItem = New CommandMenuItem(Localiser.GetText("Main.menu.UpMiLy", "Update Missing Lyrics"), MusicBee.ApplicationCommand.ToolsAutoTagMissingLyrics)
		_inferItem = New CommandMenuItem(Localiser.GetText("Main.menu.IaUTfF", "Infer and Update Tags from Filename"), MusicBee.ApplicationCommand.ToolsAutoTagInfer)
		Me.Text = Localiser.GetText("Main.menu.AubyTr", "Auto-Tag by Track")
		Me.DropDownItems.AddRange(New ToolStripItem() {_identifyItem, _artworkItem, _lyricsItem, _inferItem})
	End Sub
End Class
''' <summary>
''' Pairs a name with an integer; the parameterless constructor leaves _name as Nothing and Value at
''' 0.
''' </summary>
Friend NotInheritable Class StringIntPair
	Public _name As String
	Public Value As Integer
	Sub New()
	End Sub
	Sub New(name As String, value As Integer)
		_name = name : Me.Value = value
	End Sub
End Class
