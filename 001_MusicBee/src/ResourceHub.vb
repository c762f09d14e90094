''' <summary>
''' Shared holder for sidebar item arrays and flags. ReleaseItems calls ReleaseImage on the primary
''' and tertiary arrays only. GetCachedRoot asks CacheFolders for the icons folder whenever it finds
''' the cache empty, then reuses the result.
''' </summary>
Friend NotInheritable Class ResourceHub

    Public Shared _primaryItems As SidebarItem()
    Public Shared _secondaryItems As SidebarItem()
    Public Shared _initialized As Boolean
    Public Shared _tertiaryItems As SidebarItem()
    Public Shared _extraItems As SidebarItem()
    Public Shared _counter As Integer
    Private Shared _cachedRoot As FolderPath

    Public Shared Sub ReleaseItems()
        For index As Integer = 0 To _primaryItems.Length - 1
            _primaryItems(index).ReleaseImage()
        Next
        For index As Integer = 0 To _tertiaryItems.Length - 1
            _tertiaryItems(index).ReleaseImage()
        Next
    End Sub

    Public Shared Function GetCachedRoot() As FolderPath
        If _cachedRoot.IsEmpty() Then
            _cachedRoot = CacheFolders.GetIconsFolder()
        End If
        Return _cachedRoot
    End Function

End Class
