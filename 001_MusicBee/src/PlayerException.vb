''' <summary>
''' Represents an error from the player or output device.
''' </summary>
Friend Class PlayerException
	Inherits Exception

	' Fields
	Public ReadOnly File As Media.MediaFile
	Public ReadOnly ErrorCode As Bass.BASSError
	Public Url As Url
	Private ReadOnly errorMessage As String

	' Constructors
	Public Sub New(ByVal message As String)
		' The BASS error code is read at construction, so create this right after the failing
		' BASS call, before another call replaces it.
		Me.ErrorCode = Bass.BASS_ErrorGetCode()
		Me.errorMessage = message & " (error=" & Me.ErrorCode.ToString() & ")"
	End Sub

	Public Sub New(ByVal message As String, ByVal mediaFile As Media.MediaFile)
		Me.ErrorCode = Bass.BASS_ErrorGetCode()
		Me.File = mediaFile
		' mediaFile must not be Nothing.
		Me.Url = mediaFile.Url
		Me.errorMessage = message & " (error=" & Me.ErrorCode.ToString() & ")"
	End Sub

	' Properties
	Public NotOverridable Overrides ReadOnly Property Message As String
		Get
			Return Me.errorMessage
		End Get
	End Property

End Class


''' <summary>
''' Represents an error reading from the CD drive.
''' </summary>
Friend NotInheritable Class CdReadException
	Inherits PlayerException

	' Constructors
	Public Sub New(ByVal message As String)
		' File and Url stay unset for CD errors.
		MyBase.New(message)
	End Sub

End Class
