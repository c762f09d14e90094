' A menu item that, when clicked, opens an image file picker starting in DefaultPath and raises
' its own Click event with the chosen file as a Url. Cancelling the dialog raises nothing.
Imports System.Runtime.InteropServices, System.Windows.Forms
Imports MusicBee, MusicBee.Api

Namespace Controls
Friend NotInheritable Class ChoosePictureMenuItem
    Inherits CustomToolStripMenuItem

    Public DefaultPath As FolderLocation
    Public Sub New()
        MyBase.New(Localisation.GetTranslation("Main.menu.ChPi", "Choose Picture"))
        Try
            ' If building the pictures folder location throws, the error is swallowed and
            ' DefaultPath is left unset.
            DefaultPath = New FolderLocation(Environment.SpecialFolder.MyPictures)
        Catch
        End Try
    End Sub
    Protected Overrides Sub OnClick(e As EventArgs)
        Using dialog As New OpenFileDialog
            dialog.Filter = "All image files (*.bmp, *.gif, *.jpg, *.jpeg, *.jpe, *.png)|*.bmp;*.gif;*.jpg;*.jpeg;*.jpe;*.png"
            dialog.InitialDirectory = CStr(DefaultPath)
            If dialog.ShowDialog(Owner) = Windows.Forms.DialogResult.OK Then RaiseEvent Click(Me, New Url(dialog.FileName))
        End Using
    End Sub
    Public Sub SetEnabled()
        Enabled = True
    End Sub
    Public Event Click(sender As Object, e As Url)
End Class
End Namespace
