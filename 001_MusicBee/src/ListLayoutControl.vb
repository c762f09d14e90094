''' <summary>
''' A grid control that hands item text, visibility checks and state changes to three handlers
''' supplied by its owner. The base constructor receives the nested GridCallbacks type. SetCallbacks
''' then casts qoa to that type and stores the handlers on it, so they only take effect once
''' SetCallbacks has run.
''' </summary>
Friend NotInheritable Class ListLayoutControl
    Inherits GridControlBase

    Public Sub New()
        MyBase.New(GetType(ListLayoutControl.GridCallbacks), PanelKind.Control)
        aokz = True
        qnl.qyw.hac = BarImageRenderer.Shell.xtr.xuf
        amwx = BarImageRenderer.Shell.xtr.xuk
        qns = BarImageRenderer.Shell.xtr.xve
        qoa.scl = BarImageRenderer.Shell.xtr.xve
        qnq = amwx
        qnr = amwx
    End Sub

    ''' <summary>
    ''' Call this before the grid asks for item text, visibility or state. Each override calls its
    ''' delegate without checking for Nothing, so an unset handler throws.
    ''' </summary>
    Public Sub SetCallbacks(labelHandler As RangeLabelHandler, visibilityPredicate As IndexPredicate, stateHandler As IndexedBoolHandler)
        Dim callbacks As GridCallbacks = CType(qoa, GridCallbacks)
        callbacks.LabelProvider = labelHandler
        callbacks.VisibilityTest = visibilityPredicate
        callbacks.StateSetter = stateHandler
    End Sub

    Private NotInheritable Class GridCallbacks
        Inherits GridControlBase.ListItemBase

        Public LabelProvider As RangeLabelHandler
        Public VisibilityTest As IndexPredicate
        Public StateSetter As IndexedBoolHandler

        Public Sub New(owner As ListLayoutControl)
            MyBase.New(owner)
        End Sub

        Public Overrides Function GetItemText(index As Integer, column As Integer) As String
            Return LabelProvider.Invoke(index, column)
        End Function

        Public Overrides Function __n040f708cf6537f7acae55956(index As Integer) As Boolean
            Return VisibilityTest.Invoke(index)
        End Function

        Public Overrides Sub SetItemState(index As Integer, state As Boolean)
            StateSetter.Invoke(index, state)
        End Sub
    End Class
End Class
