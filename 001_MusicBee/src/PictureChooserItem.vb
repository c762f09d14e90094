''' <summary>
''' A menu item that, when clicked, shows an open-file dialog limited to common image extensions and
''' starting in PictureFolder. It passes the chosen file to each registered PictureChosen handler.
''' Handlers are added and removed with a compare-and-swap loop.
''' </summary>
Friend NotInheritable Class PictureChooserItem
    Inherits ScreenAwareMenuItem

    Private _pictureChosen As PictureChosenHandler
    Public PictureFolder As FolderPath

    Public Sub New()
        MyBase.New(Localiser.GetText("Main.menu.ChPi", "Choose Picture"))
        ' Resolving the Pictures folder may throw; the exception is swallowed and PictureFolder is
        ' left as Nothing.
        Try
            Me.PictureFolder = New FolderPath(Environment.SpecialFolder.MyPictures)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub AddPictureChosen(handler As PictureChosenHandler)
        ' Retries until the combined list is swapped in without another thread having changed the
        ' field since it was read.
        Dim current As PictureChosenHandler = Me._pictureChosen
        Dim previous As PictureChosenHandler
        Do
            previous = current
            Dim combined As PictureChosenHandler = CType([Delegate].Combine(previous, handler), PictureChosenHandler)
            current = Threading.Interlocked.CompareExchange(Me._pictureChosen, combined, previous)
        Loop While current IsNot previous
    End Sub

    Public Sub RemovePictureChosen(handler As PictureChosenHandler)
        Dim current As PictureChosenHandler = Me._pictureChosen
        Dim previous As PictureChosenHandler
        Do
            previous = current
            Dim remaining As PictureChosenHandler = CType([Delegate].Remove(previous, handler), PictureChosenHandler)
            current = Threading.Interlocked.CompareExchange(Me._pictureChosen, remaining, previous)
        Loop While current IsNot previous
    End Sub

    Protected Overrides Sub OnClick(e As EventArgs)
        Using dialog As New OpenFileDialog()
            dialog.Filter = "All image files|*.bmp;*.gif;*.jpg;*.jpeg;*.jpe;*.jfif;*.jif;*.png"
            dialog.InitialDirectory = CStr(Me.PictureFolder)
            ' Handlers run only when the dialog returns OK; with none registered, nothing happens.
            If dialog.ShowDialog(Me.Owner) = DialogResult.OK Then
                Me._pictureChosen?.Invoke(Me, New FilePath2(dialog.FileName))
            End If
        End Using
    End Sub

    Public Sub ReEnable()
        Enabled = True
    End Sub

    Public Delegate Sub PictureChosenHandler(sender As Object, file As FilePath2)
End Class
