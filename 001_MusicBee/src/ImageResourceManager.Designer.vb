Friend NotInheritable Class ImageResourceManager
    Inherits Global.System.Resources.ResourceManager

    Public Sub New()
        MyBase.New("MusicBee.Images", GetType(ImageResourceManager).Assembly)
    End Sub

    Public Overloads Function GetImage(ByVal name As String) As System.Drawing.Bitmap
        Return CType(MyBase.GetObject(name), System.Drawing.Bitmap)
    End Function

    Public Overloads Function GetScaledImage(ByVal name As String) As System.Drawing.Bitmap
        If Display.DpiScale > 1 Then
            Dim ratio As Double = 16 * Display.DpiScale
            Dim scaled As Bitmap
            Select Case Display.IconSize
                Case Is >= 32
                    ratio /= 32
                    scaled = DirectCast(MyBase.GetObject(name & "_32"), Bitmap)
                Case Is >= 24
                    ratio /= 24
                    scaled = DirectCast(MyBase.GetObject(name & "_24"), Bitmap)
                Case Is >= 20
                    ratio /= 20
                    scaled = DirectCast(MyBase.GetObject(name & "_20"), Bitmap)
            End Select

            If scaled IsNot Nothing Then
                Select Case Display.IconSize
                    Case 32, 24, 20
                        scaled.SetResolution(Display.Dpi, Display.Dpi)
                        Return scaled
                    Case Else
                        Return ImagingHelper.GetScaledDisposableImage(scaled, New Size(CInt(scaled.Width * ratio), CInt(scaled.Height * ratio)))
                End Select
            End If
        End If

        Return ImagingHelper.GetScaledDisposableImage(DirectCast(MyBase.GetObject(name), Bitmap))
    End Function

    Public Overloads Function GetIcon(ByVal name As String) As System.Drawing.Icon
        Return CType(MyBase.GetObject(name), System.Drawing.Icon)
    End Function
End Class
