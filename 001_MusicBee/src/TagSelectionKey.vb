' A value key of three tags, a grouping type and a flag, compared field by field.
Imports MusicBee.Media

Friend Structure TagSelectionKey

#Region "Member Variables"
    Public FirstTag As TagCode
    Public SecondTag As TagCode
    Public Grouping As GroupingType
    Public ThirdTag As TagCode
    Public Flag As Boolean
#End Region

#Region "Methods"
    ''' <summary>
    ''' True only when all five fields are equal; a difference in any one field, even Flag alone,
    ''' gives False.
    ''' </summary>
    Public Function Matches(other As TagSelectionKey) As Boolean
        Return (Me.FirstTag = other.FirstTag AndAlso Me.SecondTag = other.SecondTag AndAlso Me.Grouping = other.Grouping AndAlso Me.ThirdTag = other.ThirdTag AndAlso Me.Flag = other.Flag)
    End Function
#End Region

End Structure
