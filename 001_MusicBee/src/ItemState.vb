''' <summary>
''' Holds the flags and position of one item as public fields, together with its ViewState, columns
''' and parent VisualiserStyle, with no validation.
''' </summary>
Friend NotInheritable Class ItemState

    Public _isActive As Boolean
    Public _viewState As ViewState
    Public _columns As ColumnDefinition()
    Public _index As Integer
    Public _isHidden As Boolean
    Public _parent As VisualiserStyle
    Public _isModified As Boolean
    Public _isReadOnly As Boolean

    ''' <summary>
    ''' Hidden items report 0 instead of their stored index.
    ''' </summary>
    Public Function GetVisibleIndex() As Integer
        If Not _isHidden Then Return _index
        Return 0
    End Function

End Class
