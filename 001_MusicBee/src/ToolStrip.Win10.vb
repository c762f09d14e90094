' Provides a toolbar that uses shell-themed colours, a shared renderer, and an optional border
' drawn on top of normal painting. The shared constructor captures the system checked and pressed
' highlight colours once. InstallRenderer sets the process-wide ToolStripManager renderer on the
' first call only. GetThemeColors builds the colours for a button's checked or unchecked state
' from either the captured system colours or the shell pen palette.
Imports System.ComponentModel

Friend NotInheritable Class ThemedToolStrip
    Inherits System.Windows.Forms.ToolStrip

    Public skin As ColorScheme

    Public Shared ButtonCheckedColor As Color
    Public Shared _button_CheckedHighlightBorder As Color
    Public Shared _button_PressedHighlight As Color
    Private Shared m_OverrideColors As Boolean = False

    Private m_UseSystemPaint As Boolean

    Shared Sub New()
        Dim table = New ProfessionalColorTable With {.UseSystemColors = True}
        ButtonCheckedColor = table.ButtonCheckedHighlight
        _button_CheckedHighlightBorder = table.ButtonCheckedHighlightBorder
        _button_PressedHighlight = table.ButtonPressedHighlight
    End Sub

    Public Sub New()
        ' Starts as True, so OnPaint draws no border until a caller sets this to False.
        UseSystemPaint = True
        skin = BarImageRenderer.Shell.ToolbarColors.Scheme
        Font = Fonts.BaseFont
        RenderMode = ToolStripRenderMode.ManagerRenderMode
        InstallRenderer()
    End Sub

    Public Sub ApplyTheme()
        BackColor = skin.BackColor
        ForeColor = skin.AccentColor
    End Sub

    Public Shared Sub InstallRenderer()
        If Not m_OverrideColors Then
            m_OverrideColors = True
            ToolStripManager.Renderer = New ThemedToolStripRenderer()
        End If
    End Sub

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Overrides Property Font As Font
        Get
            Return MyBase.Font
        End Get
        Set
            MyBase.Font = value
        End Set
    End Property

    <DefaultValue(True)>
    Public Property UseSystemPaint As Boolean
        Get
            Return m_UseSystemPaint
        End Get
        Set
            m_UseSystemPaint = value
        End Set
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        ' The border and the two corner lines are drawn only when the render mode is not System
        ' and UseSystemPaint is off.
        If RenderMode <> ToolStripRenderMode.System AndAlso Not UseSystemPaint Then
            skin.DrawOutline(e.Graphics, ColorRole.Border, New Rectangle(0, 0, Width - 1, Height - 1))
            skin.DrawLine(e.Graphics, ColorRole.Border, 1, Height - 2, 1, Height - 1)
            skin.DrawLine(e.Graphics, ColorRole.Border, Width - 2, Height - 2, Width - 1, Height - 2)
        End If
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        MyBase.WndProc(m)

        ' When message &H21 returns with result 2, the result is changed to 1; every other message
        ' and result passes through unchanged from the base handler.
        If m.Msg = &H21 Then
            If m.Result.ToInt32 = &H2 Then
                m.Result = New IntPtr(1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Backgrounds change only when checked. Text colour falls back to the palette text when
    ''' HighlightText is empty; otherwise it uses the checked accent colour when checked and
    ''' HighlightText when not.
    ''' </summary>
    Public Shared Function GetThemeColors(isChecked As Boolean) As ColorScheme
        Dim colors As ColorScheme = BarImageRenderer.Shell.ButtonColors.Scheme
        If isChecked Then
            If BarImageRenderer.ThemeOptions.UseSystemColors Then
                colors.BackColor = ButtonCheckedColor
                colors.BorderColor = _button_CheckedHighlightBorder
            Else
                colors.BackColor = BarImageRenderer.Shell.PenPalette.Checked.BackColor
                colors.BorderColor = BarImageRenderer.Shell.PenPalette.Checked.BorderColor
            End If
        End If
        If BarImageRenderer.Shell.PenPalette.HighlightText.IsEmpty Then
            colors.AccentColor = BarImageRenderer.Shell.PenPalette.Text
        ElseIf isChecked Then
            colors.AccentColor = BarImageRenderer.Shell.PenPalette.Checked.AccentColor
        Else
            colors.AccentColor = BarImageRenderer.Shell.PenPalette.HighlightText
        End If
        Return colors
    End Function

End Class
