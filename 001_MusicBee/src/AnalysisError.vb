' Exception for analysis failures that passes an optional message, empty by default, to
' PlayerException.
Imports Microsoft.VisualBasic

Friend NotInheritable Class AnalysisError
    Inherits PlayerException
    Public Sub New(Optional m As String = "")
        MyBase.New(m)
    End Sub
End Class
