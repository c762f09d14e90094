''' <summary>
''' Sealed exception type visible only inside its assembly; it has just the parameterless
''' constructor, so it cannot be given a message.
''' </summary>
Friend NotInheritable Class OperationException
    Inherits Exception
End Class
