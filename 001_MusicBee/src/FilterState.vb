''' <summary>
''' Mutable holder of public fields with no behaviour; each field keeps its type's default until a
''' caller assigns it.
''' </summary>
Friend NotInheritable Class FilterState
    Public _isActive As Boolean
    Public _selected As FolderPath
    Public _selectedItems As List(Of FolderPath)
    Public _index As Integer
    Public _isLocked As Boolean
    Public _isVisible As Boolean
    Public _isDirty As Boolean
    Public _isExpanded As Boolean
End Class
