''' <summary>
''' Groups the colour sets a control uses in each of its states, plus one extra line colour, and
''' lets callers read or write them by ControlElementState. Reading an unrecognised state falls back
''' to the default set. Writing with an unrecognised state copies the value into all five state sets
''' at once. Being a structure, it is copied on assignment, so writes through the indexer change
''' only the copy they are made on.
''' </summary>
Friend Structure ColorSet
Public [Default] As ColorElement
Public Disabled As ColorElement
Public Modified As ColorElement
Public Lowlight As ColorElement
Public Highlight As ColorElement
''' <summary>
''' The line under a search box on the header bar.
''' </summary>
Public BottomBorderHighlight As Color

Default Property State(index As ControlElementState) As ColorElement
    Get
        Select Case index
            Case ControlElementState.Default : Return [Default]
            Case ControlElementState.Modified : Return Modified
            Case ControlElementState.Disabled : Return Disabled
            Case ControlElementState.LowLight : Return Lowlight
            Case ControlElementState.Highlight : Return Highlight
            Case Else : Return [Default]
        End Select
    End Get
    Set(value As ColorElement)
        Select Case index
            Case ControlElementState.Default : [Default] = value
            Case ControlElementState.Modified : Modified = value
            Case ControlElementState.Disabled : Disabled = value
            Case ControlElementState.LowLight : Lowlight = value
            Case ControlElementState.Highlight : Highlight = value
            Case Else
                [Default] = value
                Modified = value
                Disabled = value
                Lowlight = value
                Highlight = value
        End Select
    End Set
End Property
End Structure
