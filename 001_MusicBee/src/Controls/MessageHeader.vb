' Defines three message kinds: error, information and confirmation.
Namespace Controls

    Public Enum MessageHeader
        ''' <summary>
        ''' Brackets let the keyword Error serve as a member name.
        ''' </summary>
        [Error]
        Information
        Confirmation
    End Enum

End Namespace
