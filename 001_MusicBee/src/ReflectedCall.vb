''' <summary>
''' Binds a named method and target to an argument array. Callers fill _arguments, then Invoke runs
''' the method and returns its string, or "" for Nothing.
''' </summary>
Friend NotInheritable Class ReflectedCall
    Public ReadOnly Name As String
    Private ReadOnly _target As Object
    Private ReadOnly _method As System.Reflection.MethodInfo
    Public ReadOnly _arguments As String()



    Public Sub New(ByVal callName As String, ByVal target As Object, ByVal method As System.Reflection.MethodInfo, Optional numParams As Integer = -1)
        Me.Name = callName
        Me._target = target
        Me._method = method

        Me._arguments = New String(If(numParams <> -1, numParams, method.GetParameters.Length) - 1) {}
    End Sub

    ''' <summary>
    ''' The clone gets a fresh, empty argument array of the same length.
    ''' </summary>
    Public Function Clone() As ReflectedCall
        Return New ReflectedCall(Me.Name, Me._target, Me._method, Me._arguments.Length)
    End Function

    Public Function Invoke() As String
        Return If(DirectCast(Me._method.Invoke(Me._target, Me._arguments), String), "")
    End Function
End Class
