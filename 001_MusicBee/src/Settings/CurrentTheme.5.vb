' Decodes skin data from the binary reader, mostly by reading an element as a run of tagged
' records up to a zero tag and building a SkinElement from its location rules and image state
' sets, with the result scaled for the display's DPI. ReadVariables fills the variables map with
' colors parsed from name=value text. The closure classes carry a shared SkinReader, a parsed size
' and option flags between reading steps, and each copy constructor starts from another instance's
' values or from defaults when given Nothing.
Imports System.IO

Namespace Settings
Partial Class CurrentTheme

	Partial Friend Class SkinReader
		Implements IDisposable

		''' <summary>
		''' Resizes by DpiScale / prescaledFactor, so a 100 px wide bitmap with DpiScale 1.5 and
		''' prescaledFactor 2 becomes CInt(75) px wide.
		''' </summary>
		Public Function ReadScaledBitmap() As Bitmap
			Dim b As Bitmap = ReadBitmap()
			Return ImagingHelper.GetScaledDisposableImage(b, New Size(CInt(b.Width * Display.DpiScale / prescaledFactor), CInt(b.Height * Display.DpiScale / prescaledFactor)))
		End Function

		''' <summary>
		''' Reads the element type byte and a signed parent byte, then handles records until tag 0;
		''' an unrecognised tag consumes only its own byte.
		''' </summary>
		Public Function ReadElement() As SkinElement
			Dim resultElement As New SkinElement(CType(reader.ReadByte(), SkinElementType))
			resultElement.Parent = CType(reader.ReadSByte(), SkinElementType)
			' Rules are indexed by anchor value: slots 0 and 1 default to offset 0 from Panel, and
			' slots 2 and 3 start unset (RelativeTo None).
			Dim newRules As SkinElementLocationRule() = {New SkinElementLocationRule(SkinElementAnchor.Left, 0, SkinElementType.Panel), _
			 New SkinElementLocationRule(SkinElementAnchor.Top, 0, SkinElementType.Panel), _
			 New SkinElementLocationRule With {.RelativeTo = SkinElementType.None}, _
			 New SkinElementLocationRule With {.RelativeTo = SkinElementType.None}}
			Dim stateImagesList As New List(Of Bitmap())

			Do
				Select Case reader.ReadByte()
					Case 0
						Exit Do
					Case 1
						Dim resultAnchor As SkinElementAnchor = CType(reader.ReadByte(), SkinElementAnchor)
						Dim relativeTo As SkinElementType = CType(reader.ReadByte(), SkinElementType)
						Dim baseAnchor As SkinElementAnchor = CType(reader.ReadByte(), SkinElementAnchor)
						Dim offset As Integer = reader.ReadInt32()
						Dim ruleIndex As Integer = CInt(resultAnchor)
						' All bytes of the record are already consumed, so an out-of-range anchor
						' drops the rule without misaligning the stream.
						If ruleIndex >= 0 AndAlso ruleIndex < newRules.Length Then
							newRules(ruleIndex) = New SkinElementLocationRule(baseAnchor, offset, relativeTo)
						End If
					Case 2
						' These margins go to reader-level state rather than the element, so the
						' last tag 2 record read wins.
						BufferingMargin.Top = reader.ReadInt32()
						BufferingMargin.Bottom = reader.ReadInt32()
						BufferingMargin.Left = reader.ReadInt32()
						BufferingMargin.Right = reader.ReadInt32()
					Case 3
						' Element-wide settings come only with the first image record; later tag 3
						' records carry just the three image sizes and data.
						If stateImagesList.Count = 0 Then
							resultElement.StretchY1 = reader.ReadInt32()
							resultElement.StretchY2 = reader.ReadInt32()
							Dim flags As Integer = reader.ReadInt32()
							' The top bit of flags sets Repeat and bit 30 sets FixedHeight; the
							' following Int32 is read and discarded.
							resultElement.Repeat = (flags And Integer.MinValue) <> 0
							resultElement.FixedHeight = (flags And &H40000000) <> 0
							reader.ReadInt32()
							resultElement.DrawButtonIcon = reader.ReadBoolean()
						End If
						Dim imageStates As Bitmap() = New Bitmap(2) {}
						Dim imgDataSize As Integer = reader.ReadInt32()
						imageStates(0) = ImagingHelper.GetBitmap(ReadImageBytes(imgDataSize))
						' Normalises resolution metadata so every state image carries 96 DPI
						' whatever the encoded data held.
						imageStates(0).SetResolution(96, 96)

						' A size of 0 for the second or third state means that state has no image.
						imgDataSize = reader.ReadInt32()
						If imgDataSize = 0 Then
							imageStates(1) = Nothing
						Else
							imageStates(1) = ImagingHelper.GetBitmap(ReadImageBytes(imgDataSize))
							imageStates(1).SetResolution(96, 96)
						End If

						imgDataSize = reader.ReadInt32()
						If imgDataSize = 0 Then
							imageStates(2) = Nothing
						Else
							imageStates(2) = ImagingHelper.GetBitmap(ReadImageBytes(imgDataSize))
							imageStates(2).SetResolution(96, 96)
						End If
						stateImagesList.Add(imageStates)
					Case 4
						' A tag 4 record hides this element and stores its rule as the spectrum,
						' love or rating replacement; other configured types still set
						' ReplacementRulesConfigured.
						resultElement.Id = SkinElementType.Ignore
						Dim configuredElement As SkinElementType = CType(reader.ReadByte(), SkinElementType)
						Dim relativeTo As SkinElementType = CType(reader.ReadByte(), SkinElementType)
						Dim anchor As SkinElementAnchor = CType(reader.ReadByte(), SkinElementAnchor)
						Dim newRule As New SkinElementLocationRule(anchor, reader.ReadInt32(), relativeTo)
						Select Case configuredElement
							Case SkinElementType.Spectrum
								SpectrumReplacement = newRule
							Case SkinElementType.TrackLove
								TrackLoveReplacement = newRule
							Case SkinElementType.TrackRating
								TrackRatingReplacement = newRule
						End Select
						ReplacementRulesConfigured = True
				End Select
			Loop

			' When slot 2 was given but slot 3 was not, slot 3 takes a copy of slot 1.
			If newRules(3).RelativeTo = SkinElementType.None AndAlso newRules(2).RelativeTo <> SkinElementType.None Then
				newRules(3) = newRules(1)
			End If

			' Guarantees at least one state set, all Nothing when no images were read; a progress
			' bar with one or two sets gains one more empty set.
			If stateImagesList.Count = 0 Then
				stateImagesList.Add(New Bitmap(2) {})
			End If
			If resultElement.Id = SkinElementType.ProgressBar AndAlso stateImagesList.Count < 3 Then
				stateImagesList.Add(New Bitmap(2) {})
			End If
			resultElement = New SkinElement(resultElement.Id, newRules, stateImagesList.ToArray(), resultElement.Parent, resultElement.DrawButtonIcon, resultElement.StretchY1, resultElement.StretchY2, resultElement.Repeat, resultElement.FixedHeight)
			' Layout is scaled only above 100% DPI.
			If Display.DpiScale > 1.0! Then
				resultElement.ScaleLayout()
			End If
			Return resultElement
		End Function

		Private Function ReadImageBytes(size As Integer) As Byte()
			Dim stream As Stream = reader.BaseStream
			' Rejects a negative size, or on a seekable stream one larger than the bytes left,
			' before ReadBytes allocates.
			If size < 0 OrElse (stream.CanSeek AndAlso size > stream.Length - stream.Position) Then
				Throw New InvalidDataException()
			End If
			Return reader.ReadBytes(size)
		End Function

		Public Sub ReadVariables()
			' Each line must split into exactly two parts on "="; lines without "=" or with more
			' than one are skipped, and the first definition of a name is kept.
			Dim variableLines As String() = ReadString().Split((New Char() {ControlChars.Lf}))
			For i As Integer = 0 To variableLines.Length - 1
				Dim pair As String() = variableLines(i).Split((New Char() {"="c}))
				If pair.Length = 2 Then
					Dim variableName As String = pair(0).Trim()
					If Not variables.ContainsKey(variableName) Then
						' Quotes are stripped from the value, but it is not trimmed.
						variables.Add(variableName, ParseColor(pair(1).Replace("""", "")))
					End If
				End If
			Next
		End Sub
	End Class

	Partial Friend NotInheritable Class ReaderClosure
		Public SkinReaderInstance As SkinReader

		Public Sub New(other As ReaderClosure)
			If other IsNot Nothing Then
				SkinReaderInstance = other.SkinReaderInstance
			End If
		End Sub
	End Class

	Friend NotInheritable Class SizeClosure
		Public SizeValue As Integer
		Public ReaderScope As ReaderClosure

		''' <summary>
		''' Only SizeValue is copied; ReaderScope must be assigned before ReadScaledSize runs.
		''' </summary>
		Public Sub New(other As SizeClosure)
			If other IsNot Nothing Then
				SizeValue = other.SizeValue
			End If
		End Sub

		Friend Sub ReadScaledSize()
			' A failed parse leaves SizeValue 0, so it joins the out-of-range case: only 1 to 128
			' is scaled, and "200" or text becomes 0.
			Integer.TryParse(ReaderScope.SkinReaderInstance.ReadString(), SizeValue)
			If SizeValue <= 0 OrElse SizeValue > 128 Then
				SizeValue = 0
			Else
				SizeValue = Display.DpiScaledPx(SizeValue)
			End If
		End Sub
	End Class

	Partial Friend NotInheritable Class OptionsClosure
		Public InLineMenuItemRead As Boolean
		Public StarRatingRead As Boolean
		Public NowPlayingTabsBarRead As Boolean
		Public ProgressButtonRead As Boolean
		Public ThemeColor As Color
		Public SliderButtonRead As Boolean
		Public MusicExplorerNodeRead As Boolean
		Public PlaylistNodeRead As Boolean
		Public DeviceReadyRead As Boolean
		Public LoadingDependency As Boolean
		''' <summary>
		''' Loads a file the skin depends on into this same closure.
		''' </summary>
		Public LoadDependency As ReadSkinDelegate
		Public ReplacementsCopied As Boolean

		''' <summary>
		''' Copies each flag, the theme color and the LoadDependency delegate, so a copy keeps the
		''' same loader.
		''' </summary>
		Public Sub New(other As OptionsClosure)
			If other IsNot Nothing Then
				InLineMenuItemRead = other.InLineMenuItemRead
				StarRatingRead = other.StarRatingRead
				NowPlayingTabsBarRead = other.NowPlayingTabsBarRead
				ProgressButtonRead = other.ProgressButtonRead
				ThemeColor = other.ThemeColor
				SliderButtonRead = other.SliderButtonRead
				MusicExplorerNodeRead = other.MusicExplorerNodeRead
				PlaylistNodeRead = other.PlaylistNodeRead
				DeviceReadyRead = other.DeviceReadyRead
				LoadingDependency = other.LoadingDependency
				LoadDependency = other.LoadDependency
				ReplacementsCopied = other.ReplacementsCopied
			End If
		End Sub
	End Class
End Class
End Namespace
