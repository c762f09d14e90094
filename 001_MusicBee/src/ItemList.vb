''' <summary>
''' A List(Of T) that also carries a selected position, -1 meaning none; the single-item constructor
''' selects that item at index 0.
''' </summary>
Friend NotInheritable Class ItemList(Of T)
    Inherits List(Of T)

    Public SelectedIndex As Int32 = -1

    Public Sub New()

    End Sub

    Public Sub New(capacity As Int32)
        MyBase.New(capacity)
    End Sub

    Public Sub New(list As IEnumerable(Of T), index As Int32)
        MyBase.New(list)
        SelectedIndex = index
    End Sub

    Public Sub New(item As T)
        MyBase.New(New T() {item})
        SelectedIndex = 0
    End Sub
End Class
