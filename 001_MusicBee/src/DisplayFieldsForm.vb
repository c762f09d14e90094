''' <summary>
''' A TrackListView whose column count is read and written through qok. ApplyColumns stores the
''' column array in ViewState.fcl, calls __n807e1a4941846b762a36650d with False, copies rcp into rcq
''' and rcr for each column of qnn whose index is below qok, and then calls qve. Its context menu
''' has a single "Set Displayed Fields" item that runs OnSetFieldsClick. UpdateMenuChecks is empty.
''' </summary>
Friend NotInheritable Class DisplayFieldsForm
    Inherits TrackListView

    Public Function GetColumnCount() As Integer
        Return qok
    End Function

    Public Sub SetColumnCount(value As Integer)
        qok = value
    End Sub

    Public Sub ApplyColumns(columns As List(Of ColumnDefinition))
        ViewState.fcl = columns.ToArray()
        DirectCast(Me, TrackListView).__n807e1a4941846b762a36650d(False)

        For i As Integer = 0 To (columns.Count - 1)
            If i < qok Then
                With qnn(i)
                    .rcq = .rcp
                    .rcr = .rcp
                End With
            End If
        Next

        qve()
    End Sub


#Region "Protected"

    Protected Overrides ReadOnly Property GetInnerPadding() As Padding
        Get
            Return New Padding(0, 0, DisplayScale.ScaleTable(2) - TextRenderHelper.MeasureTextPadding(), 0)
        End Get
    End Property

    Protected Overrides Sub BuildContextMenu()
        _contextMenu2 = New PlacedContextMenu()
        _bottomPanel = New ScreenAwareMenuItem(Localiser.GetTextWithEllipsis("Main.menu.DispFields", "Set Displayed Fields"), New EventHandler(AddressOf OnSetFieldsClick))
        _contextMenu2.Items.Add(_bottomPanel)
    End Sub

    Protected Overrides Sub UpdateMenuChecks()
    End Sub

#End Region

End Class
