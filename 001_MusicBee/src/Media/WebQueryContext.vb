' Tracks one web lookup for a source file: its completion and in-progress flags, the results as an
' untyped object, and whether those results came from the web.
Namespace Media
    Class WebQueryContext

#Region "Declarations"
        Public Id As Integer
        Public SourceFile As MediaFile
        Public Completed As Boolean
        Public WebSearchInProgress As Boolean
        Public Results As Object
        Public ResultsFromWeb As Boolean
        Public ReadOnly RetrieveLock As New Object
#End Region

#Region "Public Functions"
        ''' <summary>
        ''' Only a bitmap result is disposed and cleared; any other result type is left in place.
        ''' </summary>
        Public Sub Dispose()
            If (Results IsNot Nothing) AndAlso (TypeOf Results Is Win32.SynchronisedBitmap) Then
                DirectCast(Results, Win32.SynchronisedBitmap).Dispose()
                Results = Nothing
            End If
        End Sub
#End Region

#Region "Properties"
        Public Property Image() As Win32.SynchronisedBitmap
            Get
                ' Throws InvalidCastException if Results holds anything other than a bitmap or
                ' Nothing.
                Return DirectCast(Results, Win32.SynchronisedBitmap)
            End Get
            Set(ByVal value As Win32.SynchronisedBitmap)
                Results = value
            End Set
        End Property
#End Region

    End Class
End Namespace
