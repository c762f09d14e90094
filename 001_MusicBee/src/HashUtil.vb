''' <summary>
''' Computes a 32-bit FNV-1a hash over a string's UTF-16 code units. A null string returns the
''' unchanged starting value.
''' </summary>
Friend Module HashUtil
    Friend Function Fnv1aHash(value As String) As UInteger
        Dim hash As UInteger = 2166136261UI
        If value IsNot Nothing Then
            For index As Integer = 0 To value.Length - 1
                hash = CUInt(((CUInt(AscW(value(index))) Xor hash) * 16777619UL) And &HFFFFFFFFUL)
            Next
        End If

        Return hash
    End Function
End Module
