' Holds per-element layout and display flags as public fields with defaults. Visible, Enabled and
' Transparent start True, and most other flags start False. Fields with no initializer start at
' zero, False or Nothing.
Partial Class ThemeDefinitions
    Public NotInheritable Class LayoutOptions
        Public Margin As New Padding(0)
        Public AutoSize As Boolean = False
        Public ShowBorder As Boolean = False
        Public Sizable As Boolean = False
        Public Movable As Boolean = False
        Public Visible As Boolean = True
        Public MinWidth As Integer
        Public Floating As Boolean
        Public Pinned As Boolean
        Public Collapsed As Boolean

        ''' <summary>
        ''' This runs each time a LayoutOptions is created, so it takes whatever
        ''' DisplayScale.ScaleTable(2) returns at that moment.
        ''' </summary>
        Public GripWidth As Integer = DisplayScale.ScaleTable(2)
        Public Locked As Boolean
        Public Focusable As Boolean

        Public Enabled As Boolean = True
        Public Dirty As Boolean = False
        Public Hidden As Boolean = False
        Public Transparent As Boolean = True

        Public Animated As Boolean = False

        ''' <summary>
        ''' UseDefault is the third TriState value, distinct from both True and False.
        ''' </summary>
        Public ShadowState As TriState = TriState.UseDefault
        Public Bordered As Boolean

        Public Title As String = "MusicBee"
        Public Resizing As Boolean = False
        ''' <summary>
        ''' -1 lies outside every zero-based index.
        ''' </summary>
        Public DockIndex As Integer = -1

        Public DockMode As DockStyle = DockStyle.None
        Public Sticky As Boolean = False
        Public OffsetX, OffsetY As Integer
        Public Snap As Boolean = False
        Public Rounded, Shadowed, Glow, Outlined, Stacked As Boolean
        Public Order As Integer
        Public LeftAnchor As ControlId
        Public RightAnchor As ControlId
        Public Expanded As Boolean
        Public Selected As Boolean
        Public Loaded As Boolean
        Public AccentColor As Color
        Public AccentBrush As SolidBrush
        Public Weight As Integer = 2
        Public Opacity As Double = 0
        Public Busy As Boolean
        ''' <summary>
        ''' Integer.MinValue is the smallest Integer, so any assigned priority compares greater or
        ''' equal.
        ''' </summary>
        Public Priority As Integer = Integer.MinValue

    End Class
End Class
