' Defines a tooltip control that never takes keyboard focus, starts with a border-only color role
' and a skin color, and exposes two fixed properties kept out of the designer.
Imports System.ComponentModel

Friend NotInheritable Class StaticStateControl
    Inherits TooltipControl

    Public Role As ColorRole

    Public Sub New()
        Role = ColorRole.BorderOnly
        _themeSet.hac = BarImageRenderer.SkinColors.xtr.xva
        TabIndex = 0
        TabStop = False
    End Sub

    ''' <summary>
    ''' Hidden and never serialized, so the designer neither shows this constant nor writes it into
    ''' form code.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    <Browsable(False)>
    Public ReadOnly Property DesignerHidden As Boolean
        Get
            Return False
        End Get
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    <Browsable(False)>
    Public ReadOnly Property DesignerPriority As Integer
        Get
            Return 0
        End Get
    End Property

End Class
