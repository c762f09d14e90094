Imports System.ComponentModel
Imports System.Globalization
Namespace Settings
''' <summary>
''' The places and sizes of the dialogs, each under a short key such as "Tag.Location" or
''' "Org.Bounds". A key never stored gives the type's default (an empty rectangle, point or size),
''' which the dialogs read as "not saved yet". Load and Save keep them in the settings file as one
''' list of "key=value" entries.
''' </summary>
Friend NotInheritable Class DialogStateSettings
    Private Shared ReadOnly values As New Dictionary(Of String, Object)(StringComparer.Ordinal)

    Public Shared Function GetValue(Of T)(key As String) As T
        SyncLock values
            Dim value As Object = Nothing
            If values.TryGetValue(key, value) Then
                If TypeOf value Is T Then Return DirectCast(value, T)
                Try
                    Dim converted As Object = TypeDescriptor.GetConverter(GetType(T)).ConvertFromInvariantString(CStr(value))
                    values(key) = converted
                    Return DirectCast(converted, T)
                Catch ex As Exception
                End Try
            End If
        End SyncLock
        Return Nothing
    End Function

    Public Shared Sub SetValue(Of T)(key As String, value As T)
        SyncLock values
            values(key) = value
        End SyncLock
    End Sub

    Public Shared Sub Load(appSettings As ApplicationSettings)
        Dim entries As List(Of String) = appSettings.GetStringList("DialogStates")
        If entries Is Nothing Then Return
        SyncLock values
            For Each entry As String In entries
                Dim separator As Integer = entry.IndexOf("="c)
                If separator > 0 Then values(entry.Substring(0, separator)) = entry.Substring(separator + 1)
            Next
        End SyncLock
    End Sub

    Public Shared Sub Save(writer As XmlStreamWriter)
        Dim entries As New List(Of String)
        SyncLock values
            For Each pair As KeyValuePair(Of String, Object) In values
                Dim text As String = If(TypeOf pair.Value Is String, CStr(pair.Value), TypeDescriptor.GetConverter(pair.Value).ConvertToInvariantString(pair.Value))
                entries.Add(pair.Key & "=" & text)
            Next
        End SyncLock
        writer.WriteValue("DialogStates", entries)
    End Sub

    ''' <summary>
    ''' The dialog states are kept in the settings file, so saving them writes the user
    ''' configuration (which calls Save above).
    ''' </summary>
    Public Shared Sub SaveSettings()
        UserConfiguration.SaveSettings()
    End Sub
End Class
End Namespace
