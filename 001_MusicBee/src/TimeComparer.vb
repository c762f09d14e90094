'''<summary>
''' chronological download comparer
'''</summary>
Friend NotInheritable Class TimeComparer
	Inherits Comparer(Of DownloadItem)


#Region " methods "

	Public Overrides Function Compare(ByVal X As DownloadItem, ByVal Y As DownloadItem) As Integer
		' Subtracts tick counts and maps the sign to -1, 0 or 1, so earlier CreatedAt sorts first
		' and equal times compare as 0.
		Dim diff As Long = X.CreatedAt.Ticks - Y.CreatedAt.Ticks
		If diff < 0 Then
			Return -1
		ElseIf diff = 0 Then
			Return 0
		Else
			Return 1
		End If
	End Function

#End Region 'methods

End Class
