' Reports a selection change; UserInitiated is True when constructed without an argument, and
' otherwise takes the value the caller passes.
Imports System.Windows.Forms

Namespace Controls
  Friend NotInheritable Class SelectedIndexChangedEventArgs
    Inherits EventArgs

    
    Public Sub New()
      Me.UserInitiated = True
    End Sub


    Public Sub New(ByVal userInitiated As Boolean)
      Me.UserInitiated = userInitiated
    End Sub


    Public ReadOnly UserInitiated As Boolean
  End Class
End Namespace
