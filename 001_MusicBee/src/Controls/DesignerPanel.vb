' A base user control for input panels. On first initialisation it applies colours from the
' current theme's input-panel colour set. It can scale itself and its children to the font, and
' lets subclasses raise PanelClosing with a result and optional state. Size changes seen during
' layout reach subclasses through OnLayoutSizeChanged, but only after initialisation. The window
' procedure draws a border after non-client painting when the style is FixedSingle.
Imports MusicBee.ComponentModel
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Drawing

Namespace Controls
  Friend Class DesignerPanel
    Inherits UserControl

    Public Event PanelClosing(ByVal result As DialogResult, ByVal state As Object)

    ''' <summary>
    ''' Read when each instance is created, so only panels created after a theme change pick up the
    ''' new colour set.
    ''' </summary>
    Public Colors As ColorSet = Settings.CurrentTheme.Colors.InputPanel

    Protected isInitialised As Boolean = False
    Protected lastSize As Size

    Public Sub New()
      MyBase.New()

      Me.SetStyle(ControlStyles.UserPaint Or ControlStyles.ContainerControl Or ControlStyles.AllPaintingInWmPaint, True)
      Me.TabStop = False
      Me.TabIndex = 0
    End Sub

    ''' <summary>
    ''' The flag makes setup run once even though ScaleToFont calls this every time.
    ''' </summary>
    Public Overridable Sub Initialise()
      If Not isInitialised Then
        isInitialised = True
        Win32Control.Initialise(Me)

        Me.BackColor = Colors.Default.BackColor
        Me.ForeColor = Colors.Default.ForeColor
      End If
    End Sub

    Public Sub ScaleToFont()
      Me.Size = Display.GetFontScaledSize(Me.Size)

      Dim childControls(Me.Controls.Count - 1) As Control
      Me.Controls.CopyTo(childControls, 0)
      ' Only Win32Control, CustomToolStrip and TrackBar children are rescaled; other children keep
      ' their bounds.
      For Each ctrl As Control In childControls
        If TypeOf ctrl Is Win32Control Then
          DirectCast(ctrl, Win32Control).ScaleToFont()
        ElseIf TypeOf ctrl Is CustomToolStrip OrElse TypeOf ctrl Is TrackBar Then
          ctrl.Bounds = Display.GetFontScaledRectangle(ctrl.Bounds)
        End If
      Next

      ' Runs after scaling, so a panel not yet initialised gets its colours here.
      Me.Initialise()
    End Sub

    <Browsable(False)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Overrides Property BackColor() As Color
      Get
        Return MyBase.BackColor
      End Get
      Set(ByVal value As Color)
        MyBase.BackColor = value
      End Set
    End Property

    <Browsable(False)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Overrides Property ForeColor() As Color
      Get
        Return MyBase.ForeColor
      End Get
      Set(ByVal value As Color)
        MyBase.ForeColor = value
      End Set
    End Property

    ''' <summary>
    ''' This overload passes Nothing as the state.
    ''' </summary>
    Protected Sub OnPanelClosing(ByVal result As DialogResult)
      RaiseEvent PanelClosing(result, Nothing)
    End Sub

    Protected Sub OnPanelClosing(ByVal result As DialogResult, ByVal state As Object)
      RaiseEvent PanelClosing(result, state)
    End Sub

    Protected Overrides Sub OnLayout(ByVal e As LayoutEventArgs)
      MyBase.OnLayout(e)
      ' lastSize is tracked even before initialisation, so sizes set before Initialise never
      ' trigger OnLayoutSizeChanged later.
      If Me.Size <> lastSize Then
        If isInitialised Then OnLayoutSizeChanged()
        lastSize = Me.Size
      End If
    End Sub

    Protected Overridable Sub OnLayoutSizeChanged()
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
      ' Closes any open combo popup list and takes focus before the base handler runs.
      ComboBox.ClosePopupListBox()
      Me.Focus()
      MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
      ' The flag is never reset, so DrawBorder gets True only for non-client paints that come
      ' before the first client paint.
      If m.Msg = Win32.WM_PAINT Then clientPaintStarted = True
      MyBase.WndProc(m)

      '//border is drawn outside of client or non-client paint region due to system theme defaults
      If m.Msg = Win32.WM_NCPAINT AndAlso BorderStyle = Windows.Forms.BorderStyle.FixedSingle Then
        Win32.DrawBorder(m, Me, Not clientPaintStarted)
      End If

    End Sub

    Private clientPaintStarted As Boolean = False

  End Class
End Namespace
