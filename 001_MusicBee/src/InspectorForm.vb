'''<summary>
''' tag inspector window
'''</summary>
Friend NotInheritable Class InspectorForm
	Inherits DialogFormBase


#Region " constructor "

	Public Sub New()
		' Opens offset (-200, -50) from the pointer. "tIns.Bounds" is the same key used when the
		' bounds are saved.
		MyBase.New(New TagInspector, "tIns.Bounds", _
			New Point(MousePosition.X - 200, MousePosition.Y - 50), True)
		InitializeComponent()
	End Sub

#End Region 'constructor

#Region " methods "

	''' <summary>
	''' set minimum size
	''' </summary>
	Protected Overrides Sub OnInitialize()
		Me.MinimumSize = GetMinimumSize()
	End Sub

	''' <summary>
	''' load a track into the inspector
	''' </summary>
	Public Sub AddTrack(ByVal Track As MediaFile)
		CType(_presenter, TagInspector).LoadFile(Track)
	End Sub

	''' <summary>
	''' load tracks into the inspector
	''' </summary>
	Public Function AddTracks(ByVal Tracks As IList(Of MediaFile)) As Boolean
		Return CType(_presenter, TagInspector).LoadFiles(Tracks)
	End Function

	''' <summary>
	''' set view bounds
	''' </summary>
	Protected Overrides Sub OnLoad(ByVal e As EventArgs)
		_presenter.Bounds = GetBounds()
	End Sub

	''' <summary>
	''' set view bounds
	''' </summary>
	Protected Overrides Sub OnLocalBoundsChanged(ByVal OldBounds As Rectangle, ByVal NewBounds As Rectangle)
		_presenter.Bounds = GetBounds()
		' Before the handle exists, bound changes only resize the presenter. Nothing is painted or
		' saved.
		If Me.IsHandleCreated Then
			Me.Invalidate()
			DialogStateStore.SetState(Of Rectangle)("tIns.Bounds", GetSavedBounds())
		End If
	End Sub

#End Region 'methods

End Class
