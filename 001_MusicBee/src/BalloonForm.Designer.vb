Partial Class BalloonForm
    Inherits Form
End Class
