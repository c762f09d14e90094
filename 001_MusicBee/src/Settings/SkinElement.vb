' Describes one skin element: where its four edges sit and which bitmaps it draws in each state.
' LayoutRules holds one rule per edge, and the Left, Top, Right and Bottom properties read and
' write each rule's AbsoluteLocation. imageList holds image sets picked by ImageIndex, and each
' set is indexed by SkinElementState. SourceImages keeps separate arrays that point at the
' original bitmaps, so ScaleImages can rebuild scaled copies from the originals without losing
' them. ScaleLayout and ScaleImages both apply Display.DpiScale, and DisposeImages releases the
' bitmaps in both lists.
Imports System.Drawing.Imaging

Namespace Settings
Partial Friend Class CurrentTheme

	Friend Delegate Sub ReadSkinDelegate(skinUrl As Url)

End Class

''' <summary>
''' One edge rule: an anchor, an offset, the element it is relative to, and the resolved
''' AbsoluteLocation that the edge properties of SkinElement read and write.
''' </summary>
Friend Structure SkinElementLocationRule
	Public Anchor As SkinElementAnchor
	Public Offset As Integer
	Public RelativeTo As SkinElementType
	Public AbsoluteLocation As Integer

	Public Sub New(anchor As SkinElementAnchor, offset As Integer, relativeTo As SkinElementType)
		Me.Anchor = anchor
		Me.Offset = offset
		Me.RelativeTo = relativeTo
	End Sub

	''' <summary>
	''' The two centre anchors map to Left and Top, and every other anchor maps to itself.
	''' </summary>
	Public ReadOnly Property RelativeToAnchor As SkinElementAnchor
		Get
			Select Case Me.Anchor
				Case SkinElementAnchor.HorizontalCenter : Return SkinElementAnchor.Left
				Case SkinElementAnchor.VerticalCenter : Return SkinElementAnchor.Top
				Case Else : Return Me.Anchor
			End Select
		End Get
	End Property

End Structure

Friend Class SkinElement

	Public Id As SkinElementType

	Public Parent As SkinElementType

	''' <summary>
	''' Index 0 is Left, 1 is Top, 2 is Right and 3 is Bottom, as the edge properties below read
	''' them.
	''' </summary>
	Public LayoutRules As SkinElementLocationRule()

	Public StretchY1 As Integer

	Public StretchY2 As Integer

	Public FixedHeight As Boolean

	Public FontSize As Single

	Public Repeat As Boolean

	Public DrawButtonIcon As Boolean

	''' <summary>
	''' Parallel to imageList, with its own arrays that hold the unscaled bitmaps.
	''' </summary>
	Public SourceImages As Bitmap()()

	Public ImageIndex As Integer

	''' <summary>
	''' The outer index is the image set and the inner index is a SkinElementState value.
	''' </summary>
	Private imageList As Bitmap()()

	Public Sub New(elementId As SkinElementType)

		Me.Id = elementId
	End Sub

	Public Sub New(elementId As SkinElementType, rules As SkinElementLocationRule(), images As Bitmap()(), parentId As SkinElementType, drawButtonIcon As Boolean, _
	  Optional stretchY1 As Integer = 0, Optional stretchY2 As Integer = 0, Optional repeat As Boolean = False, Optional fixedHeight As Boolean = False)

		Me.Id = elementId
		Me.Parent = parentId
		' A two-rule array gets padded to four. The new Right and Bottom rules keep default field
		' values, with RelativeTo set to None and AbsoluteLocation set to 0.
		If rules.Length = 2 Then
			Array.Resize(rules, 4)
			rules(2).RelativeTo = SkinElementType.None
			rules(3).RelativeTo = SkinElementType.None
		End If
		Me.LayoutRules = rules
		Me.ImageIndex = 0
		Me.imageList = images
		If Me.imageList IsNot Nothing Then
			For x = 0 To Me.imageList.Length - 1
				' A missing state-1 or state-2 bitmap falls back to the same object as state 0.
				' Each set therefore needs at least three slots, and ScaleImages later detects
				' these shared objects by reference.
				If Me.imageList(x)(1) Is Nothing Then Me.imageList(x)(1) = Me.imageList(x)(0)
				If Me.imageList(x)(2) Is Nothing Then Me.imageList(x)(2) = Me.imageList(x)(0)
			Next
		End If
		AssignSourceImages()

		Me.DrawButtonIcon = drawButtonIcon
		Me.StretchY1 = stretchY1
		Me.StretchY2 = stretchY2
		Me.Repeat = repeat
		Me.FixedHeight = fixedHeight
	End Sub

	Private Sub AssignSourceImages()
		If imageList Is Nothing Then
			SourceImages = Nothing
			Return
		End If
		' The arrays are new, but they hold the same bitmap objects, and a Nothing set stays
		' Nothing here.
		ReDim SourceImages(imageList.Length - 1)

		For i = 0 To imageList.Length - 1
			Dim bitmaps As Bitmap() = imageList(i)
			If bitmaps Is Nothing Then Continue For
			ReDim SourceImages(i)(bitmaps.Length - 1)

			For j = 0 To bitmaps.Length - 1
				SourceImages(i)(j) = bitmaps(j)
			Next
		Next
	End Sub

	''' <summary>
	''' Returns a signed extent: positive for Left and Top, negative for Right and Bottom, and 0 for
	''' the centre anchors. For example, a 20x10 default image gives 20, -20, 10 and -10.
	''' TrackRating takes its size from StarRating.FixedSize instead, with 4 taken off the width.
	''' </summary>
	Public ReadOnly Property DefaultSize(anchor As SkinElementAnchor) As Integer
		Get
			Select Case Me.Id
				Case SkinElementType.TrackRating
					Select Case anchor
						Case SkinElementAnchor.Left : Return StarRating.FixedSize.Width - 4
						Case SkinElementAnchor.Right : Return -(StarRating.FixedSize.Width - 4)
						Case SkinElementAnchor.Top : Return StarRating.FixedSize.Height
						Case SkinElementAnchor.Bottom : Return -StarRating.FixedSize.Height
						Case Else : Return 0
					End Select
			End Select

			Dim image As Bitmap = Me.Images(SkinElementState.Default)
			If image IsNot Nothing Then
				Select Case anchor
					Case SkinElementAnchor.Left : Return image.Width
					Case SkinElementAnchor.Right : Return -image.Width
					Case SkinElementAnchor.Top : Return image.Height
					Case SkinElementAnchor.Bottom : Return -image.Height
				End Select
			End If

			Return 0
		End Get
	End Property

	Public ReadOnly Property DefaultSize As Size
		Get
			Return New Size(Me.DefaultSize(SkinElementAnchor.Left), Me.DefaultSize(SkinElementAnchor.Top))
		End Get
	End Property

	Public ReadOnly Property Location As Point
		Get
			Return New Point(Me.Left, Me.Top)
		End Get
	End Property

	Public ReadOnly Property Size As Size
		Get
			' The edges are inclusive, so Left 10 and Right 29 give a width of 20.
			Return New Size(Me.Right - Me.Left + 1, Me.Bottom - Me.Top + 1)
		End Get
	End Property

	Public ReadOnly Property Bounds As Rectangle
		Get
			Return New Rectangle(Me.Left, Me.Top, Me.Right - Me.Left + 1, Me.Bottom - Me.Top + 1)
		End Get
	End Property

	Public Property Left As Integer
		Get
			Return Me.LayoutRules(0).AbsoluteLocation
		End Get
		Set(value As Integer)
			Me.LayoutRules(0).AbsoluteLocation = value
		End Set
	End Property

	Public Property Right As Integer
		Get
			Return Me.LayoutRules(2).AbsoluteLocation
		End Get
		Set(value As Integer)
			Me.LayoutRules(2).AbsoluteLocation = value
		End Set
	End Property

	Public Property Top As Integer
		Get
			Return Me.LayoutRules(1).AbsoluteLocation
		End Get
		Set(value As Integer)
			Me.LayoutRules(1).AbsoluteLocation = value
		End Set
	End Property

	Public Property Bottom As Integer
		Get
			Return Me.LayoutRules(3).AbsoluteLocation
		End Get
		Set(value As Integer)
			Me.LayoutRules(3).AbsoluteLocation = value
		End Set
	End Property

	Public ReadOnly Property Width As Integer
		Get
			Return Me.Right - Me.Left + 1
		End Get
	End Property

	Public ReadOnly Property Height As Integer
		Get
			Return Me.Bottom - Me.Top + 1
		End Get
	End Property

	Public ReadOnly Property ImageSetCount As Integer
		Get
			Return Me.imageList.Length
		End Get
	End Property

	''' <summary>
	''' Works on the set selected by ImageIndex.
	''' </summary>
	Public Property Images(state As SkinElementState) As Bitmap
		Get
			Return Me.imageList(ImageIndex)(state)
		End Get
		Set(value As Bitmap)
			Me.imageList(ImageIndex)(state) = value
		End Set
	End Property

	Public Property Images(index As Integer, state As SkinElementState) As Bitmap
		Get
			Return Me.imageList(index)(state)
		End Get
		Set(value As Bitmap)
			Me.imageList(index)(state) = value
		End Set
	End Property

	Public ReadOnly Property Images(index As Integer) As Bitmap()
		Get
			Return Me.imageList(index)
		End Get
	End Property

	Public Sub SetLayoutRules(rules As SkinElementLocationRule())
		If rules.Length = 2 Then
			Array.Resize(rules, 4)
			rules(2).RelativeTo = SkinElementType.None
			rules(3).RelativeTo = SkinElementType.None
		End If
		Me.LayoutRules = rules
	End Sub

	''' <summary>
	''' Disposes every bitmap in imageList and then every bitmap in SourceImages, and leaves both
	''' lists as Nothing.
	''' </summary>
	Public Sub DisposeImages()
		If Me.imageList Is Nothing Then Return

		For x = Me.imageList.Length - 1 To 0 Step -1
			For y = Me.imageList(x).Length - 1 To 0 Step -1
				If Me.imageList(x)(y) Is Nothing Then Continue For
				Me.imageList(x)(y).Dispose()
				Me.imageList(x)(y) = Nothing
			Next
		Next
		If Me.SourceImages IsNot Nothing Then
			For Each bitmaps As Bitmap() In Me.SourceImages
				If bitmaps Is Nothing Then Continue For
				For Each b As Bitmap In bitmaps
					If b IsNot Nothing Then b.Dispose()
				Next
			Next
			Me.SourceImages = Nothing
		End If
		Me.imageList = Nothing
	End Sub

	''' <summary>
	''' Clears each existing bitmap to transparent and keeps the bitmaps themselves.
	''' </summary>
	Public Sub ResetImages()
		For x = Me.imageList.Length - 1 To 0 Step -1
			For y = Me.imageList(x).Length - 1 To 0 Step -1
				If Me.imageList(x)(y) Is Nothing Then Continue For
				Using g = Graphics.FromImage(Me.imageList(x)(y))
					g.Clear(Color.Transparent)
				End Using
			Next
		Next
	End Sub

	Public Sub SetImages(value As Bitmap()())
		Me.imageList = value
		AssignSourceImages()
	End Sub

	Public Sub AddImages(value As Bitmap())
		If Me.imageList Is Nothing Then
			Me.imageList = New Bitmap()() {value}
			AssignSourceImages()
		Else
			' Grows both lists by one slot. SourceImages gets a shallow copy of the new array, so
			' later replacements in imageList don't overwrite the originals.
			ReDim Preserve Me.imageList(Me.imageList.Length)
			Me.imageList(Me.imageList.Length - 1) = value
			ReDim Preserve Me.SourceImages(Me.imageList.Length - 1)
			Me.SourceImages(Me.imageList.Length - 1) = If(value Is Nothing, Nothing, DirectCast(value.Clone(), Bitmap()))
		End If
	End Sub

	''' <summary>
	''' Also keeps the source copy in step for this one set.
	''' </summary>
	Public Sub SetImages(index As Integer, value As Bitmap())
		Me.imageList(index) = value
		Me.SourceImages(index) = If(value Is Nothing, Nothing, DirectCast(value.Clone(), Bitmap()))
	End Sub

	''' <summary>
	''' Builds one premultiplied-ARGB bitmap per state, three per set, all of the given size.
	''' </summary>
	Public Sub CreateImages(imageSetCount As Integer, size As Size)
		ReDim Me.imageList(imageSetCount - 1)

		For x = 0 To imageSetCount - 1
			Me.imageList(x) = New Bitmap() { _
			  New Bitmap(size.Width, size.Height, PixelFormat.Format32bppPArgb), _
			  New Bitmap(size.Width, size.Height, PixelFormat.Format32bppPArgb), _
			  New Bitmap(size.Width, size.Height, PixelFormat.Format32bppPArgb)}
		Next

		AssignSourceImages()
	End Sub

	''' <summary>
	''' Multiplies every offset and location by the DPI scale, with CInt rounding. For example,
	''' offset 10 at scale 1.5 becomes 15. A second call scales the values again.
	''' </summary>
	Public Sub ScaleLayout()
		For i = 0 To Me.LayoutRules.Length - 1
			Me.LayoutRules(i).Offset = CInt(Me.LayoutRules(i).Offset * Display.DpiScale)
			Me.LayoutRules(i).AbsoluteLocation = CInt(Me.LayoutRules(i).AbsoluteLocation * Display.DpiScale)
		Next
	End Sub

	''' <summary>
	''' Rebuilds each set from its source bitmaps at the current DPI scale.
	''' </summary>
	Public Sub ScaleImages()
		For isetIdx = Me.imageList.Length - 1 To 0 Step -1
			Dim iset As Bitmap() = Me.imageList(isetIdx)
			If iset.Length = 0 Then Continue For

			' At scale 1 the pixels are kept, and only the resolution is set to 96 DPI.
			If Display.DpiScale = 1 Then
				For imgIdx = 0 To iset.Length - 1
					If iset(imgIdx) Is Nothing Then Continue For
					iset(imgIdx).SetResolution(96, 96)
				Next
			Else
				Dim originalIset As Bitmap() = Me.SourceImages(isetIdx)
				Dim duplicates As Boolean() = New Boolean(originalIset.Length - 1) {}

				' Marks the states whose original is the same object as state 0, such as the
				' constructor's fallbacks. Those states then reuse the scaled state-0 bitmap
				' instead of being scaled again.
				For s = originalIset.Length - 1 To 1 Step -1
					duplicates(s) = (originalIset(s) Is originalIset(0))
				Next

				For imgIdx = 0 To iset.Length - 1
					If iset(imgIdx) Is Nothing OrElse originalIset(imgIdx) Is Nothing Then Continue For

					If imgIdx > 0 AndAlso duplicates(imgIdx) Then
						iset(imgIdx) = iset(0)
						Continue For
					End If

					Dim original As Bitmap = originalIset(imgIdx)
					Dim previous As Bitmap = iset(imgIdx)
					' The target size is the original size times DpiScale divided by
					' PreScaledFactor. For example, a 20-pixel-wide original at scale 1.5 with
					' factor 1 becomes 30 pixels wide.
					iset(imgIdx) = ImagingHelper.GetScaledImage(original, New Size(CInt(original.Width * Display.DpiScale / Me.PreScaledFactor), _
					  CInt(original.Height * Display.DpiScale / Me.PreScaledFactor)))
					' The replaced bitmap is disposed only when it isn't one of the originals, so
					' the sources survive for later rescaling.
					If Array.IndexOf(originalIset, previous) < 0 Then previous.Dispose()
				Next
			End If
		Next
	End Sub

	''' <summary>
	''' The divisor ScaleImages applies to the DPI scale, 1 by default.
	''' </summary>
	Public PreScaledFactor As Double = 1

End Class
End Namespace
