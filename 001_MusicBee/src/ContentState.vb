' Holds snapshots of what a content panel showed. ContentState records the location, view,
' filters, browser positions and a PanelState with scroll position and selection, and a PanelState
' can chain a nested SubPanel state. Key and GetKey build the same string from a location's type
' and Url, so a saved state can be found from a location alone.
Imports MusicBee.Media

Friend Class ContentState
    Public ReadOnly ContentLocation As ContentLocation
    Public ReadOnly View As ContentView
    Public ReadOnly TextSearchFilterValue As String
    Public ReadOnly ThumbBrowserFilterField As TagCode
    Public ReadOnly ThumbBrowserFilterValue As String
    Public ReadOnly ColumnBrowserFilterValues()() As String
    ''' <summary>
    ''' The -1 initializer is always replaced by the constructor argument.
    ''' </summary>
    Public ReadOnly ThumbBrowserTopIndex As Integer = -1
    Public ReadOnly CustomSearchFilter As Query
    Public ReadOnly PanelState As PanelState
    Public ReadOnly ContentInvalidated As Boolean
    
    Public Sub New(ByVal contentLocation As ContentLocation, ByVal view As ContentView, ByVal textSearchFilterValue As String, ByVal thumbBrowserTopIndex As Integer, ByVal thumbBrowserFilterField As TagCode, ByVal thumbBrowserFilterValue As String, ByVal columnBrowserFilterValues()() As String, ByVal customSearchFilter As Query, ByVal panelState As PanelState, ByVal contentInvalidated As Boolean)

        Me.ContentLocation = contentLocation
        Me.View = view
        Me.TextSearchFilterValue = textSearchFilterValue
        Me.ThumbBrowserTopIndex = thumbBrowserTopIndex
        Me.ThumbBrowserFilterValue = thumbBrowserFilterValue
        Me.ColumnBrowserFilterValues = columnBrowserFilterValues
        Me.ThumbBrowserFilterField = thumbBrowserFilterField
        Me.CustomSearchFilter = customSearchFilter
        Me.PanelState = panelState
        Me.ContentInvalidated = contentInvalidated
    End Sub
    
    Public ReadOnly Property Key As String
        Get
            ' CStr of the enum gives its numeric value, so a type valued 1 with Url "x" gives
            ' "1x"; DeviceId and the other fields play no part.
            Return CStr(ContentLocation.Type) & ContentLocation.Url.ToString
        End Get
    End Property

    Public Shared Function GetKey(ByVal contentLocation As ContentLocation) As String
        Return CStr(contentLocation.Type) & contentLocation.Url.ToString
    End Function
End Class

Friend Class PanelState
    Public ReadOnly TopIndexAsPercentage As Double
    Public ReadOnly TopIndex As Integer
    Public ReadOnly AllSelected As Boolean
    Public ReadOnly SelectedIndices() As Integer
    Public ReadOnly SelectedFiles() As MediaFile
    ''' <summary>
    ''' Unlike the ReadOnly fields set in the constructor, SubPanel and the Goto and flag fields
    ''' below are plain public fields that callers may change after construction.
    ''' </summary>
    Public SubPanel As PanelState
    ''' <summary>
    ''' A new PanelState carries -1 for the id and index and 0 for the offset until a caller sets
    ''' them.
    ''' </summary>
    Public GotoFileUniqueId As Long = -1
    Public GotoPxOffset As Integer = 0
    Public GotoIndex As Integer = -1
    Public GotoSelectedIndex As Boolean
    Public DisableGotoPlayingTrack As Boolean
    Public ExpandedPanelActive As Boolean

    Public Sub New(ByVal topIndex As Integer, ByVal topIndexAsPercentage As Double, ByVal allSelected As Boolean, ByVal selectedIndices() As Integer, ByVal selectedFiles As MediaFile())
        Me.TopIndex = topIndex
        Me.TopIndexAsPercentage = topIndexAsPercentage
        Me.AllSelected = allSelected
        Me.SelectedIndices = selectedIndices
        Me.SelectedFiles = selectedFiles
    End Sub
End Class
