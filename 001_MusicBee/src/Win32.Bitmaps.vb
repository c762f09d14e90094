Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

Partial Friend Module Win32

    ''' <summary>
    ''' Paints into the Graphics of an off-screen bitmap.
    ''' </summary>
    Public Delegate Sub BitmapGraphicHandler(g As Graphics)

    ''' <summary>
    ''' A picture that several threads may draw and read: every use of the bitmap holds its lock.
    ''' Pictures made from encoded data keep that data for GetData.
    ''' </summary>
    Public NotInheritable Class SynchronisedBitmap
        Implements IDisposable

        Private ReadOnly syncRoot As New Object
        Private bitmap As Bitmap
        Private sourceData As BufferedData

        Public Sub New(width As Integer, height As Integer)
            bitmap = New Bitmap(width, height, PixelFormat.Format32bppPArgb)
        End Sub

        ''' <summary>
        ''' Takes the bitmap over: the picture disposes it.
        ''' </summary>
        Public Sub New(image As Bitmap)
            bitmap = image
        End Sub

        ''' <summary>
        ''' The picture of encoded image data read from a stream.
        ''' </summary>
        Public Sub New(stream As IO.Stream)
            Using image As Image = Image.FromStream(stream)
                bitmap = New Bitmap(image.Width, image.Height, PixelFormat.Format32bppPArgb)
                Using g As Graphics = Graphics.FromImage(bitmap)
                    g.DrawImage(image, New Rectangle(0, 0, image.Width, image.Height))
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' A copy of image; with disposeSource the image is disposed afterwards.
        ''' </summary>
        Public Shared Function CreateFromImage(image As Image, Optional disposeSource As Boolean = False) As SynchronisedBitmap
            If image Is Nothing Then Return Nothing
            Try
                Dim copy As New Bitmap(image.Width, image.Height, PixelFormat.Format32bppPArgb)
                Using g As Graphics = Graphics.FromImage(copy)
                    g.DrawImage(image, New Rectangle(0, 0, image.Width, image.Height))
                End Using
                Return New SynchronisedBitmap(copy)
            Finally
                If disposeSource Then image.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' The picture of encoded image data (jpeg, png, ...); with suppressErrors data that is not
        ''' a picture gives Nothing.
        ''' </summary>
        Public Shared Function CreateFromImage(data As BufferedData, suppressErrors As Boolean) As SynchronisedBitmap
            If data.IsNothing Then Return Nothing
            Try
                Using stream As New IO.MemoryStream(data.Value, 0, data.Length, False)
                    Using image As Image = Image.FromStream(stream)
                        Dim result As SynchronisedBitmap = CreateFromImage(image)
                        result.sourceData = data
                        Return result
                    End Using
                End Using
            Catch ex As ArgumentException When suppressErrors
                Return Nothing
            End Try
        End Function

        Public Shared Function CreateFromImage(data As Byte(), suppressErrors As Boolean) As SynchronisedBitmap
            Return CreateFromImage(New BufferedData(data), suppressErrors)
        End Function

        Public ReadOnly Property Width As Integer
            Get
                SyncLock syncRoot
                    Return bitmap.Width
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property Height As Integer
            Get
                SyncLock syncRoot
                    Return bitmap.Height
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property Size As Size
            Get
                SyncLock syncRoot
                    Return bitmap.Size
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Draws the picture at its own size.
        ''' </summary>
        Public Sub Render(g As Graphics, location As Point)
            SyncLock syncRoot
                g.DrawImageUnscaled(bitmap, location)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Draws the picture scaled into bounds.
        ''' </summary>
        Public Sub Render(g As Graphics, bounds As Rectangle)
            SyncLock syncRoot
                If bounds.Size = bitmap.Size Then
                    g.DrawImageUnscaled(bitmap, bounds.Location)
                Else
                    g.DrawImage(bitmap, bounds)
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' A Graphics on the picture; while it is used no other thread may use the picture.
        ''' </summary>
        Public Function CreateGraphics() As Graphics
            sourceData = Nothing
            Return Graphics.FromImage(bitmap)
        End Function

        ''' <summary>
        ''' Paints the picture anew under its lock.
        ''' </summary>
        Public Sub SetImage(handler As BitmapGraphicHandler)
            SyncLock syncRoot
                sourceData = Nothing
                Using g As Graphics = Graphics.FromImage(bitmap)
                    handler(g)
                End Using
            End SyncLock
        End Sub

        ''' <summary>
        ''' The encoded picture: the data it was made from, else the picture as png.
        ''' </summary>
        Public Function GetData() As BufferedData
            SyncLock syncRoot
                If sourceData.HasValue Then Return sourceData
                Using stream As New IO.MemoryStream
                    bitmap.Save(stream, ImageFormat.Png)
                    Return New BufferedData(stream.ToArray())
                End Using
            End SyncLock
        End Function

        ''' <summary>
        ''' A copy of the picture, which the caller disposes.
        ''' </summary>
        Public Function ToBitmap() As Bitmap
            SyncLock syncRoot
                Return New Bitmap(bitmap)
            End SyncLock
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            SyncLock syncRoot
                If bitmap IsNot Nothing Then bitmap.Dispose()
            End SyncLock
        End Sub
    End Class

    ''' <summary>
    ''' An off-screen surface that is painted once and drawn to the screen many times. Copies of
    ''' the value share one surface; a GdiBitmap without a surface (Nothing, or disposed) IsNothing.
    ''' </summary>
    Public Structure GdiBitmap
        Implements IDisposable

        Private NotInheritable Class Surface
            Public Bitmap As Bitmap
            Public Handle As Runtime.InteropServices.GCHandle
        End Class

        Private ReadOnly holder As Surface

        Public Sub New(size As Size)
            holder = CreateSurface(New Bitmap(Math.Max(1, size.Width), Math.Max(1, size.Height), PixelFormat.Format32bppPArgb))
        End Sub

        Public Sub New(image As Bitmap)
            holder = CreateSurface(New Bitmap(image.Width, image.Height, PixelFormat.Format32bppPArgb))
            Using g As Graphics = Graphics.FromImage(holder.Bitmap)
                g.DrawImageUnscaled(image, 0, 0)
            End Using
        End Sub

        Private Shared Function CreateSurface(bitmap As Bitmap) As Surface
            Dim result As New Surface With {.Bitmap = bitmap}
            result.Handle = Runtime.InteropServices.GCHandle.Alloc(result)
            Return result
        End Function

        Public ReadOnly Property IsNothing As Boolean
            Get
                Return holder Is Nothing OrElse holder.Bitmap Is Nothing
            End Get
        End Property

        Public ReadOnly Property IsNotNothing As Boolean
            Get
                Return Not IsNothing
            End Get
        End Property

        ''' <summary>
        ''' The handle of the surface, IntPtr.Zero when there is none.
        ''' </summary>
        Public ReadOnly Property Handle As IntPtr
            Get
                If IsNothing Then Return IntPtr.Zero
                Return Runtime.InteropServices.GCHandle.ToIntPtr(holder.Handle)
            End Get
        End Property

        Public ReadOnly Property Width As Integer
            Get
                Return If(IsNothing, 0, holder.Bitmap.Width)
            End Get
        End Property

        Public ReadOnly Property Height As Integer
            Get
                Return If(IsNothing, 0, holder.Bitmap.Height)
            End Get
        End Property

        Public ReadOnly Property Size As Size
            Get
                Return New Size(Width, Height)
            End Get
        End Property

        ''' <summary>
        ''' Clears the surface (unless keep is set: then what handler leaves unpainted stays) and
        ''' lets handler paint it.
        ''' </summary>
        Public Sub SetImage(handler As BitmapGraphicHandler, Optional keep As Boolean = False)
            Using g As Graphics = Graphics.FromImage(holder.Bitmap)
                If Not keep Then g.Clear(Color.Transparent)
                handler(g)
            End Using
        End Sub

        ''' <summary>
        ''' Puts a copy of image on the surface, from its top left corner.
        ''' </summary>
        Public Sub SetImage(image As Image)
            Using g As Graphics = Graphics.FromImage(holder.Bitmap)
                g.Clear(Color.Transparent)
                If image IsNot Nothing Then g.DrawImage(image, New Rectangle(0, 0, image.Width, image.Height))
            End Using
        End Sub

        ''' <summary>
        ''' Puts a picture on the surface fitted into size, from the surface's top left corner (see
        ''' the overload with bounds).
        ''' </summary>
        Public Sub SetImage(image As SynchronisedBitmap, size As Size, backColor As Color, borderColor As Color, alignment As ContentAlignment)
            SetImage(image, New Rectangle(Point.Empty, size), backColor, borderColor, alignment)
        End Sub

        ''' <summary>
        ''' Puts a picture on the surface fitted into bounds (keeping its shape) and placed in them by
        ''' alignment, on backColor, with a one-pixel frame in borderColor unless that is empty.
        ''' </summary>
        Public Sub SetImage(image As SynchronisedBitmap, bounds As Rectangle, backColor As Color, borderColor As Color, alignment As ContentAlignment)
            Using g As Graphics = Graphics.FromImage(holder.Bitmap)
                g.Clear(backColor)
                If image Is Nothing Then Return
                Dim pictureSize As Size = bounds.Size
                If image.Width * bounds.Height > image.Height * bounds.Width Then
                    pictureSize.Height = Math.Max(1, image.Height * bounds.Width \ Math.Max(1, image.Width))
                Else
                    pictureSize.Width = Math.Max(1, image.Width * bounds.Height \ Math.Max(1, image.Height))
                End If
                Dim x As Integer = bounds.X
                Dim y As Integer = bounds.Y
                Select Case alignment
                    Case ContentAlignment.TopCenter, ContentAlignment.MiddleCenter, ContentAlignment.BottomCenter
                        x += (bounds.Width - pictureSize.Width) \ 2
                    Case ContentAlignment.TopRight, ContentAlignment.MiddleRight, ContentAlignment.BottomRight
                        x += bounds.Width - pictureSize.Width
                End Select
                Select Case alignment
                    Case ContentAlignment.MiddleLeft, ContentAlignment.MiddleCenter, ContentAlignment.MiddleRight
                        y += (bounds.Height - pictureSize.Height) \ 2
                    Case ContentAlignment.BottomLeft, ContentAlignment.BottomCenter, ContentAlignment.BottomRight
                        y += bounds.Height - pictureSize.Height
                End Select
                Dim pictureBounds As New Rectangle(x, y, pictureSize.Width, pictureSize.Height)
                g.InterpolationMode = InterpolationMode.HighQualityBicubic
                image.Render(g, pictureBounds)
                If Not borderColor.IsEmpty Then
                    Using borderPen As New Pen(borderColor)
                        g.DrawRectangle(borderPen, pictureBounds.X, pictureBounds.Y, pictureBounds.Width - 1, pictureBounds.Height - 1)
                    End Using
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Draws the whole surface with its top left corner at location.
        ''' </summary>
        Public Sub Render(g As Graphics, location As Point)
            g.DrawImageUnscaled(holder.Bitmap, location)
        End Sub

        ''' <summary>
        ''' Draws the surface into bounds, from its top left corner, unscaled.
        ''' </summary>
        Public Sub Render(g As Graphics, bounds As Rectangle)
            Render(g, bounds, Point.Empty)
        End Sub

        ''' <summary>
        ''' Draws the part of the surface that starts at source into the destination rectangle,
        ''' unscaled.
        ''' </summary>
        Public Sub Render(g As Graphics, destination As Rectangle, source As Point)
            g.DrawImage(holder.Bitmap, destination, New Rectangle(source, destination.Size), GraphicsUnit.Pixel)
        End Sub

        ''' <summary>
        ''' The surface as a bitmap of its own; the caller disposes it.
        ''' </summary>
        Public Function ToBitmap() As Bitmap
            Return New Bitmap(holder.Bitmap)
        End Function

        ''' <summary>
        ''' Frees the surface for every copy of the value; disposing one without a surface does
        ''' nothing.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If IsNothing Then Return
            holder.Bitmap.Dispose()
            holder.Bitmap = Nothing
            holder.Handle.Free()
        End Sub
    End Structure

    ''' <summary>
    ''' A GdiBitmap that is filled on one thread and drawn on another: Ready tells whether it has
    ''' been painted, and the surface is used under a lock.
    ''' </summary>
    Public NotInheritable Class SynchronisedGdiBitmap
        Implements IDisposable

        Private ReadOnly image As GdiBitmap
        Public Ready As Boolean

        Public Sub New(size As Size)
            image = New GdiBitmap(size)
        End Sub

        Public ReadOnly Property Width As Integer
            Get
                Return image.Width
            End Get
        End Property

        Public ReadOnly Property Height As Integer
            Get
                Return image.Height
            End Get
        End Property

        Public ReadOnly Property Size As Size
            Get
                Return image.Size
            End Get
        End Property

        Public Sub SetImage(handler As BitmapGraphicHandler)
            SyncLock Me
                image.SetImage(handler)
                Ready = True
            End SyncLock
        End Sub

        Public Sub SetImage(picture As Image)
            SyncLock Me
                image.SetImage(picture)
                Ready = True
            End SyncLock
        End Sub

        Public Sub SetImage(picture As SynchronisedBitmap, size As Size, backColor As Color, borderColor As Color, alignment As ContentAlignment)
            SyncLock Me
                image.SetImage(picture, size, backColor, borderColor, alignment)
                Ready = True
            End SyncLock
        End Sub

        Public Sub SetImage(picture As SynchronisedBitmap, bounds As Rectangle, backColor As Color, borderColor As Color, alignment As ContentAlignment)
            SyncLock Me
                image.SetImage(picture, bounds, backColor, borderColor, alignment)
                Ready = True
            End SyncLock
        End Sub

        Public Sub Render(g As Graphics, location As Point)
            SyncLock Me
                image.Render(g, location)
            End SyncLock
        End Sub

        Public Sub Render(g As Graphics, bounds As Rectangle)
            SyncLock Me
                image.Render(g, bounds)
            End SyncLock
        End Sub

        Public Sub Render(g As Graphics, destination As Rectangle, source As Point)
            SyncLock Me
                image.Render(g, destination, source)
            End SyncLock
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            SyncLock Me
                Ready = False
                image.Dispose()
            End SyncLock
        End Sub
    End Class

    ''' <summary>
    ''' A reusable paint buffer: a handler paints into it off screen, then the part that needs it
    ''' is copied to the screen in one go. It grows to the largest area asked of it.
    ''' </summary>
    Public NotInheritable Class GdiBuffer
        Implements IDisposable

        Private buffer As GdiBitmap
        ''' <summary>
        ''' Set while a painter holds the buffer for itself.
        ''' </summary>
        Public Locked As Boolean

        ''' <summary>
        ''' The buffer's surface, of at least the display area's size.
        ''' </summary>
        Public ReadOnly Property GdiBitmap As GdiBitmap
            Get
                Return buffer
            End Get
        End Property

        ''' <summary>
        ''' Makes the buffer at least size large.
        ''' </summary>
        Public Sub SetDisplayArea(size As Size)
            If buffer.IsNothing OrElse buffer.Width < size.Width OrElse buffer.Height < size.Height Then
                Dim newSize As New Size(Math.Max(size.Width, buffer.Width), Math.Max(size.Height, buffer.Height))
                buffer.Dispose()
                buffer = New GdiBitmap(newSize)
            End If
        End Sub

        ''' <summary>
        ''' Paints handler over what the buffer holds, so a painter can redraw a part of what it
        ''' painted before (the expanded album's track rows).
        ''' </summary>
        Public Sub SetImage(handler As BitmapGraphicHandler)
            If buffer.IsNothing Then SetDisplayArea(New Size(1, 1))
            buffer.SetImage(handler, True)
        End Sub

        ''' <summary>
        ''' Paints handler into the buffer as if the buffer's top left corner were at bounds'
        ''' location.
        ''' </summary>
        Public Sub SetImage(handler As BitmapGraphicHandler, bounds As Rectangle)
            SetDisplayArea(bounds.Size)
            buffer.SetImage(Sub(g As Graphics)
                                g.TranslateTransform(-bounds.X, -bounds.Y)
                                handler(g)
                            End Sub)
        End Sub

        ''' <summary>
        ''' Paints handler into the buffer and copies the part inside clip to g.
        ''' </summary>
        Public Sub Render(g As Graphics, handler As BitmapGraphicHandler, bounds As Rectangle, clip As Rectangle)
            SetImage(handler, bounds)
            Dim area As Rectangle = Rectangle.Intersect(bounds, clip)
            If area.IsEmpty Then Return
            buffer.Render(g, area, New Point(area.X - bounds.X, area.Y - bounds.Y))
        End Sub

        ''' <summary>
        ''' Copies the area of the buffer painted last (in buffer coordinates) to g, with the
        ''' buffer's corner at location.
        ''' </summary>
        Public Sub Render(g As Graphics, location As Point, area As Rectangle)
            If buffer.IsNothing OrElse area.IsEmpty Then Return
            buffer.Render(g, New Rectangle(location.X + area.X, location.Y + area.Y, area.Width, area.Height), area.Location)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            buffer.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' The buffer shared by the controls that paint through an off-screen bitmap.
    ''' </summary>
    Public ReadOnly drawingBuffer As New GdiBuffer

End Module
