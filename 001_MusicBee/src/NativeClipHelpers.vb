' Small helpers: one forces a FileStream's buffers to disk, and the other sets or clears a GDI
' clip region on a Graphics object's device context.
Imports System.IO
Imports System.Runtime.InteropServices

<System.Security.SuppressUnmanagedCodeSecurity()>
Module NativeClipHelpers
    <DllImport("gdi32.dll")> _
    Private Function CreateRectRgn(ByVal nLeft As Integer, ByVal nTop As Integer, ByVal nRight As Integer, ByVal nBottom As Integer) As IntPtr
    End Function

    <DllImport("gdi32.dll")> _
    Private Function SelectClipRgn(ByVal hDC As IntPtr, ByVal hRgn As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Flush(True) also flushes the operating system's file buffers; a stream that is not a
    ''' FileStream is left alone.
    ''' </summary>
    Public Sub FlushFileStream(ByVal [stream] As Stream)
        Dim f = TryCast([stream], FileStream)
        If f IsNot Nothing Then f.Flush(True)
    End Sub

    ''' <summary>
    ''' Empty bounds select a null region, which removes clipping. Otherwise a rectangle region is
    ''' selected and then deleted, which works because SelectClipRgn keeps its own copy. The HDC
    ''' must be released before the Graphics is used again.
    ''' </summary>
    Public Sub SetClipRegion(ByVal graphics As Graphics, ByVal bounds As Rectangle)
        Dim hDC As IntPtr = graphics.GetHdc()
        If bounds.IsEmpty Then
            SelectClipRgn(hDC, IntPtr.Zero)
        Else
            Dim hRgn As IntPtr = CreateRectRgn(bounds.X, bounds.Y, bounds.Right, bounds.Bottom)
            SelectClipRgn(hDC, hRgn)
            Win32.DeleteObject(hRgn)
        End If
        graphics.ReleaseHdc()
    End Sub
End Module
