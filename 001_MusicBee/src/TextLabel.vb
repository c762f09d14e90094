' A label control built on TooltipControl that sizes itself to its measured text while FitToText
' is on. Setting Text or Font remeasures the text. Dimensions then becomes the text width plus
' Inset by the font height plus Inset. MarkSuppressed applies the theme colors once and recomputes
' that size. Empty text is measured as a single space so the label keeps a usable size.
Imports System.ComponentModel

Friend Class TextLabel
    Inherits TooltipControl

#Region "Content"

    ''' <summary>
    ''' Cached text size; the Text and Font setters refresh it only while FitToText is on.
    ''' </summary>
    Private _textSize As Size
    Protected TextOffset As Integer = 0

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Theme colors come from BarImageRenderer.SkinColors.xtk, with the accent replaced by xtl when
    ''' xtl is not empty. AutoSize is set so FitToText starts True.
    ''' </summary>
    Public Sub New()
        TextAlign = ContentAlignment.MiddleLeft
        Overflow = TextTrimming.Clip
        _themeSet = BarImageRenderer.SkinColors.xtk
        If Not BarImageRenderer.SkinColors.xtl.IsEmpty Then _themeSet.hac.AccentColor = BarImageRenderer.SkinColors.xtl
        MyBase.AutoSize = True
        TabStop = False
        MyBase.Font = Fonts.BaseFont
    End Sub

#End Region

#Region "_appearance"

    ''' <summary>
    ''' Later calls return at once. The text is measured here only if no size is cached yet.
    ''' </summary>
    Public Overrides Sub MarkSuppressed()
        If _isSuppressed Then Return
        _isSuppressed = True

        BackColor = _themeSet.hac.BackColor
        ForeColor = _themeSet.hac.AccentColor

        If _textSize.IsEmpty Then _textSize = TextRenderHelper.MeasureText(If(String.IsNullOrEmpty(Text), " ", Text), Font)
        SuspendLayout()
        If FitToText Then Dimensions = CalculateAutoSize()
        ResumeLayout()
    End Sub

#End Region

#Region "Overrides"

    ''' <summary>
    ''' The setter always keeps the base flag True and stores the requested state in
    ''' _inheritsEnabled, which the getter ANDs in. EnabledChanged is raised only on an actual
    ''' change.
    ''' </summary>
    Public Overrides Property EnabledFlag() As Boolean
        Get
            Return MyBase.EnabledFlag AndAlso _inheritsEnabled
        End Get
        Set(value As Boolean)
            If value = _inheritsEnabled Then Return
            MyBase.EnabledFlag = True
            _inheritsEnabled = value
            OnEnabledChanged(EventArgs.Empty)
        End Set
    End Property

    ''' <summary>
    ''' Without FitToText, _textSize keeps its old value.
    ''' </summary>
    Public Overrides Property Font() As Font
        Get
            Return MyBase.Font
        End Get
        Set(value As Font)
            MyBase.Font = value
            If Not FitToText Then Return
            _textSize = TextRenderHelper.MeasureText(If(String.IsNullOrEmpty(Text), " ", Text), Font)
            Dimensions = CalculateAutoSize()
        End Set
    End Property

    <DefaultValue(GetType(ContentAlignment), "MiddleLeft")>
    Public Property TextAlign() As ContentAlignment

    <DefaultValue(GetType(TextTrimming), "Clip")>
    Public Property Overflow() As TextTrimming

    <DefaultValue(False)>
    Public Property TabStopEnabled() As Boolean
        Get
            Return TabStop
        End Get
        Set(value As Boolean)
            TabStop = value
        End Set
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), DefaultValue(0)>
    Public Property TabOrder() As Integer
        Get
            Return TabIndex
        End Get
        Set(value As Integer)
            TabIndex = value
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible), Browsable(True)>
    Public Overrides Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(value As String)
            MyBase.Text = value
            If FitToText Then
                _textSize = TextRenderHelper.MeasureText(If(String.IsNullOrEmpty(Text), " ", Text), Font)
                Dimensions = CalculateAutoSize()
            End If

            ' Repaints even when the size is unchanged, so the new text shows.
            Invalidate()
        End Set
    End Property

    <Browsable(True), DefaultValue(True), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property FitToText() As Boolean
        Get
            Return MyBase.AutoSize
        End Get
        Set(value As Boolean)
            MyBase.AutoSize = value
        End Set
    End Property

    <DefaultValue(GetType(Padding), "0,0,0,0")>
    Public Property Inset() As Padding
        Get
            Return Padding
        End Get
        Set(value As Padding)
            Padding = value
        End Set
    End Property

    ''' <summary>
    ''' Only repaints, and does nothing before the window handle exists.
    ''' </summary>
    Protected Overrides Sub OnPreferredSizeChanged()
        If Not IsHandleCreated Then Return
        Invalidate()
    End Sub

    ''' <summary>
    ''' Example: text 60 pixels wide, Inset 2 on every side and a font height of 15 give 64 x 19.
    ''' </summary>
    Private Function CalculateAutoSize() As Size
        Return New Size(Inset.Horizontal + _textSize.Width, Inset.Vertical + DisplayScale.GetFontHeight(Font))
    End Function

    ''' <summary>
    ''' Clicks on a disabled label are dropped before FocusControl and the Click event.
    ''' </summary>
    Protected NotOverridable Overrides Sub OnClick(e As EventArgs)
        If Not EnabledFlag Then Return
        FocusControl()
        MyBase.OnClick(e)
    End Sub

#End Region

End Class
