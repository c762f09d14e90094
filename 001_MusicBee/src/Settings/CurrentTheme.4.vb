' Reads a player skin from either a binary .xmlc file or an XML file, and shapes the shared
' ControlElements layout from it. SkinReader hides the two formats behind one cursor. Read moves
' to the next element and sets Name, and GetElement returns its id. In binary mode GetElement also
' caches the element's colours, string and bitmap, which GetColor, GetColorElement, ReadString and
' ReadBitmap then return, so calls must go Read, then GetElement, then the getters. Binary
' image-set records are stored straight into ControlElements. The shared routines stretch the
' panel background, resize the progress bar and build each player control's location rules from
' the selected progress bar type.
Namespace Settings
Partial Friend Class CurrentTheme

    Partial Friend Class SkinReader
        Implements IDisposable

        ''' <summary>
        ''' Set once by the constructor from the file extension; every public method branches on it
        ''' to use either the BinaryReader or the XmlTextReader, and only that one is ever created.
        ''' </summary>
        Private isBinary As Boolean
        Private stream As IO.FileStream
        Private xmlReader As Xml.XmlTextReader
        Private reader As IO.BinaryReader

        Public Name As String

        ''' <summary>
        ''' Colour variables keyed case-insensitively; ParseColor looks here when an XML colour
        ''' value is a single token rather than a comma list.
        ''' </summary>
        Private variables As New Dictionary(Of String, Color)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Colours of the current binary element. GetElement resets them to Nothing (Color.Empty)
        ''' before reading each element, so a field the element lacks stays empty instead of keeping
        ''' the previous element's value.
        ''' </summary>
        Private bg, bg2, fg, fg2, bdr As Color
        Private stringValue As String
        Private bitmapValue As Bitmap

        Public BufferingMargin As Padding
        Public ReplacementRulesConfigured As Boolean = False
        ''' <summary>
        ''' The constructor fills these with default rules, so they are set even when the skin never
        ''' changes them.
        ''' </summary>
        Public SpectrumReplacement, TrackRatingReplacement, TrackLoveReplacement As SkinElementLocationRule
        ''' <summary>
        ''' Rewritten by Read for every binary block tag, so it is True only while the most recent
        ''' tag was 90.
        ''' </summary>
        Public WaveBarLayoutActive As Boolean = False

        ''' <summary>
        ''' Stays 1 until a binary tag above 100 sets it to tag / 100. GetElement compares it with
        ''' each control element's factor to decide whether new images replace or extend that
        ''' element's image sets.
        ''' </summary>
        Private prescaledFactor As Double = 1
        Public Sub New(ByVal skinUrl As Url)
            ' The comparison ignores case, so "Skin.XMLC" is also read as binary; every other
            ' extension is treated as XML.
            Me.isBinary = String.Compare(skinUrl.FilenameExtension, ".xmlc", StringComparison.OrdinalIgnoreCase) = 0
            stream = Win32.NativeIO.File.OpenReadStream(skinUrl, IO.FileShare.Read, IO.FileOptions.SequentialScan, False)
            Try
                If Me.isBinary Then
                    reader = New IO.BinaryReader(stream)
                    ' The leading Int32 of a binary skin is read and discarded, so the first
                    ' ReadByte in Read lands on the first record marker.
                    reader.ReadInt32()
                Else
                    xmlReader = New Xml.XmlTextReader(stream)
                    ' With no resolver, the XML reader does not fetch external DTDs or entities
                    ' referenced by the skin.
                    xmlReader.XmlResolver = Nothing
                End If
            Catch
                stream.Dispose()
                stream = Nothing
                Throw
            End Try

            ' Default replacement rules, with the spectrum offset scaled for the current DPI.
            Me.SpectrumReplacement = New SkinElementLocationRule(SkinElementAnchor.Left, -Display.DpiScaledPx(7), SkinElementType.TrackInfoPanel)
            Me.TrackLoveReplacement = New SkinElementLocationRule(SkinElementAnchor.Left, 0, SkinElementType.TrackRating)
            Me.TrackRatingReplacement = New SkinElementLocationRule(SkinElementAnchor.Left, 0, SkinElementType.TrackPosition)
        End Sub

        ''' <summary>
        ''' Closes whichever reader the format created, then the stream. Every field is set to
        ''' Nothing, so a second Dispose call finds nothing left to close.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If isBinary Then
                If reader IsNot Nothing Then
                    reader.Close()
                    reader = Nothing
                End If
            Else
                If xmlReader IsNot Nothing Then
                    xmlReader.Close()
                    xmlReader = Nothing
                End If
            End If
            If stream IsNot Nothing Then
                stream.Dispose()
                stream = Nothing
            End If
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' Moves to the next element and returns True with Name set. It returns False, the Boolean
        ''' default left by Exit Function, at the end of the data or on a block tag that stops
        ''' reading. In binary mode a block record is consumed entirely inside the loop, and only
        ''' element records return to the caller.
        ''' </summary>
        Public Function Read() As Boolean
            If Me.isBinary Then
                Do
                    Select Case reader.ReadByte
                        Case 0
                            ' A block marker found at the very end of the stream ends reading.
                            If reader.BaseStream.Position >= reader.BaseStream.Length Then
                                Exit Function
                            End If
                            Dim size, tag As Integer
                            size = reader.ReadInt32
                            ' An optional payload of the given length comes before the tag and is
                            ' skipped through ReadBlock, which checks the length first.
                            If size > 0 Then
                                ReadBlock(size)
                            End If
                            tag = reader.ReadInt32
                            ' This runs before the Select, so any tag other than 90 clears the
                            ' flag.
                            Me.WaveBarLayoutActive = (tag = 90)
                            Select Case tag
                                Case 90
                                Case 91
                                    Dim value As Integer
                                    value = reader.ReadInt32
                                    ' The top bit of the value sets MultiLineTrackText. The masked
                                    ' bits shifted right by 19 give the size in hundredths. For
                                    ' example, 471859200 (&H1C200000) keeps all its bits under the
                                    ' mask and shifts to 900, so TrackPositionFontSize becomes
                                    ' 9.0. A zero result leaves the size unchanged.
                                    MultiLineTrackText = (value And &H80000000) <> 0
                                    value = (value And &H7FFF0000) >> 19
                                    If value > 0 Then
                                        TrackPositionFontSize = value / 100.0F
                                    End If
                                ' Tags 92 to 99 carry one more length-prefixed payload, which is
                                ' skipped.
                                Case 92 To 99
                                    size = reader.ReadInt32
                                    If size > 0 Then
                                        ReadBlock(size)
                                    End If
                                ' Tag 150, for example, gives a factor of 1.5. On a display whose
                                ' DpiScale is below 1.5, reading stops and Read returns False.
                                ' Otherwise one Int32 is skipped and the loop goes on.
                                Case Is > 100
                                    Me.prescaledFactor = tag / 100
                                    If Display.DpiScale < Me.prescaledFactor Then
                                        Exit Function
                                    End If
                                    reader.ReadInt32()
                                ' Tag 100 and tags below 90 fall here and end reading.
                                Case Else
                                    Exit Function
                            End Select
                        Case 1
                            Name = "element"
                            Return True
                        Case 2
                            Name = "root"
                            Return True
                        Case 3
                            Name = "layout"
                            Return True
                        ' Any other marker byte still reports an element, but Name keeps whatever
                        ' the previous call set.
                        Case Else
                            Return True
                    End Select
                Loop
            Else
                ' Skips text, comments and end tags until a start element, and returns False once
                ' the document runs out.
                Do While Me.xmlReader.Read
                    If Me.xmlReader.NodeType = Xml.XmlNodeType.Element Then
                        Name = Me.xmlReader.Name
                        Return True
                    End If
                Loop
            End If
        End Function

        ''' <summary>
        ''' Returns the id of the element Read just reached. In binary mode it consumes that
        ''' element's typed fields up to a 0 byte, so it must be called exactly once per element
        ''' before the getters. The getters only return what this pass cached.
        ''' </summary>
        Public Function GetElement() As Integer
            If Me.isBinary Then
                Dim element = reader.ReadInt32
                Me.bg = Nothing
                Me.bg2 = Nothing
                Me.fg = Nothing
                Me.fg2 = Nothing
                Me.bdr = Nothing
                Me.stringValue = Nothing
                Me.bitmapValue = Nothing

                While True
                    Dim dataType As Byte
                    dataType = reader.ReadByte
                    Select Case dataType
                        Case 0
                            Exit While
                        Case 1
                            Me.bg = Color.FromArgb(reader.ReadInt32)
                        Case 2
                            Me.bg2 = Color.FromArgb(reader.ReadInt32)
                        Case 3
                            Me.fg = Color.FromArgb(reader.ReadInt32)
                        Case 4
                            Me.fg2 = Color.FromArgb(reader.ReadInt32)
                        Case 5
                            Me.bdr = Color.FromArgb(reader.ReadInt32)
                        Case 6
                            ' A length-prefixed string as written by BinaryWriter; ReadString and
                            ' ReadBitmap return it later.
                            Me.stringValue = reader.ReadString
                        Case 7
                            Dim size As Integer
                            size = reader.ReadInt32
                            ' The resolution is fixed at 96 dpi so the image's pixel size, not DPI
                            ' metadata stored in the file, governs how it is drawn.
                            Me.bitmapValue = ImagingHelper.GetBitmap(ReadBlock(size))
                            Me.bitmapValue.SetResolution(96, 96)
                        Case 8
                            ' Image-set records return -1 to the caller, because their bitmaps go
                            ' directly into ControlElements here and not into the cached fields.
                            element = -1
                            Dim number As Integer
                            Dim size As Integer

                            number = reader.ReadByte
                            ' The index is a single byte, so it can reach 255; values past the
                            ' ControlElements table are rejected as invalid data.
                            If number >= ControlElements.Length Then
                                Throw New IO.InvalidDataException()
                            End If

                            size = reader.ReadInt32
                            Dim normal As Bitmap
                            normal = ImagingHelper.GetBitmap(ReadBlock(size))

                            size = reader.ReadInt32
                            Dim hover As Bitmap
                            ' A zero length means the skin gives no separate hover image, so the
                            ' normal bitmap is reused; the pressed image follows the same rule
                            ' below.
                            If size = 0 Then
                                hover = normal
                            Else
                                hover = ImagingHelper.GetBitmap(ReadBlock(size))
                            End If

                            size = reader.ReadInt32

                            Dim pressed As Bitmap
                            If size = 0 Then
                                pressed = normal
                            Else
                                pressed = ImagingHelper.GetBitmap(ReadBlock(size))
                            End If

                            ' The first image set read under a new prescaled factor replaces all
                            ' of the element's sets and records the factor. Later sets under the
                            ' same factor are appended with AddImages.
                            If ControlElements(number).PreScaledFactor <> prescaledFactor Then
                                ControlElements(number).PreScaledFactor = Me.prescaledFactor
                                ControlElements(number).SetImages({New Bitmap() {normal, hover, pressed}})
                            Else
                                ControlElements(number).AddImages({normal, hover, pressed})
                            End If
                    End Select
                End While

                Return element
            Else
                ' XML ids are turned into integers by the .NET Framework's ordinal hash of the id
                ' attribute, which the element constants were made with.
                Return StringHelper.GetFrameworkStringHashCode(Me.xmlReader.GetAttribute("id"))
            End If
        End Function

        ''' <summary>
        ''' Rejects negative lengths and lengths past the remaining bytes before allocating. For
        ''' example, a 1000-byte stream at position 990 accepts up to 10 bytes, and a size of 20
        ''' throws InvalidDataException.
        ''' </summary>
        Private Function ReadBlock(ByVal size As Integer) As Byte()
            If size < 0 OrElse size > reader.BaseStream.Length - reader.BaseStream.Position Then
                Throw New IO.InvalidDataException()
            End If
            Return reader.ReadBytes(size)
        End Function

        ''' <summary>
        ''' Binary mode serves only the five names bg, bg2, fg, fg2 and bdr from the cache filled by
        ''' GetElement; any other name gives Nothing. XML mode parses the named attribute of the
        ''' current element.
        ''' </summary>
        Public Function GetColor(ByVal name As String) As Color
            If isBinary Then
                If name = "bg" Then
                    Return bg
                ElseIf name = "bg2" Then
                    Return bg2
                ElseIf name = "fg" Then
                    Return fg
                ElseIf name = "fg2" Then
                    Return fg2
                ElseIf name = "bdr" Then
                    Return bdr
                Else
                    Return Nothing
                End If
            Else
                Return ParseColor(Me.xmlReader.GetAttribute(name))
            End If
        End Function

        Public Function GetColorElement() As ColorElement
            If isBinary Then
                Dim ce As New ColorElement
                ce.BackColor = bg
                ' An empty border falls back to the background colour. An empty second background
                ' gives a flat fill using bg, and a present one turns on a vertical blend;
                ' ParseColorElement applies the same rules to XML attributes.
                If bdr.IsEmpty Then
                    ce.BorderColor = bg
                Else
                    ce.BorderColor = bdr
                End If
                If bg2.IsEmpty Then
                    ce.BackColor2 = bg
                Else
                    ce.BackColor2 = bg2
                    ce.BackColorBlendStyle = ColorBlendStyle.Vertical
                End If
                ce.ForeColor = fg
                ce.ForeColor2 = fg2
                Return ce
            Else
                Return ParseColorElement(xmlReader.GetAttribute("bdr"), xmlReader.GetAttribute("fg"), xmlReader.GetAttribute("fg2"), xmlReader.GetAttribute("bg"), xmlReader.GetAttribute("bg2"))
            End If
        End Function

        ''' <summary>
        ''' Missing or empty attribute strings leave the back and fore colours as Nothing; border
        ''' and second background fall back to the first background as in the binary path.
        ''' </summary>
        Private Function ParseColorElement(border As String, foreground As String, foreground2 As String, background As String, background2 As String) As ColorElement
            Dim ce As New ColorElement
            If String.IsNullOrEmpty(background) Then
                ce.BackColor = Nothing
            Else
                ce.BackColor = ParseColor(background)
            End If
            If String.IsNullOrEmpty(border) Then
                ce.BorderColor = ce.BackColor
            Else
                ce.BorderColor = ParseColor(border)
            End If
            If String.IsNullOrEmpty(background2) Then
                ce.BackColor2 = ce.BackColor
            Else
                ce.BackColor2 = ParseColor(background2)
                ce.BackColorBlendStyle = ColorBlendStyle.Vertical
            End If
            If String.IsNullOrEmpty(foreground) Then
                ce.ForeColor = Nothing
            Else
                ce.ForeColor = ParseColor(foreground)
            End If
            If String.IsNullOrEmpty(foreground2) Then
                ce.ForeColor2 = Nothing
            Else
                ce.ForeColor2 = ParseColor(foreground2)
            End If
            Return ce
        End Function

        ''' <summary>
        ''' "255,0,0" has three parts and gives opaque red. "128,255,0,0" has four, and the first
        ''' part is alpha. A single token is a variable name; any other part count gives Nothing.
        ''' CInt raises an exception on a part that is not numeric.
        ''' </summary>
        Private Function ParseColor(ByVal value As String) As Color
            Dim components = value.Split(","c)
            If components.Length = 3 Then
                Return Color.FromArgb(CInt(components(0)), CInt(components(1)), CInt(components(2)))
            ElseIf components.Length = 4 Then
                Return Color.FromArgb(CInt(components(0)), CInt(components(1)), CInt(components(2)), CInt(components(3)))
            ElseIf components.Length = 1 Then
                Dim variableColor As Color
                ' The lookup ignores case because of the dictionary's comparer; an unknown name
                ' gives Nothing.
                If variables.TryGetValue(components(0), variableColor) Then
                    Return variableColor

                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Binary skins carry no dependsOn value, so callers always get Nothing there.
        ''' </summary>
        Public Function GetDependsOn() As String
            If Me.isBinary Then
                Return Nothing
            Else
                Return Me.xmlReader.GetAttribute("dependsOn")
            End If
        End Function

        ''' <summary>
        ''' In XML mode this reads the current element's text and moves the reader forward. In
        ''' binary mode it returns the string field GetElement cached.
        ''' </summary>
        Public Function ReadString() As String
            If Me.isBinary Then
                Return stringValue
            Else
                Return Me.xmlReader.ReadString
            End If
        End Function

        ''' <summary>
        ''' In binary mode a bitmap field from GetElement takes priority, and without one the cached
        ''' string is decoded as Base64. XML decodes the element text as Base64.
        ''' </summary>
        Public Function ReadBitmap() As Bitmap
            Dim bmp As Bitmap
            If Me.isBinary Then
                If bitmapValue IsNot Nothing Then
                    bmp = bitmapValue
                Else
                    bmp = ImagingHelper.GetBitmap(Convert.FromBase64String(stringValue))
                End If
            Else
                bmp = ImagingHelper.GetBitmap(Convert.FromBase64String(Me.xmlReader.ReadString))
            End If
            If bmp IsNot Nothing Then
                ' As in GetElement, the resolution is fixed at 96 dpi so drawing sizes follow
                ' pixel dimensions.
                bmp.SetResolution(96, 96)
            End If
            Return bmp
        End Function
    End Class

    ''' <summary>
    ''' Resizes the Panel element's default image to its source height plus heightAdj, then resets
    ''' the TrackInfoPanel default images to their sources. A negative StretchY1 means the source is
    ''' tiled; otherwise the top and bottom bands are kept and only the middle is stretched.
    ''' </summary>
    Private Shared Sub StretchCustomBackground(ByVal heightAdj As Integer)
        Dim element As SkinElement

        ' player background
        element = ControlElements(SkinElementType.Panel)
        Dim playerOriginalBmp = element.SourceImages(0)(0),
            playerOriginalHeight = playerOriginalBmp.Height
        ' The work is skipped when the current image already has the target height, so repeated
        ' calls with the same adjustment do nothing.
        If element.Images(0)(0).Height <> playerOriginalHeight + heightAdj Then
            If heightAdj = 0 Then
                ' An adjustment of zero simply restores the source bitmap.
                element.Images(SkinElementState.Default) = element.SourceImages(0)(0)
            Else
                Dim playerBmp As New Bitmap(playerOriginalBmp.Width, playerOriginalHeight + heightAdj, Imaging.PixelFormat.Format32bppPArgb)
                Dim stretchY1 = element.StretchY1,
                    stretchY2 = element.StretchY2
                Using gfx As Graphics = Graphics.FromImage(playerBmp)
                    If stretchY1 < 0 Then
                        Dim y As Integer
                        y = 0
                        Do
                            ' Copies of the source are stacked from the top until the new height
                            ' is covered; the last copy is clipped at the bitmap's edge.
                            gfx.DrawImage(playerOriginalBmp, New Point(0, y))
                            y += playerOriginalHeight
                        Loop While y < playerBmp.Height
                    Else
                        ' The top and bottom bands are copied pixel by pixel across the whole
                        ' width.
                        For i = 0 To playerOriginalBmp.Width - 1
                            ' copy top
                            For j = 0 To stretchY1 - 1
                                playerBmp.SetPixel(i, j, playerOriginalBmp.GetPixel(i, j))
                            Next
                            ' copy bottom
                            For j = playerOriginalBmp.Height - 1 - stretchY2 To playerOriginalBmp.Height - 1
                                ' Bottom rows move down by heightAdj so they stay flush with the
                                ' new bottom edge.
                                playerBmp.SetPixel(i, j + heightAdj, playerOriginalBmp.GetPixel(i, j))
                            Next
                        Next
                        gfx.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
                        ' Nearest-neighbour scaling repeats rows without blending colours.
                        ' Example: a source 100 high with StretchY1 20, StretchY2 10 and heightAdj
                        ' 30 gives a bitmap 130 high. Source rows 20 to 89 (70 rows) are drawn
                        ' into destination rows 20 to 119 (100 rows).
                        gfx.DrawImage(playerOriginalBmp,
                                      New Rectangle(0, stretchY1, playerOriginalBmp.Width, playerBmp.Height - stretchY1 - stretchY2),
                                      New Rectangle(0, stretchY1, playerOriginalBmp.Width, playerOriginalBmp.Height - stretchY1 - stretchY2),
                                      GraphicsUnit.Pixel)
                    End If
                End Using
                element.Images(SkinElementState.Default) = playerBmp
            End If
        End If

        ' Each image set gets its source image back. When there are more sets than source sets,
        ' the extra ones use source set 0.
        element = ControlElements(SkinElementType.TrackInfoPanel)
        For i = 0 To element.ImageSetCount - 1
            element.Images(i, SkinElementState.Default) = element.SourceImages(If(i >= element.SourceImages.Length, 0, i))(0)
        Next
    End Sub

    ''' <summary>
    ''' The EnlargeProgressBar value last applied, so StretchProgressBar shifts layout offsets only
    ''' when the setting changes.
    ''' </summary>
    Private Shared lastEnlargeProgressBar As Boolean

    ''' <summary>
    ''' Brings the progress bar images to the DPI-scaled source height, or 3 scaled pixels taller
    ''' when enlargement applies, and moves the bar's vertical rules to match.
    ''' </summary>
    Private Shared Sub StretchProgressBar()
        Dim element = ControlElements(SkinElementType.ProgressBar)
        Dim barHeight = Display.GetDpiScaledHeight(element.SourceImages(0)(0).Height)
        ' Enlargement applies only with no fixed panel height (-1) and when the playing-track text
        ' does not overlap the bar.
        If PlayerFixedPanelHeight = -1 AndAlso Not IsPlayingTrackTextOverlapProgressBar AndAlso PanelConfiguration.MainPlayer.EnlargeProgressBar Then
            barHeight += Display.DpiScaledPx(3)
        End If
        ' An early exit here also skips the update of lastEnlargeProgressBar at the end.
        If element.Images(0)(0).Height = barHeight Then Exit Sub

        Dim originalBmp(element.SourceImages.Length - 1)() As Bitmap
        ' Array.Clone copies only the array, so the local arrays can have slot 0 replaced without
        ' touching SourceImages; the bitmaps themselves are shared.
        For i = element.SourceImages.Length - 1 To 0 Step -1
            originalBmp(i) = CType(element.SourceImages(i).Clone, Bitmap())
        Next

        If PanelConfiguration.MainPlayer.EnlargeProgressBar AndAlso PlayerFixedPanelHeight = -1 AndAlso Not IsPlayingTrackTextOverlapProgressBar Then
            For i = element.SourceImages.Length - 1 To 0 Step -1
                Dim bmp = originalBmp(i)(0)
                If bmp IsNot Nothing Then
                    ' Grows each source image by 3 pixels in both width and height, a fixed amount
                    ' not scaled for DPI.
                    element.Images(i, SkinElementState.Default) = ImagingHelper.GetScaledImage(bmp, New Size(bmp.Width + 3, bmp.Height + 3))
                End If
                ' The enlarged image is put back into the local copy so the next loop scales it
                ' instead of the original.
                originalBmp(i)(0) = element.Images(i, SkinElementState.Default)
            Next
        End If

        For i = 0 To element.SourceImages.Length - 1
            Dim bmp = originalBmp(i)(0)
            If bmp IsNot Nothing Then
                ' Every set goes through GetScaledImage with no target size, whether or not it was
                ' enlarged above.
                element.Images(i, SkinElementState.Default) = ImagingHelper.GetScaledImage(bmp, Nothing)
            End If
        Next

        ' Runs only when the setting has changed since the last call, so the 3-pixel shift is
        ' applied once and undone once instead of piling up.
        If PanelConfiguration.MainPlayer.EnlargeProgressBar <> lastEnlargeProgressBar AndAlso PlayerFixedPanelHeight = -1 Then
            If PanelConfiguration.MainPlayer.EnlargeProgressBar Then
                ' A negative top offset is pushed further, and failing that a positive bottom
                ' offset is raised. Slot 1 holds the top rule and slot 3 the bottom rule.
                If element.LayoutRules(1).Offset < 0 Then
                    element.LayoutRules(1).Offset -= Display.DpiScaledPx(3)
                ElseIf element.LayoutRules(3).Offset > 0 Then
                    element.LayoutRules(3).Offset += Display.DpiScaledPx(3)
                End If
            Else
                If element.LayoutRules(1).Offset < 0 Then
                    element.LayoutRules(1).Offset += Display.DpiScaledPx(3)
                ElseIf element.LayoutRules(3).Offset > 0 Then
                    element.LayoutRules(3).Offset -= Display.DpiScaledPx(3)
                End If
            End If
        End If

        lastEnlargeProgressBar = PanelConfiguration.MainPlayer.EnlargeProgressBar
    End Sub

    ''' <summary>
    ''' Builds the four location rules for one player control from the active progress bar type, DPI
    ''' and player settings. It then creates that element in ControlElements or replaces its rules,
    ''' and returns it. Many rules anchor to other controls, so the chains below decide which
    ''' element positions follow which.
    ''' </summary>
    Private Shared Function SetPlayerElementLayout(ByVal elementIndex As Integer, ByVal panelHeightAdjustment As Integer, ByVal trackDetailFontHeight As Integer) As SkinElement
        Dim yOffset As Integer
        ' The compact player uses its own bar type; the main player uses its effective type.
        Dim barType = If(CompactPlayerLayout, PanelConfiguration.CompactPlayer.ProgressBarType, PanelConfiguration.MainPlayer.EffectiveProgressBarType)
        ' Slim-middle and wave bars are the layouts where the bar sits inside the track text
        ' panel; many cases below branch on this.
        Dim progressOnTextPanel = barType = ProgressBarType.SlimMiddle OrElse barType = ProgressBarType.WaveBar
        ' Slots 0 and 2 take horizontal anchors and slots 1 and 3 vertical ones. Slots 2 and 3
        ' start as RelativeTo None, so a case that leaves them unset yields an unused rule.
        Dim rules(3) As SkinElementLocationRule
        rules(2).RelativeTo = SkinElementType.None
        rules(3).RelativeTo = SkinElementType.None
        Dim dependentOn = SkinElementType.Panel

        ' Vertical offset shared by the centred buttons. With SlimAbove, enlargement adds
        ' DpiScaledPx(8) - DpiScaledPx(5); where DpiScaledPx(n) returns n, that is 7 + 3 = 10. Bar
        ' types not listed keep 0.
        Select Case barType
            Case ProgressBarType.SlimAbove
                yOffset = Display.DpiScaledPx(7)
                If PanelConfiguration.MainPlayer.EnlargeProgressBar Then
                    yOffset += Display.DpiScaledPx(8) - Display.DpiScaledPx(5)
                End If
            Case ProgressBarType.SlimMiddle
                yOffset = Display.DpiScaledPx(5)
            Case ProgressBarType.SlimBelow
                yOffset = Display.DpiScaledPx(3)
            Case ProgressBarType.WaveBar
                yOffset = Display.DpiScaledPx(4)
        End Select

        ' Leaves room for the album cover: the panel height plus adjustment, minus 10 scaled
        ' pixels for SlimMiddle and plus 10 otherwise. A height of 80 with no adjustment gives 70
        ' or 90 where DpiScaledPx(10) is 10.
        Dim tframeOffset As Integer
        If Not PanelConfiguration.MainPlayer.ShowAlbumCover Then
            tframeOffset = 0
        Else
            tframeOffset = PlayerPanelHeight + panelHeightAdjustment
            If barType = ProgressBarType.SlimMiddle Then
                tframeOffset -= Display.DpiScaledPx(10)
            Else
                tframeOffset += Display.DpiScaledPx(10)
            End If
        End If

        ' It is 15 scaled pixels only when the bar is on the text panel and the visualiser is
        ' hidden, otherwise 0. It widens the gaps measured from the equaliser button.
        Dim trackPosOffset = If(Not progressOnTextPanel OrElse If(CompactPlayerLayout, PanelConfiguration.CompactPlayer.Layout.ShowVisualiser, PanelConfiguration.MainPlayer.ShowVisualiser), 0, Display.DpiScaledPx(15))

        Select Case elementIndex
            Case SkinElementType.PrevTrackButton
                If progressOnTextPanel Then
                    rules(0) = New SkinElementLocationRule(SkinElementAnchor.Left, Display.DpiScaledPx(25), SkinElementType.Panel)
                Else
                    ' The left margin is 8 scaled pixels when the player is docked in the top pane
                    ' and 12 otherwise.
                    rules(0) = New SkinElementLocationRule(SkinElementAnchor.Left, Display.DpiScaledPx(If(LayoutConfiguration.MainPlayerDock = WindowDock.TopPane, 8, 12)), SkinElementType.Panel)
                End If
                rules(1) = New SkinElementLocationRule(SkinElementAnchor.VerticalCenter, yOffset, SkinElementType.Panel)

            Case SkinElementType.PlayPauseButton
                rules(0) = New SkinElementLocationRule(SkinElementAnchor.Right, 1, SkinElementType.PrevTrackButton)
                rules(1) = New SkinElementLocationRule(SkinElementAnchor.VerticalCenter, yOffset, SkinElementType.Panel)

            Case SkinElementType.NextTrackButton
                ' The gap is DpiScaledPx(4) minus 1 at exactly 125% scale and minus 2 at any other
                ' scale.
                rules(0) = New SkinElementLocationRule(SkinElementAnchor.Right, Display.DpiScaledPx(4) - If(Display.DpiScale = 1.25, 1, 2), SkinElementType.PlayPauseButton)
                rules(1) = New SkinElementLocationRule(SkinElementAnchor.VerticalCenter, yOffset, SkinElementType.Panel)

            Case SkinElementType.StopTrackButton
                If progressOnTextPanel Then
                    ' With the bar on the text panel, the stop button goes 100 pixels to the left
                    ' of the panel's left edge instead of next to the next-track button.
                    rules(0) = New SkinElementLocationRule(SkinElementAnchor.Left, -100, SkinElementType.Panel)
                Else
                    rules(0) = New SkinElementLocationRule(SkinElementAnchor.Right, Display.DpiScaledPx(5), SkinElementType.NextTrackButton)
                End If
                rules(1) = New SkinElementLocationRule(SkinElementAnchor.VerticalCenter, yOffset, SkinElementType.Panel)

            Case SkinElementType.Speaker
                If progressOnTextPanel Then
                    rules(0) = New SkinElementLocationRule(SkinElementAnchor.Right, Display.DpiScaledPx(40), SkinElementType.NextTrackButton)
                Else
                    rules(0) = New SkinElementLocationRule(SkinElementAnchor.Left, -Display.DpiScaledPx(105), SkinElementType.EqualiserButton)
                End If
                rules(1) = New SkinElementLocationRule(SkinElementAnchor.VerticalCenter, yOffset, SkinElementType.Panel)

            Case SkinElementType.VolumeSlidebar
                rules(0) = New SkinElementLocationRule(SkinElementAnchor.Right, Display.DpiScaledPx(4), SkinElementType.Speaker)
                rules(1) = New SkinElementLocationRule(SkinElementAnchor.VerticalCenter, yOffset, SkinElementType.Panel)
                ' The volume button is given the same two rules as the slidebar, and is created on
                ' first use.
                Dim buttonRules(1) As SkinElementLocationRule
                buttonRules(0) = rules(0)
                buttonRules(1) = rules(1)
                If ControlElements(SkinElementType.VolumeButton) Is Nothing Then
                    ControlElements(SkinElementType.VolumeButton) = New SkinElement(SkinElementType.VolumeButton, buttonRules, {New Bitmap(2) {}}, dependentOn, False, 0, 0, False, False)
                Else
                    ControlElements(SkinElementType.VolumeButton).SetLayoutRules(buttonRules)
                End If

            Case SkinElementType.TrackInfoPanel
                If progressOnTextPanel Then
                    ' Here the panel spans from 55 scaled pixels right of the volume slidebar to
                    ' 65 scaled pixels (plus trackPosOffset) left of the equaliser button, with
                    ' its top inset by one pixel.
                    rules(0) = New SkinElementLocationRule(SkinElementAnchor.Right, Display.DpiScaledPx(55), SkinElementType.VolumeSlidebar)
                    rules(2) = New SkinElementLocationRule(SkinElementAnchor.Left, -Display.DpiScaledPx(65) - trackPosOffset, SkinElementType.EqualiserButton)
                    rules(1) = New SkinElementLocationRule(SkinElementAnchor.Top, 1, SkinElementType.Panel)
                    rules(3) = New SkinElementLocationRule(SkinElementAnchor.Bottom, 0, SkinElementType.Panel)
                Else
                    rules(0) = New SkinElementLocationRule(SkinElementAnchor.Right, Display.DpiScaledPx(50), SkinElementType.StopTrackButton)
                    If barType = ProgressBarType.SlimAbove Then
                        rules(1) = New SkinElementLocationRule(SkinElementAnchor.Top, 0, SkinElementType.Panel)
                        rules(3) = New SkinElementLocationRule(SkinElementAnchor.Bottom, 0, SkinElementType.Panel)
                    Else
                        rules(1) = New SkinElementLocationRule(SkinElementAnchor.Top, 0, SkinElementType.Panel)
                        rules(3) = New SkinElementLocationRule(SkinElementAnchor.Bottom, 0, SkinElementType.Panel)
                    End If
                End If

            Case SkinElementType.TrackPosition
                rules(0) = New SkinElementLocationRule(SkinElementAnchor.Right, -Display.DpiScaledPx(38), SkinElementType.Panel)
                rules(2) = New SkinElementLocationRule(SkinElementAnchor.Right, -Display.DpiScaledPx(5), SkinElementType.Panel)
                ' Horizontally it always sits between 38 and 5 scaled pixels in from the panel's
                ' right edge; vertically it follows the bar type.
                Select Case barType
                    Case ProgressBarType.SlimAbove
                        rules(1) = New SkinElementLocationRule(SkinElementAnchor.Bottom, Display.DpiScaledPx(5), SkinElementType.ProgressBar)
                        rules(3) = New SkinElementLocationRule(SkinElementAnchor.Bottom, -Display.DpiScaledPx(3), SkinElementType.Panel)
                    Case ProgressBarType.SlimMiddle, ProgressBarType.WaveBar
                        rules(1) = New SkinElementLocationRule(SkinElementAnchor.Top, Display.DpiScaledPx(7), SkinElementType.Panel)
                        rules(3) = New SkinElementLocationRule(SkinElementAnchor.Bottom, -Display.DpiScaledPx(3), SkinElementType.Panel)
                    Case Else
                        rules(1) = New SkinElementLocationRule(SkinElementAnchor.Top, Display.DpiScaledPx(7), SkinElementType.Panel)
                        rules(3) = New SkinElementLocationRule(SkinElementAnchor.Top, -Display.DpiScaledPx(3), SkinElementType.ProgressBar)
                End Select

            Case SkinElementType.TrackText
                If barType = ProgressBarType.SlimMiddle Then
                    dependentOn = SkinElementType.TrackInfoPanel
                    ' Sits 28 scaled pixels above the panel bottom, or 31 when enlarged, where
                    ' DpiScaledPx(n) returns n. A font taller than 17 scaled pixels lifts it
                    ' further: at height 20 the offset grows by 20 - 17 + 1 - 1 = 3, giving -31.
                    rules(1) = New SkinElementLocationRule(SkinElementAnchor.Bottom, -(If(Not PanelConfiguration.MainPlayer.EnlargeProgressBar, Display.DpiScaledPx(28), Display.DpiScaledPx(28) + Display.DpiScaledPx(8) - Display.DpiScaledPx(5))), SkinElementType.Panel)
                    If trackDetailFontHeight > Display.DpiScaledPx(17) Then
                        rules(1).Offset -= (trackDetailFontHeight - Display.DpiScaledPx(17) + Display.DpiScaledPx(1) - 1)
                    End If
                    ' Copying slot 1 into slot 3 gives the same vertical anchor for both edges.
                    rules(3) = rules(1)
                    ' The left edge clears the rating by 90 scaled pixels when ratings are shown
                    ' and by 20 otherwise.
                    rules(0) = New SkinElementLocationRule(SkinElementAnchor.Left, If(If(CompactPlayerLayout, PanelConfiguration.CompactPlayer.PlayerShowTrackRating, PanelConfiguration.MainPlayer.ShowRating), Display.DpiScaledPx(90), Display.DpiScaledPx(20)), SkinElementType.TrackRating)
                    rules(2) = New SkinElementLocationRule(SkinElementAnchor.Left, -Display.DpiScaledPx(20), SkinElementType.TrackPosition)
                Else
                    rules(1) = New SkinElementLocationRule(SkinElementAnchor.VerticalCenter, yOffset, SkinElementType.Panel)
                    rules(3) = rules(1)
                    rules(0) = New SkinElementLocationRule(SkinElementAnchor.Left, tframeOffset + Display.DpiScaledPx(7), SkinElementType.TrackInfoPanel)
                    rules(2) = New SkinElementLocationRule(SkinElementAnchor.Left, -Display.DpiScaledPx(If(barType = ProgressBarType.WaveBar, 10, 20)), SkinElementType.TrackPosition)
                End If

            Case SkinElementType.TrackLove
                If barType = ProgressBarType.SlimMiddle Then
                    dependentOn = SkinElementType.TrackInfoPanel
                    ' SlimMiddle puts the love control just past the album-cover offset,
                    ' vertically centred on the track text; the rating then hangs off the love
                    ' control.
                    rules(0) = New SkinElementLocationRule(SkinElementAnchor.Left, tframeOffset + Display.DpiScaledPx(20) + Display.GetFontScaledWidth(3), SkinElementType.TrackInfoPanel)
                    rules(1) = New SkinElementLocationRule(SkinElementAnchor.VerticalCenter, 0, SkinElementType.TrackText)
                Else
                    rules(0) = New SkinElementLocationRule(SkinElementAnchor.Left, -Display.DpiScaledPx(21), SkinElementType.TrackRating)
                    rules(1) = New SkinElementLocationRule(SkinElementAnchor.VerticalCenter, yOffset, SkinElementType.Panel)
                End If

            Case SkinElementType.TrackRating
                rules(1) = New SkinElementLocationRule(SkinElementAnchor.VerticalCenter, yOffset, SkinElementType.Panel)
                ' The vertical rule set above holds for wave and other bars; SlimMiddle replaces
                ' it with centring on the track text.
                If barType = ProgressBarType.SlimMiddle Then
                    dependentOn = SkinElementType.TrackInfoPanel
                    rules(0) = New SkinElementLocationRule(SkinElementAnchor.Left, Display.DpiScaledPx(22), SkinElementType.TrackLove)
                    rules(1) = New SkinElementLocationRule(SkinElementAnchor.VerticalCenter, 0, SkinElementType.TrackText)
                ElseIf barType = ProgressBarType.WaveBar Then
                    rules(0) = New SkinElementLocationRule(SkinElementAnchor.Left, -Display.DpiScaledPx(100), SkinElementType.EqualiserButton)
                Else
                    rules(0) = New SkinElementLocationRule(SkinElementAnchor.Right, -Display.DpiScaledPx(50), SkinElementType.Speaker)
                End If

            Case SkinElementType.VolumeText
                If barType = ProgressBarType.SlimMiddle Then
                    ' With SlimMiddle it hangs off the equaliser button, shifted further left by
                    ' trackPosOffset; otherwise it sits 40 scaled pixels left of the love control.
                    rules(0) = New SkinElementLocationRule(SkinElementAnchor.Right, -Display.DpiScaledPx(99) - trackPosOffset, SkinElementType.EqualiserButton)
                Else
                    rules(0) = New SkinElementLocationRule(SkinElementAnchor.Right, -Display.DpiScaledPx(40), SkinElementType.TrackLove)
                End If
                rules(1) = New SkinElementLocationRule(SkinElementAnchor.VerticalCenter, 0, SkinElementType.TrackText)

            Case SkinElementType.ProgressBar
                rules(0) = New SkinElementLocationRule(SkinElementAnchor.Left, 0, SkinElementType.Panel)
                rules(2) = New SkinElementLocationRule(SkinElementAnchor.Right, 0, SkinElementType.Panel)
                ' Bar thickness control: 8 scaled pixels when enlarged, else 5. With SlimMiddle it
                ' loses one more, so where DpiScaledPx(n) returns n and there is no enlargement, y
                ' is 4, slot 1 gets 1 - 4 - 4 = -7 and slot 3 gets -4 from the panel bottom.
                Dim yCoordinate = Display.DpiScaledPx(If(PanelConfiguration.MainPlayer.EnlargeProgressBar, 8, 5))
                If barType = ProgressBarType.SlimMiddle Then
                    dependentOn = SkinElementType.TrackInfoPanel
                    yCoordinate -= Display.DpiScaledPx(1)
                    rules(0) = New SkinElementLocationRule(SkinElementAnchor.Left, tframeOffset + Display.DpiScaledPx(20) + Display.GetFontScaledWidth(3), SkinElementType.TrackInfoPanel)
                    rules(2) = New SkinElementLocationRule(SkinElementAnchor.Left, -Display.DpiScaledPx(88) - trackPosOffset, SkinElementType.EqualiserButton)
                    rules(1) = New SkinElementLocationRule(SkinElementAnchor.Bottom, 1 - Display.DpiScaledPx(4) - yCoordinate, SkinElementType.Panel)
                    rules(3) = New SkinElementLocationRule(SkinElementAnchor.Bottom, -Display.DpiScaledPx(4), SkinElementType.Panel)
                ElseIf barType = ProgressBarType.SlimAbove Then
                    rules(1) = New SkinElementLocationRule(SkinElementAnchor.Top, 0, SkinElementType.Panel)
                    rules(3) = New SkinElementLocationRule(SkinElementAnchor.Top, yCoordinate - 1, SkinElementType.Panel)
                Else
                    rules(1) = New SkinElementLocationRule(SkinElementAnchor.Bottom, 1 - yCoordinate, SkinElementType.Panel)
                    rules(3) = New SkinElementLocationRule(SkinElementAnchor.Bottom, 0, SkinElementType.Panel)
                End If
                ' Each call that lays out the progress bar also sets a one-pixel BufferingMargin
                ' on every side.
                BufferingMargin = New Padding(1, 1, 1, 1)

            Case SkinElementType.EqualiserButton
                If progressOnTextPanel Then
                    ' The offset is scaled by DpiScale directly and rounded by CInt: at 1.5 it is
                    ' -270, plus trackPosOffset.
                    rules(0) = New SkinElementLocationRule(SkinElementAnchor.Left, -CInt(180.0F * Display.DpiScale) + trackPosOffset, SkinElementType.Spectrum)
                Else
                    rules(0) = New SkinElementLocationRule(SkinElementAnchor.Left, -CInt((If(LayoutConfiguration.MainPlayerDock = WindowDock.TopPane, 138, 142) * Display.DpiScale)), SkinElementType.Spectrum)
                End If
                rules(1) = New SkinElementLocationRule(SkinElementAnchor.VerticalCenter, yOffset, SkinElementType.Panel)

            Case SkinElementType.ScrobbleButton
                ' Scrobble, repeat and shuffle chain rightwards, each 15 scaled pixels from the
                ' one before.
                rules(0) = New SkinElementLocationRule(SkinElementAnchor.Right, Display.DpiScaledPx(15), SkinElementType.EqualiserButton)
                rules(1) = New SkinElementLocationRule(SkinElementAnchor.VerticalCenter, yOffset, SkinElementType.Panel)

            Case SkinElementType.RepeatButton
                rules(0) = New SkinElementLocationRule(SkinElementAnchor.Right, Display.DpiScaledPx(15), SkinElementType.ScrobbleButton)
                rules(1) = New SkinElementLocationRule(SkinElementAnchor.VerticalCenter, yOffset, SkinElementType.Panel)

            Case SkinElementType.ShuffleButton
                rules(0) = New SkinElementLocationRule(SkinElementAnchor.Right, Display.DpiScaledPx(15), SkinElementType.RepeatButton)
                rules(1) = New SkinElementLocationRule(SkinElementAnchor.VerticalCenter, yOffset, SkinElementType.Panel)
        End Select

        ' A new element gets one empty three-bitmap image set. Its Boolean argument is True for
        ' indexes up to StopTrackButton or from EqualiserButton on, so it depends on the
        ' SkinElementType numbering. An existing element keeps its images and only its rules
        ' change.
        If ControlElements(elementIndex) Is Nothing Then
            ControlElements(elementIndex) = New SkinElement(CType(elementIndex, SkinElementType),
                                                            rules,
                                                            {New Bitmap(2) {}},
                                                            dependentOn,
                                                            elementIndex <= SkinElementType.StopTrackButton OrElse elementIndex >= SkinElementType.EqualiserButton,
                                                            0, 0, False, False)
        Else
            ControlElements(elementIndex).SetLayoutRules(rules)
        End If
        Return ControlElements(elementIndex)
    End Function


End Class
End Namespace
