' A label-based control that hosts a HoverButton and passes its enabled state and clicks on to
' that button. Enabling flows one way, from this control to the hosted button. When _isSuppressed
' is set, size changes pin the button near the right edge. Clicks reach _clickedHandler only while
' the control is enabled.
Imports System.ComponentModel

Partial Friend Class AttachedButton
    Inherits TextLabel

    ''' <summary>
    ''' Starts as Nothing, and the enabled and layout code check for it before use.
    ''' </summary>
    Public _hostedControl As HoverButton
    Protected _clickedHandler As EventHandler

    Public Sub New()
        Me._hostedControl = Nothing
        Me._themeSet = BarImageRenderer.SkinColors.xtr.xuk
        ' The control has a fixed size, is locked, and has an inset of 2 on every side.
        MyBase.FitToText = False
        MyBase.IsLocked = True
        MyBase.Inset = New Padding(2)
    End Sub

    <Browsable(False)> <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> Public ReadOnly Property IsFixedWidth() As Boolean
        Get
            ' Reports the base FitToText value, which the constructor sets to False.
            Return MyBase.FitToText
        End Get
    End Property

    <Browsable(False)> <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> Public ReadOnly Property ShowsBorder() As Boolean
        Get
            ' Reports the base IsLocked value, which the constructor sets to True.
            Return MyBase.IsLocked
        End Get
    End Property

    <Browsable(False)> <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> Public Property InnerPadding() As Padding
        Get
            Return MyBase.Inset
        End Get
        Set(ByVal value As Padding)
            MyBase.Inset = value
        End Set
    End Property

    Public Overrides Property EnabledFlag() As Boolean
        Get
            Return Me._inheritsEnabled
        End Get
        Set(ByVal value As Boolean)
            ' Acts only on a real change, so assigning the current value neither touches the
            ' hosted button nor raises EnabledChanged.
            If value <> Me._inheritsEnabled Then
                Me._inheritsEnabled = value
                If Me._hostedControl IsNot Nothing Then
                    Me._hostedControl.EnabledFlag = value
                End If
                Me.OnEnabledChanged(EventArgs.Empty)
            End If
        End Set
    End Property

    Protected Overrides Sub ApplyStateColors()
        MyBase.ApplyStateColors()
        ' Content is rebuilt after the base recolours, and Invalidate(True) repaints child
        ' controls as well.
        Me.PrepareContent()
        MyBase.Invalidate(True)
    End Sub

    Protected Overrides Sub OnPreferredSizeChanged()
        If Me._isSuppressed AndAlso Me._hostedControl IsNot Nothing Then
            ' Pins the button 2 in from the right edge and 2 down from the top. For example,
            ' ItemWidth 100 and BaseUnit 16 give X = 82. The comparison skips the move and repaint
            ' when the button is already there.
            If Me._hostedControl.Position.X <> Me.ItemWidth - DisplayScale.BaseUnit - 2 Then
                Me._hostedControl.Position = New Point(Me.ItemWidth - DisplayScale.BaseUnit - 2, 2)
                MyBase.Invalidate()
            End If
        End If
    End Sub

    Protected Overrides Sub OnMouseClick(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseClick(e)
        If Me.EnabledFlag AndAlso Me._clickedHandler IsNot Nothing Then
            ' The hosted button, not this control, is passed as the sender.
            Me._clickedHandler.Invoke(Me._hostedControl, e)
        End If
    End Sub
End Class
