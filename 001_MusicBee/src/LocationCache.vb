''' <summary>
''' Remembers one saved view name and its layout snapshot in shared fields. RestoreCachedValue loads
''' the snapshot for the key's view name. If there is no name or nothing loads, it clears the name,
''' so a later SaveCachedValue writes nothing. StoreCachedValue replaces both values and saves them
''' at once.
''' </summary>
Friend NotInheritable Class LocationCache
    Private Shared viewName As String
    Private Shared snapshot As LayoutSnapshot

    Public Shared Function RestoreCachedValue(key As ContentLayoutKey) As LayoutSnapshot
        viewName = key.ViewName
        If viewName Is Nothing Then
            snapshot = Nothing
        Else
            snapshot = SettingsHub.ContentLayoutSettings.SavedViewManager.LoadView(viewName)
            If snapshot Is Nothing Then
                viewName = Nothing
            End If
        End If
        Return snapshot
    End Function

    Public Shared Sub SaveCachedValue()
        If viewName IsNot Nothing Then
            SettingsHub.ContentLayoutSettings.SavedViewManager.SaveView(viewName, snapshot, True)
        End If
    End Sub

    Public Shared Sub StoreCachedValue(name As String, value As LayoutSnapshot)
        viewName = name
        snapshot = value
        SettingsHub.ContentLayoutSettings.SavedViewManager.SaveView(viewName, snapshot, True)
    End Sub
End Class
