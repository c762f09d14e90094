''' <summary>
''' Four sealed attributes each hold one value given to their constructor: a DataType for the data
''' format, and integers for the display, minimum and maximum display widths; each is allowed once
''' per target and is inherited. EnumInfo pairs an enum value with a description and an attribute
''' array.
''' </summary>
<AttributeUsage(AttributeTargets.[All], Inherited:=True, AllowMultiple:=False)> _
Friend NotInheritable Class DataFormatAttribute
    Inherits Attribute
    Public Value As DataType

    Public Sub New(ByVal value As DataType)
        Me.Value = value
    End Sub

End Class

<AttributeUsage(AttributeTargets.[All], Inherited:=True, AllowMultiple:=False)> _
Friend NotInheritable Class DisplayWidthAttribute
    Inherits Attribute
    Public Value As Integer

    Public Sub New(ByVal value As Integer)
        Me.Value = value
    End Sub

End Class

<AttributeUsage(AttributeTargets.[All], Inherited:=True, AllowMultiple:=False)> _
Friend NotInheritable Class MinimumDisplayWidthAttribute
    Inherits Attribute
    Public Value As Integer

    Public Sub New(ByVal value As Integer)
        Me.Value = value
    End Sub

End Class

<AttributeUsage(AttributeTargets.[All], Inherited:=True, AllowMultiple:=False)> _
Friend NotInheritable Class MaximumDisplayWidthAttribute
    Inherits Attribute
    Public Value As Integer

    Public Sub New(ByVal value As Integer)
        Me.Value = value
    End Sub

End Class

Friend Structure EnumInfo
    Public Shared ReadOnly Property Empty As EnumInfo
        Get
            Return New EnumInfo
        End Get
    End Property
    Public ReadOnly Property IsEmpty As Boolean
        Get
            ' Emptiness depends only on Value, so a default instance, which is what Empty returns,
            ' counts as empty even if Description is set.
            Return Value Is Nothing
        End Get
    End Property
    Public Description As String
    Public Value As System.Enum
    Public Attributes() As Object

    Public Sub New(ByVal value As System.Enum, ByVal description As String)
        Me.Value = value
        Me.Description = description
    End Sub

    Public Overrides Function ToString() As String
        ' An empty instance prints as an empty string instead of its Description.
        Return If(IsEmpty, "", Description)
    End Function
End Structure
