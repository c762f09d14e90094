Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

''' <summary>
''' The image utilities of the player, on System.Drawing: pictures read from and written to files
''' and byte buffers, scaled and re-encoded, and icons recoloured to the theme's colours.
''' The members that need the display scale, a SynchronisedBitmap or a Picture are in
''' ImagingHelper.2.vb.
''' </summary>
Friend NotInheritable Partial Class ImagingHelper

    Private Shared ReadOnly pictureExtensions As String() = {".jpg", ".jpeg", ".png", ".bmp", ".gif", ".tif", ".tiff"}

#Region "Files and buffers"

    ''' <summary>
    ''' True when the path names a picture file by its extension.
    ''' </summary>
    Public Shared Function IsPictureUrl(path As String) As Boolean
        If String.IsNullOrEmpty(path) Then Return False
        Return Array.IndexOf(pictureExtensions, IO.Path.GetExtension(path).ToLowerInvariant()) <> -1
    End Function

    ''' <summary>
    ''' The bytes of a file.
    ''' </summary>
    Public Shared Function GetData(path As String) As BufferedData
        Return New BufferedData(IO.File.ReadAllBytes(path))
    End Function

    ''' <summary>
    ''' An image encoded in the format it was read in, or as PNG when it has none of its own.
    ''' </summary>
    Public Shared Function GetData(image As Image) As BufferedData
        Dim format As ImageFormat = image.RawFormat
        If Not (format.Equals(ImageFormat.Jpeg) OrElse format.Equals(ImageFormat.Png) OrElse format.Equals(ImageFormat.Gif) OrElse format.Equals(ImageFormat.Bmp)) Then format = ImageFormat.Png
        Return Encode(image, format)
    End Function

    ''' <summary>
    ''' Writes data to a file, creating its folder; no data gives an empty file (the artwork cache
    ''' keeps one for a track without a picture).
    ''' </summary>
    Public Shared Sub Save(data As BufferedData, path As String)
        Win32.NativeIO.Directory.Create(New Url(path).FolderPath, True)
        Using stream As New IO.FileStream(path, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None)
            If Not data.IsNothing Then stream.Write(data.Value, 0, data.Length)
        End Using
    End Sub

    ''' <summary>
    ''' A bitmap of a picture file, independent of the file, which stays unlocked.
    ''' </summary>
    Public Shared Function CreateBitmapFromFile(path As String) As Bitmap
        Return GetBitmap(IO.File.ReadAllBytes(path))
    End Function

    Public Shared Function TryCreateBitmapFromFile(path As String, ByRef image As Bitmap) As Boolean
        Try
            image = CreateBitmapFromFile(path)
            Return True
        Catch
            image = Nothing
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The encoding of picture data, by its first bytes: Unknown for no data, Invalid for data
    ''' that is no known picture format.
    ''' </summary>
    Public Shared Function GetImageEncoding(data As BufferedData) As ImageEncoding
        If data.IsNothing Then Return ImageEncoding.Unknown
        Dim b As Byte() = data.Value
        If data.Length >= 4 AndAlso b(0) = &H89 AndAlso b(1) = &H50 AndAlso b(2) = &H4E AndAlso b(3) = &H47 Then Return ImageEncoding.Png
        If data.Length >= 3 AndAlso b(0) = &HFF AndAlso b(1) = &HD8 AndAlso b(2) = &HFF Then Return ImageEncoding.Jpeg
        If data.Length >= 2 AndAlso b(0) = &H42 AndAlso b(1) = &H4D Then Return ImageEncoding.Bmp
        If data.Length >= 4 AndAlso b(0) = &H47 AndAlso b(1) = &H49 AndAlso b(2) = &H46 AndAlso b(3) = &H38 Then Return ImageEncoding.Gif
        Return ImageEncoding.Invalid
    End Function

    ''' <summary>
    ''' The pixel size of picture data, or Size.Empty when it is no picture. Without
    ''' validateImageData only the header is read.
    ''' </summary>
    Public Shared Function GetImageSize(data As BufferedData, validateImageData As Boolean) As Size
        If data.IsNothing Then Return Size.Empty
        Try
            Using stream As New IO.MemoryStream(data.Value, 0, data.Length, False)
                Using img As Image = Image.FromStream(stream, False, validateImageData)
                    Return img.Size
                End Using
            End Using
        Catch
            Return Size.Empty
        End Try
    End Function

    ''' <summary>
    ''' Picture data re-encoded in format, scaled down to fit within maxSize unless maxSize is
    ''' empty; no data gives no data.
    ''' </summary>
    Public Shared Function GetImageData(data As BufferedData, format As ImageFormat, maxSize As Size) As BufferedData
        If data.IsNothing Then Return Nothing
        Using img As Bitmap = GetBitmap(data)
            Return GetImageData(img, format, maxSize)
        End Using
    End Function

    Public Shared Function GetImageData(image As Image, format As ImageFormat, maxSize As Size) As BufferedData
        If maxSize.IsEmpty OrElse (image.Width <= maxSize.Width AndAlso image.Height <= maxSize.Height) Then Return Encode(image, format)
        Dim ratio As Double = Math.Min(maxSize.Width / image.Width, maxSize.Height / image.Height)
        Using scaled As Bitmap = GetBitmap(image, New Size(Math.Max(1, CInt(image.Width * ratio)), Math.Max(1, CInt(image.Height * ratio))), InterpolationMode.HighQualityBicubic)
            Return Encode(scaled, format)
        End Using
    End Function

    Private Shared Function Encode(image As Image, format As ImageFormat) As BufferedData
        Dim stream As New IO.MemoryStream()
        image.Save(stream, format)
        Return New BufferedData(stream)
    End Function

#End Region

#Region "Bitmaps"

    ''' <summary>
    ''' A bitmap decoded from picture data, or Nothing for no data. The bitmap does not hold on to
    ''' the data.
    ''' </summary>
    Public Shared Function GetBitmap(data As BufferedData) As Bitmap
        If data.IsNothing Then Return Nothing
        Using stream As New IO.MemoryStream(data.Value, 0, data.Length, False)
            Using img As Image = Image.FromStream(stream)
                Return New Bitmap(img)
            End Using
        End Using
    End Function

    Public Shared Function GetBitmap(data As Byte()) As Bitmap
        Return GetBitmap(New BufferedData(data))
    End Function

    ''' <summary>
    ''' Picture data decoded and drawn at size (a thumbnail), or Nothing for no data.
    ''' </summary>
    Public Shared Function GetBitmap(data As BufferedData, size As Size) As Bitmap
        Dim decoded As Bitmap = GetBitmap(data)
        If decoded Is Nothing Then Return Nothing
        Return GetBitmap(decoded, size, True)
    End Function

    ''' <summary>
    ''' The icon's image nearest to size, drawn at size.
    ''' </summary>
    Public Shared Function GetBitmap(icon As Icon, size As Size) As Bitmap
        Using sized As New Icon(icon, size)
            Using bmp As Bitmap = sized.ToBitmap()
                Return GetBitmap(bmp, size, InterpolationMode.HighQualityBicubic)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' A 32-bit copy of image at size, disposing image when disposeSource is set.
    ''' </summary>
    Public Shared Function GetBitmap(image As Image, size As Size, disposeSource As Boolean) As Bitmap
        Dim result As Bitmap = GetBitmap(image, size, InterpolationMode.HighQualityBicubic)
        If disposeSource Then image.Dispose()
        Return result
    End Function

    ''' <summary>
    ''' A 32-bit copy of image drawn at size. A width or height of 0 follows from the other one and
    ''' the image's aspect ratio.
    ''' </summary>
    Public Shared Function GetBitmap(image As Image, size As Size, scalingMode As InterpolationMode) As Bitmap
        If size.Width = 0 AndAlso size.Height = 0 Then size = image.Size
        If size.Width = 0 Then size.Width = Math.Max(1, CInt(image.Width * size.Height / image.Height))
        If size.Height = 0 Then size.Height = Math.Max(1, CInt(image.Height * size.Width / image.Width))
        Dim result As New Bitmap(size.Width, size.Height, PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(result)
            g.InterpolationMode = scalingMode
            g.PixelOffsetMode = PixelOffsetMode.HighQuality
            Using attributes As New ImageAttributes()
                ' Tiling the edge pixels stops the scaled edges fading out.
                attributes.SetWrapMode(WrapMode.TileFlipXY)
                g.DrawImage(image, New Rectangle(Point.Empty, size), 0, 0, image.Width, image.Height, GraphicsUnit.Pixel, attributes)
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' The image at size; the source is disposed unless it already has that size and is returned.
    ''' </summary>
    Public Shared Function GetScaledDisposableImage(image As Bitmap, size As Size) As Bitmap
        If image Is Nothing OrElse image.Size = size Then Return image
        Dim result As Bitmap = GetBitmap(image, size, InterpolationMode.HighQualityBicubic)
        image.Dispose()
        Return result
    End Function

    ''' <summary>
    ''' An independent 32-bit copy, so it can be recoloured without changing the original.
    ''' </summary>
    Public Shared Function Clone(image As Bitmap) As Bitmap
        If image Is Nothing Then Return Nothing
        Return image.Clone(New Rectangle(Point.Empty, image.Size), PixelFormat.Format32bppArgb)
    End Function

    ''' <summary>
    ''' Recolours a glyph: every pixel takes color, keeping its own transparency. With inPlace the
    ''' image itself is changed and returned; otherwise a recoloured copy is returned.
    ''' </summary>
    Public Shared Function RemapColors(image As Bitmap, color As Color, inPlace As Boolean) As Bitmap
        If image Is Nothing Then Return Nothing
        Dim target As Bitmap = If(inPlace, image, Clone(image))
        Dim rgb As Integer = color.ToArgb() And &HFFFFFF
        TransformPixels(target, Function(argb As Integer) (((((argb >> 24) And &HFF) * color.A) \ 255) << 24) Or rgb)
        Return target
    End Function

    ''' <summary>
    ''' A lighter copy, for the highlighted state of a button glyph.
    ''' </summary>
    Public Shared Function GetBrightBitmap(image As Bitmap) As Bitmap
        Dim result As New Bitmap(image.Width, image.Height, PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(result)
            Using attributes As New ImageAttributes()
                attributes.SetColorMatrix(New ColorMatrix(New Single()() {
                    New Single() {1, 0, 0, 0, 0},
                    New Single() {0, 1, 0, 0, 0},
                    New Single() {0, 0, 1, 0, 0},
                    New Single() {0, 0, 0, 1, 0},
                    New Single() {0.3F, 0.3F, 0.3F, 0, 1}}))
                g.DrawImage(image, New Rectangle(0, 0, image.Width, image.Height), 0, 0, image.Width, image.Height, GraphicsUnit.Pixel, attributes)
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Fades the image in place towards color by fadingPercent (0 to 100).
    ''' </summary>
    Public Shared Sub SetFadedImage(image As Bitmap, fadingPercent As Integer, color As Color)
        Using g As Graphics = Graphics.FromImage(image)
            Using brush As New SolidBrush(Color.FromArgb(Math.Max(0, Math.Min(100, fadingPercent)) * 255 \ 100, color))
                g.FillRectangle(brush, 0, 0, image.Width, image.Height)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The first and the last row holding a visible pixel: {top, bottom}; {0, -1} for an empty
    ''' image.
    ''' </summary>
    Public Shared Function GetVerticalGap(image As Bitmap) As Integer()
        Dim pixels As Integer() = GetPixels(image)
        Dim top As Integer = -1, bottom As Integer = -1
        For y As Integer = 0 To image.Height - 1
            For x As Integer = 0 To image.Width - 1
                If ((pixels(y * image.Width + x) >> 24) And &HFF) <> 0 Then
                    If top = -1 Then top = y
                    bottom = y
                    Exit For
                End If
            Next
        Next
        Return New Integer() {Math.Max(top, 0), bottom}
    End Function

    ''' <summary>
    ''' Blurs the sourceSize area of source and draws it over targetSize, under a linear gradient
    ''' from startColor to the same colour at endAlpha (left to right, or top to bottom when
    ''' vertical). blurBuffer keeps the reduced copy between calls and grows as needed.
    ''' </summary>
    Public Shared Sub DrawLinearGradientBlurredImage(g As Graphics, ByRef blurBuffer As Bitmap, source As Bitmap, sourceSize As Size, targetSize As Size, endAlpha As Integer, startColor As Color, vertical As Boolean)
        Const reduction As Integer = 8
        Dim reduced As New Size(Math.Max(1, sourceSize.Width \ reduction), Math.Max(1, sourceSize.Height \ reduction))
        If blurBuffer Is Nothing OrElse blurBuffer.Width < reduced.Width OrElse blurBuffer.Height < reduced.Height Then
            If blurBuffer IsNot Nothing Then blurBuffer.Dispose()
            blurBuffer = New Bitmap(reduced.Width, reduced.Height, PixelFormat.Format32bppPArgb)
        End If
        Using bg As Graphics = Graphics.FromImage(blurBuffer)
            bg.InterpolationMode = InterpolationMode.HighQualityBilinear
            bg.DrawImage(source, New Rectangle(Point.Empty, reduced), New Rectangle(Point.Empty, sourceSize), GraphicsUnit.Pixel)
        End Using
        Dim target As New Rectangle(Point.Empty, targetSize)
        Dim oldMode As InterpolationMode = g.InterpolationMode
        g.InterpolationMode = InterpolationMode.HighQualityBilinear
        g.DrawImage(blurBuffer, target, New Rectangle(Point.Empty, reduced), GraphicsUnit.Pixel)
        g.InterpolationMode = oldMode
        Using brush As New LinearGradientBrush(target, startColor, Color.FromArgb(Math.Max(0, Math.Min(255, endAlpha)), startColor), If(vertical, LinearGradientMode.Vertical, LinearGradientMode.Horizontal))
            g.FillRectangle(brush, target)
        End Using
    End Sub

    Private Shared Function GetPixels(image As Bitmap) As Integer()
        Dim data As BitmapData = image.LockBits(New Rectangle(0, 0, image.Width, image.Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
        Try
            Dim pixels(image.Width * image.Height - 1) As Integer
            For y As Integer = 0 To image.Height - 1
                Marshal.Copy(data.Scan0 + y * data.Stride, pixels, y * image.Width, image.Width)
            Next
            Return pixels
        Finally
            image.UnlockBits(data)
        End Try
    End Function

    Private Shared Sub TransformPixels(image As Bitmap, transform As Func(Of Integer, Integer))
        Dim data As BitmapData = image.LockBits(New Rectangle(0, 0, image.Width, image.Height), ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb)
        Try
            Dim row(image.Width - 1) As Integer
            For y As Integer = 0 To image.Height - 1
                Marshal.Copy(data.Scan0 + y * data.Stride, row, 0, image.Width)
                For x As Integer = 0 To image.Width - 1
                    row(x) = transform(row(x))
                Next
                Marshal.Copy(row, 0, data.Scan0 + y * data.Stride, image.Width)
            Next
        Finally
            image.UnlockBits(data)
        End Try
    End Sub

#End Region

End Class
