Imports MusicBee.Media

''' <summary>
''' Immutable record: every field is ReadOnly and is set only by the constructor, so a row never
''' changes after it is built.
''' </summary>
Friend NotInheritable Class TrackNumberRow
    Public ReadOnly _sourceFile As ViewKey
    Public ReadOnly _library As ContentLayoutKey
    Public ReadOnly _title As String
    ''' <summary>
    ''' ReadOnly fixes only the array reference, so code holding it can still change its elements.
    ''' </summary>
    Public ReadOnly _displayRows As String()()
    Public ReadOnly _tagCode As TagCode
    Public ReadOnly _filterText As String
    ''' <summary>
    ''' The -1 initializer never survives, because the constructor always overwrites it with the
    ''' index argument.
    ''' </summary>
    Public ReadOnly _index As Integer = -1
    Public ReadOnly _label As String
    Public ReadOnly _sortOptions As PlaylistCriteria
    Public ReadOnly _options As PlayNode
    Public ReadOnly _isPending As Boolean

    ''' <summary>
    ''' Stores each argument as given, without checks; displayRows keeps the caller's array
    ''' reference rather than a copy.
    ''' </summary>
    Public Sub New(ByVal sourceFile As ViewKey, ByVal library As ContentLayoutKey, ByVal title As String, ByVal index As Integer, ByVal code As TagCode, ByVal filterText As String, ByVal displayRows As String()(), ByVal label As String, ByVal sortOptions As PlaylistCriteria, ByVal options As PlayNode, ByVal isPending As Boolean)
        _sourceFile = sourceFile
        _library = library
        _title = title
        _index = index
        _filterText = filterText
        _displayRows = displayRows
        _tagCode = code
        _label = label
        _sortOptions = sortOptions
        _options = options
        _isPending = isPending
    End Sub

    ''' <summary>
    ''' Kind as a number followed by Source text, e.g. Kind 3 and Source "Rock" give "3Rock".
    ''' GetKeyFor must build the same string so keys match.
    ''' </summary>
    Public Function GetKey() As String
        Return CStr(CInt(_sourceFile.Kind)) & _sourceFile.Source.ToString()
    End Function

    ''' <summary>
    ''' Builds a key from a bare ViewKey, so the matching row's key can be found without first
    ''' having a row.
    ''' </summary>
    Public Shared Function GetKeyFor(ByVal f As ViewKey) As String
        Return CStr(CInt(f.Kind)) & f.Source.ToString()
    End Function
End Class
