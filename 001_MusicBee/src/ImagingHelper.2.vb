Imports System.Drawing.Drawing2D

Partial Friend NotInheritable Class ImagingHelper

    Public Shared Function GetBitmap(picture As Media.Picture) As Bitmap
        Return GetBitmap(picture.Data)
    End Function

    ''' <summary>
    ''' The image scaled by the display's DPI scale; the source is disposed when a scaled copy
    ''' replaces it.
    ''' </summary>
    Public Shared Function GetScaledDisposableImage(image As Bitmap) As Bitmap
        If image Is Nothing Then Return Nothing
        Return GetScaledDisposableImage(image, New Size(CInt(image.Width * Display.DpiScale), CInt(image.Height * Display.DpiScale)))
    End Function

    ''' <summary>
    ''' A copy of the image at size, or scaled by the display's DPI scale when size is empty. The
    ''' source is kept.
    ''' </summary>
    Public Shared Function GetScaledImage(image As Bitmap, size As Size) As Bitmap
        If size.IsEmpty Then size = New Size(CInt(image.Width * Display.DpiScale), CInt(image.Height * Display.DpiScale))
        Return GetBitmap(image, size, InterpolationMode.HighQualityBicubic)
    End Function

    ''' <summary>
    ''' Two colours taken from a picture drawn at bounds: the commonest colour along the anchored
    ''' edges, to continue the picture into the panel beside it, and the commonest colour of the
    ''' whole picture that stands out from the first (or the first's contrast colour when none
    ''' does). With blendTransparent, transparent pixels count as backColor.
    ''' </summary>
    Public Shared Function GetDominantColors(image As Win32.SynchronisedBitmap, bounds As Rectangle, edges As AnchorStyles, blendTransparent As Boolean, backColor As Color) As Color()
        Using bmp As New Bitmap(Math.Max(1, bounds.Width), Math.Max(1, bounds.Height), Imaging.PixelFormat.Format32bppArgb)
            Using g As Graphics = Graphics.FromImage(bmp)
                If blendTransparent Then g.Clear(backColor)
                image.Render(g, New Rectangle(0, 0, bmp.Width, bmp.Height))
            End Using
            Dim pixels As Integer() = GetPixels(bmp)
            Dim w As Integer = bmp.Width, h As Integer = bmp.Height
            Dim strip As Integer = Math.Max(1, Math.Min(w, h) \ 10)
            Dim edgeCounts As New Dictionary(Of Integer, Integer)
            Dim allCounts As New Dictionary(Of Integer, Integer)
            For y As Integer = 0 To h - 1
                For x As Integer = 0 To w - 1
                    Dim argb As Integer = pixels(y * w + x)
                    If ((argb >> 24) And &HFF) < 128 Then Continue For
                    ' 4 bits a channel group near colours together.
                    Dim bucket As Integer = argb And &HF0F0F0
                    allCounts(bucket) = If(allCounts.ContainsKey(bucket), allCounts(bucket), 0) + 1
                    If ((edges And AnchorStyles.Left) <> 0 AndAlso x < strip) OrElse ((edges And AnchorStyles.Right) <> 0 AndAlso x >= w - strip) OrElse
                       ((edges And AnchorStyles.Top) <> 0 AndAlso y < strip) OrElse ((edges And AnchorStyles.Bottom) <> 0 AndAlso y >= h - strip) Then
                        edgeCounts(bucket) = If(edgeCounts.ContainsKey(bucket), edgeCounts(bucket), 0) + 1
                    End If
                Next
            Next
            If edgeCounts.Count = 0 Then edgeCounts = allCounts
            If edgeCounts.Count = 0 Then Return New Color() {backColor, ColorElement.GetContrastColor(backColor)}
            Dim background As Color = BucketColor(edgeCounts.OrderByDescending(Function(pair) pair.Value).First().Key)
            Dim foreground As Color = ColorElement.GetContrastColor(background)
            For Each pair In allCounts.OrderByDescending(Function(p) p.Value)
                Dim candidate As Color = BucketColor(pair.Key)
                If Math.Abs(candidate.GetBrightness() - background.GetBrightness()) >= 0.4F Then
                    foreground = candidate
                    Exit For
                End If
            Next
            Return New Color() {background, foreground}
        End Using
    End Function

    ''' <summary>
    ''' A copy in which each pixel of sourceColors(i) (alpha kept) becomes targetColors(i).
    ''' </summary>
    Public Shared Function RemapColors(image As Bitmap, sourceColors As Color(), targetColors As Color()) As Bitmap
        If image Is Nothing Then Return Nothing
        Dim target As Bitmap = Clone(image)
        Dim map As New Dictionary(Of Integer, Integer)
        For i As Integer = 0 To Math.Min(sourceColors.Length, targetColors.Length) - 1
            map(sourceColors(i).ToArgb() And &HFFFFFF) = targetColors(i).ToArgb() And &HFFFFFF
        Next
        TransformPixels(target, Function(argb As Integer) If(map.ContainsKey(argb And &HFFFFFF), (argb And &HFF000000) Or map(argb And &HFFFFFF), argb))
        Return target
    End Function

    Private Shared Function BucketColor(bucket As Integer) As Color
        ' The middle of the bucket.
        Return Color.FromArgb(255, ((bucket >> 16) And &HF0) Or 8, ((bucket >> 8) And &HF0) Or 8, (bucket And &HF0) Or 8)
    End Function

End Class
