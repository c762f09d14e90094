' Stand-in for the player's own images: the embedded resource set "MusicBee.Images" that
' ImageGallery and ImageResourceManager read (the first commit ships the code but not the images).
' This writes MusicBee.Images.resources with one plain glyph for every name in names.txt: a
' bitmap (GetImage, GetScaledImage) is a dark dot the themes recolour, an icon (GetIcon, the
' "MusicBee" application icon) a dark square. Run: dotnet build MakeImages.vbproj, then
' mono bin/Debug/net48/MakeImages.exe names.txt MusicBee.Images.resources
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO

Module MakeImages

    Function Glyph(size As Integer, round As Boolean) As Bitmap
        Dim bmp As New Bitmap(size, size, PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.Transparent)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Dim inset As Integer = size \ 4
            Using brush As New SolidBrush(Color.FromArgb(255, 64, 64, 64))
                If round Then
                    g.FillEllipse(brush, inset, inset, size - 2 * inset, size - 2 * inset)
                Else
                    g.FillRectangle(brush, inset, inset, size - 2 * inset, size - 2 * inset)
                End If
            End Using
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' An .ico holding the bitmap as one 32-bit entry with its AND mask.
    ''' </summary>
    Function IconOf(bmp As Bitmap) As Icon
        Dim size As Integer = bmp.Width
        Dim data As New MemoryStream()
        Dim w As New BinaryWriter(data)
        Dim maskStride As Integer = ((size + 31) \ 32) * 4
        Dim imageBytes As Integer = 40 + size * size * 4 + maskStride * size
        w.Write(CShort(0)) : w.Write(CShort(1)) : w.Write(CShort(1))
        w.Write(CByte(size)) : w.Write(CByte(size)) : w.Write(CByte(0)) : w.Write(CByte(0))
        w.Write(CShort(1)) : w.Write(CShort(32)) : w.Write(imageBytes) : w.Write(22)
        w.Write(40) : w.Write(size) : w.Write(size * 2) : w.Write(CShort(1)) : w.Write(CShort(32))
        w.Write(0) : w.Write(size * size * 4 + maskStride * size) : w.Write(0) : w.Write(0) : w.Write(0) : w.Write(0)
        For y As Integer = size - 1 To 0 Step -1
            For x As Integer = 0 To size - 1
                w.Write(bmp.GetPixel(x, y).ToArgb())
            Next
        Next
        w.Write(New Byte(maskStride * size - 1) {})
        w.Flush()
        data.Position = 0
        Return New Icon(data)
    End Function

    Sub Main(args As String())
        Using writer As New Resources.ResourceWriter(args(1))
            For Each line As String In File.ReadAllLines(args(0))
                Dim parts As String() = line.Split(" "c)
                If parts.Length < 2 Then Continue For
                Dim kind As String = parts(0), name As String = parts(1)
                If kind = "GetIcon" OrElse kind = "GetObject" Then
                    writer.AddResource(name, IconOf(Glyph(32, False)))
                ElseIf name = "SplashScreen" Then
                    Dim splash As New Bitmap(480, 300, PixelFormat.Format32bppArgb)
                    Using g As Graphics = Graphics.FromImage(splash)
                        g.Clear(Color.FromArgb(255, 40, 40, 40))
                    End Using
                    writer.AddResource(name, splash)
                Else
                    writer.AddResource(name, Glyph(If(name.Contains("Large"), 32, 16), True))
                End If
            Next
        End Using
    End Sub

End Module
