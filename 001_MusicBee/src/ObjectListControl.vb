''' <summary>
''' Stores arbitrary objects in _items and passes each one's ToString text to the inherited grid
''' calls, so a position can be mapped back to its object. _items and the inherited content must
''' stay in the same order, and AddItem, AddItems and SetItem update both. ApplyStyle keeps the
''' first value of qnq and, while the control is disabled, shows its hovered colours as the normal
''' ones.
''' </summary>
Friend NotInheritable Class ObjectListControl
    Inherits GridControlBase

    Private ReadOnly _items As List(Of Object) = New List(Of Object)
    Private _originalColors As ColorSchemeSet
    Private _colorsSaved As Boolean = False

    Public Sub New()
        qrz(0, TextTrimming.None)
        qoh = False
        aogz = DisplayScale.LineHeight + DisplayScale.ScaleTable(2)
    End Sub

    Public Overrides Sub ApplyState(Optional ByVal force As Boolean = False)
        MyBase.ApplyState(force)
        qoa.amwx = amwx
        qoa.scl = qns
        qnq = amwx
        qnr = amwx
    End Sub

    Public Overrides Sub __nfaa4735e26e9f2f6504cc52d()
        MyBase.__nfaa4735e26e9f2f6504cc52d()
        _items.Clear()
    End Sub

    Public Sub AddItem(ByVal item As Object)
        _items.Add(item)
        qur(item.ToString())
    End Sub

    Public Sub AddItems(ByVal items As Object())
        _items.AddRange(items)
        ' An empty input gives a zero-length texts array, which is passed to qus unchanged.
        Dim texts(items.Length - 1) As String
        For index As Integer = 0 To texts.Length - 1
            texts(index) = items(index).ToString()
        Next
        qus(texts)
    End Sub

    Public Function GetItem(ByVal index As Integer) As Object
        Return _items(index)
    End Function

    Public Sub SetItem(ByVal index As Integer, ByVal item As Object)
        _items(index) = item
        qtg(index).qyb(0).qxv(item.ToString())
    End Sub

    Public Function GetSelectedItem() As Object
        ' An aohb of -1 yields Nothing instead of an index error.
        If aohb = -1 Then Return Nothing
        Return _items(aohb)
    End Function

    Protected Overrides Sub ApplyStyle()
        ' Captured only on the first call, so later calls restore from the colours as they were
        ' before any swap.
        If Not _colorsSaved Then
            _originalColors = qnq
            _colorsSaved = True
        End If
        If EnabledFlag Then
            qnq.Normal = _originalColors.Normal
        Else
            qnq.Normal = _originalColors.Hovered
        End If
        qnr = qnq
        qoa.sem(Not EnabledFlag)
        qoa.Invalidate()
    End Sub

End Class
