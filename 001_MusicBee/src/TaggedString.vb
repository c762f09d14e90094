''' <summary>
''' Splits an optional leading role marker off a string. Parse treats a first character below space
''' as an ArtistRole code and keeps the rest as Value. Null, empty or ordinary text is kept whole
''' with role None.
''' </summary>
Friend NotInheritable Class TaggedString
    Public Value As String
    Public Prefix As ArtistRole
    Private Sub New(value As String)
        Me.Value = value
        Me.Prefix = ArtistRole.None
    End Sub

    Private Sub New(value As String, prefix As ArtistRole)
        Me.Value = value
        Me.Prefix = prefix
    End Sub

    Public Shared Function Parse(text As String) As TaggedString
        If String.IsNullOrEmpty(text) OrElse text(0) >= " "c Then
            Return New TaggedString(text)
        End If

        Return New TaggedString(text.Substring(1), CType(CByte(AscW(text(0))), ArtistRole))
    End Function
End Class
