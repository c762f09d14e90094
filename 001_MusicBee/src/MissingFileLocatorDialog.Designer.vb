<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Friend NotInheritable Class MissingFileLocatorDialog
    Inherits ThemedUserControl

    Protected Overrides Sub Dispose(disposing As Boolean)
        If Not (gThread Is Nothing) Then
            If gThread.IsAlive Then
                gThread.Abort()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private btnCancel As MessageButton
    Private lvwMatches As ListLayoutControl
    Private labelOfml As TextLabel
    Private btnOK As MessageButton
    Private lblStatus As TextLabel
    Private btnStart As MessageButton

End Class
