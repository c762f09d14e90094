''' <summary>
''' A resizable dialog around a StationListForm presenter, opened left of and above the mouse
''' pointer, with its bounds saved under tPre.Bounds. SetPresets hands the list to the presenter
''' with 0 as the second argument. The presenter is kept at EditorBounds on load and on each resize.
''' The maximum height is pinned to the initial height, and bounds are saved only once the handle
''' exists.
''' </summary>
Friend NotInheritable Class PresetsEditor
    Inherits DialogFormBase

    Sub New()
        MyBase.New(New StationListForm, "tPre.Bounds", New Point(Control.MousePosition.X - DisplayScale.ScaleHorizontal(250), Control.MousePosition.Y - 50), True)
        Me.InitializeComponent()
        Me.Text = Localiser.GetText("tPre.frm.PreLEditor", "Presets List Editor")
    End Sub


#Region "Public"


    Public Sub SetPresets(ByVal presets As List(Of PathPattern))
        CType(Me._presenter, StationListForm).LoadStations(presets, 0)
    End Sub


#End Region

#Region "Protected"


    Protected Overrides Sub OnInitialize()

        Me.MinimumSize = Me.GetEditorMinimumSize()
        Me.MaximumSize = New Size(Integer.MaxValue, Me.Height)

    End Sub
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        Me._presenter.Bounds = Me.EditorBounds
    End Sub
    Protected Overrides Sub SaveBoundsOnResize(ByVal oldBounds As Rectangle, ByVal newBounds As Rectangle)

        Me._presenter.Bounds = Me.EditorBounds

        If Me.IsHandleCreated Then
            Me.Invalidate()
            DialogStateStore.SetState("tPre.Bounds", Me.GetNormalBounds())
        End If

    End Sub

#End Region

End Class
