''' <summary>Saved state of a list view</summary>
Friend NotInheritable Class ListViewState

    ''' <summary>
    ''' Plain holder; Rows and Headers stay Nothing until assigned.
    ''' </summary>
    Public SortColumn As Int32
    Public Rows As List(Of String())
    Public SortDirection As SortOrder
    Public Headers As String()

End Class
