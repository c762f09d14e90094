''' <summary>
''' A borderless window that floats over its owner: drop-down lists, pickers, drag cursors and
''' splitter bars. One that does not activate leaves the focus with the owner while shown.
''' </summary>
Friend Class PopupContainer
    Inherits Form

    ''' <summary>
    ''' Set while a popup's TopMost is being changed: that recreates its window, and the
    ''' deactivation it causes must not close the popup.
    ''' </summary>
    Friend Shared topMostChanging As Boolean

    Private ReadOnly activateOnShow As Boolean

    Public Sub New()
        Me.New(True)
    End Sub

    Public Sub New(activateOnShow As Boolean)
        Me.activateOnShow = activateOnShow
        FormBorderStyle = FormBorderStyle.None
        AutoScaleMode = AutoScaleMode.None
        StartPosition = FormStartPosition.Manual
        ShowInTaskbar = False
        ControlBox = False
        MinimizeBox = False
        MaximizeBox = False
        KeyPreview = True
    End Sub

    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return Not activateOnShow
        End Get
    End Property

    ''' <summary>
    ''' The screen bounds of a drop-down below parent (or above it, where there is more room
    ''' there): parent's width, and the height of itemCount rows, no more than maxVisibleItems
    ''' and, where the screen is short, no fewer than minVisibleItems. The adjustments are added
    ''' to the width and the height.
    ''' </summary>
    Protected Shared Function GetBounds(parent As Control, itemCount As Integer, itemHeight As Integer, minVisibleItems As Integer, maxVisibleItems As Integer, widthAdjustment As Integer, heightAdjustment As Integer) As Rectangle
        Dim parentBounds As Rectangle = parent.RectangleToScreen(parent.ClientRectangle)
        Dim area As Rectangle = Screen.GetWorkingArea(parentBounds)
        Dim rows As Integer = Math.Max(1, Math.Min(itemCount, maxVisibleItems))
        Dim spaceBelow As Integer = area.Bottom - parentBounds.Bottom
        Dim spaceAbove As Integer = parentBounds.Top - area.Top
        Dim below As Boolean = spaceBelow >= rows * itemHeight OrElse spaceBelow >= spaceAbove
        Dim fitRows As Integer = Math.Max(If(below, spaceBelow, spaceAbove), 0) \ Math.Max(1, itemHeight)
        If fitRows < rows Then rows = Math.Max(Math.Min(rows, minVisibleItems), fitRows)
        Dim height As Integer = rows * itemHeight + heightAdjustment
        Dim y As Integer = If(below, parentBounds.Bottom, parentBounds.Top - height)
        Return New Rectangle(parentBounds.Left, y, parentBounds.Width + widthAdjustment, height)
    End Function

End Class
