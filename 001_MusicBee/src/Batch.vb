''' <summary>
''' Describes tracks, hosts a spinner and links play entries. TrackEntry adds artist, title and
''' disc/track fields to MediaFile and builds a one-line summary from them. PaintHostControl is a
''' user-painted control that owns a SpinnerAnimator, passes bounds, colors, visibility and painting
''' on to it, and releases it on Dispose. PlayNode holds a weighted entry of indices and media
''' files, chained through Next, with queue, play, skip and favorite flags.
''' </summary>
Friend NotInheritable Class TrackEntry
    Inherits MediaFile

#Region "Variables"

    Public IsFlagged As Boolean
    Public Artist As String
    Public Artists() As String
    Public Title As String
    Public Genres() As String
    Public TrackNumber As Integer
    Public DiscNumber, DiscCount As Integer
#End Region

#Region "Batch Summary Description"

    '---determine the disc and track number text---
    Public Function FormatPosition() As String
        If TrackNumber = 0 Then Return ""
        If DiscCount <= 1 Then Return TrackNumber.ToString
        Return DiscNumber.ToString + "-" + TrackNumber.ToString
    End Function

    Public Overrides Function ToString() As String
        Dim lead As String
        ' With position "2-5", artist "A" and title "T" the result is "2-5.A - T". An empty title
        ' returns only the lead, and Title and Artist must not be Nothing because their Length is
        ' read.
        If FormatPosition().Length = 0 Then lead = "" Else lead = FormatPosition() + "."
        If Title.Length = 0 Then Return lead
        If Artist.Length > 0 Then Return lead + Artist + " - " + Title
        Return lead + Title
    End Function

#End Region

End Class

Friend NotInheritable Class PaintHostControl
    Inherits Control
    Private ReadOnly _animator As SpinnerAnimator

    Public Sub New()
        MyBase.New()
        ' Opaque with AllPaintingInWmPaint skips separate background erasing, so everything shown
        ' comes from OnPaint and the animator.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.Opaque Or ControlStyles.UserPaint, True)
        _animator = New SpinnerAnimator(Me)
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        _animator.Release()
        MyBase.Dispose(disposing)
    End Sub

    Public Function GetBoundsRect() As Rectangle
        Return Bounds
    End Function

    Public Sub SetBoundsRect(ByVal rect As Rectangle)
        If rect = Bounds Then Return
        Bounds = rect
        ' The animator draws in client coordinates, so it gets the new size placed at origin
        ' (0,0).
        _animator.Bounds = New Rectangle(New Point(0, 0), rect.Size)
    End Sub

    Protected Overrides Sub OnVisibleChanged(ByVal e As EventArgs)
        ' The animation runs only while the control is visible.
        _animator.SetRunning(Visible)
        MyBase.OnVisibleChanged(e)
    End Sub

    Public Sub SetColors(ByVal foreColor As Color, ByVal backColor As Color)
        _animator.SetColors(foreColor, backColor)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        _animator.Draw(e)
    End Sub
End Class

Friend NotInheritable Class PlayNode
    Public Weight As Double
    Public Id As Integer
    Public ReadOnly IsLocked As Boolean
    Public ReadOnly Indices() As Integer
    Public ReadOnly Items() As MediaFile
    Public [Next] As PlayNode
    Public Ticket As Long = -1
    Public Attempts As Integer = 0
    Public Position As Integer = -1
    Public IsQueued As Boolean
    Public IsPlayed As Boolean
    Public IsSkipped As Boolean
    Public IsFavorite As Boolean
    Public Order() As Integer
    Public Sub New(ByVal position As Integer, ByVal relPos As Double, ByVal hidden As Boolean, ByVal contentItems() As Integer, ByVal contentFields() As MediaFile)
        Id = position
        Weight = relPos
        IsLocked = hidden
        Indices = contentItems
        Items = contentFields
    End Sub
End Class
